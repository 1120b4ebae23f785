''' <summary>
''' Base for service controllers, where subclasses implement the three operations that take
''' throwException. The parameterless interface members RunState, StartService and StopService
''' forward to them with throwException set to False and return their Boolean unchanged. Dispose
''' follows the standard pattern, so subclasses free their resources by overriding Dispose(Boolean).
''' </summary>
Public MustInherit Class ServiceControllerBase
    Implements IServiceController, IDisposable

    Public MustOverride Function RunServiceState(ByVal throwException As Boolean) As Boolean

    Public MustOverride Function StartService(ByVal throwException As Boolean) As Boolean

    Public MustOverride Function StopService(ByVal throwException As Boolean) As Boolean


#Region " Properties "

    Public ReadOnly Property RunState() As Boolean Implements IServiceController.RunState
        Get
            Return RunServiceState(False)
        End Get
    End Property

#End Region


#Region " Methods "

    Public Function StartService() As Boolean Implements IServiceController.StartService
        Return StartService(False)
    End Function

    Public Function StopService() As Boolean Implements IServiceController.StopService
        Return StopService(False)
    End Function

#End Region


#Region " Ctor "

    Protected Sub New()
        MyBase.New()
    End Sub

#End Region


#Region "IDisposable"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Calling SuppressFinalize after Dispose(True) keeps any finalizer a subclass adds from
        ' cleaning up a second time.
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        'освобождаем ресурсы
    End Sub

#End Region

End Class
