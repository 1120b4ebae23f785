''' <summary>
''' Элемент списка: текст с кодом записи; в списке показывается текст.
''' </summary>
Public Class StringWithId

    Public Sub New(ByVal id As Integer, ByVal text As String)
        Me.Id = id
        Me.Text = text
    End Sub

    Public ReadOnly Property Id As Integer

    Public ReadOnly Property Text As String

    Public Overrides Function ToString() As String
        Return Text
    End Function

End Class
