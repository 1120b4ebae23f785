' Fills the about box on load by formatting the AboutText resource with the entry assembly's
' version string, and hands the two link labels' targets to the shell so the default browser or
' mail client opens them.
Imports System.Reflection

Public Class About

    Private Sub About_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.aboutTextBox.Text = String.Format(My.Resources.AboutText, GetMyVersion())
        ' Clears the selection so the text does not show highlighted when the form opens.
        Me.aboutTextBox.SelectionLength = 0
    End Sub

    Private Shared Function GetMyVersion() As String
        Return Assembly.GetEntryAssembly().GetName.Version.ToString
    End Function

    Private Sub wwwLinkLabel_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles wwwLinkLabel.LinkClicked
        Process.Start("http://www.vendor.example")
    End Sub

    Private Sub emailLinkLabel_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles emailLinkLabel.LinkClicked
        Process.Start("mailto:sales@vendor.example")
    End Sub
End Class
