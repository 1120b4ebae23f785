''' <summary>
''' A list item: a text with its record's code; the list shows the text.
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
