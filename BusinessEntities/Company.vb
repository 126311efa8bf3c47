''' <summary>
''' Data carriers for a company, which may have no application version, and a lighter ID-and-name
''' view of companies collected in ContextManagerResourceCMWP.
''' </summary>
Public Class CompanyDto
    Public Property PK_Company As Long
    Public Property Name As String
    Public Property BillingIdentifier As String
    Public Property AesHash As String
    Public Property MasterKey As String
    Public Property Active As Boolean
    Public Property FK_ApplicationVersion As Long?
End Class

Public Class CompanyCMWP
    Public Property ID As Long
    Public Property Name As String
End Class

Public Class ContextManagerResourceCMWP
    Public Property Companies As List(Of CompanyCMWP)
End Class
