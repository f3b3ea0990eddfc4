' Global settings read from Export_Hebdo_Sage.ini in the startup folder, plus state shared between
' the worker thread and the main form. Init_Parametres must run first: it clears Int_Client_OK,
' loads the INI values, and resets the status text and counters that the form's timer displays.
Option Explicit On


Module Paramètres
    'Parametres generaux
    Public Const _FICHIER_INI_ As String = "Export_Hebdo_Sage.ini"
    Public Path_Ini As String

    'BDD
    Public _DB_SAGE_ As String
    Public _REQUETE_CLIENT_PILOTAGE_ As String
    Public _MAXTIMEOUT_ As String
    Public _SAGE_USERNAME_FICHIER_ As String
    Public _SAGE_PASSWORD_FICHIER_ As String

    'Parametres Fichier Export Interface_Client
    Public Separateur As String

    'Sortie fichier Hebdo_Client
    Public Fichier_Hebdo_Client_Sortie As String
    Public Chemin_Fichier_Hebdo_Client As String

    'connexion pilotage 
    Public _FICHIER_LOG_ As String
    Public _MAX_SIZE_LOG_ As Double
    Public _DB_PILOTAGE_ As String
    Public _CONNECTION_ As String

    'Controle validation avant de faire la fiche client
    Public Int_Client_OK As Boolean

    'Ctrl Liaison Database
    Public Liaison_Pilotage As String
    'compteur nombre de lignes traites
    Public Nb_Lignes_traitees_Client As Integer
    Public Nb_Lignes_ecrites_Client As Integer

    'variable nbjour
    Public NbJour As Integer

    Public Sub Init_Parametres()
        Try
            Int_Client_OK = False

            'Lecture des variables INI
            Call Lecture_Param_INI()

            Liaison_Pilotage = "Attente..."
            Nb_Lignes_traitees_Client = 0
            Nb_Lignes_ecrites_Client = 0

        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each key is looked up by section and name in the INI file beside the executable.
    ''' </summary>
    Public Sub Lecture_Param_INI()
        Try
            Dim OCOM As New ComINI
            'Parametres Fichier Export Client
            Separateur = OCOM.GetCle(Application.StartupPath() & "\Export_Hebdo_Sage.ini", "PARAMETRES", "Separateur")

            'Sortie fichier Hebdo_Client
            Fichier_Hebdo_Client_Sortie = OCOM.GetCle(Application.StartupPath() & "\Export_Hebdo_Sage.ini", "FICHIERS", "Fichier_Hebdo_Client_Sortie")

            'connexion pilotage 
            _FICHIER_LOG_ = OCOM.GetCle(Application.StartupPath() & "\Export_Hebdo_Sage.ini", "FICHIERS", "_FICHIER_LOG_")
            ' The value is converted to Double on assignment. A non-numeric entry throws, and the
            ' catch then leaves the later keys (_DB_PILOTAGE_, _CONNECTION_, NBJOUR) unread.
            _MAX_SIZE_LOG_ = OCOM.GetCle(Application.StartupPath() & "\Export_Hebdo_Sage.ini", "FICHIERS", "_MAX_SIZE_LOG_")

            _DB_PILOTAGE_ = OCOM.GetCle(Application.StartupPath() & "\Export_Hebdo_Sage.ini", "DONNEES", "_DB_PILOTAGE_")
            _CONNECTION_ = OCOM.GetCle(Application.StartupPath() & "\Export_Hebdo_Sage.ini", "DONNEES", "_CONNECTION_")
            ' Also converted on assignment, here to Integer, so a non-numeric NBJOUR likewise ends
            ' in the catch.
            NbJour = OCOM.GetCle(Application.StartupPath() & "\Export_Hebdo_Sage.ini", "PARAMETRES", "NBJOUR")
            OCOM = Nothing
        Catch ex As Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Sub
End Module
