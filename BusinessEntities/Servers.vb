''' <summary>
''' Data carriers for a company's data, image and internet servers. Each server is tied to its
''' company by FK_Company and to a database provider by the nullable FK_DataBaseProvider.
''' ImageServerEntity pairs an image server with its company.
''' </summary>
Public Class DataServerDto
    Public Property PK_DataServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property ReportingConnectionInfo As String
    Public Property FK_DataBaseProvider As Long?
    Public Property Active As Boolean
End Class

Public Class ImageServerDto
    Public Property PK_ImageServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property ReportingConnectionInfo As String
    Public Property FK_DataBaseProvider As Long?
    Public Property Active As Boolean
    ''' <summary>
    ''' ConnectionRepository sorts a company's image servers descending on this flag, so True
    ''' entries come before False ones.
    ''' </summary>
    Public Property _Default As Boolean
End Class

Public Class InternetServerDto
    Public Property PK_InternetServer As Long
    Public Property FK_Company As Long
    Public Property ConnectionInfo As String
    Public Property FK_DataBaseProvider As Long?
End Class

''' <summary>
''' An image server with the company it belongs to.
''' </summary>
Public Class ImageServerEntity
    Public Property ImageServer As ImageServerDto
    Public Property Company As CompanyDto
End Class
