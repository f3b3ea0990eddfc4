<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_Main
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lbl_lignes_ecrites_client = New System.Windows.Forms.Label
        Me.lbl_ligne_traitees_client = New System.Windows.Forms.Label
        Me.lbl_liaison_pilotage_client = New System.Windows.Forms.Label
        Me.lbl_int_client_ok = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.cmd_Quitter = New System.Windows.Forms.Button
        Me.Tim_MAJ = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lbl_lignes_ecrites_client)
        Me.GroupBox1.Controls.Add(Me.lbl_ligne_traitees_client)
        Me.GroupBox1.Controls.Add(Me.lbl_liaison_pilotage_client)
        Me.GroupBox1.Controls.Add(Me.lbl_int_client_ok)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 44)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(358, 121)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Interface Client"
        '
        'lbl_lignes_ecrites_client
        '
        Me.lbl_lignes_ecrites_client.AutoSize = True
        Me.lbl_lignes_ecrites_client.Location = New System.Drawing.Point(162, 77)
        Me.lbl_lignes_ecrites_client.Name = "lbl_lignes_ecrites_client"
        Me.lbl_lignes_ecrites_client.Size = New System.Drawing.Size(0, 13)
        Me.lbl_lignes_ecrites_client.TabIndex = 6
        '
        'lbl_ligne_traitees_client
        '
        Me.lbl_ligne_traitees_client.AutoSize = True
        Me.lbl_ligne_traitees_client.Location = New System.Drawing.Point(162, 54)
        Me.lbl_ligne_traitees_client.Name = "lbl_ligne_traitees_client"
        Me.lbl_ligne_traitees_client.Size = New System.Drawing.Size(0, 13)
        Me.lbl_ligne_traitees_client.TabIndex = 5
        '
        'lbl_liaison_pilotage_client
        '
        Me.lbl_liaison_pilotage_client.AutoSize = True
        Me.lbl_liaison_pilotage_client.Location = New System.Drawing.Point(162, 31)
        Me.lbl_liaison_pilotage_client.Name = "lbl_liaison_pilotage_client"
        Me.lbl_liaison_pilotage_client.Size = New System.Drawing.Size(0, 13)
        Me.lbl_liaison_pilotage_client.TabIndex = 4
        '
        'lbl_int_client_ok
        '
        Me.lbl_int_client_ok.AutoSize = True
        Me.lbl_int_client_ok.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbl_int_client_ok.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lbl_int_client_ok.Location = New System.Drawing.Point(279, 46)
        Me.lbl_int_client_ok.Name = "lbl_int_client_ok"
        Me.lbl_int_client_ok.Size = New System.Drawing.Size(0, 24)
        Me.lbl_int_client_ok.TabIndex = 3
        Me.lbl_int_client_ok.Text = "Terminé"
        Me.lbl_int_client_ok.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(27, 77)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 13)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Lignes écrites"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(27, 54)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 13)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Lignes traitées"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(27, 31)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Liaison pilotage"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(75, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(223, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Exportation Hebdomadaire"
        '
        'cmd_Quitter
        '
        Me.cmd_Quitter.Location = New System.Drawing.Point(295, 177)
        Me.cmd_Quitter.Name = "cmd_Quitter"
        Me.cmd_Quitter.Size = New System.Drawing.Size(75, 23)
        Me.cmd_Quitter.TabIndex = 2
        Me.cmd_Quitter.Text = "&Quitter"
        Me.cmd_Quitter.UseVisualStyleBackColor = True
        '
        'Tim_MAJ
        '
        Me.Tim_MAJ.Interval = 1000
        '
        'Frm_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(382, 212)
        Me.Controls.Add(Me.cmd_Quitter)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "Frm_Main"
        Me.Text = "Export Hebdomadaire Sage"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmd_Quitter As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lbl_int_client_ok As System.Windows.Forms.Label
    Friend WithEvents lbl_lignes_ecrites_client As System.Windows.Forms.Label
    Friend WithEvents lbl_ligne_traitees_client As System.Windows.Forms.Label
    Friend WithEvents lbl_liaison_pilotage_client As System.Windows.Forms.Label
    Friend WithEvents Tim_MAJ As System.Windows.Forms.Timer

End Class
