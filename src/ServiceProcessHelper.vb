' Finds, through a WMI query, the Windows service hosted by the current process, and reports the
' machine name. Both methods return Nothing when their lookup throws.
Imports System.Management

Public Class ServiceProcessHelper

    Public Shared Function GetServiceName() As String

        Dim serviceName As String = ""
        Dim pid As Integer = 0
        Dim queryString As String = ""
        Dim query As ManagementObjectSearcher = Nothing
        Dim collection As ManagementObjectCollection = Nothing
        Dim objInstance As ManagementBaseObject = Nothing

        Try

            pid = Process.GetCurrentProcess().Id
            ' Matches Win32_Service entries whose ProcessId equals this process's id, so a process
            ' not running as a service gets an empty collection.
            queryString = String.Format("SELECT * FROM Win32_Service where ProcessId = {0}", pid)
            query = New ManagementObjectSearcher(queryString)
            collection = query.Get()

            ' Only the first match is used, and any other service sharing the process is ignored.
            ' An empty collection leaves serviceName as "".
            objInstance = collection.Cast(Of ManagementBaseObject)().FirstOrDefault()

            If objInstance IsNot Nothing Then
                serviceName = objInstance.Item("Name")
            End If

        Catch ex As Exception
            ' A failure returns Nothing, which callers can tell apart from "", meaning no matching
            ' service.
            serviceName = Nothing
        Finally
            ' Both WMI objects are disposed even when the query throws.
            If collection IsNot Nothing Then collection.Dispose()
            If query IsNot Nothing Then query.Dispose()
        End Try

        Return serviceName

    End Function

    Public Shared Function GetComputerName() As String

        Dim computerName As String = ""

        Try

            computerName = Environment.MachineName()

        Catch ex As Exception
            computerName = Nothing
        End Try

        Return computerName

    End Function

End Class
