''' <summary>
''' Последовательность шагов проверки, которую выполняет CheckerForm (Reset, затем MoveNext и
''' Current.DoWork до первого False).
''' </summary>
Public Interface IChecker
    Inherits IEnumerator(Of ICheckerStep)
End Interface

''' <summary>
''' Шаг проверки: пишет ход работы в log и возвращает False, чтобы остановить проверку.
''' </summary>
Public Interface ICheckerStep
    Function DoWork(ByVal log As GaldaTix.Utils.Logging.ISimpleLog) As Boolean
End Interface
