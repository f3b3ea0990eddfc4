''' <summary>
''' The program's window: on load it reads the settings, shows itself and runs the interfaces on
''' its own thread; Afficher_Erreur writes into txt_err, hidden until the first message.
''' </summary>
Public Class Frm_Main
    Inherits Form

    Friend WithEvents txt_err As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill, .ReadOnly = True, .Visible = False}

    Public Sub New()
        Me.Text = "Export Sage"
        Me.ClientSize = New Size(640, 400)
        Me.Controls.Add(txt_err)
    End Sub

    Private Sub Frm_Main_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Init_Param()
        Me.Show()
        General.main()
    End Sub

End Class
