' Lists the user accounts of the current domain or of the local machine through a WMI query on
' Win32_UserAccount and lets several be selected. The Load handler fills the combo box and the
' grid. Each change of the combo box's selection rebuilds the grid. SelectedUsers turns the
' selected rows into "domain\name" strings.
Imports System.Management
Imports GaldaTix.Utils.Forms

Public Class DomenUsers
    Public ReadOnly Property SelectedUsers() As IEnumerable(Of String)
        Get
            Dim users As New List(Of String)
            For Each item As DataGridViewRow In usersDataGridView.SelectedRows
                users.Add(String.Format("{0}\{1}", _
                        domensComboBox.Text, _
                        item.Cells(Me.userNameColumn.Index).Value))
            Next

            Return users
        End Get
    End Property

    Private Sub DomenUsers_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When the user logs on locally, the domain name equals the machine name, so only one
        ' entry is added.
        If Environment.UserDomainName.CompareTo(Environment.MachineName) <> 0 Then
            domensComboBox.Items.Add(Environment.UserDomainName)
        End If
        domensComboBox.Items.Add(Environment.MachineName)

        domensComboBox.SelectedIndex() = 0
        LoadDomainUsers()
    End Sub

    Private Sub LoadDomainUsers()
        ' The WaitCursor object is disposed when the block ends, including when the WMI query
        ' throws.
        Using New WaitCursor(Owner)
            usersDataGridView.Rows.Clear()

            ' Backslashes and single quotes are escaped so the name stays inside the quoted WQL
            ' literal. For example, O'Neil becomes O\'Neil.
            Dim strQuery As String = String.Format("SELECT * FROM Win32_UserAccount WHERE Domain='{0}'", domensComboBox.Text.Replace("\", "\\").Replace("'", "\'"))
            Dim objValue As Object

            ' Results are copied into a list so they can be sorted by Name before the grid is
            ' filled. The searcher and collection are disposed once copied.
            Dim mangObjectList As New List(Of ManagementObject)
            Using objSearch As New ManagementObjectSearcher(strQuery), objResults As ManagementObjectCollection = objSearch.Get
                For Each objValue In objResults
                    Dim object1 As ManagementObject = DirectCast(objValue, ManagementObject)
                    mangObjectList.Add(object1)
                Next objValue
            End Using

            mangObjectList.Sort(Function(ByVal a As ManagementObject, ByVal b As ManagementObject) _
                                         String.Compare(CStr(a("Name")), CStr(b("Name"))))

            For Each objectModel As ManagementObject In mangObjectList
                Dim rowIndex As Integer = usersDataGridView.Rows.Add()

                ' SelectedUsers reads the name through userNameColumn.Index, so that column must
                ' be the one filled here at index 0.
                usersDataGridView.Item(0, rowIndex).Value = objectModel("Name")
                usersDataGridView.Item(1, rowIndex).Value = objectModel("FullName")
            Next
        End Using
    End Sub

    Private Sub domencomb_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles domensComboBox.SelectedIndexChanged
        LoadDomainUsers()
    End Sub

    Private Sub usersDataGridView_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles usersDataGridView.SelectionChanged
        ' The add button stays disabled until at least one row is selected.
        addButton.Enabled = usersDataGridView.SelectedRows.Count <> 0
    End Sub
End Class
