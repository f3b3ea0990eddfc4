<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_Main
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmd_lancer = New System.Windows.Forms.Button()
        Me.Lst_Events = New System.Windows.Forms.ListBox()
        Me.cmd_quitter = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.RTXT_Statut = New System.Windows.Forms.RichTextBox()
        Me.Tim = New System.Windows.Forms.Timer(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.RTXT_Action = New System.Windows.Forms.RichTextBox()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmd_lancer
        '
        Me.cmd_lancer.Location = New System.Drawing.Point(12, 411)
        Me.cmd_lancer.Name = "cmd_lancer"
        Me.cmd_lancer.Size = New System.Drawing.Size(75, 23)
        Me.cmd_lancer.TabIndex = 0
        Me.cmd_lancer.Text = "Start"
        Me.cmd_lancer.UseVisualStyleBackColor = True
        '
        'Lst_Events
        '
        Me.Lst_Events.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Lst_Events.FormattingEnabled = True
        Me.Lst_Events.HorizontalScrollbar = True
        Me.Lst_Events.Items.AddRange(New Object() {"Attente..."})
        Me.Lst_Events.Location = New System.Drawing.Point(12, 145)
        Me.Lst_Events.Name = "Lst_Events"
        Me.Lst_Events.Size = New System.Drawing.Size(608, 260)
        Me.Lst_Events.TabIndex = 1
        '
        'cmd_quitter
        '
        Me.cmd_quitter.Location = New System.Drawing.Point(545, 411)
        Me.cmd_quitter.Name = "cmd_quitter"
        Me.cmd_quitter.Size = New System.Drawing.Size(75, 23)
        Me.cmd_quitter.TabIndex = 2
        Me.cmd_quitter.Text = "Exit"
        Me.cmd_quitter.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(99, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Evènement actuel :"
        '
        'RTXT_Statut
        '
        Me.RTXT_Statut.BackColor = System.Drawing.SystemColors.Control
        Me.RTXT_Statut.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RTXT_Statut.Location = New System.Drawing.Point(12, 66)
        Me.RTXT_Statut.Name = "RTXT_Statut"
        Me.RTXT_Statut.ReadOnly = True
        Me.RTXT_Statut.Size = New System.Drawing.Size(605, 21)
        Me.RTXT_Statut.TabIndex = 4
        Me.RTXT_Statut.Text = ""
        '
        'Tim
        '
        Me.Tim.Interval = 5000
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 129)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(87, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Action réalisées :"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 90)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(86, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Action actuelle  :"
        '
        'RTXT_Action
        '
        Me.RTXT_Action.BackColor = System.Drawing.SystemColors.Control
        Me.RTXT_Action.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RTXT_Action.Location = New System.Drawing.Point(12, 106)
        Me.RTXT_Action.Name = "RTXT_Action"
        Me.RTXT_Action.ReadOnly = True
        Me.RTXT_Action.Size = New System.Drawing.Size(605, 20)
        Me.RTXT_Action.TabIndex = 7
        Me.RTXT_Action.Text = ""
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BackColor = System.Drawing.SystemColors.Control
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox1.Location = New System.Drawing.Point(12, 25)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(605, 21)
        Me.RichTextBox1.TabIndex = 9
        Me.RichTextBox1.Text = ""
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(9, 50)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(106, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Dernier évènement  :"
        '
        'Frm_Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(632, 446)
        Me.Controls.Add(Me.RichTextBox1)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.RTXT_Action)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.RTXT_Statut)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmd_quitter)
        Me.Controls.Add(Me.Lst_Events)
        Me.Controls.Add(Me.cmd_lancer)
        Me.Name = "Frm_Main"
        Me.Text = "ETL_GEOD_ODH"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmd_lancer As System.Windows.Forms.Button
    Friend WithEvents Lst_Events As System.Windows.Forms.ListBox
    Friend WithEvents cmd_quitter As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents RTXT_Statut As System.Windows.Forms.RichTextBox
    Friend WithEvents Tim As System.Windows.Forms.Timer
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents RTXT_Action As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label


End Class
