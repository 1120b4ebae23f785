' Runs a two-step job on a MySQL database and hands the steps out one at a time through an
' enumerator. The first step cleans the MySQL base, and the second creates the schema. Each step
' builds a PdaExchangeMySqlSchemaCreator from both connection strings. The steps share one
' MySqlTableCreateState, and each step's DoWork puts its successor in NextStep, which MoveNext
' then returns. The caller must run DoWork on the current step before calling MoveNext again, or
' NextStep is still Nothing and the enumeration stops.
Imports GaldaTix.Utils.Logging

Public Class PdaMySqlTableCreator
    Implements IChecker

    ''' <summary>
    ''' Holds the two connection strings and the link between steps; every step of one run gets the
    ''' same instance, which is how one step's DoWork can chain the next.
    ''' </summary>
    Private Class MySqlTableCreateState
        ''' <summary>
        ''' Written by each step's DoWork and read by MoveNext; Nothing marks the end of the
        ''' sequence.
        ''' </summary>
        Public NextStep As TableCreatorStepBase
        Private msSqlCnnString As String
        Private mySqlCnnString As String

        Public Sub New(ByVal msSqlConnectionString As String, ByVal mySqlConnectionString As String)
            msSqlCnnString = msSqlConnectionString
            mySqlCnnString = mySqlConnectionString
        End Sub

        Public ReadOnly Property MsSqlConnectionString() As String
            Get
                Return msSqlCnnString
            End Get
        End Property

        Public ReadOnly Property MySqlConnectionString() As String
            Get
                Return mySqlCnnString
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Base for both steps; it keeps the shared state so that subclasses can read the connection
    ''' strings and set NextStep through State.
    ''' </summary>
    Private MustInherit Class TableCreatorStepBase
        Implements ICheckerStep

        Private stateValue As MySqlTableCreateState

        Public MustOverride Function DoWork(ByVal log As ISimpleLog) As Boolean Implements ICheckerStep.DoWork

        Public Sub New(ByVal state As MySqlTableCreateState)
            stateValue = state
        End Sub

        Protected ReadOnly Property State() As MySqlTableCreateState
            Get
                Return stateValue
            End Get
        End Property
    End Class

    Private Class CleanMySqlTables
        Inherits TableCreatorStepBase

        Public Sub New(ByVal state As MySqlTableCreateState)
            MyBase.New(state)
        End Sub

        Public Overrides Function DoWork(ByVal log As ISimpleLog) As Boolean
            Dim creator As New PdaExchangeUtils.PdaExchangeMySqlSchemaCreator(log, State.MsSqlConnectionString, State.MySqlConnectionString)
            creator.CleanMySqlBase()

            ' Chains the schema-creation step so that the next MoveNext returns it.
            State.NextStep = New CreateMySqlTables(State)

            Return True
        End Function
    End Class

    Private Class CreateMySqlTables
        Inherits TableCreatorStepBase

        Public Sub New(ByVal state As MySqlTableCreateState)
            MyBase.New(state)
        End Sub

        Public Overrides Function DoWork(ByVal log As ISimpleLog) As Boolean
            Dim creator As New PdaExchangeUtils.PdaExchangeMySqlSchemaCreator(log, State.MsSqlConnectionString, State.MySqlConnectionString)
            creator.CreateSchema()

            ' Clearing NextStep makes the following MoveNext set Current to Nothing and return
            ' False.
            State.NextStep = Nothing

            Return True
        End Function
    End Class

    Public Sub New(ByVal msSqlConnectionString As String, ByVal mySqlConnectionString As String)
        mySqlCnnString = mySqlConnectionString
        msSqlCnnString = msSqlConnectionString
    End Sub

    Public ReadOnly Property Current() As ICheckerStep Implements IEnumerator(Of ICheckerStep).Current
        Get
            Return currentValue
        End Get
    End Property

    ''' <summary>
    ''' The non-generic Current forwards to the typed one, so both return the same step.
    ''' </summary>
    Private ReadOnly Property _Current() As Object Implements IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
        ' A Nothing current value means the run has not started, was reset or has ended, so the
        ' cleaning step is issued; otherwise the step picked by the last DoWork is taken. For
        ' example, call 1 gives CleanMySqlTables, call 2 gives CreateMySqlTables, and call 3
        ' returns False, each call after that step's DoWork.
        If currentValue Is Nothing Then
            ' The constructor leaves state unset, so it is built here when Reset has not run.
            If state Is Nothing Then state = New MySqlTableCreateState(msSqlCnnString, mySqlCnnString)
            currentValue = New CleanMySqlTables(state)
            Return True
        Else
            currentValue = state.NextStep
            If state.NextStep Is Nothing Then
                Return False
            Else
                Return True
            End If
        End If
    End Function

    Public Sub Reset() Implements IEnumerator.Reset
        ' A fresh state drops any chain from an earlier run, so the next MoveNext starts again at
        ' the cleaning step.
        state = New MySqlTableCreateState(msSqlCnnString, mySqlCnnString)
        state.NextStep = Nothing
        currentValue = Nothing
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Step last returned by MoveNext; it is Nothing before the first call, after Reset and after
    ''' the last step.
    ''' </summary>
    Private currentValue As TableCreatorStepBase
    Private state As MySqlTableCreateState
    ''' <summary>
    ''' Kept so that MoveNext and Reset can build new state objects from them.
    ''' </summary>
    Private ReadOnly mySqlCnnString As String
    Private ReadOnly msSqlCnnString As String
End Class
