''' <summary>
''' A worksite number, and the axis line that Recuperer_Axe2 gives for it.
''' </summary>
Public Class Frm_Main
    Inherits Form

    Friend WithEvents txt_chantier As New TextBox With {.Location = New Point(12, 12), .Width = 120}
    Friend WithEvents cmd_axe2 As New Button With {.Location = New Point(140, 10), .Text = "Axe 2", .AutoSize = True}
    Friend WithEvents lbl_axe2 As New Label With {.Location = New Point(12, 45), .AutoSize = True}

    Public Sub New()
        Me.Text = "Export Sage Date"
        Me.ClientSize = New Size(420, 80)
        Me.Controls.AddRange({txt_chantier, cmd_axe2, lbl_axe2})
        ' Pressing Enter in the text box clicks cmd_axe2.
        Me.AcceptButton = cmd_axe2
    End Sub

    Private Sub Frm_Main_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Fills the code tables that the axis line is built from before any click can ask for one.
        Init_Param()
    End Sub

    Private Sub cmd_axe2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmd_axe2.Click
        ' The text is passed as typed. An unknown worksite shows an empty label.
        lbl_axe2.Text = Recuperer_Axe2(txt_chantier.Text)
    End Sub

End Class
