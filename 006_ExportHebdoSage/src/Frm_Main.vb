' Main window that loads settings, starts the export on a background thread and mirrors its
' progress. The worker writes module-level fields (Int_Client_OK, Liaison_Pilotage, line
' counters), and a timer on the UI thread copies them into labels. Quitting before Int_Client_OK
' is set asks for confirmation, and End then stops the whole process, worker included.
Imports System.Threading
Public Class Frm_Main

    Dim _threadCalculs1 As System.Threading.Thread

    Private Sub StartThread()
        Try
            _threadCalculs1 = New Thread(AddressOf General.Main)
            _threadCalculs1.Name = "Thread_Main"
            _threadCalculs1.Start()
        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

    Private Sub Frm_Main_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Quitter_Appli()
    End Sub

    Private Sub Frm_Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try

            ' ***
            ' Init des paramètres
            ' ***
            Init_Parametres()

            ' Settings are initialised and the form is shown before the worker starts, so the
            ' counters are reset and visible when processing begins.
            Me.Show()
            Me.Refresh()

            Tim_MAJ.Enabled = True
            Tim_MAJ.Start()

            StartThread()

        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

    Private Sub cmd_Quitter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_Quitter.Click
        Try
            Quitter_Appli()
        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

    Private Sub Tim_MAJ_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tim_MAJ.Tick
        Try
            ' The label is only ever shown here, never hidden again.
            If Int_Client_OK Then
                lbl_int_client_ok.Visible = True
            End If

            lbl_liaison_pilotage_client.Text = Liaison_Pilotage

            ' The Integer counters are converted to text implicitly when assigned to the labels.
            lbl_ligne_traitees_client.Text = Nb_Lignes_traitees_Client
            lbl_lignes_ecrites_client.Text = Nb_Lignes_ecrites_Client

            Me.Update()
            Me.Refresh()

        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Also runs from FormClosed, so every way of closing the window goes through the same check.
    ''' </summary>
    Public Sub Quitter_Appli()
        Try
            If Not Int_Client_OK Then
                If MsgBox("Le traitement n'est pas terminé ou ne c'est pas terminé correctement." & vbNewLine & "Voulez-vous vraiement quitter l'application?", MsgBoxStyle.Information Or MsgBoxStyle.YesNo, "QUESTION") = MsgBoxResult.Yes Then
                    Me.Hide()
                    Me.Close()
                    End
                End If
            Else
                Me.Hide()
                Me.Close()
                End
            End If
        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

End Class
