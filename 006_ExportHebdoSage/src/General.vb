''' <summary>
''' Worker-thread entry point: logs the start and runs the client processing. Only when that returns
''' without error does it set Int_Client_OK and end the process.
''' </summary>
Module General

    Public Sub Main()
        Try
            Afficher_Erreur("Début traitement")

            '***
            'Traitement interface client
            '***
            Interface_Client.Traitement_Interface_Client()
            Int_Client_OK = True
            Afficher_Erreur("Fermeture")
            Frm_Main.Close()
            End

        Catch
            MsgBox(Err.Description)
        End Try
    End Sub

End Module
