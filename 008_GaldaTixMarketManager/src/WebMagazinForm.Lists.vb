Imports System.ComponentModel
Imports GaldaTix.Utils.Forms
Imports GaldaTix.Remoting.WebMagazinSync

Partial Public Class WebMagazinForm

#Region "Lists"
    ''' <summary>
    ''' A list entry by code (ValueMember "Cod", DisplayMember "Name").
    ''' </summary>
    Private MustInherit Class CodName
        Protected Sub New(ByVal cod As Integer, ByVal name As String)
            Me.Cod = cod
            Me.Name = If(name, String.Empty)
        End Sub
        Public ReadOnly Property Cod As Integer
        Public ReadOnly Property Name As String
    End Class

    ''' <summary>
    ''' A Market price in the guest price list.
    ''' </summary>
    Private Class Price
        Inherits CodName
        ' Code 2 is the price a new web shop gets (FillWebMagazin).
        Public Shared ReadOnly DefaultPrice As New Price(2, "по умолчанию")

        Public Sub New(ByVal cod As Integer, ByVal name As String)
            MyBase.New(cod, name)
        End Sub
    End Class

    ''' <summary>
    ''' A saved filter of the form; code 0 is the default.
    ''' </summary>
    Private Class Filter
        Inherits CodName
        Public Shared ReadOnly DefaultFilter As New Filter(0, "по умолчанию")

        Public Sub New(ByVal cod As Integer, ByVal name As String)
            MyBase.New(cod, name)
        End Sub
    End Class

    ''' <summary>
    ''' What the product tree exports (ForTovarTreeUse): 0 goods groups, 1 type groups.
    ''' </summary>
    Private NotInheritable Class TovarTree
        Public Shared ReadOnly Property DefaultValues As IList(Of TovarTree)
            Get
                Return New List(Of TovarTree) From {New TovarTree(0, "Группы товаров"), New TovarTree(1, "Группы типов")}
            End Get
        End Property

        Private Sub New(ByVal id As Integer, ByVal name As String)
            Me.Id = id
            Me.Name = name
        End Sub
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Name As String
    End Class

    ''' <summary>
    ''' Unbinds the lists, so a closed form does not keep their data sources.
    ''' </summary>
    Private Sub UnbindComboBox()
        For Each cbx As ComboBox In New ComboBox() {marketUserComboBox, guestPriceComboBox, tovarTreeComboBox, filterTovarComboBox, filterClientComboBox, filterStoreComboBox}
            If cbx IsNot Nothing Then cbx.DataSource = Nothing
        Next
    End Sub
#End Region

#Region "Actions"
    Private Function CanDoImportExportNow(ByVal action As String) As Boolean
        If HaveChanges OrElse Not exchangeOnCheckBox.Checked Then
            Me.InfoBox("Для {0}а сейчас необходимо выполнить условия:" & vbNewLine & "1. Изменения должны быть подтверждены" & vbNewLine & "2. Обмен должен быть включен", action)
            Return False
        End If
        Return True
    End Function

    Private Sub exportNowOrImportNowButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles exportNowButton.Click, importNowButton.Click
        Dim isExport As Boolean = exportNowButton.Equals(sender)
        Dim act As String = If(isExport, "экспорт", "импорт")
        If Not CanDoImportExportNow(act) Then Return
        If Not InitRemoting(True) Then Return
        Try
            Dim magazin As IWebMagazin = webMagazinService.GetWebMagazin(Conf.ActiveBaseName, cod)
            If magazin Is Nothing Then Return
            If isExport Then
                magazin.ForceExport(False, resetDocumentsCheckBox.Checked)
            Else
                magazin.ForceImport()
            End If
            Me.InfoBox("{0} выполнен.", Utils.Capitalize(act))
        Catch ex As Exception
            Me.ErrorBox(String.Format("Не удалось выполнить {0} сейчас." & vbNewLine & "Попробуйте перезапустить службу.", act), ex)
        Finally
            DoneRemoting()
        End Try
    End Sub

    Private Sub exportStatusButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles exportStatusButton.Click
        Using statusForm As New WebMagazinStatusForm(EditWebMagazin.ToMySqlInfo.ToConnectionString)
            statusForm.BackColor = Me.BackColor
            statusForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub emailManagerTextBox_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles emailManagerNewClientTextBox.Validating, emailManagerNewOrderTextBox.Validating
        ' As with the sender's address, an empty box is allowed and a wrong address keeps the focus.
        Dim box As TextBox = CType(sender, TextBox)
        e.Cancel = Not String.IsNullOrEmpty(box.Text.Trim) AndAlso Not IsValidEmails(box.Text)
    End Sub
#End Region

End Class
