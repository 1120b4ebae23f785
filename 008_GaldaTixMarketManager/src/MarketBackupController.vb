' Controls the market backup service, which lives inside the market service host and is reached
' over .NET remoting through an IPC channel. MarketBackupServiceController checks or starts the
' host through a MarketServiceController. It then finds the service named MarketBackup in the
' host's ServiceManager and calls it through that proxy. The proxies are dropped whenever the host
' is found stopped or a status check fails. GV holds one process-wide controller, which is created
' on first access and released by Done.
Imports System
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Ipc
Imports GaldaTix.MarketService.Remoting
Imports System.ServiceProcess
Imports GaldaTix.Utils.AppDir

''' <summary>
''' Reuses an IpcChannel that is already registered in the process, or else registers its own. Only
''' a channel it registered itself is unregistered by Dispose. The type test is exact, so a subclass
''' of IpcChannel is not reused.
''' </summary>
Public NotInheritable Class IpcChannelController
  Implements IDisposable

  Sub New()
    For Each channel As IChannel In ChannelServices.RegisteredChannels
      If (channel.GetType().Equals(GetType(IpcChannel))) Then
        myChannel = CType(channel, IpcChannel)
        Return
      End If
    Next
    ownChannel = True
    myChannel = New IpcChannel
    ChannelServices.RegisterChannel(myChannel, False)
  End Sub

  Public Sub Dispose() Implements System.IDisposable.Dispose
    DisposeCore()
    GC.SuppressFinalize(Me)
  End Sub

  Private Sub DisposeCore()
    If ownChannel AndAlso Not myChannel Is Nothing Then
      ChannelServices.UnregisterChannel(myChannel)
    End If
    myChannel = Nothing
  End Sub

  Private myChannel As IpcChannel
  Private ownChannel As Boolean

End Class

Public NotInheritable Class MarketBackupServiceController
  Inherits ServiceControllerBase

  ''' <summary>
  ''' InitRemoting(False) swallows failures, so construction succeeds even while the host is down.
  ''' In that case the proxies stay Nothing until a later call retries.
  ''' </summary>
  Sub New()
    InitRemoting(False)
  End Sub

  Public Overrides Function RunServiceState(ByVal throwException As Boolean) As Boolean
    Dim b As Boolean = False
    Try
      If marketService.RunServiceState(throwException) Then
        If backupService Is Nothing Then
          InitRemoting(throwException)
        End If
        ' From this point on, any failure drops the proxies in the Catch, and the next call looks
        ' them up again.
        b = True
        Dim result As Boolean = False
        ' Calls hand back an IServiceResult, with the value in a ByRef argument. On success the
        ' value is returned, a timeout becomes a ServiceControllerException, and any other failure
        ' rethrows the exception the result carries.
        Dim r As IServiceResult = backupService.GetRunning(result)
        If r.IsSuccess Then
          Return result
        ElseIf r.IsTimeout Then
          Throw New ServiceControllerException("Превышено ожидание вызова 'GetRunning'")
        Else
          Throw r.Exception
        End If
      Else
        DoneRemoting()
        Return False
      End If
    Catch ex As Exception
      If b Then
        DoneRemoting()
      End If
      If throwException Then Throw
      Return False
    End Try
  End Function

  Public Overrides Function StartService(ByVal throwException As Boolean) As Boolean
    Try
      ' A host that cannot be started throws here. It publishes its ServiceManager and loads the
      ' backup service a moment after it reports Running, so the proxies are tried for up to 10
      ' seconds. The last try passes True to InitRemoting, which makes a failure to reach the
      ' host throw instead of leaving the proxies empty.
      If Not marketService.RunState Then
        marketService.StartService(True)
        For attempt As Integer = 1 To 20
          InitRemoting(attempt = 20)
          If Not backupService Is Nothing Then Exit For
          System.Threading.Thread.Sleep(500)
        Next
      End If
      ' When RunState is already True, Start is skipped and the call counts as a success.
      If Not RunState Then
        Dim result As Boolean
        Dim r As IServiceResult = backupService.Start(result)
        If r.IsSuccess Then
          Return result
        ElseIf r.IsTimeout Then
          Throw New ServiceControllerException("Превышено ожидание вызова 'Start'")
        Else
          Throw r.Exception
        End If
      Else
        Return True
      End If
    Catch
      If throwException Then Throw
      Return False
    End Try
  End Function

  Public Overrides Function StopService(ByVal throwException As Boolean) As Boolean
    Try
      ' A stopped host counts as already stopped, so True is returned. Otherwise
      ' InitRemoting(True) makes a host that can't be reached throw at once.
      If marketService.RunState Then
        If backupService Is Nothing Then
          InitRemoting(True)
        End If
        Dim r As IServiceResult = backupService.Stop()
        If r.IsSuccess Then
          Return True
        ElseIf r.IsTimeout Then
          Throw New ServiceControllerException("Превышено ожидание вызова 'Stop'")
        Else
          Throw r.Exception
        End If
      Else
        Return True
      End If
    Catch
      If throwException Then Throw
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Drops the proxies and disposes the MarketServiceController this instance created, and only
  ''' then lets the base class clean up.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    DoneRemoting()
    If Not marketService Is Nothing Then
      marketService.Dispose()
      marketService = Nothing
    End If
    MyBase.Dispose(disposing)
  End Sub

#Region "Remoting"

  Private Sub InitRemoting(ByVal throwException As Boolean)
    Try
      ' GetObject only builds a proxy, so an unreachable host first fails at GetServices. Names
      ' are matched case-insensitively, and if none matches, backupService keeps its previous
      ' value.
      serviceManager = CType(Activator.GetObject(GetType(IServiceManager), "ipc://GaldaTix.MarketServices/ServiceManager"), IServiceManager)
      For Each srv As IService In serviceManager.GetServices(False)
        Dim name As String = String.Empty
        Dim r As IServiceResult = srv.GetName(name)
        If r.IsSuccess Then
          If String.Compare(name, "MarketBackup", True) = 0 Then
            backupService = srv
            Exit For
          End If
        ElseIf r.IsTimeout Then
          Throw New ServiceControllerException("Превышено ожидание вызова 'GetName'")
        Else
          Throw r.Exception
        End If
      Next
    Catch
      ' Any failure clears both proxies together.
      backupService = Nothing
      serviceManager = Nothing
      If throwException Then Throw
    End Try
  End Sub

  Private Sub DoneRemoting()
    ' Only the local references are released, and nothing is sent to the host.
    If Not serviceManager Is Nothing Then
      Try
      Finally
        backupService = Nothing
        serviceManager = Nothing
      End Try
    End If
  End Sub

#End Region

  Private marketService As MarketServiceController = New MarketServiceController()

#Region "Remoting Fields"

  Private serviceManager As IServiceManager
  Private backupService As IService

#End Region

  Private Const ServiceName As String = "MarketBakcup"

End Class


Public NotInheritable Class GV

  Private Sub New()
    Init()
  End Sub

  ''' <summary>
  ''' Reading this creates the singleton on first use. After Done it throws
  ''' InvalidOperationException.
  ''' </summary>
  Public Shared ReadOnly Property BackupService() As MarketBackupServiceController
    Get
      Return Instance.backupServiceValue
    End Get
  End Property

  ''' <summary>
  ''' Reading this builds the instance when needed, and its constructor sets the flag. It therefore
  ''' returns True, or throws after Done, and is never False.
  ''' </summary>
  Public Shared ReadOnly Property IsInitialized() As Boolean
    Get
      Return Instance.initializedValue
    End Get
  End Property

  ''' <summary>
  ''' The instance is detached under the lock and stoped is set, so any later access throws instead
  ''' of building a new controller. The old controller is disposed afterwards.
  ''' </summary>
  Public Shared Sub Done()
    SyncLock (syncInstance)
      Dim oldInstance As GV = instanceValue
      instanceValue = Nothing
      stoped = True
      If Not oldInstance Is Nothing AndAlso Not oldInstance.backupServiceValue Is Nothing Then
        oldInstance.backupServiceValue.Dispose()
        oldInstance.backupServiceValue = Nothing
      End If
    End SyncLock
  End Sub

#Region "Singleton"

  Private Shared ReadOnly Property Instance() As GV
    Get
      ' The unlocked test keeps reads cheap once the instance exists. The second test inside the
      ' lock stops two threads from both creating one.
      If instanceValue Is Nothing Then
        SyncLock (syncInstance)
          If instanceValue Is Nothing Then
            If stoped Then
              Throw New InvalidOperationException("Доступ к GV после вызова Done")
            End If
            instanceValue = New GV
          End If
        End SyncLock
      End If
      Return instanceValue
    End Get
  End Property

  Private Shared instanceValue As GV
  Private Shared stoped As Boolean
#End Region

#Region "Init"

  Private Sub Init()
    backupServiceValue = New MarketBackupServiceController()
    initializedValue = True
  End Sub

  Private initializedValue As Boolean
  Private backupServiceValue As MarketBackupServiceController

#End Region

  Private Shared ReadOnly syncInstance As New Object

End Class
