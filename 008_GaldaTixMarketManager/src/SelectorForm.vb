''' <summary>
''' Modal picker that binds the caller's list to a combo box. ChooseBySelectorForm shows it, takes
''' SelectedItem only when ShowDialog returns OK, and then disposes the form.
''' </summary>
Public Class SelectorForm

    Private _items As List(Of Object)

    Public Sub New(ByVal items As List(Of Object))

        ' Этот вызов является обязательным для конструктора форм Windows Forms.
        InitializeComponent()

        _items = items
        Me.ComboBox1.DataSource = _items
    End Sub

    Public Shared Function ChooseBySelectorForm(ByVal items As List(Of Object)) As Object

        Dim res As Object = Nothing
        Dim selectorDialog As SelectorForm

        selectorDialog = New SelectorForm(items)

        If selectorDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            res = selectorDialog.SelectedItem
        End If

        selectorDialog.Dispose()

        Return res
    End Function

    Public SelectedItem As Object = Nothing

    ''' <summary>
    ''' SelectedItem stays Nothing unless this OK click ran, so any other close returns Nothing.
    ''' </summary>
    Private Sub okButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles okButton.Click
        SelectedItem = Me.ComboBox1.SelectedItem
    End Sub
End Class
