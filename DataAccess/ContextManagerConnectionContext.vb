Public Enum BackendTypeEnum
    SQL
    PostgreSQL
    MySql
    Azure
End Enum

''' <summary>
''' The Context Manager database that repositories reach: the controller sets it from the
''' backend file.
''' </summary>
Public Class ContextManagerConnectionContext
    Public Shared Property ConnectionContext As New ContextManagerConnectionContext
    Public Property ConnectionString As String
    Public Property ConnectionBackend As BackendTypeEnum
End Class
