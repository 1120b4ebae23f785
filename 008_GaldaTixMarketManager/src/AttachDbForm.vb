' Attaches a detached SQL Server data file to the local server through SQL-DMO, using Windows
' authentication. Picking an .mdf file guesses its log file into ldfFileName, shows both in the
' grid and reads the stored database name from the file. Pressing Done checks that the name is
' free, attaches the file, sets the recovery model and hands the owner menu a refreshed base list.
' The form must be shown with a menu owner.
Imports GaldaTix.Utils.Forms
Imports System.IO
Imports System.Text

Public Class AttachDbForm

    ''' <summary>
    ''' An empty value makes AttachDb attach the data file alone, so the server builds a new log.
    ''' </summary>
    Private ldfFileName As String = String.Empty

    Private Sub AttachDbForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        gridMdfLdf.Rows.Clear()
    End Sub

    Private Sub btnMdfPathBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenMdfFile.Click
        If ofdMdfFile.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then Exit Sub

        txtMdfFileName.Text = ofdMdfFile.FileName

        Using New WaitCursor(Me)
            SetupLdfFileName()
            FillBaseNameFromMdf()
        End Using
    End Sub

    Private Sub AttachDb()
        If String.IsNullOrEmpty(txtMdfFileName.Text) Then
            Me.ErrorBox("Необходимо выбрать файл базы данных для подключения")
            Return
        End If

        Using dmo As New GaldaTix.Utils.Com.SqlDmoSqlServer()
            With dmo.Value
                .LoginSecure = True
                .Connect(Environment.MachineName)
                .Databases.Refresh()
                ' DMO collections are 1-based; names are compared case-insensitively.
                For i As Integer = 1 To .Databases.Count
                    If 0 = String.Compare(.Databases.Item(i).Name, txtBaseName.Text, True) Then
                        Me.ErrorBox("База с таким именем уже существует.")
                        Exit Sub
                    End If
                Next
                Try
                    If String.IsNullOrEmpty(ldfFileName) Then
                        .AttachDBWithSingleFile(txtBaseName.Text, txtMdfFileName.Text)
                    Else
                        .AttachDB(txtBaseName.Text, CreateSqlMultistring(txtMdfFileName.Text, ldfFileName))
                    End If
                Catch ex As Exception
                    Me.ErrorBox("Ошибка подключения базы", ex)
                    Exit Sub
                End Try
                ' A failure here is only reported, because the database is already attached.
                Try
                    CType(.Databases.Item(txtBaseName.Text).DBOption, SQLDMO.DBOption2).RecoveryModel = CType(2, SQLDMO.SQLDMO_RECOVERY_TYPE)
                Catch ex As Exception
                    Me.ErrorBox("База подключена, но не удалось установить модель восстановления", ex)
                End Try

                SetOwnerDBToService(dmo.Value, txtBaseName.Text)

                Me.InfoBox("База {0} успешно подключена.", txtBaseName.Text)

                .Databases.Refresh()
            End With
        End Using

        ' DirectCast throws if the form has no menu owner.
        Dim frm As menu = DirectCast(Owner, menu)
        frm.BuildBasesList()
        Me.Close()
        frm.BringToFront()
    End Sub

    Public Sub SetupLdfFileName()
        ldfFileName = FindLdfNameFromMdf(txtMdfFileName.Text)
        gridMdfLdf.Rows.Clear()
        gridMdfLdf.Rows.Insert(0, Path.GetFileName(txtMdfFileName.Text), txtMdfFileName.Text)
        ' A path that is not found still stays in ldfFileName, and AttachDb will pass it to the
        ' server.
        If IO.File.Exists(ldfFileName) Then
            gridMdfLdf.Rows.Insert(1, Path.GetFileName(ldfFileName), ldfFileName)
        Else
            gridMdfLdf.Rows.Insert(1, "Файл .ldf не обнаружен", "Будет создан новый лог файл")
        End If
    End Sub

    Private Sub btnDone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDone.Click
        Using New WaitCursor(Me)
            AttachDb()
        End Using
    End Sub

    ''' <summary>
    ''' Masks ever more trailing characters of the base name with "?". For "Shop_Data", i=0 gives
    ''' "Shop_Dat?.ldf" and i=1 gives "Shop_Da??.ldf". One match is returned; Path.Combine keeps the
    ''' full path that GetFiles gives. Two matches are ambiguous and stop the search. No match
    ''' widens the mask; if every mask finds none, it returns empty.
    ''' </summary>
    Private Shared Function FindLdfNameFromMdf(ByVal mdfPath As String) As String
        Dim baseDir As String = Path.GetDirectoryName(mdfPath)
        Dim baseName As String = Path.GetFileNameWithoutExtension(mdfPath)
        For i As Integer = 0 To baseName.Length - 1
            Dim pattern As New StringBuilder(baseName)
            For j As Integer = baseName.Length - 1 - i To baseName.Length - 1
                pattern.Chars(j) = "?"c
            Next
            pattern.Append(".ldf")
            Dim files() As String = Directory.GetFiles(baseDir, pattern.ToString)
            If files.Length = 1 Then
                Return Path.Combine(baseDir, files(0))
            ElseIf files.Length = 2 Then
                Exit For
            End If
        Next
        Return String.Empty
    End Function

    Private Sub FillBaseNameFromMdf()
        Using dmo As New GaldaTix.Utils.Com.SqlDmoSqlServer2()
            With dmo.Value
                Try
                    .LoginSecure = True
                    .Connect(Environment.MachineName)

                    ' Takes the name from row 1, column 2 of the detached file's info. On any
                    ' error the catch leaves the name box unchanged.
                    txtBaseName.Text = .DetachedDBInfo(txtMdfFileName.Text).GetColumnString(1, 2)
                Catch
                End Try
            End With
        End Using
    End Sub

End Class
