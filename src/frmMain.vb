''' <summary>
''' The main window: an MDI container whose End of Year item opens frmEOY as its child.
''' </summary>
Public Class frmMain
    Inherits Form
    Friend WithEvents mnuEndOfYear As New ToolStripMenuItem("End of Year")

    Public Sub New()
        Dim menu As New MenuStrip
        menu.Items.Add(mnuEndOfYear)
        Controls.Add(menu)
        MainMenuStrip = menu
        IsMdiContainer = True
        WindowState = FormWindowState.Maximized
        Text = GCompanyName
    End Sub

    Private Sub mnuEndOfYear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuEndOfYear.Click
        frmEOY.MdiParent = Me
        frmEOY.Show()
    End Sub
End Class
