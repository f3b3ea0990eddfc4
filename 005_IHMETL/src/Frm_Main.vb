' Runs an ETL engine in two phases, shows its progress, and then closes itself. Loading the form
' starts the main phase at once. Each engine event is marshalled onto the UI thread through Invoke
' and a delegate, and is also appended to a log file beside the executable. A finished-thread
' event starts the timer, whose tick either launches the database transfer or exits, depending on
' Flg_Etat.
Imports ENGINE_ETL
Imports ETL_FCT_GENE
Public Class Frm_Main
    ''' <summary>
    ''' 0 while the main phase runs and 1 once the transfer phase has been started; only Launch_main
    ''' and Tim_Tick set it.
    ''' </summary>
    Private Flg_Etat As Integer

    Public WithEvents Engine As New MainApp()
    Public Delegate Sub MAJ_Work(ByVal Message As String)
    Public Delegate Sub MAJ_Lst(ByVal Message As String)

    Public Delegate Sub MAJ_Statut(ByVal Message As String)
    Public Delegate Sub Change_Statut()
    
    Public _MAJ_Work As New MAJ_Work(AddressOf Frm_MAJ_Work)

    Public _MAJ_Lst As New MAJ_Lst(AddressOf Frm_MAJ_Lst)

    Public _MAJ_Statut As New MAJ_Statut(AddressOf Frm_MAJ_Statut)
    Public _Change_Statut As New Change_Statut(AddressOf Frm_Change_Statut)

   
    ''' <summary>
    ''' Only the timer is started here, so Invoke returns to the engine's thread at once and the
    ''' next step runs later in Tim_Tick on the UI thread.
    ''' </summary>
    Public Sub Frm_Change_Statut()
        Tim.Enabled = True
        Tim.Start()
    End Sub

    Public Sub Frm_MAJ_Work(ByVal Message As String)
        RTXT_Action.Text = Message
        RTXT_Action.Refresh()
    End Sub
    Public Sub Frm_MAJ_Lst(ByVal Message As String)
        ' Inserting at index 0 keeps the newest message at the top of the list.
        Lst_Events.Items.Insert(0, Message)
        Lst_Events.Refresh()
    End Sub

    Public Sub Frm_MAJ_Statut(ByVal Message As String)
        RTXT_Statut.Text = Message
        RTXT_Statut.Refresh()
    End Sub
    Public Sub MainAPP_Events_Statut_Actu(ByVal Message As String) Handles Engine.Statut_Actu
        RTXT_Statut.Invoke(_MAJ_Statut, Message)
        FCT_GENE.Afficher_Erreur("----" & Message, Application.StartupPath & "\etl_stat.log")

    End Sub
    Public Sub MainApp_Events_SendMess(ByVal Message As String) Handles Engine.Send_Message
        Lst_Events.Invoke(_MAJ_Lst, "----" & Message)
        FCT_GENE.Afficher_Erreur("----" & Message, Application.StartupPath & "\etl.log")

    End Sub
    Public Sub MainApp_Event_WorkDone(ByVal Message As String) Handles Engine.One_Work_Done
        Lst_Events.Invoke(_MAJ_Lst, "****" & Message)
        FCT_GENE.Afficher_Erreur("----" & Message, Application.StartupPath & "\etl.log")

    End Sub
    Public Sub MainApp_Event_Work(ByVal Message As String) Handles Engine.Work
        Lst_Events.Invoke(_MAJ_Work, Message)
        FCT_GENE.Afficher_Erreur("##" & Message, Application.StartupPath & "\etl.log")

    End Sub
    Public Sub MainApp_Thread_Done(ByVal Nom_Thread As String) Handles Engine.Fin_Thread
        cmd_lancer.Invoke(_Change_Statut)
    End Sub

    Private Sub Launch_main()
        Flg_Etat = 0
        Engine.Start_Main_App()
        cmd_lancer.Enabled = False
    End Sub

    Private Sub cmd_lancer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_lancer.Click
        Launch_main()
    End Sub


    Private Sub Form_Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Lst_Events.Items.Clear()
        cmd_lancer.Visible = False
        Launch_main()
    End Sub

    Private Sub cmd_quitter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_quitter.Click
        If MsgBox("Voulez-vous quitter l'application?", MsgBoxStyle.YesNo, "Question") = MsgBoxResult.Yes Then
            Me.Close()
            End
        End If
    End Sub

    Private Sub Tim_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tim.Tick
        ' Stopping first makes each Fin_Thread event produce a single tick.
        Tim.Stop()
        Select Case Flg_Etat
            ' When the main phase ends, Flg_Etat is 0, so it becomes 1 and the transfer starts;
            ' the next Fin_Thread falls into case 1 and ends the process.
            Case 0
                Flg_Etat = 1
                Engine.Start_Main_Transfert_Database()
            Case 1
                Me.Close()
                Application.Exit()
                End
        End Select

    End Sub

End Class
