' Manages which Windows accounts can log in to the local SQL Server and which user databases each
' one belongs to, using SQLDMO over a Windows-authenticated connection. Load connects and calls
' FilleUsersDb, which rebuilds a grid with one row per Windows login and one checkbox column per
' non-system database. Every add, remove or rename path changes the server and then rebuilds the
' grid, and checkbox edits go straight to the server through CellValueChanged. The isUserLoading
' flag stops the rebuild's own cell writes from being sent back to the server. Shown runs once to
' replace a login whose short name matches the current account but whose prefix differs.
Imports GaldaTix.Utils.Forms

Public Class Users

    ''' <summary>
    ''' Connection opened in Users_Load and closed in FormClosed. Every handler uses it, so none may
    ''' run before Load has connected.
    ''' </summary>
    Private sqlServer As SQLDMO.SQLServer
    ''' <summary>
    ''' Set to True while FilleUsersDb writes checkbox values, so userlist_CellValueChanged ignores
    ''' those writes.
    ''' </summary>
    Private isUserLoading As Boolean

    Private Sub addUserButton_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles addUserButton.Click

        ' The dialog is disposed at the end of the Using block. On Cancel nothing is added and the
        ' grid is not rebuilt.
        Using domenUsersDialog As GaldaTix.MarketManager.DomenUsers = New GaldaTix.MarketManager.DomenUsers
            If domenUsersDialog.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then Exit Sub

            ' Each selected account gets its own login. A failure is reported by AddNewUser and
            ' does not stop the remaining accounts.
            For Each selectedUser As String In domenUsersDialog.SelectedUsers
                AddNewUser(selectedUser)
            Next
        End Using


        ' The grid is rebuilt once, after all adds, so it shows the new logins. AddNewUser reads
        ' the database columns from the grid as it was before these adds.
        Using waitCursor As New WaitCursor(CType(Me.Owner, Control))
            FilleUsersDb()
        End Using
    End Sub

    ''' <summary>
    ''' Creates a Windows login for userName. It returns False after showing the error and then
    ''' skips the database cleanup. On success it clears same-named users from the listed databases,
    ''' so the new login starts with no memberships.
    ''' </summary>
    Private Function AddNewUser(ByVal userName As String) As Boolean
        Dim dmoUser As New SQLDMO.LoginClass()
        dmoUser.Type = SQLDMO.SQLDMO_LOGIN_TYPE.SQLDMOLogin_NTUser
        dmoUser.Name = userName

        Try
            ' Добавляем пользователя в таблицу пользователей SQL-сервера (System->Security->Logins)
            Me.sqlServer.Logins.Add(dmoUser)
            ' The Logins collection is refreshed so later lookups by name see the new login.
            Me.sqlServer.Logins.Refresh()
        Catch ex As Exception
            ErrorBox("Не могу добавить пользователя", ex)
            Return False
        End Try

        ' Удаляем пользователя из списка пользователей всех баз
        RemoveNewUserFromAllDatabases(userName)
        Return True
    End Function

    ''' <summary>
    ''' Goes through the database columns in the grid (column 0 holds user names) and drops any
    ''' database user whose name equals the short form of userName. The name comparison ignores
    ''' case. A database that refuses the removal is skipped, and any other error ends the whole
    ''' pass silently.
    ''' </summary>
    Private Sub RemoveNewUserFromAllDatabases(ByVal userName As String)
        Dim dmoUser As SQLDMO.User

        Try
            ' Database users are named without the domain prefix, as userlist_CellValueChanged
            ' creates them, so the comparison uses the short name.
            userName = GetShortUserName(userName)

            For colIndex As Integer = 1 To Me.usersDbDataGridView.Columns.Count - 1
                Dim currentDatabase As SQLDMO.Database = Me.sqlServer.Databases.Item(Me.usersDbDataGridView.Columns(colIndex).Name)
                ' Exit For stops after the first match, so at most one user per database is
                ' removed.
                For Each dmoUser In currentDatabase.Users
                    If String.Compare(dmoUser.Name, userName, True) = 0 Then
                        Try
                            dmoUser.Remove()
                            Exit For
                        Catch currentEx As Exception
                            ' Может не быть прав на изменение пользователей базы. Всё равно нет готового способа ее поправить.
                            Continue For
                        End Try
                    End If
                Next
            Next
        Catch ex As Exception
            ' Может не быть прав на изменение пользователей базы. Всё равно нет готового способа ее поправить.
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Uses Windows authentication against the instance named after this machine. If the connection
    ''' fails, the form closes before the grid is filled.
    ''' </summary>
    Private Sub Users_Load(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles MyBase.Load

        Me.sqlServer = New SQLDMO.SQLServer()
        Me.sqlServer.LoginSecure = True

        Try
            Me.sqlServer.Connect(System.Environment.MachineName)
        Catch ex As Exception
            Me.ErrorBox("Ошибка подключения к серверу.", ex)
            Me.Close()
            Return
        End Try

        Using waitCursor As New WaitCursor(CType(Me.Owner, Control))
            FilleUsersDb()
        End Using
    End Sub

    ''' <remarks>
    ''' Процедура будет вызываться в FormShow выполняться в основном потоке, и обращения к серверной стороне в ней
    ''' не будут сериализованы. Тем не менее, притормаживания нет, а в процессе выяснили, что SQLDMO вообще не
    ''' потокоориентирована и жестко требует, чтобы все обращения шли в основном потоке. В данный момент оставляем так,
    ''' но если потребуется полное распараллеливание, то надо будет или отказаться от SQLDMO в пользу MS.NET SQL SMO
    ''' или переделать в каждой странице этого диалога.
    ''' </remarks>
    Private Sub FilleUsersDb()
        ' The flag is raised before Rows.Clear and lowered only at the end. Checkbox writes made
        ' while it is set must not reach the server.
        Me.isUserLoading = True
        usersDbDataGridView.Rows.Clear()
        usersDbDataGridView.Columns.Clear()

        Dim userNameColumn As New DataGridViewTextBoxColumn()
        userNameColumn.Name = "Users"
        userNameColumn.HeaderText = "Пользователи"
        userNameColumn.Width = 200
        userNameColumn.ReadOnly = True

        Me.usersDbDataGridView.Columns.Add(userNameColumn)

        Dim numDatabases As Integer = 0
        ' SQLDMO collections are 1-based. numDatabases counts the added checkbox columns, so
        ' columns 1..numDatabases match the listed databases in order.
        For indexValue As Integer = 1 To Me.sqlServer.Databases.Count
            Dim checkCol As DataGridViewCheckBoxColumn
            Dim database As SQLDMO.Database = Me.sqlServer.Databases.Item(indexValue)

            If Not String.IsNullOrEmpty(database.Name) Then
                ' System databases and the report server databases are never shown, so their users
                ' cannot be edited here.
                If database.Name <> "msdb" AndAlso database.Name <> "master" AndAlso database.Name <> "model" AndAlso database.Name <> "tempdb" AndAlso database.Name <> "ReportServer" AndAlso database.Name <> "ReportServerTempDB" Then
                    checkCol = New DataGridViewCheckBoxColumn()
                    checkCol.Name = Me.sqlServer.Databases.Item(indexValue).Name
                    checkCol.HeaderText = Me.sqlServer.Databases.Item(indexValue).Name
                    ' Tag holds the database's position in the Databases collection.
                    ' userlist_CellValueChanged uses it to reach the database without a lookup by
                    ' name.
                    checkCol.Tag = indexValue ' Запоминаем индекс базы сразу.

                    Me.usersDbDataGridView.Columns.Add(checkCol)
                    database = Nothing
                    numDatabases = numDatabases + 1
                End If
            End If
        Next

        Dim num As Integer = 0
        ' A row is added only for Windows user logins. For example, logins DOM\ann, NT
        ' AUTHORITY\SYSTEM and a SQL login sa produce just the row DOM\ann.
        For additiveValue As Integer = 1 To Me.sqlServer.Logins.Count
            If Me.sqlServer.Logins.Item(additiveValue).Type = SQLDMO.SQLDMO_LOGIN_TYPE.SQLDMOLogin_NTUser Then
                If Not Me.sqlServer.Logins.Item(additiveValue).Name.StartsWith("NT AUTHORITY\") Then
                    Me.usersDbDataGridView.Rows.Add(1)
                    Me.usersDbDataGridView.Item(0, num).Value = Me.sqlServer.Logins.Item(additiveValue).Name

                    If numDatabases > 0 Then
                        For dmoIndex As Integer = 1 To numDatabases
                            ' Each checkbox column is resolved back to its database by column
                            ' name.
                            Dim currentDmoDatabase As SQLDMO.Database = Me.sqlServer.Databases.Item(Me.usersDbDataGridView.Columns(dmoIndex).Name)
                            Try
                                For userType As Integer = 1 To currentDmoDatabase.Users.Count
                                    ' A box is checked when any database user's Login equals the
                                    ' row's full login name. Errors from a database, such as one
                                    ' that cannot be read, leave that row's boxes for it
                                    ' unchecked.
                                    If currentDmoDatabase.Users.Item(userType).Login IsNot Nothing AndAlso currentDmoDatabase.Users.Item(userType).Login = Me.usersDbDataGridView.Item(0, num).Value.ToString Then
                                        Me.usersDbDataGridView.Item(dmoIndex, num).Value = True
                                    End If
                                Next
                            Catch
                            End Try
                            currentDmoDatabase = Nothing
                        Next
                    End If
                    num = num + 1
                End If
            End If
        Next
        Me.isUserLoading = False
    End Sub

    Private Sub userlist_CellContentClick(ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles usersDbDataGridView.CellContentClick

        ' Committing the edit right away makes a checkbox click raise CellValueChanged at once,
        ' not only when the cell loses focus.
        Me.usersDbDataGridView.EndEdit()
    End Sub

    Private Sub userlist_CellValueChanged(ByVal sender As System.Object, _
        ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles usersDbDataGridView.CellValueChanged

        ' Column 0 is the read-only name column. Only real user edits, outside a rebuild, change
        ' the server.
        If e.ColumnIndex > 0 AndAlso Not Me.isUserLoading Then
            Dim userName As String = CStr(Me.usersDbDataGridView.Item(0, e.RowIndex).Value)
            Dim bdName As String = Me.usersDbDataGridView.Columns(e.ColumnIndex).Name
            Dim dbIndex As Integer = CInt(Me.usersDbDataGridView.Columns(e.ColumnIndex).Tag) ' Берем индекс сразу

            If CBool(Me.usersDbDataGridView.Item(e.ColumnIndex, e.RowIndex).Value) = True Then
                Dim user As New SQLDMO.User
                user.Login = userName
                ' The database user is named after the text following the backslash, so DOM\ann
                ' becomes ann. A name without a backslash gives IndexOf = -1 and is kept whole.
                user.Name = userName.Substring(userName.IndexOf("\") + 1)

                Me.sqlServer.Databases.Item(dbIndex).Users.Add(user)
                ' New members are also put into the Market_Client role of that database.
                Me.sqlServer.Databases.Item(dbIndex).DatabaseRoles.Item("Market_Client").AddMember(user.Name)

            Else
                Dim userName_lastDom As String = userName.Substring(userName.IndexOf("\") + 1)
                ' Removal looks the user up by the same short name that the add branch created.
                Me.sqlServer.Databases.Item(dbIndex).Users.Item(userName_lastDom).Remove()
            End If

            ' Runs after either change, with the affected database's name.
            Utils.RefreshMarketUserList(Me.sqlServer.Databases.Item(dbIndex).Name)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the first selected user's memberships and then its login. Two cases are refused: the
    ''' account running this program, and the only remaining row.
    ''' </summary>
    Private Sub removeUserButton_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles removeUserButton.Click

        If Me.usersDbDataGridView.SelectedRows.Count Then
            Dim userName As String = CStr(Me.usersDbDataGridView.SelectedRows.Item(0).Cells(0).Value)
            Dim thisUser As String = String.Format("{0}\{1}", System.Environment.UserDomainName, System.Environment.UserName)
            If userName = thisUser Then
                Me.WarningBox("Нельзя удалять своего пользователя так как доступ к серверу будет закрыт.")
                Exit Sub
            End If

            If Me.usersDbDataGridView.Rows.Count = 1 Then
                Me.WarningBox("Нельзя удалять последнего пользователя.")
                Exit Sub
            End If

            ' Database users are removed before the login, and only in databases whose box is
            ' checked in the selected row.
            If Me.usersDbDataGridView.Columns.Count > 1 Then
                For columnIndex As Integer = 1 To Me.usersDbDataGridView.Columns.Count - 1
                    If CBool(Me.usersDbDataGridView.SelectedRows.Item(0).Cells(columnIndex).Value) = True Then

                        Dim userNameWithoutDomain As String = userName.Substring(userName.IndexOf("\") + 1)
                        Dim bdName As String = Me.usersDbDataGridView.Columns(columnIndex).Name
                        Me.sqlServer.Databases.Item(bdName).Users.Item(userNameWithoutDomain).Remove()
                    End If
                Next
            End If

            Try
                ' Failure to drop the login is ignored. The rebuild that follows shows whether it
                ' is still there.
                Me.sqlServer.Logins.Item(userName).Remove()
            Catch
            End Try

            Using waitCursor As New WaitCursor(CType(Me.Owner, Control))
                FilleUsersDb()
            End Using
        End If
    End Sub

    Private Sub Users_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Releases the connection opened in Users_Load.
        SafeCloseSqlServer(sqlServer)
    End Sub

    ''' <summary>
    ''' Makes Users_Shown run its check only once per form instance.
    ''' </summary>
    Private isCompRenameAlreadyChecked As Boolean

    Private Sub Users_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If isCompRenameAlreadyChecked Then Return
        isCompRenameAlreadyChecked = True

        Dim shouldBeLogin As String = String.Format("{0}\{1}", System.Environment.UserDomainName, System.Environment.UserName)
        Dim shouldBeUser As String = System.Environment.UserName

        Dim shouldBeLoginObject As SQLDMO.Login = Nothing
        Dim existsUserObject As SQLDMO.Login = Nothing

        ' The loop stops as soon as both kinds of match are found. Short names are compared
        ' without regard to case.
        For Each login As SQLDMO.Login In sqlServer.Logins
            If String.Compare(login.Name, shouldBeLogin, True) = 0 Then
                shouldBeLoginObject = login
            End If

            If String.Compare(GetShortUserName(login.Name), shouldBeUser, True) = 0 Then
                existsUserObject = login
            End If

            If shouldBeLoginObject IsNot Nothing AndAlso existsUserObject IsNot Nothing Then
                Exit For
            End If
        Next

        ' Nothing to do if the exact login already exists, or if no login has the same short name.
        If shouldBeLoginObject IsNot Nothing OrElse existsUserObject Is Nothing Then Return

        ' The placeholders get, in order, the old login name, this machine's name and the new
        ' login name.
        WarningBox("Текущее имя пользователя" & vbCrLf & "{0}" & vbCrLf & "не зарегистрированно на сервере" & vbCrLf & "{1}" & vbCrLf & "оно будет заменено на имя" & vbCrLf & "{2}", existsUserObject.Name, System.Environment.MachineName, shouldBeLogin)
        ' Memberships are copied from the grid before the old login is removed, because the
        ' rebuild in step 3 would lose them.
        Dim userDatabaseMembers As New Dictionary(Of String, Boolean)(Me.usersDbDataGridView.Columns.Count)
        ' 1. Get the database members
        For rowIndex As Integer = 0 To Me.usersDbDataGridView.Rows.Count - 1
            ' The row is matched by short name, which is how the old login's row is found.
            Dim userLoginName As String = GetShortUserName(CStr(Me.usersDbDataGridView.Item(0, rowIndex).Value))
            If String.Compare(shouldBeUser, userLoginName, True) = 0 Then
                For databaseColIndex As Integer = 1 To Me.usersDbDataGridView.Columns.Count - 1
                    Dim databaseName As String = Me.usersDbDataGridView.Columns(databaseColIndex).Name
                    Dim isUserDatabaseMember As Boolean = CBool(Me.usersDbDataGridView.Item(databaseColIndex, rowIndex).Value)
                    userDatabaseMembers.Add(databaseName, isUserDatabaseMember)
                Next
                Exit For
            End If
        Next

        ' 2. Remove the old user completely.
        Try
            ' If removing the old login fails, the process stops with an error, before anything
            ' new is created.
            existsUserObject.Remove()
        Catch ex As Exception
            ErrorBox("Не могу удалить старого пользователя", ex)
            Return
        End Try

        ' 3. Add the new login and remove it from the user’s database views.
        AddNewUser(shouldBeLogin)
        ' AddNewUser also drops database users named like the short name. Step 4 can then create
        ' them again under the new login without a name clash.
        Using waitCursor As New WaitCursor(CType(Me.Owner, Control))
            FilleUsersDb()
        End Using

        ' 4. Add back the database membership of the new login.
        For rowIndex As Integer = 0 To Me.usersDbDataGridView.Rows.Count - 1
            ' The rebuilt grid is searched for the new login's row by full name, ignoring case.
            Dim currentValue As String = CStr(Me.usersDbDataGridView.Item(0, rowIndex).Value)
            If String.Compare(shouldBeLogin, currentValue, True) = 0 Then
                For databaseColIndex As Integer = 1 To Me.usersDbDataGridView.Columns.Count - 1
                    Dim databaseName As String = Me.usersDbDataGridView.Columns(databaseColIndex).Name
                    Dim isDatabaseMember As Boolean = False
                    ' Only databases present in the step-1 snapshot and marked as members there
                    ' are restored. Other columns are left unchecked.
                    If userDatabaseMembers.TryGetValue(databaseName, isDatabaseMember) Then
                        If isDatabaseMember Then
                            Dim user As SQLDMO.User = New SQLDMO.UserClass()
                            user.Login = shouldBeLogin
                            user.Name = shouldBeUser
                            Me.sqlServer.Databases.Item(databaseName).Users.Add(user)
                            Me.sqlServer.Databases.Item(databaseName).DatabaseRoles.Item("Market_Client").AddMember(user.Name)

                            RefreshMarketUserList(Me.sqlServer.Databases.Item(databaseName).Name)
                        End If
                    End If
                Next
                Exit For
            End If
        Next
        ' The grid is rebuilt again so the restored memberships appear as checked boxes.
        Using waitCursor As New WaitCursor(CType(Me.Owner, Control))
            FilleUsersDb()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the text after the first backslash: DOM\ann gives ann. With no backslash, IndexOf
    ''' returns -1 and Substring(0) returns the whole name.
    ''' </summary>
    Private Function GetShortUserName(userName As String) As String
        Dim slashes As Integer = userName.IndexOf("\"c)
        Return userName.Substring(slashes + 1)
    End Function
End Class
