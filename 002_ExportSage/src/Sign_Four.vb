Imports System.IO

Module Sign_Four

    '__________________________________________________________________________________________________
    ' Cette fonction permet de générer la ligne fochalbe à envoyer pour Sage
    '__________________________________________________________________________________________________
    Public Sub Sign_Fournisseur()

        Dim Ligne As String

        ' Reads each supplier line from the source directory and writes the completed line under
        ' the same file name in the destination directory.
        Try
            'on cree le dataring fs (readonly)
            Dim fs As New FileStream(Parametres.Repertoire_Source_Sage + Parametres.Fichier_fochalbe, FileMode.Open, FileAccess.Read)
            'on cree le streamreader sr (readonly) qui ouvre le flux fs
            Dim sr As New StreamReader(fs, System.Text.Encoding.UTF8) ' lecture en UTF8

            ' Initialisations des variables
            Parametres.nb_lignes_fochalbe_lues = 0
            ' These counters are reset on every run. The written count also decides below whether
            ' an empty output file is created.
            Parametres.nb_lignes_fochalbe_ecrites = 0
            Parametres.nb_lignes_fochalbe_traitees = 0

            'Lecture du fichier fochalbe
            Do
                'on lit une ligne
                Ligne = sr.ReadLine()
                ' Si c'est nulle, on a fini
                If Ligne Is Nothing Then
                    'on ne traite pas
                Else
                    'on fait des choses avec la ligne
                    Parametres.nb_lignes_fochalbe_lues = Parametres.nb_lignes_fochalbe_lues + 1

                    ' Traite la ligne 
                    ' Renvoie le contenu en type "fochalbe" sur une ligne.
                    Ligne = Traiter_Ligne_fochalbe(Ligne)
                    ' Counted even when processing failed, because failures come back as
                    ' "__NULL__" rather than as exceptions.
                    Parametres.nb_lignes_fochalbe_traitees = Parametres.nb_lignes_fochalbe_traitees + 1

                    ' Ecris la ligne dans le fichier résultat.
                    Call Ecrire_Ligne_fochalbe(Ligne)
                    ' The loop test sees the processed line, which always contains '%' or is
                    ' "__NULL__". So only end of file (Nothing) ends the loop, and a blank input
                    ' line is processed like any other.
                    Parametres.nb_lignes_fochalbe_ecrites = Parametres.nb_lignes_fochalbe_ecrites + 1
                End If
            Loop Until Ligne = Nothing

            ' On crée un fichier null si aucune ligne écrite
            If Parametres.nb_lignes_fochalbe_ecrites = 0 Then
                ' Ensures the destination file exists even when the source holds no lines.
                File.Create(Parametres.Repertoire_Destination_Sage + Parametres.Fichier_fochalbe).Close()
            End If

            'on referme le sr et le fs
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

        Catch ex As System.Exception
            Call Fonctions.Afficher_Erreur(ex.Message)
        End Try
    End Sub

End Module
