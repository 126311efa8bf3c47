''' <summary>
''' Values of FK_DataBaseProvider on the server tables.
''' </summary>
Public Enum DataBaseProviderEnum
    SqlServer = 1
    PostgreSql = 2
    MySql = 3
    Datawarehouse = 4
    Azure = 5
End Enum
