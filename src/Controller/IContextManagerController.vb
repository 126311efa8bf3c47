' Declares the controller contract for companies, data servers, image servers, configuration
' services and backdoor entries, along with billing-code lookups, service endpoint configuration,
' release notes and resources. In each of those five entity regions, Add, Get by Long id, GetAll
' and Update take and return that region's DTO. No member deletes anything: companies, data
' servers and image servers are retired through members that take an id and return the DTO.
#Region "Imports"

Imports System.ServiceModel
Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Utilities

#End Region

Namespace Controller

    ''' <summary>
    ''' Inherits IConfigurationFile, so any class implementing this controller must also provide
    ''' every file reading and writing member declared there.
    ''' </summary>
    Public Interface IContextManagerController
        Inherits Utilities.IConfigurationFile

#Region "Companies"

        Function AddCompany(ByVal objCompany As CompanyDto) As CompanyDto

        Function GetCompany(ByVal idCompany As Long) As CompanyDto

        Function GetAllCompanies() As List(Of CompanyDto)

        ''' <summary>
        '''     Get All companies
        ''' </summary>
        ''' <returns>List of CompanyCMWP</returns>
        Function GetAllCompaniesCMWP() As List(Of CompanyCMWP)

        Function UpdateCompany(ByVal objCompany As CompanyDto) As CompanyDto

        Function DeactivateCompany(ByVal idCompany As Long) As CompanyDto

        ''' <summary>
        ''' Filtering is described by a FindExpression, and the same parameter type drives the
        ''' searches for configuration services, backdoors and release notes.
        ''' </summary>
        Function SearchCompany(ByVal expression As FindExpression) As List(Of CompanyDto)

#End Region

#Region "Data Servers"

        Function AddDataServer(ByVal objDataServer As DataServerDto) As DataServerDto

        Function GetDataServer(ByVal idDataServer As Long) As DataServerDto

        Function GetAllDataServers() As List(Of DataServerDto)

        Function UpdateDataServer(ByVal objDataServer As DataServerDto) As DataServerDto

        Function DeactivateDataServer(ByVal idDataServer As Long) As DataServerDto

        ''' <summary>
        ''' Takes a whole CompanyDto rather than an id, and has the same signature as
        ''' GetDataServerByCompany in the billing region.
        ''' </summary>
        Function GetDefaultDataServer(ByVal objCompany As CompanyDto) As DataServerDto

#End Region

#Region "Images Servers"

        Function AddImageServer(ByVal objImageServer As ImageServerDto) As ImageServerDto

        Function GetImageServer(ByVal idImageServer As Long) As ImageServerDto

        Function GetAllImageServers() As List(Of ImageServerDto)

        Function UpdateImageServer(ByVal objImageServer As ImageServerDto) As ImageServerDto

        Function DeactiveImageServer(ByVal idImageServer As Long) As ImageServerDto

        Function GetDefaultImageServer(ByVal objCompany As CompanyDto) As ImageServerDto

        ''' <summary>
        ''' This is the only image server member that returns ImageServerEntity items instead of
        ''' ImageServerDto.
        ''' </summary>
        Function GetAllImageServerEntity() As List(Of ImageServerEntity)


#End Region

#Region "Configuration Service"

        Function AddConfigurationService(ByVal objConfigurationService As ConfigurationServiceDto) As ConfigurationServiceDto

        Function GetConfigurationService(ByVal idConfigurationService As Long) As ConfigurationServiceDto

        Function GetAllConfigurationService() As List(Of ConfigurationServiceDto)

        Function UpdateConfigurationService(ByVal objConfigurationService As ConfigurationServiceDto) As ConfigurationServiceDto

        Function SearchConfigurationService(ByVal expression As FindExpression) As List(Of ConfigurationServiceDto)

#End Region

#Region "backdoors"

        Function AddBackDoor(ByVal objBackDoor As BackDoorDto) As BackDoorDto

        Function GetBackDoor(ByVal idBackDoor As Long) As BackDoorDto

        Function GetAllBackDoors() As List(Of BackDoorDto)

        Function UpdateBackDoor(ByVal objBackDoor As BackDoorDto) As BackDoorDto

        Function SearchBackDoor(ByVal expression As FindExpression) As List(Of BackDoorDto)

#End Region

#Region "Billing"

        ''' <summary>
        ''' Returns only a Boolean, so a caller learns whether the billing code and hash string were
        ''' accepted but not why one was rejected.
        ''' </summary>
        Function ValidateBillingCertificate(ByVal billingCode As String, ByVal aesHash As String) As Boolean

        Function GetCompanyByBillingCode(ByVal billingCode As String) As CompanyDto

        Function GetDataServerByCompany(ByVal objCompany As CompanyDto) As DataServerDto

        ''' <summary>
        ''' Unlike the other billing members, it takes a Long company id rather than a CompanyDto or
        ''' billing code, and it returns a list rather than one server.
        ''' </summary>
        Function GetAllImageServersByCompany(ByVal idCompany As Long) As List(Of ImageServerDto)

#End Region

#Region "controller Configuration"

        Function GetServiceConfigurationByName(ByVal configname As String) As ConfigurationServiceDto

        Function GetServiceConfiguration(ByVal config As ServiceConfiguration, ByVal configurationName As String) As ServiceConfigurationEntity

        ''' <summary>
        ''' Both endpoint objects are optional and default to Nothing, so a caller with only a
        ''' wsHttp endpoint type can omit them; the two sibling members below take just the
        ''' configuration and that type.
        ''' </summary>
        Function GetConfiguration(ByVal config As ServiceConfiguration, ByVal wsHttpEndpoint As System.Type, Optional ByVal streamedEndpoint As Configuration.Service.EndpointObject = Nothing, Optional ByVal updaterEndpoint As Configuration.Service.EndpointObject = Nothing) As ServiceConfiguration

        Function GetContextManagerConfiguration(ByVal config As ServiceConfiguration, ByVal wsHttpEndpoint As System.Type) As ServiceConfiguration

        Function GetDefaultConfiguration(ByVal config As ServiceConfiguration, ByVal wsHttpEndpoint As System.Type) As ServiceConfiguration
#End Region

#Region "Full delogging"

        Function GetDataServerByBillingCode(ByVal billingCode As String) As DataServerDto

        Function GetImageServerByBillingCode(ByVal billingCode As String) As ImageServerDto

#End Region

#Region "BackDoors"

        ''' <summary>
        ''' Shares its username and password parameters with GetUserBackDoor, which returns the
        ''' matching BackDoorDto instead of a Boolean.
        ''' </summary>
        Function IsUserBackDoor(ByVal username As String, ByVal password As String) As Boolean

        Function GetUserBackDoor(ByVal username As String, ByVal password As String) As BackDoorDto

#End Region

#Region "ApplicationVersionReleaseNote"

        ''' <summary>
        ''' A single Save member covers what the other regions split into Add and Update.
        ''' </summary>
        Function SaveApplicationVersionReleaseNote(ByVal ApplicationVersionReleaseNote As ApplicationVersionReleaseNoteDto) As ApplicationVersionReleaseNoteDto

        Function SearchApplicationVersionReleaseNotes(ByVal Expression As FindExpression) As List(Of ApplicationVersionReleaseNoteDto)

#End Region

#Region "ContextManagerResources CMWP"

        ''' <summary>
        ''' Takes no arguments, so the resource returned cannot depend on a company or billing code
        ''' passed in.
        ''' </summary>
        Function GetContextManagerResource() As ContextManagerResourceCMWP

#End Region

    End Interface

End Namespace
