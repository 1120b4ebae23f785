' Reads a SQL Server backup file through SQL-DMO and stores its header and file-list details in a
' record that outsiders can only read. It also provides comparers that order such records by
' finish date. GetBakFileInfo connects with Windows authentication and reads the backup header to
' check there is exactly one backup set of the expected type. It then reads the file list to take
' the physical data and log file names. Failed connections or reads, and headers that do not
' match, yield Nothing. Values are kept as the text read, except the size, which is formatted
' through Utils.ConvertFileSizeToString.
Imports SQLDMO

Public Class BakFileInfo
    ''' <summary>
    ''' Used by callers that already hold every value; GetBakFileInfo instead starts from the
    ''' private constructor and fills the private setters one column at a time.
    ''' </summary>
    Public Sub New(ByVal isBakFile As Boolean, ByVal databaseName As String, ByVal fileName As String, ByVal backupSize As String, ByVal finishDate As String, ByVal firstLsn As String, ByVal lastLsn As String, ByVal checkpointLsn As String, ByVal dataFile As String, ByVal transactionFile As String)
        Me.IsBakFileValue = isBakFile
        Me.DatabaseNameValue = databaseName
        Me.FileNameValue = fileName
        Me.BackupSizeValue = backupSize
        Me.FinishDateValue = finishDate
        Me.FirstLsnValue = firstLsn
        Me.LastLsnValue = lastLsn
        Me.CheckpointLsnValue = checkpointLsn
        Me.DataFileValue = dataFile
        Me.TransactionFileValue = transactionFile
    End Sub

    ''' <summary>
    ''' Private, so an empty record can only be started from inside this class, as GetBakFileInfo
    ''' does.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Holds the caller's flag that chose which BackupType value the header had to carry.
    ''' </summary>
    Public Property IsBakFile() As Boolean
        Get
            Return IsBakFileValue
        End Get
        Private Set(ByVal value As Boolean)
            IsBakFileValue = value
        End Set
    End Property
    Private IsBakFileValue As Boolean

    Public Property DatabaseName() As String
        Get
            Return DatabaseNameValue
        End Get
        Private Set(ByVal value As String)
            DatabaseNameValue = value
        End Set
    End Property
    Private DatabaseNameValue As String

    Public Property FileName() As String
        Get
            Return FileNameValue
        End Get
        Private Set(ByVal value As String)
            FileNameValue = value
        End Set
    End Property
    Private FileNameValue As String

    Public Property BackupSize() As String
        Get
            Return BackupSizeValue
        End Get
        Private Set(ByVal value As String)
            BackupSizeValue = value
        End Set
    End Property
    Private BackupSizeValue As String

    Public Property FinishDate() As String
        Get
            Return FinishDateValue
        End Get
        Private Set(ByVal value As String)
            FinishDateValue = value
        End Set
    End Property
    Private FinishDateValue As String

    Public Property FirstLsn() As String
        Get
            Return FirstLsnValue
        End Get
        Private Set(ByVal value As String)
            FirstLsnValue = value
        End Set
    End Property
    Private FirstLsnValue As String

    Public Property LastLsn() As String
        Get
            Return LastLsnValue
        End Get
        Private Set(ByVal value As String)
            LastLsnValue = value
        End Set
    End Property
    Private LastLsnValue As String

    Public Property CheckpointLsn() As String
        Get
            Return CheckpointLsnValue
        End Get
        Private Set(ByVal value As String)
            CheckpointLsnValue = value
        End Set
    End Property
    Private CheckpointLsnValue As String


    Public Property DataFile() As String
        Get
            Return DataFileValue
        End Get
        Private Set(ByVal value As String)
            DataFileValue = value
        End Set
    End Property
    Private DataFileValue As String

    Public Property TransactionFile() As String
        Get
            Return TransactionFileValue
        End Get
        Private Set(ByVal value As String)
            TransactionFileValue = value
        End Set
    End Property
    Private TransactionFileValue As String

    ''' <summary>
    ''' Returns a filled record for the backup at path, or Nothing when any of these holds: the
    ''' connection fails, a read fails, the header does not hold exactly one row, the BackupType is
    ''' not 1 (isBakFile True) or 2 (isBakFile False), or the file list has more than two rows.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function GetBakFileInfo(ByVal path As String, ByVal isBakFile As Boolean) As BakFileInfo
        Dim server As New SQLServer
        Dim info As New BakFileInfo()
        Dim dmoRestore As New Restore

        Try
            ' LoginSecure makes Connect use the current Windows account rather than a SQL login; a
            ' failed connect returns without Close because no connection was opened.
            server.LoginSecure = True
            server.Connect()
        Catch exc As Exception
            Return Nothing
        End Try

        ' Both ReadBackupHeader and ReadFileList use this Restore object, so the action and file
        ' must be set before either call.
        dmoRestore.Action = SQLDMO_RESTORE_TYPE.SQLDMORestore_Database
        ' The path is wrapped in square brackets as the single entry of the Files list.
        dmoRestore.Files = "[" & path & "]"

        Dim results As QueryResults
        Try
            results = dmoRestore.ReadBackupHeader(server)
        Catch exc As Exception
            server.Close()
            server = Nothing
            Return Nothing
        End Try

        With results
            ' Exactly one header row is accepted; a file holding several backup sets is rejected
            ' rather than one being picked.
            If .Rows = 0 Or .Rows > 1 Then
                server.Close()
                server = Nothing
                Return Nothing
            End If

            info.FileName = path
            info.IsBakFile = isBakFile

            ' Columns are found by name, 1-based, reading row 1 only; columns not named below are
            ' ignored, so their order does not matter.
            Dim i = 1
            Dim cols = .Columns
            While i <= cols
                Select Case .ColumnName(i)
                    Case "BackupType"
                        ' A BackupType mismatch closes the server and returns Nothing, discarding
                        ' the partly filled info.
                        If isBakFile Then
                            If .GetColumnLong(1, i) <> 1 Then
                                server.Close()
                                server = Nothing
                                Return Nothing
                            End If
                        Else
                            If .GetColumnLong(1, i) <> 2 Then
                                server.Close()
                                server = Nothing
                                Return Nothing
                            End If
                        End If

                    Case "BackupFinishDate"
                        info.FinishDate = .GetColumnString(1, i)

                    Case "BackupSize"
                        ' The size becomes text here, so the record keeps no numeric size to sort
                        ' or sum by.
                        info.BackupSize = Utils.ConvertFileSizeToString(.GetColumnLong(1, i))

                    Case "FirstLsn"
                        info.FirstLsn = .GetColumnString(1, i)

                    Case "LastLsn"
                        info.LastLsn = .GetColumnString(1, i)

                    Case "CheckpointLsn"
                        info.CheckpointLsn = .GetColumnString(1, i)

                    Case "DatabaseName"
                        info.DatabaseName = .GetColumnString(1, i)

                End Select

                i = i + 1
            End While
        End With

        Try
            results = dmoRestore.ReadFileList(server)
        Catch exc As Exception
            server.Close()
            server = Nothing
            Return Nothing
        End Try

        With results
            ' The record has only two file slots, so a list with more than two rows is rejected.
            If .Rows > 2 Then
                server.Close()
                server = Nothing
                Return Nothing
            End If

            Dim fileType = String.Empty
            Dim physicalName = String.Empty
            Dim i = 1
            ' The Do...Loop While visits rows 1 and 2; each row's Type decides the slot: "D" fills
            ' DataFile, any other value fills TransactionFile.
            Do
                Dim cols = .Columns
                Dim j = 1
                While j <= cols
                    Select Case .ColumnName(j)
                        Case "PhysicalName"
                            physicalName = .GetColumnString(i, j)
                        Case "Type"
                            fileType = .GetColumnString(i, j)
                    End Select
                    j = j + 1
                End While

                If fileType = "D" Then
                    info.DataFile = physicalName
                Else
                    info.TransactionFile = physicalName
                End If

                i = i + 1
            Loop While i <= 2
        End With

        ' The success path releases the DMO objects and closes the connection, as every
        ' post-connect early return does.
        results = Nothing
        dmoRestore = Nothing
        server.Close()
        server = Nothing

        Return info
    End Function

    ''' <summary>
    ''' Nothing sorts before any instance. FinishDate is compared as a date when both values
    ''' parse, otherwise as text, as read from the header.
    ''' </summary>
    Public Shared Function CompareByFinishDateAsc(ByVal a As BakFileInfo, ByVal b As BakFileInfo) As Integer
        If a Is Nothing Then
            If b Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        ElseIf b Is Nothing Then
            Return 1
        Else
            Return CompareFinishDates(a.FinishDate, b.FinishDate)
        End If
    End Function

    ''' <summary>
    ''' Compares as dates only when both strings parse with Date.TryParse under the current culture;
    ''' if either fails, it falls back to culture-sensitive String.CompareTo, so those pairs order
    ''' as text.
    ''' </summary>
    Private Shared Function CompareFinishDates(ByVal x As String, ByVal y As String) As Integer
        Dim dx As Date
        Dim dy As Date
        If Date.TryParse(x, dx) AndAlso Date.TryParse(y, dy) Then
            Return dx.CompareTo(dy)
        End If
        Return x.CompareTo(y)
    End Function

    ''' <summary>
    ''' The parameters are named in swapped order, so the same body as the ascending comparer yields
    ''' newest first and places Nothing after every instance.
    ''' </summary>
    Public Shared Function CompareByFinishDateDesc(ByVal b As BakFileInfo, ByVal a As BakFileInfo) As Integer
        If a Is Nothing Then
            If b Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        ElseIf b Is Nothing Then
            Return 1
        Else
            Return CompareFinishDates(a.FinishDate, b.FinishDate)
        End If
    End Function
End Class
