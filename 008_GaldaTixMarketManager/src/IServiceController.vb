''' <summary>
''' Controls a service: its state, start and stop.
''' </summary>
Public Interface IServiceController
    ReadOnly Property RunState() As Boolean
    Function StartService() As Boolean
    Function StopService() As Boolean
End Interface
