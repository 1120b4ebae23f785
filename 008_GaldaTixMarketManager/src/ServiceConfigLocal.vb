' Holds fixed IServiceConfig values. One constructor copies all eight readable values from another
' IServiceConfig. The other takes the failure actions, delays and start type directly and leaves
' CanDebugBreak and IsAdvancedLogging False. Every read-write interface property throws
' NotSupportedException when set, so a different configuration needs a new instance, and
' FailureCounter always reports 0.
Imports GaldaTix.MarketService.Remoting

<CLSCompliant(False)> _
Public Class ServiceConfigLocal

    Implements IServiceConfig

    ''' <summary>
    ''' These backing values are assigned only in the constructors; no other member of this class
    ''' writes them.
    ''' </summary>
    Private firstFailureActionValue As ServiceFailureAction
    Private secondFailureActionValue As ServiceFailureAction
    Private nextFailureActionValue As ServiceFailureAction
    Private resetFailureCounterDelayValue As Integer
    Private restartDelayValue As Integer
    Private startTypeValue As ServiceStartType
    Private canDebugBreakValue As Boolean
    Private isAdvancedLoggingValue As Boolean

    ''' <summary>
    ''' Reads each source getter once, so later changes to the source do not show here. A Nothing
    ''' source fails on the first read.
    ''' </summary>
    Public Sub New(ByVal serviceConfig As IServiceConfig)
        Me.firstFailureActionValue = serviceConfig.FirstFailureAction
        Me.secondFailureActionValue = serviceConfig.SecondFailureAction
        Me.nextFailureActionValue = serviceConfig.NextFailureAction
        Me.resetFailureCounterDelayValue = serviceConfig.ResetFailureCounterDelay
        Me.restartDelayValue = serviceConfig.RestartDelay
        Me.startTypeValue = serviceConfig.StartType
        Me.canDebugBreakValue = serviceConfig.CanDebugBreak
        Me.isAdvancedLoggingValue = serviceConfig.IsAdvancedLogging
    End Sub

    ''' <summary>
    ''' This overload never assigns CanDebugBreak or IsAdvancedLogging, so both keep the Boolean
    ''' default False.
    ''' </summary>
    Public Sub New(ByVal firstFailureAction As ServiceFailureAction,
                   ByVal secondFailureAction As ServiceFailureAction,
                   ByVal nextFailureAction As ServiceFailureAction,
                   ByVal resetFailureCounterDelay As Integer,
                   ByVal restartDelay As Integer,
                   ByVal startType As ServiceStartType)
        Me.firstFailureActionValue = firstFailureAction
        Me.secondFailureActionValue = secondFailureAction
        Me.nextFailureActionValue = nextFailureAction
        Me.resetFailureCounterDelayValue = resetFailureCounterDelay
        Me.restartDelayValue = restartDelay
        Me.startTypeValue = startType
    End Sub

    ''' <summary>
    ''' Returns 0 whatever either constructor received. The copy constructor never reads the
    ''' source's FailureCounter, so a non-zero count there is not carried over.
    ''' </summary>
    Public ReadOnly Property FailureCounter As Integer Implements IServiceConfig.FailureCounter
        Get
            Return 0
        End Get
    End Property

    Public Property FirstFailureAction As ServiceFailureAction Implements IServiceConfig.FirstFailureAction
        Get
            Return firstFailureActionValue
        End Get
        Set(ByVal value As ServiceFailureAction)
            ' The setter exists only to fill the read-write interface member. Assigning through
            ' this class or through IServiceConfig raises NotSupportedException, and the same
            ' holds for every settable property below.
            Throw New System.NotSupportedException()
        End Set
    End Property

    Public Property NextFailureAction As ServiceFailureAction Implements IServiceConfig.NextFailureAction
        Get
            Return nextFailureActionValue
        End Get
        Set(ByVal value As ServiceFailureAction)
            Throw New System.NotSupportedException()
        End Set
    End Property

    Public Property ResetFailureCounterDelay As Integer Implements IServiceConfig.ResetFailureCounterDelay
        Get
            Return resetFailureCounterDelayValue
        End Get
        Set(ByVal value As Integer)
            Throw New System.NotSupportedException()
        End Set
    End Property

    Public Property RestartDelay As Integer Implements IServiceConfig.RestartDelay
        Get
            Return restartDelayValue
        End Get
        Set(ByVal value As Integer)
            Throw New System.NotSupportedException()
        End Set
    End Property

    Public Property SecondFailureAction As ServiceFailureAction Implements IServiceConfig.SecondFailureAction
        Get
            Return secondFailureActionValue
        End Get
        Set(ByVal value As ServiceFailureAction)
            Throw New System.NotSupportedException()
        End Set
    End Property

    Public Property StartType As ServiceStartType Implements IServiceConfig.StartType
        Get
            Return startTypeValue
        End Get
        Set(ByVal value As ServiceStartType)
            Throw New System.NotSupportedException()
        End Set
    End Property

    ''' <summary>
    ''' This property is implemented ReadOnly, so it has no setter. Only the copy constructor gives
    ''' it a value other than False.
    ''' </summary>
    Public ReadOnly Property CanDebugBreak As Boolean Implements IServiceConfig.CanDebugBreak
        Get
            Return canDebugBreakValue
        End Get
    End Property

    Public ReadOnly Property IsAdvancedLogging As Boolean Implements IServiceConfig.IsAdvancedLogging
        Get
            Return isAdvancedLoggingValue
        End Get
    End Property

End Class
