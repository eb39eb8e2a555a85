' Stand-in for the Windows service manager's ServiceController (System.ServiceProcess), for builds
' that are not on Windows. It answers from the registry, as the service manager does: a service is
' the key HKLM\SYSTEM\CurrentControlSet\Services\<name> (or the key whose DisplayName is <name>),
' and it is Running while the process whose id the key's ProcessId value holds is alive.
Imports Microsoft.Win32

Public Enum ServiceControllerStatus
    Stopped = 1
    Running = 4
End Enum

Public Class ServiceController
    Implements IDisposable

    Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"
    Private ReadOnly m_name As String

    Public Sub New(ByVal name As String)
        m_name = name
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Using key As RegistryKey = FindServiceKey()
                If key Is Nothing Then
                    Throw New InvalidOperationException("Service " & m_name & " was not found on computer '.'.")
                End If
                Dim pid As Object = key.GetValue("ProcessId")
                If pid Is Nothing Then Return ServiceControllerStatus.Stopped
                Try
                    If Not Process.GetProcessById(CInt(pid)).HasExited Then Return ServiceControllerStatus.Running
                Catch ex As ArgumentException
                End Try
                Return ServiceControllerStatus.Stopped
            End Using
        End Get
    End Property

    Private Function FindServiceKey() As RegistryKey
        Using services As RegistryKey = Registry.LocalMachine.OpenSubKey(ServicesKey)
            If services Is Nothing Then Return Nothing
            For Each keyName As String In services.GetSubKeyNames()
                Dim key As RegistryKey = services.OpenSubKey(keyName)
                If String.Equals(keyName, m_name, StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(CStr(key.GetValue("DisplayName")), m_name, StringComparison.OrdinalIgnoreCase) Then
                    Return key
                End If
                key.Close()
            Next
        End Using
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
