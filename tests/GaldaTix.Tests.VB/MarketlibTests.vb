Imports System.Windows.Forms
Imports C1.Win.C1List
Imports Xunit

Public Class MarketlibTests

    <Fact>
    Public Sub DateIntervalsPutChosenPreviousWeekIntoOwnerFields()
        Using owner As New Form()
            Dim начало As New TextBox With {.Name = "НачальнаяДата"}
            Dim конец As New TextBox With {.Name = "КонечнаяДата"}
            owner.Controls.AddRange(New Control() {начало, конец})
            owner.Show()
            Using f As New Market_lib.Интервалы_дат(owner)
                f.Show()
                Dim недели = CType(f.Controls.Find("недели", True)(0), C1Combo)
                недели.OpenCombo()
                недели.CloseCombo()
                недели.SelectedIndex = 1

                Dim today As Date = Date.Today
                ' (DayOfWeek + 6) Mod 7 counts days since Monday, e.g. Wednesday gives (3 + 6) Mod
                ' 7 = 2, so today minus 2 is this Monday and minus 14 more is the Monday two weeks
                ' earlier, the start of the week the combo's index 1 must write.
                Dim monday As Date = today.AddDays(-((today.DayOfWeek + 6) Mod 7) - 14)
                Assert.Equal(monday, CDate(начало.Text))
                ' The end date is six days after that Monday.
                Assert.Equal(monday.AddDays(6), CDate(конец.Text))
            End Using
        End Using
    End Sub

End Class
