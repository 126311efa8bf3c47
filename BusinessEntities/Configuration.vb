Public Class ConfigurationServiceDto
    Public Property PK_ConfigurationService As Long
    Public Property Name As String
    Public Property Description As String
    Public Property Value As String
End Class

Public Class BackDoorDto
    Public Property PK_BackDoor As Long
    Public Property UserName As String
    Public Property Password As String
End Class

''' <summary>
''' Settings of a WCF service, stored DataContract-serialized in ConfigurationService.Value.
''' </summary>
Public Class ServiceConfigurationEntity
    Public Property ServiceDescription As String
    Public Property CertificateSerialNumber As String
    Public Property ShowMetadata As Boolean
    Public Property DebugMode As Boolean
    Public Property ReceiveTimeOut As TimeSpan
    Public Property SendTimeOut As TimeSpan
    Public Property InactivitySessionTimeOut As TimeSpan
    ''' <summary>
    ''' The value of BusinessLogic's Configuration.Service.BindingType (Http 0, Https 1, SSLOnly 2, Tcp 3).
    ''' </summary>
    Public Property BindingType As Integer
End Class

''' <summary>
''' Connection details, stored DataContract-serialized and encrypted.
''' </summary>
Public Class ConnectionString
    Public Property Host As String
    Public Property DataBase As String
    Public Property UserName As String
    Public Property Password As String
    Public Property ConnectionTimeOut As String
    Public Property Port As String
    Public Property IntegratedSecurity As Boolean
    Public Property Encrypt As Boolean
    Public Property TrustServerCertificate As Boolean
    Public Property BillingCode As String
End Class

''' <summary>
''' The connections of one company, built from its billing code.
''' </summary>
Public Class ConnectionContext
    Public Property ContextManagerConnection As String
    Public Property DataConnection As String
    Public Property ReportingConnection As String
    Public Property InternetDataConnection As String
    Public Property ImageConnection As String
    Public Property ReportingImageConnection As String
    Public Property Company As CompanyDto
    Public Property DataServer As DataServerDto
    Public Property InternetServer As InternetServerDto
    Public Property ImageServers As List(Of ImageServerDto)
    Public Property DefaultImageServer As ImageServerDto
End Class
