' Reads a RunRestore flag under HKLM\software\galdatix, shows FirstRunRestoreForm when the flag is
' nonzero and resets it to 0 only when that dialog returns OK. It then runs the menu form as a
' single-instance application if GV.IsInitialized is true, so later launches reach the running
' menu's StartupNextInstanceHandler.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Runtime
Imports System.Windows.Forms
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.ApplicationServices

Public NotInheritable Class App

    Private Sub New()
    End Sub

    Private Const GaldaTixKeyName As String = "software\galdatix"
    Private Const RunRestoreKeyName As String = "RunRestore"

    <STAThread()> _
    Public Shared Sub Main()

        Application.EnableVisualStyles()
        Dim isRunRestore As Boolean = False
        Dim rk As RegistryKey = Nothing
        Try
            ' Any failure here, such as denied write access, is swallowed and leaves the flag
            ' False.
            rk = Registry.LocalMachine.OpenSubKey(GaldaTixKeyName, True)
            ' A missing value comes back as Nothing, which CInt turns into 0, so no restore runs.
            If rk IsNot Nothing AndAlso CInt(rk.GetValue(RunRestoreKeyName)) <> 0 Then
                isRunRestore = True
            End If
        Catch ex As Exception
        End Try

        If isRunRestore Then
            Using rf As New FirstRunRestoreForm
                If rf.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ' rk is non-null here because the flag is only set after it opened; on cancel
                    ' the flag stays and the dialog reappears next launch.
                    rk.SetValue(RunRestoreKeyName, 0)
                End If
            End Using
        End If
        If rk IsNot Nothing Then
            rk.Close()
        End If
        Try
            If GV.IsInitialized Then
                Dim f As New menu
                SingleInstanceApplication.RunSingleInstance(f, AddressOf f.StartupNextInstanceHandler)
            End If
        Catch ex As Exception
            MessageBox.Show(String.Format("Ошибка запуска" & vbCrLf & "{0}", ex.Message), _
                "Маркет Менеджер", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            ' Runs even after the Return in Catch.
            GV.Done()
        End Try
    End Sub

End Class

Public NotInheritable Class SingleInstanceApplication
    Inherits WindowsFormsApplicationBase

    Private Sub New()
        Me.IsSingleInstance = True
    End Sub

    Public Shared Sub RunSingleInstance(ByVal f As Form, ByVal startupHandler As StartupNextInstanceEventHandler)
        Dim app As New SingleInstanceApplication() With {.MainForm = f}
        AddHandler app.StartupNextInstance, startupHandler
        ' Blocks until the main form closes.
        app.Run(Environment.GetCommandLineArgs())
    End Sub

End Class
