Module Paramètres

    ''' <summary>
    ''' Must be set before Init_Parametres, since every key is read from this file.
    ''' </summary>
    Public Path_Ini As String

    'BDD
    Public _DB_PILOTAGE_ As String
    Public _DB_SAGE_ As String
    Public _CONNECTION_ As String
    Public _REQUETE_CLIENT_PILOTAGE_ As String
    Public _MAXTIMEOUT_ As String
    Public _SAGE_USERNAME_FICHIER_ As String
    Public _SAGE_PASSWORD_FICHIER_ As String

    'Mémoire Client
    Public Separateur As String
    Public Chemin_Fichier_Hebdo_Client As String
    ''' <summary>
    ''' Not read from the ini here; it must be assigned before any client line is written.
    ''' </summary>
    Public Fichier_Hebdo_Client_Sortie As String

    'Evolution MAJ
    Public Int_Client_OK As Boolean
    Public Liaison_Pilotage As String
    Public Nb_Lignes_traitees_Client As Integer
    Public Nb_Lignes_ecrites_Client As Integer

    Public Sub Init_Parametres()
        Try
            Dim Titre As String

            'BDD
            Titre = "BDD"
            _DB_PILOTAGE_ = Lecture_Ini("DBPILOTAGE", Titre, Paramètres.Path_Ini)
            _DB_SAGE_ = Lecture_Ini("DBSAGE", Titre, Paramètres.Path_Ini)
            ' Used as a prefix with the database path appended straight after it, so it must end
            ' where that path begins.
            _CONNECTION_ = Lecture_Ini("CONNECTION", Titre, Paramètres.Path_Ini)
            _REQUETE_CLIENT_PILOTAGE_ = Lecture_Ini("REQUETE_CLIENT_PILOTAGE", Titre, Paramètres.Path_Ini)
            _MAXTIMEOUT_ = Lecture_Ini("MAXTIMEOUT", Titre, Paramètres.Path_Ini)
            _SAGE_USERNAME_FICHIER_ = Lecture_Ini("SAGE_USERNAME_FICHIER", Titre, Paramètres.Path_Ini)
            _SAGE_PASSWORD_FICHIER_ = Lecture_Ini("SAGE_PASSWORD_FICHIER", Titre, Paramètres.Path_Ini)

            'Mémoire Client
            Titre = "FICHIER_INTERFACE_CLIENT_HEBDO"

            Separateur = Lecture_Ini("SEPARATEUR", Titre, Paramètres.Path_Ini)
            Chemin_Fichier_Hebdo_Client = Lecture_Ini("CHEMIN_FICHIER_CLIENT", Titre, Paramètres.Path_Ini)

            ' Stays False until General.Main finishes; the timer and Quitter_Appli both read it.
            Int_Client_OK = False
            Liaison_Pilotage = "Lancement traitement"
            ' Counters restart at zero on every start, as shown in the window.
            Nb_Lignes_traitees_Client = 0
            Nb_Lignes_ecrites_Client = 0
        Catch ex As System.Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub

End Module
