Imports System.ServiceModel
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Controller
Imports System.IdentityModel.Selectors

Namespace Security.Authentication
' Custom UserNamePasswordValidator
Public Class ACT3UsernamePasswordValidator
    Inherits UserNamePasswordValidator

    ''' <summary>
    ''' Passed with MasterKey to each ContextManagerController that IsValid creates.
    ''' </summary>
    Dim ConfigFileName As String
    Private MasterKey As String

    ''' <summary>
    ''' Shared by all instances and guarded by syncObject. It maps a billing code to the first hash
    ''' that validated for it.
    ''' </summary>
    Private Shared CompanyCache As New Dictionary(Of String, String)
    Private Shared ReadOnly syncObject As New Object

    Sub New(ByVal configFileName As String, ByVal nMasterKey As String)
        Me.ConfigFileName = configFileName
        MasterKey = nMasterKey
    End Sub

    ''' <summary>
    ''' Only when both values are empty does this throw ArgumentNullException; if just one is empty,
    ''' the check goes on to IsValid.
    ''' </summary>
    Public Overrides Sub Validate(billingCode As String, aesHash As String)
        If String.IsNullOrEmpty(billingCode) And String.IsNullOrEmpty(aesHash) Then
            Throw New ArgumentNullException("Credentials are required")
        End If

        If Not IsValid(billingCode, aesHash) Then
            Throw New FaultException("Invalid Credentials")
        End If
    End Sub


    ''' <summary>
    ''' Checks the in-memory cache first; a matching hash returns True with no controller call.
    ''' Otherwise it asks the controller and caches a hash that passes. Any exception gives False.
    ''' </summary>
    Private Function IsValid(billingCode As String, aesHash As String) As Boolean
        Dim isValidInternal = False
        Try
            Dim cachedHash As String = GetCache(billingCode)
            ' A cached hash that differs falls through to the controller check. Example: code A is
            ' cached with h1 and h2 then validates; AddCache fails silently on the duplicate key,
            ' so A stays mapped to h1.
            If cachedHash IsNot Nothing AndAlso cachedHash = aesHash Then Return True
            Dim ContextManagerCtlr As New ContextManagerController(ConfigFileName, MasterKey)
            If ContextManagerCtlr.ValidateBillingCertificate(billingCode, aesHash) Then
                AddCache(billingCode, aesHash)
                isValidInternal = True
            End If
        Catch ex As Exception
            isValidInternal = False
        End Try

        Return isValidInternal
    End Function

    ' THIS ADDS AND MANAGES A CACHE IN MEMORY TO REDUCE DATABASE QUERIES
    ' THE COMPANY DATA SHOULD NOT CHANGE EVER
    Protected Function GetCache(BillingCode As String) As String
        SyncLock syncObject
            Dim _AES As String = Nothing
            CompanyCache.TryGetValue(BillingCode, _AES)
            Return _AES
        End SyncLock
    End Function

    Protected Sub AddCache(BillingCode As String, nAES As String)
        SyncLock syncObject
            Try
                ' Dictionary.Add throws on a duplicate key. That exception is swallowed, so the
                ' first hash stored for a code is kept.
                CompanyCache.Add(BillingCode, nAES)
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub


End Class

''' <summary>
''' Accepts one fixed user name and password pair and rejects everything else with the same fault
''' message.
''' </summary>
Public Class ACT3ServiceConfiguratorPasswordValidator
    Inherits UserNamePasswordValidator

    Private MasterKey As String

    Sub New(ByVal nMasterKey As String)
        MasterKey = nMasterKey
    End Sub

    Public Overrides Sub Validate(userName As String, password As String)
        If userName = "Tier3UserServiceConfigurator" And password = "<SERVICE_CONFIGURATOR_PASSWORD>" Then
            ' Allow service account through
        Else
            ' Throw generic fault error exception
            Throw New FaultException("Invalid Credentials")
        End If
    End Sub
End Class
End Namespace
