' Checks that a MySQL server can be reached, exposed as a one-step enumerator of checker steps and
' compiled only when PocketExchange is defined. MoveNext hands out a single StepConnect built from
' the stored connection info, and the caller then runs its DoWork with a log. Reset clears the
' step so the sequence can be walked again.
Imports GaldaTix.Utils
Imports GaldaTix.Utils.Logging

#If PocketExchange Then
Public Class MySqlChecker
    Implements IChecker

#Region "StepConnect"
    Private Class StepConnect
        Implements ICheckerStep

        Private connectionInfo As MySqlInfo

        Public Sub New(ByVal mySql As MySqlInfo)
            Me.connectionInfo = mySql
        End Sub

        Public Function DoWork(ByVal log As ISimpleLog) As Boolean Implements ICheckerStep.DoWork
            Dim lastException As Exception = Nothing
            ' Makes up to five attempts with no wait between them, stopping at the first open that
            ' throws nothing.
            For step1 = 1 To 5
                ' Cleared on each pass so only the latest attempt decides success.
                lastException = Nothing
                Try
                    ' The Using block closes the connection right after it opens, so only
                    ' reachability is tested.
                    Using conn = New MySql.Data.MySqlClient.MySqlConnection(connectionInfo.ToConnectionString)
                        conn.Open()
                    End Using
                Catch e As Exception
                    lastException = e
                End Try
                If lastException Is Nothing Then
                    log.WriteLine("Соединение с MySql успешно установлено.")
                    Return True
                End If
            Next
            log.WriteLine("Ошибка соединения с MySql:")
            ' After five failures only the last attempt's exception is logged, including its stack
            ' trace.
            log.WriteLine(lastException.ToString)
            Return True
        End Function
    End Class
#End Region

#Region "IChecker implementation"

    Private disposedValue As Boolean = False        ' To detect redundant calls
    Private currentValue As ICheckerStep
    Private connectionInfo As MySqlInfo

    <CLSCompliant(False)> _
     Public Sub New(ByVal mySql As MySqlInfo)
        Me.connectionInfo = mySql
    End Sub

    Public ReadOnly Property Current() As ICheckerStep Implements System.Collections.Generic.IEnumerator(Of ICheckerStep).Current
        Get
            Return currentValue
        End Get
    End Property

    Private ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            Return Current
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        ' Any step already handed out ends the sequence, so MoveNext returns True once and then
        ' False until Reset.
        If currentValue IsNot Nothing Then
            Return False
        Else
            currentValue = New StepConnect(connectionInfo)
            Return True
        End If
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        currentValue = Nothing
    End Sub

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' nothing to free
            End If

            ' nothing to free
        End If
        ' Set even on repeated calls, since there is nothing to release.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
#End If
