''' <summary>
''' Управление службой: состояние, запуск и остановка.
''' </summary>
Public Interface IServiceController
    ReadOnly Property RunState() As Boolean
    Function StartService() As Boolean
    Function StopService() As Boolean
End Interface
