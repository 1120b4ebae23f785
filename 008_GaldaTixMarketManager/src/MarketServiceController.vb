' Wraps a Windows service controller for the service named "MarketServices" and offers a running
' check, start and stop. Each of these rethrows or returns False on failure, depending on
' throwException. Once Dispose has released the controller, each call throws
' ObjectDisposedException. Start and stop block for up to ten seconds until the target status is
' reached. When the status query raises NotImplementedException, the running check instead tries
' to reach a ServiceManager over IPC remoting.
Imports System.ServiceProcess
Imports GaldaTix.Configs

Public NotInheritable Class MarketServiceController : Inherits ServiceControllerBase

    Private service As ServiceController
    ''' <summary>
    ''' If the status is not reached within this time, WaitForStatus throws a timeout exception,
    ''' which the callers below report as False or rethrow.
    ''' </summary>
    Private Shared ReadOnly WaitStatusTimeout As TimeSpan = TimeSpan.FromSeconds(10)

    Public Sub New()
        MyBase.New()

        service = New ServiceController("MarketServices")
    End Sub

    Public Overrides Function RunServiceState(ByVal throwException As Boolean) As Boolean
        If service Is Nothing Then
            Throw New ObjectDisposedException("MarketServiceController")
        End If

        Try
            ' Refresh drops the cached status, so Status shows the current state and not the value
            ' read on an earlier call.
            service.Refresh()

            Return service.Status = ServiceControllerStatus.Running

        Catch ex As NotImplementedException
            ' Mono outside Windows has no service control manager: the host counts as running
            ' when its ServiceManager answers over IPC (the probe the services panel makes).
            Try
                Dim manager = DirectCast(Activator.GetObject(GetType(IServiceManager), "ipc://GaldaTix.MarketServices/ServiceManager"), IServiceManager)
                ' Activator.GetObject only builds a proxy, so reading a member forces the first
                ' remote call. An unreachable host fails here and gives False, whatever
                ' throwException says.
                Dim [try] = manager.MaxFailureCount
                Return True
            Catch
                Return False
            End Try

        Catch
            If throwException Then
                Throw
            End If

            Return False
        End Try
    End Function

    Public Overrides Function StartService(ByVal throwException As Boolean) As Boolean
        If service Is Nothing Then
            Throw New ObjectDisposedException("MarketServiceController")
        End If

        Try
            service.Start()
            ' Start only sends the request, so this wait makes True mean the service has actually
            ' reached Running.
            service.WaitForStatus(ServiceControllerStatus.Running, WaitStatusTimeout)

            Return True

        Catch
            If throwException Then
                Throw
            End If

            Return False
        End Try
    End Function

    Public Overrides Function StopService(ByVal throwException As Boolean) As Boolean
        If service Is Nothing Then
            Throw New ObjectDisposedException("MarketServiceController")
        End If

        Try
            service.Stop()
            ' Likewise, True means the service reached Stopped and not merely that a stop was
            ' requested.
            service.WaitForStatus(ServiceControllerStatus.Stopped, WaitStatusTimeout)

            Return True

        Catch
            If throwException Then
                Throw
            End If

            Return False
        End Try
    End Function

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not service Is Nothing Then
            service.Dispose()
            ' Clearing the field makes later calls throw ObjectDisposedException, and a second
            ' Dispose skips this block.
            service = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
