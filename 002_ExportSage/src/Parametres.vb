' Holds the program-wide settings and run state that the other modules read directly: paths, file
' names, database connection parts, Sage account codes, mail settings and line counters, all as
' module-level fields. Init_Param must run before any of them is used; it fills two fixed lookup
' tables, resets the status flags, creates the mail log list, then calls Recup_Param_INI on the
' INI file next to the executable. Recup_Param_INI reads each value by section and key through
' ComINI.GetCle, so every setting arrives as a string and any numeric use needs its own
' conversion. Errors are shown through Fonctions.Afficher_Erreur and never rethrown.
Imports System.Windows.Forms
Imports System.IO

Module Parametres

    'Adresse mail pour chaque Siren
    Public Structure SEmail_Fochable
        ''' <summary>
        ''' Filled from field 2 (0-based, split on "%") of each line of the bechalbe source file;
        ''' Recupere_Mail_Siren compares it by plain string equality with field 2 of a fochalbe
        ''' line, so spaces or leading zeros must match exactly.
        ''' </summary>
        Public Siren As String
        ''' <summary>
        ''' Taken from field 23 of the same line; when several lines share one Siren, the lookup
        ''' stops at the first one read and returns its e-mail.
        ''' </summary>
        Public E_mail As String
    End Structure

    '----------------------------------------------------------------------------------------------------------------
    'Constante contenant le nom du fichier de configuration. 
    '----------------------------------------------------------------------------------------------------------------
    Public Const _FICHIER_INI_ As String = "Export_Sage.ini"

    '_______________________________________________________________________________________________________________
    '
    '-FICHIER_INI_________________________________________________________________________________________________
    '- PARAMETRES 
    ' Séparateur
    Public Separateur As String
    ' Auto quitter
    Public Auto_quitter As String

    '- REPERTOIRE 
    ' Chemin du fichier fournis par Sage.
    Public Repertoire_Source_Sage As String
    ' Chemin du fichier transformé.
    Public Repertoire_Destination_Sage As String
    ' Chemin de sauvegarde
    Public Repertoire_Sauvegarde_Sage As String

    '- FICHIER 
    ' Fichier Facture client à la sortie Sage.
    Public Fichier_Fact_Client_Sortie As String
    ' Fichier facture client à l'entrée Sage.
    Public Fichier_Fact_Client_Entree As String

    ' Fichier facture sous traitant à la sortie Sage.
    Public Fichier_Fact_Part_Sortie As String
    ' Fichier facture sous traitant à l'entrée Sage.
    Public Fichier_Fact_Part_Entree As String

    ' Liste affaires à la sortie Sage.
    Public Fichier_Liste_Affaires_Sortie As String

    'Fichier des Factures du Partenaire
    Public Fichier_facPartenaireEat As String

    'Fichier des Factures du Partenaire modifié
    Public Fichier_facPartenaireEat_Sortie As String

    'Ficher des Factures Client
    Public Fichier_facClientEat As String

    'Fichier des Factures Client modifié
    Public Fichier_facClientEat_Sortie As String

    'Constantes d'execution
    Public EXEC_PART_EAT As String
    Public EXEC_LST_AFF As String
    Public EXEC_CLI_EAT As String

    ' Info de log, 
    Public _FICHIER_LOG_ As String
    ''' <summary>
    ''' Kept as the raw INI string; any size comparison needs a numeric conversion by the code that
    ''' uses it.
    ''' </summary>
    Public _MAX_SIZE_LOG_ As String


    '- FICHIER FACTURES
    'Fichier adchable
    Public Fichier_adchalbe As String
    'Fichier bachable
    Public Fichier_bachalbe As String
    'Fichier bechable
    Public Fichier_bechalbe As String
    'Fichier fochable
    Public Fichier_fochalbe As String
    'Fichier lichable
    Public Fichier_lichalbe As String

    ' -BDD
    ' Création de la connexion à la base Comptab
    Public _DB_COMPTA_ As String
    ' Création de la connexion à la base Pilotage opétationnel
    Public _DB_PILOTAGE_ As String

    ''' <summary>
    ''' Siren_CCH_Fournisseur and Siret_Fournisseur build their connection as _CONNECTION_ +
    ''' _DB_PILOTAGE_ with nothing in between, so the two INI values must join into one complete
    ''' OleDb connection string.
    ''' </summary>
    Public _CONNECTION_ As String

    ' -COMPTA
    ' Tableau des compte compta par page
    ' Intitule canal SAGE
    Public _COMPTE_TTC_W_ As String
    ''' <summary>
    ''' Account codes are stored exactly as GetCle returns them; nothing here checks that a key
    ''' exists or that the value is well formed.
    ''' </summary>
    Public _COMPTE_TTC_S_ As String
    Public _COMPTE_TTC_P_ As String
    Public _COMPTE_TTC_D_ As String
    Public _COMPTE_TTC_PART_ As String


    ' Compte de TVA
    'Intitule canal SAGE
    Public _COMPTE_TVA0_ As String
    ''' <summary>
    ''' Each TVA account comes from its own key in the COMPTA section; adding a new rate means a new
    ''' field here and a new GetCle line in Recup_Param_INI.
    ''' </summary>
    Public _COMPTE_TVA55_ As String
    Public _COMPTE_TVA7_ As String
    Public _COMPTE_TVA196_ As String
    Public _COMPTE_TVA19_PART_ As String
    Public _COMPTE_TVA0_PART_ As String
    Public _COMPTE_TVA10_ As String
    Public _COMPTE_TVA20_ As String
    Public _COMPTE_TVA20_PART_ As String
    Public _COMPTE_TVA_PART_SSTT_COL_ As String
    Public _COMPTE_TVA_PART_SSTT_DEC_ As String

    'Compte de HT
    'Intitule canal SAGE
    Public _COMPTE_HT_W_A As String
    Public _COMPTE_HT_W_F As String
    Public _COMPTE_HT_S As String
    Public _COMPTE_HT_AUTRE_S As String
    Public _COMPTE_HT_P_A As String
    Public _COMPTE_HT_P_F As String
    Public _COMPTE_HT_D_A As String
    Public _COMPTE_HT_D_F As String
    Public _COMPTE_HT_D3E As String

    ''' <summary>
    ''' The _PART_ accounts sit beside the client accounts in the same COMPTA section and are read
    ''' the same way.
    ''' </summary>
    Public _COMPTE_HT_W_PART_ As String
    Public _COMPTE_HT_D3E_PART_ As String
    Public _COMPTE_HT_S_PART_ As String
    Public _COMPTE_HT_AUTRE_S_PART_ As String
    Public _COMPTE_HT_W_PART_STT_ As String
    Public _COMPTE_HT_W_PART_EAT_ As String

    ' Profil TVA
    Public _P_EXO_ As String
    Public _P_SST_ As String
    Public _P_STD_ As String

    ' Paramètres généraux. 
    Public _DEBIT_ As String
    Public _CREDIT_ As String
    Public _FACTURE_C As String
    Public _AVOIR_C As String
    Public _FACTURE_P As String
    Public _AVOIR_P As String
    Public _GENERAL_ As String
    Public _ANALYTIQUE_ As String
    Public _X_ As String
    Public _SECTION_ANALYTIQUE_ As String

    ' Paramètres Mail
    Public _ADRESSE_SERVER_SMTP_ As String
    ''' <summary>
    ''' The port is kept as a string; whoever opens the SMTP connection must convert it to a number.
    ''' </summary>
    Public _PORT_SMTP_ As String
    Public _ADRESSE_MAIL_EXPED_ As String
    Public _OBJET_MAIL_ As String
    Public _USER_SMTP_ As String
    Public _PWD_SMTP_ As String

    ' Destination
    Public Lst_Adresses_Mail() As String

    ' Partenaires en auto liquidation forcée
    Public Lst_Part_AutoLiquidation_Force As Collection

    ' -TABLEAU
    Public TB_Region(10, 1) As String
    ''' <summary>
    ''' Two-column lookup: column 0 holds the work-type label and column 1 the short code on the
    ''' same row. The bounds (8, 1) give rows 0 to 8, and Init_Param fills rows 0 to 4.
    ''' </summary>
    Public TB_Travaux(8, 1) As String

    'Variable Compteur
    Public nb_lignes_cli_lues As Integer
    Public nb_lignes_cli_traitees As Integer
    Public nb_ligne_cli_ecrites As Integer
    Public nb_lignes_part_lues As Integer
    Public nb_lignes_part_traitees As Integer
    Public nb_ligne_part_ecrites As Integer
    Public nb_lignes_liste_aff_lues As Integer
    Public nb_lignes_liste_aff_traitees As Integer
    Public nb_ligne_liste_aff_ecrites As Integer
    Public taille_client As Integer
    Public taille_part As Integer
    Public Taille_fochalbe As Integer
    ''' <summary>
    ''' Sign_Fournisseur resets these three to zero, then adds one per line read, processed and
    ''' written; when nb_lignes_fochalbe_ecrites is still 0 afterwards it creates an empty output
    ''' file.
    ''' </summary>
    Public nb_lignes_fochalbe_lues As Integer
    Public nb_lignes_fochalbe_traitees As Integer
    Public nb_lignes_fochalbe_ecrites As Integer
    Public Fic_Cli_OK As String
    Public Fic_Part_OK As String
    Public Fic_Sign_Part_OK As String
    Public Cli_OK As Boolean
    Public Part_OK As Boolean
    Public List_Aff_OK As Boolean
    Public Sign_Part_OK As Boolean

    'chaine du fichier de sauvegarde
    Public Sav_Fichier As String
    Public Copie_Fichier As String

    'Constante indiquant le MOE
    Public _MOE_ As Integer = 0
    'Constante indiquant le FDV
    Public _FDV_ As Integer = 1
    'Constante indiquant le EDB
    Public _EDB_ As Integer = 2
    'Constante indiquant le VMO
    Public _VMO_ As Integer = 3

    'stockage du log pour le mail
    Public Log_Mail As List(Of String)

    '___________________________________________________________________________________________________
    ' Cette procédure récupére les paramètres et les vérifie
    '___________________________________________________________________________________________________
    Public Sub Init_Param()

        ' Tables, flags and the log list are set before the INI read, so they exist even when
        ' Recup_Param_INI stops partway.
        Try

            ' Création du tableau Région. 
            TB_Region(0, 0) = "1"
            ' Row i pairs the key i + 1 with the code "R" followed by the same digit, e.g. row 4
            ' holds "5" and "R5". The bounds (10, 1) give rows 0 to 10; only rows 0 to 8 get
            ' values here, the others stay Nothing.
            TB_Region(1, 0) = "2"
            TB_Region(2, 0) = "3"
            TB_Region(3, 0) = "4"
            TB_Region(4, 0) = "5"
            TB_Region(5, 0) = "6"
            TB_Region(6, 0) = "7"
            TB_Region(7, 0) = "8"
            TB_Region(8, 0) = "9"
            TB_Region(0, 1) = "R1"
            TB_Region(1, 1) = "R2"
            TB_Region(2, 1) = "R3"
            TB_Region(3, 1) = "R4"
            TB_Region(4, 1) = "R5"
            TB_Region(5, 1) = "R6"
            TB_Region(6, 1) = "R7"
            TB_Region(7, 1) = "R8"
            TB_Region(8, 1) = "R9"

            ' Création du tableau des type de travaux
            TB_Travaux(0, 0) = "Rénovation"
            ' Row 2 pairs "Aménagement" with "AMNT"; shorter codes carry a trailing underscore to
            ' reach four characters, as "CMI_" and "HHI_".
            TB_Travaux(1, 0) = "CMI"
            TB_Travaux(2, 0) = "Aménagement"
            TB_Travaux(3, 0) = "HHI"
            TB_Travaux(4, 0) = "Bilan avant achat"
            TB_Travaux(0, 1) = "RENO"
            TB_Travaux(1, 1) = "CMI_"
            TB_Travaux(2, 1) = "AMNT"
            TB_Travaux(3, 1) = "HHI_"
            TB_Travaux(4, 1) = "BAA_"

            ' All run flags and file markers start empty or False on each call, so calling
            ' Init_Param again also clears what a previous run set.
            Fic_Cli_OK = ""
            Fic_Part_OK = ""
            Fic_Sign_Part_OK = ""
            Cli_OK = False
            Part_OK = False
            List_Aff_OK = False
            Sign_Part_OK = False

            'chaine du fichier de sauvegarde
            Sav_Fichier = ""
            ' Both backup path strings start empty; they hold no path until other code assigns
            ' one.
            Copie_Fichier = ""

            ' A fresh list on every call, so calling Init_Param again drops any lines already
            ' collected for the mail.
            Log_Mail = New List(Of String)


            'Récupération des paramètres contenus dans le ficher INI
            Recup_Param_INI(Application.StartupPath + "\" + _FICHIER_INI_)


        Catch ex As System.Exception
            ' The error is only displayed; the program continues with whatever fields were set
            ' before the failure.
            Call Fonctions.Afficher_Erreur(ex.Message)
        End Try
    End Sub

    '___________________________________________________________________________________________________
    ' Cette procédure récupére les paramètres contenus dans le fichier INI
    '___________________________________________________________________________________________________
    Public Sub Recup_Param_INI(ByVal Fichier As String)

        Dim CIni As ComINI
        Dim Section_Cle As Collection
        Dim i As Integer

        ' Any exception from ComINI ends the remaining reads: fields read earlier keep their new
        ' values, later ones keep their previous values, which are Nothing on the first run.
        Try
            ' -Initialisation 
            CIni = New ComINI

            ' -PARAMETRES
            Separateur = CIni.GetCle(Fichier, "PARAMETRES", "Separateur")
            ' Both values stay raw strings; the code that uses them decides what they mean.
            Auto_quitter = CIni.GetCle(Fichier, "PARAMETRES", "Auto")

            ' -REPERTOIRES            
            Repertoire_Source_Sage = CIni.GetCle(Fichier, "REPERTOIRES", "Repertoire_Source_Sage")
            ' Directories are joined to file names by plain concatenation elsewhere, e.g.
            ' Repertoire_Source_Sage + Fichier_fochalbe, so each directory value must end with its
            ' own path separator.
            Repertoire_Destination_Sage = CIni.GetCle(Fichier, "REPERTOIRES", "Repertoire_Destination_Sage")
            Repertoire_Sauvegarde_Sage = CIni.GetCle(Fichier, "REPERTOIRES", "Repertoire_Sauvegarde_Sage")

            ' -FICHIERS                  
            Fichier_Fact_Client_Sortie = CIni.GetCle(Fichier, "FICHIERS", "Fichier_Fact_Client_Sortie")
            Fichier_Fact_Client_Entree = CIni.GetCle(Fichier, "FICHIERS", "Fichier_Fact_Client_Entree")
            Fichier_Fact_Part_Sortie = CIni.GetCle(Fichier, "FICHIERS", "Fichier_Fact_Part_Sortie")
            Fichier_Fact_Part_Entree = CIni.GetCle(Fichier, "FICHIERS", "Fichier_Fact_Part_Entree")
            Fichier_Liste_Affaires_Sortie = CIni.GetCle(Fichier, "FICHIERS", "Fichier_Liste_Affaires_Sortie")

            Fichier_facPartenaireEat = CIni.GetCle(Fichier, "FICHIERS", "Fichier_facPartenaireEat")
            Fichier_facPartenaireEat_Sortie = CIni.GetCle(Fichier, "FICHIERS", "Fichier_facPartenaireEat_Sortie")
            Fichier_facClientEat = CIni.GetCle(Fichier, "FICHIERS", "Fichier_facClientEat")
            Fichier_facClientEat_Sortie = CIni.GetCle(Fichier, "FICHIERS", "Fichier_facClientEat_Sortie")

            ' The log file name and its size limit are read from the FICHIERS section, not from a
            ' section of their own.
            _FICHIER_LOG_ = CIni.GetCle(Fichier, "FICHIERS", "_FICHIER_LOG_")

            _MAX_SIZE_LOG_ = CIni.GetCle(Fichier, "FICHIERS", "_MAX_SIZE_LOG_")

            ' Fichier_fochalbe names both the input in Repertoire_Source_Sage and the output in
            ' Repertoire_Destination_Sage; Fichier_bechalbe is read from the source directory to
            ' build the Siren-to-e-mail table.
            Fichier_adchalbe = CIni.GetCle(Fichier, "FICHIERS", "Fichier_adchalbe")
            Fichier_bachalbe = CIni.GetCle(Fichier, "FICHIERS", "Fichier_bachalbe")
            Fichier_bechalbe = CIni.GetCle(Fichier, "FICHIERS", "Fichier_bechalbe")
            Fichier_fochalbe = CIni.GetCle(Fichier, "FICHIERS", "Fichier_fochalbe")
            Fichier_lichalbe = CIni.GetCle(Fichier, "FICHIERS", "Fichier_lichalbe")

            ' -BDD
            _DB_COMPTA_ = CIni.GetCle(Fichier, "BDD", "_DB_COMPTA_")
            ' Only the database part is read here; it is joined to _CONNECTION_ when a connection
            ' is opened.
            _DB_PILOTAGE_ = CIni.GetCle(Fichier, "BDD", "_DB_PILOTAGE_")
            _CONNECTION_ = CIni.GetCle(Fichier, "BDD", "_CONNECTION_")

            ' -COMPTA                

            ' Création du tableau Compte compta par page.
            _COMPTE_TTC_W_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TTC_W_")
            ' The COMPTA keys carry the same names as the fields they fill, which keeps the INI
            ' file and this module easy to match.
            _COMPTE_TTC_S_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TTC_S_")
            _COMPTE_TTC_P_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TTC_P_")
            _COMPTE_TTC_D_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TTC_D_")
            _COMPTE_TTC_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TTC_PART_")

            ' Création du tableau Compte de TVA par page.

            _COMPTE_TVA0_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA0_")
            _COMPTE_TVA55_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA55_")
            _COMPTE_TVA7_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA7_")
            _COMPTE_TVA196_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA196_")
            _COMPTE_TVA19_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA19_PART_")
            _COMPTE_TVA0_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA0_PART_")
            _COMPTE_TVA10_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA10_")
            _COMPTE_TVA20_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA20_")
            _COMPTE_TVA20_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA20_PART_")
            _COMPTE_TVA_PART_SSTT_COL_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA_PART_SSTT_COL_")
            _COMPTE_TVA_PART_SSTT_DEC_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_TVA_PART_SSTT_DEC_")

            'Création de la collection compte de HT par page et type TVA.
            _COMPTE_HT_W_A = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_W_A")
            ' Read in the same order as the declarations above; the order has no effect, since
            ' each GetCle call stands alone.
            _COMPTE_HT_W_F = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_W_F")
            _COMPTE_HT_S = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_S")
            _COMPTE_HT_AUTRE_S = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_AUTRE_S")
            _COMPTE_HT_P_A = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_P_A")
            _COMPTE_HT_P_F = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_P_F")
            _COMPTE_HT_D_A = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_D_A")
            _COMPTE_HT_D_F = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_D_F")
            _COMPTE_HT_D3E = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_D3E")
            _COMPTE_HT_W_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_W_PART_")
            _COMPTE_HT_D3E_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_D3E_PART_")
            _COMPTE_HT_S_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_S_PART_")
            _COMPTE_HT_AUTRE_S_PART_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_AUTRE_S_PART_")
            _COMPTE_HT_W_PART_STT_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_W_PART_STT_")
            _COMPTE_HT_W_PART_EAT_ = CIni.GetCle(Fichier, "COMPTA", "_COMPTE_HT_W_PART_EAT_")

            'TVA
            _P_EXO_ = CIni.GetCle(Fichier, "PROFIL_TVA", "_P_EXO_")
            ' The three TVA profiles come from the PROFIL_TVA section.
            _P_SST_ = CIni.GetCle(Fichier, "PROFIL_TVA", "_P_SST_")
            _P_STD_ = CIni.GetCle(Fichier, "PROFIL_TVA", "_P_STD_")

            ' -Paramètres généraux.
            _DEBIT_ = CIni.GetCle(Fichier, "PARAM_GENE", "_DEBIT_")
            ' Debit and credit markers, invoice and credit-note types and the analytic settings
            ' are all read from PARAM_GENE as plain strings.
            _CREDIT_ = CIni.GetCle(Fichier, "PARAM_GENE", "_CREDIT_")
            _FACTURE_C = CIni.GetCle(Fichier, "PARAM_GENE", "_FACTURE_C")
            _AVOIR_C = CIni.GetCle(Fichier, "PARAM_GENE", "_AVOIR_C")
            _FACTURE_P = CIni.GetCle(Fichier, "PARAM_GENE", "_FACTURE_P")
            _AVOIR_P = CIni.GetCle(Fichier, "PARAM_GENE", "_AVOIR_P")
            _GENERAL_ = CIni.GetCle(Fichier, "PARAM_GENE", "_GENERAL_")
            _ANALYTIQUE_ = CIni.GetCle(Fichier, "PARAM_GENE", "_ANALYTIQUE_")
            _X_ = CIni.GetCle(Fichier, "PARAM_GENE", "_X_")
            _SECTION_ANALYTIQUE_ = CIni.GetCle(Fichier, "PARAM_GENE", "_SECTION_ANALYTIQUE_")

            ' -Paramètres Mail
            _ADRESSE_SERVER_SMTP_ = CIni.GetCle(Fichier, "PARAM_MAIL", "_ADRESSE_SERVER_SMTP_")
            ' Mail settings are read one key each from PARAM_MAIL and stored without checks.
            _PORT_SMTP_ = CIni.GetCle(Fichier, "PARAM_MAIL", "_PORT_SMTP_")
            _ADRESSE_MAIL_EXPED_ = CIni.GetCle(Fichier, "PARAM_MAIL", "_ADRESSE_MAIL_EXPED_")
            _OBJET_MAIL_ = CIni.GetCle(Fichier, "PARAM_MAIL", "_OBJET_MAIL_")
            _USER_SMTP_ = CIni.GetCle(Fichier, "PARAM_MAIL", "_USER_SMTP_")
            _PWD_SMTP_ = CIni.GetCle(Fichier, "PARAM_MAIL", "_PWD_SMTP_")

            ' -Destination
            Section_Cle = CIni.GetSectionCles(Fichier, "DESTINATION_MAIL")
            ' GetSectionCles returns a 1-based Collection while the array is 0-based, hence Item(i
            ' + 1): with three keys, array slots 0 to 2 receive items 1 to 3. An empty section
            ' gives ReDim to -1, a zero-length array, and the loop does not run. ReDim without
            ' Preserve drops any earlier addresses.
            ReDim Lst_Adresses_Mail(Section_Cle.Count - 1)
            For i = 0 To Section_Cle.Count - 1
                Lst_Adresses_Mail(i) = CStr(Section_Cle.Item(i + 1))
            Next i

            'Path des fichier EAT
            EXEC_PART_EAT = CIni.GetCle(Fichier, "PARAM_EXEC", "EXEC_PART_EAT")
            ' The EXEC values are read from PARAM_EXEC as strings and are not checked here.
            EXEC_LST_AFF = CIni.GetCle(Fichier, "PARAM_EXEC", "EXEC_LST_AFF")
            EXEC_CLI_EAT = CIni.GetCle(Fichier, "PARAM_EXEC", "EXEC_CLI_EAT")
            ' Instanciation de la liste
            Lst_Part_AutoLiquidation_Force = New Collection
            'Remplissage de la liste des partenaires en auto liquidation forcée
            Lst_Part_AutoLiquidation_Force = CIni.GetSectionCles(Fichier, "PART_AUTOLIQIDATION_FORCE")

            ' Releases the reader object once every value has been read.
            CIni = Nothing

        Catch ex As System.Exception
            ' Only displayed, as in Init_Param; the caller is not told that the read failed.
            Call Fonctions.Afficher_Erreur(ex.Message)
        End Try
    End Sub


End Module
