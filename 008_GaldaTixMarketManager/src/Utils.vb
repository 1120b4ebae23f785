Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports GaldaTix.Utils.Db

Namespace Global.GaldaTix.Utils

    ''' <summary>
    ''' The manager's helpers called as Utils.X: a module in namespace GaldaTix.Utils, so that
    ''' Utils.X and Utils.Forms.X resolve to the same namespace.
    ''' </summary>
    Public Module MarketManagerUtils

#Region "SQL Server"
        ''' <summary>
        ''' Connection string to <paramref name="base"/> on <paramref name="server"/> with Windows
        ''' authentication, as the services build it. Not pooled, so closed connections do not hold the
        ''' databases the manager restores and detaches.
        ''' </summary>
        Public Function BuildServiceConnectionString(ByVal server As String, ByVal base As String) As String
            Dim builder As New SqlConnectionStringBuilder()
            builder.DataSource = server
            builder.InitialCatalog = base
            builder.IntegratedSecurity = True
            builder.Pooling = False
            Return builder.ConnectionString
        End Function

        ''' <summary>
        ''' Adds the database's Market_Client users to the Market user list. A database without that
        ''' list is left as is; one that cannot be reached is skipped.
        ''' </summary>
        Public Sub RefreshMarketUserList(ByVal base As String)
            Try
                Using connection As New SqlConnection(BuildServiceConnectionString(Environment.MachineName, base))
                    connection.Open()
                    connection.ExecuteNonQuery(Global.GaldaTix.MarketManager.My.Resources.Обновление_списка_пользователей)
                End Using
            Catch ex As SqlException
            End Try
        End Sub

        ''' <summary>
        ''' The connection's @@SPID.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension()> _
        Public Function ConnectionSpid(ByVal connection As SqlConnection) As Integer
            Return connection.GetSpid()
        End Function

        ''' <summary>
        ''' Runs a procedure in the current database (Conf.ServiceConnectionString); returns its RETURN value.
        ''' </summary>
        Public Function ExecuteNonQuerySp(ByVal spName As String, ByVal ParamArray parameters() As SqlParameter) As Integer
            Using connection As New SqlConnection(Global.GaldaTix.MarketManager.Conf.ServiceConnectionString)
                connection.Open()
                Return MsSqlExtension.ExecuteNonQuerySp(connection, spName, parameters)
            End Using
        End Function

        ''' <summary>
        ''' Runs a command in the current database (Conf.ServiceConnectionString); returns the rows affected.
        ''' </summary>
        Public Function ExecuteNonQuerySql(ByVal sql As String) As Integer
            Using connection As New SqlConnection(Global.GaldaTix.MarketManager.Conf.ServiceConnectionString)
                connection.Open()
                Return connection.ExecuteNonQuery(sql)
            End Using
        End Function
#End Region

#Region "SQL-DMO"
        ''' <summary>
        ''' Disconnects and releases the server object, ignoring errors; Nothing is allowed.
        ''' </summary>
        <CLSCompliant(False)> _
        Public Sub SafeCloseSqlServer(ByRef server As SQLDMO.SQLServer)
            If server Is Nothing Then Return
            Try
                server.DisConnect()
            Catch
            End Try
            Try
                server.Close()
            Catch
            End Try
            If Marshal.IsComObject(server) Then Marshal.FinalReleaseComObject(server)
            server = Nothing
        End Sub

        ''' <summary>
        ''' Makes the services' login 'service' the database owner, if the server has that login.
        ''' </summary>
        <CLSCompliant(False)> _
        Public Sub SetOwnerDBToService(ByVal server As SQLDMO.SQLServer, ByVal base As String)
            server.Databases.Item(base).ExecuteImmediate( _
                "IF SUSER_SID(N'service') IS NOT NULL AND ISNULL(SUSER_SNAME((SELECT sid FROM master.dbo.sysdatabases WHERE name = DB_NAME())), N'') <> N'service' " & _
                "EXEC sp_changedbowner N'service'")
        End Sub

        <CLSCompliant(False)> _
        Public Function IsDBExist(ByVal server As SQLDMO.SQLServer, ByVal base As String) As Boolean
            For Each database As SQLDMO._Database In server.Databases
                If String.Compare(database.Name, base, True) = 0 Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' SQL-DMO multistring "[a],[b]"; a closing bracket inside a part is doubled.
        ''' </summary>
        Public Function CreateSqlMultistring(ByVal ParamArray parts() As String) As String
            Dim items As New List(Of String)
            For Each part As String In parts
                items.Add("[" & part.Replace("]", "]]") & "]")
            Next
            Return String.Join(",", items.ToArray())
        End Function
#End Region

#Region "Files and paths"
        ''' <summary>
        ''' The database's data file (name.mdf) or log file (name_log.ldf) in <paramref name="dir"/>.
        ''' </summary>
        Public Function MakeDBFileName(ByVal base As String, ByVal dir As String, ByVal isDataFile As Boolean) As String
            Return Path.Combine(dir, base & If(isDataFile, ".mdf", "_log.ldf"))
        End Function

        Public Function GetParentDirectoryFrom(ByVal filePath As String) As String
            Return Path.GetDirectoryName(filePath)
        End Function

        Public Function AddSlashToPath(ByVal dirPath As String) As String
            If dirPath.EndsWith("\") OrElse dirPath.EndsWith("/") Then Return dirPath
            Return dirPath & Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' Folder <paramref name="relPath"/> at the root of a ready fixed drive: the first one holding
        ''' *.<paramref name="ext"/> files, else the first found, else an empty string.
        ''' </summary>
        Public Function FindDirectoryPathOnRoot(ByVal relPath As String, ByVal ext As String) As String
            Dim firstFound As String = String.Empty
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                Try
                    If drive.DriveType <> DriveType.Fixed OrElse Not drive.IsReady Then Continue For
                    Dim dirPath As String = Path.Combine(drive.RootDirectory.FullName, relPath)
                    If Not Directory.Exists(dirPath) Then Continue For
                    If Directory.GetFiles(dirPath, "*." & ext).Length > 0 Then Return dirPath
                    If firstFound.Length = 0 Then firstFound = dirPath
                Catch
                End Try
            Next
            Return firstFound
        End Function

        ''' <summary>
        ''' Size in bytes, KB, MB or GB.
        ''' </summary>
        Public Function ConvertFileSizeToString(ByVal size As Long) As String
            If size < 1024 Then Return size & " байт"
            If size < 1024L * 1024 Then Return String.Format("{0:0.##} Кб", size / 1024)
            If size < 1024L * 1024 * 1024 Then Return String.Format("{0:0.##} Мб", size / (1024 * 1024))
            Return String.Format("{0:0.##} Гб", size / (1024 * 1024 * 1024))
        End Function

        ''' <summary>
        ''' The string with its first letter in upper case.
        ''' </summary>
        Public Function Capitalize(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return value
            Return Char.ToUpper(value(0)) & value.Substring(1)
        End Function
#End Region

#Region "Windows"
        <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")> _
        Private Function NativeSetForegroundWindow(ByVal hWnd As IntPtr) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Brings the window to the front; outside Windows by activating its form.
        ''' </summary>
        Public Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then Return NativeSetForegroundWindow(hWnd)
            Dim form As Form = TryCast(Control.FromHandle(hWnd), Form)
            If form Is Nothing Then Return False
            form.Activate()
            Return True
        End Function

        ''' <summary>
        ''' Shows the folder dialog from an STA thread (the shell dialog needs STA).
        ''' </summary>
        Public Function MTAShowFolderBrowserDialog(ByVal dialog As FolderBrowserDialog, ByVal owner As IWin32Window) As DialogResult
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then Return dialog.ShowDialog(owner)
            Dim result As DialogResult = DialogResult.Cancel
            Dim staThread As New Thread(Sub() result = dialog.ShowDialog(owner))
            staThread.SetApartmentState(ApartmentState.STA)
            staThread.Start()
            staThread.Join()
            Return result
        End Function

        Public Enum CopyFileFlags As UInteger
            NONE = 0
            COPY_FILE_FAIL_IF_EXISTS = 1
            COPY_FILE_RESTARTABLE = 2
        End Enum

        Public Enum CopyProgressResult As UInteger
            PROGRESS_CONTINUE = 0
            PROGRESS_CANCEL = 1
            PROGRESS_STOP = 2
            PROGRESS_QUIET = 3
        End Enum

        Public Enum CopyProgressCallbackReason As UInteger
            CALLBACK_CHUNK_FINISHED = 0
            CALLBACK_STREAM_SWITCH = 1
        End Enum

        Public Delegate Function CopyProgressRoutine(ByVal TotalFileSize As Long, ByVal TotalBytesTransferred As Long, _
            ByVal StreamSize As Long, ByVal StreamBytesTransferred As Long, ByVal dwStreamNumber As UInteger, _
            ByVal dwCallbackReason As CopyProgressCallbackReason, ByVal hSourceFile As IntPtr, ByVal hDestinationFile As IntPtr, _
            ByRef lpData As Object) As CopyProgressResult

        Private Delegate Function NativeCopyProgressRoutine(ByVal TotalFileSize As Long, ByVal TotalBytesTransferred As Long, _
            ByVal StreamSize As Long, ByVal StreamBytesTransferred As Long, ByVal dwStreamNumber As UInteger, _
            ByVal dwCallbackReason As CopyProgressCallbackReason, ByVal hSourceFile As IntPtr, ByVal hDestinationFile As IntPtr, _
            ByVal lpData As IntPtr) As CopyProgressResult

        <DllImport("kernel32.dll", EntryPoint:="CopyFileExW", CharSet:=CharSet.Unicode, SetLastError:=True)> _
        Private Function NativeCopyFileEx(ByVal lpExistingFileName As String, ByVal lpNewFileName As String, _
            ByVal lpProgressRoutine As NativeCopyProgressRoutine, ByVal lpData As IntPtr, ByRef pbCancel As Integer, _
            ByVal dwCopyFlags As CopyFileFlags) As <MarshalAs(UnmanagedType.Bool)> Boolean
        End Function

        ''' <summary>
        ''' Copies a file, reporting progress to <paramref name="progress"/> with <paramref name="data"/>;
        ''' False if cancelled or failed. Outside Windows it copies itself in 1 MB blocks.
        ''' </summary>
        Public Function CopyFileEx(ByVal source As String, ByVal destination As String, ByVal progress As CopyProgressRoutine, _
            ByVal data As Object, ByRef cancel As Integer, ByVal flags As CopyFileFlags) As Boolean
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Dim callback As NativeCopyProgressRoutine = _
                    Function(total, transferred, streamSize, streamTransferred, streamNumber, reason, sourceHandle, destinationHandle, ignored) _
                        progress(total, transferred, streamSize, streamTransferred, streamNumber, reason, sourceHandle, destinationHandle, data)
                Return NativeCopyFileEx(source, destination, callback, IntPtr.Zero, cancel, flags)
            End If
            Dim created As Boolean = False
            Dim copied As Boolean = False
            Try
                Using input As New FileStream(source, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Using output As New FileStream(destination, If((flags And CopyFileFlags.COPY_FILE_FAIL_IF_EXISTS) <> 0, FileMode.CreateNew, FileMode.Create), FileAccess.Write)
                        created = True
                        Dim buffer(1024 * 1024 - 1) As Byte
                        Dim total As Long = input.Length
                        Dim transferred As Long = 0
                        Do
                            Dim count As Integer = input.Read(buffer, 0, buffer.Length)
                            If count = 0 Then Exit Do
                            output.Write(buffer, 0, count)
                            transferred += count
                            If cancel <> 0 Then Return False
                            If progress IsNot Nothing AndAlso progress(total, transferred, total, transferred, 1UI, _
                                CopyProgressCallbackReason.CALLBACK_CHUNK_FINISHED, IntPtr.Zero, IntPtr.Zero, data) <> CopyProgressResult.PROGRESS_CONTINUE Then Return False
                        Loop
                    End Using
                End Using
                copied = True
                Return True
            Finally
                ' An interrupted copy is not left on disk, as with CopyFileEx.
                If created AndAlso Not copied Then File.Delete(destination)
            End Try
        End Function
#End Region

#Region "Forms"
        ''' <summary>
        ''' Fills the combo with the enum's values: SelectedValue is the value, the text its name.
        ''' </summary>
        Public Sub LoadEnumToComboBox(ByVal combo As ComboBox, ByVal enumType As Type)
            Dim items As New List(Of KeyValuePair(Of Object, String))
            For Each value As Object In [Enum].GetValues(enumType)
                items.Add(New KeyValuePair(Of Object, String)(value, [Enum].GetName(enumType, value)))
            Next
            combo.DisplayMember = "Value"
            combo.ValueMember = "Key"
            combo.DataSource = items
        End Sub
#End Region

    End Module

End Namespace
