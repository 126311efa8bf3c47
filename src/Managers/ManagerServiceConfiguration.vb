Imports SOLNEVAN.ContextManager.Services.BusinessEntities
Imports SOLNEVAN.ContextManager.Services.BusinessLogic.Controller

Namespace Managers
''' <summary>
''' Loads and stores service configurations by name. Each configuration is held as XML in the Value
''' of a ConfigurationServiceDto and read or written through ContextManagerController.
''' </summary>
Public Class ManagerServiceConfiguration

#Region "Constants"
    ''' <summary>
    ''' Only DefaultConfigurationName is used in this class, by GetDefaultServiceConfiguration.
    ''' </summary>
    Public Const DefaultConfigurationName As String = "ACT3ServiceConfigurationDefault"
    Public Const DefaultReportingConfigurationName As String = "ACT3ReportingServiceConfigurationDefault"
    Public Const DefaultCRSConfigurationName As String = "ACT3CRSServiceConfigurationDefault"
#End Region

#Region "Member Variables"
    Private _ConnectionStringFileName As String
    Private _MasterKey As String
    ''' <summary>
    ''' Set only by the three-argument constructor. When it is Nothing, GetServiceConfiguration
    ''' builds a controller from the file name and master key.
    ''' </summary>
    Private _ContextManagerController As ContextManagerController
#End Region

#Region "Constructors"
    Public Sub New(ConnectionStringFileName As String, MasterKey As String)
        _ConnectionStringFileName = ConnectionStringFileName
        _MasterKey = MasterKey
    End Sub
    ''' <summary>
    ''' GetServiceConfiguration reuses the controller passed here, but SaveServiceConfiguration
    ''' always creates its own.
    ''' </summary>
    Public Sub New(ConnectionStringFileName As String, MasterKey As String, ByVal contextManagerController As ContextManagerController)
        _ConnectionStringFileName = ConnectionStringFileName
        _MasterKey = MasterKey
        _ContextManagerController = contextManagerController
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Picks the injected controller or builds one, looks up the stored record by name, then
    ''' deserializes its XML Value into a ServiceConfigurationEntity.
    ''' </summary>
    Public Function GetServiceConfiguration(ByVal configName As String) As ServiceConfigurationEntity

        Dim serviceConfig As ServiceConfigurationEntity = Nothing
        Dim contextManagerController As ContextManagerController = Nothing
        Dim configurationService As ConfigurationServiceDto = Nothing
        Dim xmlConfig As String = Nothing

        Try

            contextManagerController = _ContextManagerController
            If contextManagerController Is Nothing Then contextManagerController = New ContextManagerController(_ConnectionStringFileName, _MasterKey)

            configurationService = contextManagerController.GetServiceConfigurationByName(configName)
            ' An unknown name yields Nothing rather than an exception.
            If configurationService Is Nothing Then Return Nothing

            xmlConfig = configurationService.Value

            serviceConfig = ACT3Serializer.DeserializeDataContract(Of ServiceConfigurationEntity)(xmlConfig)

        Catch ex As Exception
            Throw ex
        End Try

        Return serviceConfig
    End Function


    ''' <summary>
    ''' Same as GetServiceConfiguration with DefaultConfigurationName, so it also returns Nothing
    ''' when no default is stored.
    ''' </summary>
    Public Function GetDefaultServiceConfiguration() As ServiceConfigurationEntity

        Dim serviceConfig As ServiceConfigurationEntity = Nothing

        Try

            serviceConfig = Me.GetServiceConfiguration(DefaultConfigurationName)

        Catch ex As Exception
            Throw ex
        End Try

        Return serviceConfig
    End Function

    ''' <summary>
    ''' Insert-or-update: it reuses the stored record for configName or creates one, replaces its
    ''' Value with the serialized configServ, and saves it. The result is False if the save returns
    ''' Nothing or if any step throws.
    ''' </summary>
    Public Function SaveServiceConfiguration(ByVal configServ As ServiceConfigurationEntity, ByVal configName As String) As Boolean

        Dim success As Boolean = True
        Dim contextManagerController As ContextManagerController = Nothing
        Dim configurationService As ConfigurationServiceDto = Nothing
        Dim xmlConfig As String = Nothing

        Try

            contextManagerController = New ContextManagerController(_ConnectionStringFileName, _MasterKey)

            configurationService = contextManagerController.GetServiceConfigurationByName(configName)
            If configurationService Is Nothing Then
                ' A new record gets configName as both its Name and its Description.
                configurationService = New ConfigurationServiceDto()
                configurationService.Name = configName
                configurationService.Description = configName
            End If

            xmlConfig = ACT3Serializer.SerializeObject(Of ServiceConfigurationEntity)(configServ)

            configurationService.Value = xmlConfig

            ' The returned DTO replaces the local one, and Nothing from this call is treated as
            ' failure.
            configurationService = contextManagerController.UpdateConfigurationService(configurationService)
            If configurationService Is Nothing Then success = False

        Catch ex As Exception
            ' Exceptions are not passed on; they only turn the result into False.
            success = False
        End Try

        Return success
    End Function

#End Region

End Class
End Namespace
