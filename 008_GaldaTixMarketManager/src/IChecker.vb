''' <summary>
''' The check steps CheckerForm runs (Reset, then MoveNext and
''' Current.DoWork until the first False).
''' </summary>
Public Interface IChecker
    Inherits IEnumerator(Of ICheckerStep)
End Interface

''' <summary>
''' A check step: writes its progress to log and returns False to stop the check.
''' </summary>
Public Interface ICheckerStep
    Function DoWork(ByVal log As GaldaTix.Utils.Logging.ISimpleLog) As Boolean
End Interface
