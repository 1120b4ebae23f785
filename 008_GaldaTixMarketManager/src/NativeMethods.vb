''' <summary>
''' Holds Win32 constants for a non-client left-click on a window's close button.
''' </summary>
Public Class NativeMethods

    Private Sub New()
        MyBase.New()
    End Sub

    Public Const WM_NCLBUTTONDOWN As Integer = &HA1

    Public Const HTCLOSE As Integer = 20

End Class
