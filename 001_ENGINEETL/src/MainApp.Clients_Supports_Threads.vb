' Rebuilds SQL Server output tables from remote sources, and starts and stops the two main jobs on
' background threads. Each transfer function follows the same steps. It announces itself through
' Send_Message and drops the target table on the output connection. It then refills the table with
' SELECT ... INTO over a linked server, an INSERT from OPENQUERY, or
' Transfer_Table_LnkORACLE_SQLSERVER. Failures are caught inside each function, reported and
' logged, and returned as False rather than thrown. The start and stop subs share _threadCalculs1
' and _threadCalculs2, and they match each other through the thread names set at start.
Imports ETL_FCT_GENE.FCT_GENE
Imports Oracle.DataAccess.Client
Imports system.String
Imports System.Threading
Imports System.Array

Partial Public Class MainApp

#Region "Variables"

    'Chaine SQL unique

#End Region

#Region "Evènements"
    Public Event One_Work_Done As One_Work_DoneEventHandler
    Public Event Fin_Thread As Fin_ThreadEventHandler
    Public Event Work As WorkEventHandler
#End Region

#Region "Constructeurs"

#End Region

#Region "Transformations Transferts"


    ''' <summary>
    ''' Drops MSYS_Client first because SELECT ... INTO creates the table and fails if it already
    ''' exists. The new table's column types therefore come from the query, not from a declared
    ''' schema.
    ''' </summary>
    Private Function Main_MSYS_Client() As Boolean
        Try
            RaiseEvent Send_Message("Debut MSYS_Client")

            'DROP TABLE PREALABLE
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "MSYS_Client", Type_Base.TBSQLServer)

            ' The COSMOS..RFCLIPP names reach the tables through the linked server COSMOS. LEFT
            ' JOINs keep every client even when address, e-mail or phone rows are missing; those
            ' columns are then NULL. The phone table is joined three times, filtered on type D, P
            ' and T, to fill Tel_Dom, Tel_Pro and Tel_GSM. A client with two phone rows of one
            ' type yields two output rows.
            ChaineSQL = "select client.pp_num_client_commercial as NUM_CLIENT," & vbCrLf & _
                "                client.pp_dt_naissance as DATE_NAISSANCE," & vbCrLf & _
                "                client.pp_sexe as SEXE," & vbCrLf & _
                "                client.pp_civilite as CIVILITE," & vbCrLf & _
                "                client.pp_nom as NOM," & vbCrLf & _
                "                client.pp_prenom as PRENOM," & vbCrLf & _
                "                adr.adr_complement_nom as COMPLEMENT_NOM," & vbCrLf & _
                "                adr.adr_complement_voie as COMPLEMENT_VOIE," & vbCrLf & _
                "                adr.adr_numero_voie as NUM_VOIE," & vbCrLf & _
                "                adr.adr_type_voie as TYP_VOIE," & vbCrLf & _
                "                adr.adr_voie as VOIE," & vbCrLf & _
                "                adr.adr_localite as LOCALITE," & vbCrLf & _
                "                adr.adr_code_postal as CP," & vbCrLf & _
                "                adr.adr_commune_dist as VILLE," & vbCrLf & _
                "                adr.adr_pays as PAYS," & vbCrLf & _
                "                adr.coo_dt_modification as DATE_MAJ," & vbCrLf & _
                "                mail.ema_email as EMAIL," & vbCrLf & _
                "                TD.TEL as Tel_Dom," & vbCrLf & _
                "                TP.TEL as Tel_Pro," & vbCrLf & _
                "                TT.TEL as Tel_GSM INTO MSYS_CLIENT" & vbCrLf & _
                "                from  (((((COSMOS..RFCLIPP.PERSONNE_PHYSIQUE_PP client" & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "LEFT JOIN COSMOS..RFCLIPP.ADRESSE_COURANTE_ADC adr ON client.pp_num_client_interne = adr.pp_num_client_interne)" & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "LEFT JOIN COSMOS..RFCLIPP.EMAIL_COURANT_EMC mail ON mail.pp_num_client_interne = client.pp_num_client_interne)" & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "LEFT JOIN (select pp_num_client_interne, tel_num_telephone as TEL" & vbCrLf & _
                "                  from  COSMOS..RFCLIPP.TELEPHONE_COURANT_TLC WHERE tel_type_telephone='D') TD ON TD.pp_num_client_interne=client.pp_num_client_interne)" & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "LEFT JOIN (select pp_num_client_interne, tel_num_telephone as TEL" & vbCrLf & _
                "                  from  COSMOS..RFCLIPP.TELEPHONE_COURANT_TLC WHERE tel_type_telephone='P') TP ON TP.pp_num_client_interne=client.pp_num_client_interne)" & vbCrLf & _
                vbTab & vbTab & vbTab & vbTab & vbTab & "LEFT JOIN (select pp_num_client_interne, tel_num_telephone as TEL" & vbCrLf & _
                "                  from  COSMOS..RFCLIPP.TELEPHONE_COURANT_TLC WHERE tel_type_telephone='T') TT ON TT.pp_num_client_interne=client.pp_num_client_interne)"


            ' The whole SELECT ... INTO runs in this one call, so the table either appears or the
            ' exception goes to the Catch below.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("MSYS_Client : Données récupèrées")

            Return (True)

        Catch err As Exception
            ' The error goes to listeners with an [ERR] prefix and to the log file with the
            ' function name as prefix. The caller only sees False.
            RaiseEvent Send_Message("[ERR]" + err.Message)
            Afficher_Erreur("MSYS_Client:" + err.Message, Init._LOG_FILE_, 1048576L)
            Return (False)
        End Try
    End Function


    ''' <summary>
    ''' Unlike MSYS_Client, the table is created with fixed column types before being filled, so
    ''' incoming values must fit varchar(50), varchar(25) and bit.
    ''' </summary>
    Private Function Ref_Client() As Boolean
        Try
            RaiseEvent Send_Message("Debut Ref_Client")

            'DROP TABLE PREALABLE
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Temp_Ref_Client", Type_Base.TBSQLServer)

            'Création de la table avant récup du select
            'Récupération du select avec champs pour transformer en INSERT
            ChaineSQL = "Create table Temp_Ref_Client (PP_ID varchar(50), PP_Num_Client_Interne varchar(25), PP_Societaire bit)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Temp_Ref_Client : Table créée")

            ' Builds one T-SQL batch. @MyString first holds the query to run on the remote side.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT RFCLIPP.PERSONNE_PHYSIQUE_PP.PP_ID, RFCLIPP.PERSONNE_PHYSIQUE_PP.PP_NUM_CLIENT_INTERNE, "
            ChaineSQL += " RFCLIPP.PERSONNE_PHYSIQUE_PP.PP_SOCIETAIRE "
            ChaineSQL += "FROM RFCLIPP.PERSONNE_PHYSIQUE_PP' "
            ' @MyString is then rewritten as an INSERT that wraps the first query in OPENQUERY.
            ' REPLACE doubles each single quote so the inner query stays valid inside the literal;
            ' for example, 'X' would become ''X''. The current inner query has no quotes, so
            ' nothing changes yet.
            ChaineSQL += "set @MyString =  N' INSERT INTO Temp_Ref_Client "
            ChaineSQL += " SELECT * FROM OPENQUERY(COSMOS,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ' EXEC runs the dynamic INSERT because OPENQUERY only accepts a literal string, not a
            ' variable.
            ChaineSQL += " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Temp_Ref_Client : Données récupèrées")

            Return (True)

        Catch err As Exception
            RaiseEvent Send_Message("[ERR]" + err.Message)
            Afficher_Erreur("Temp_Ref_Client:" + err.Message, Init._LOG_FILE_, 1048576L)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Drops the table first, then copies the Oracle table HABAFF.HABREGROUPSUPPORT into
    ''' Regroupt_Support.
    ''' </summary>
    Private Function Main_Regroupt_Support() As Boolean
        Try

            RaiseEvent Send_Message("Debut Main_Regroupt_Support")

            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Regroupt_Support", Type_Base.TBSQLServer)
            Transfer_Table_LnkORACLE_SQLSERVER("HABAFF.HABREGROUPSUPPORT", "Regroupt_Support")
            Return (True)

        Catch err As Exception
            RaiseEvent Send_Message("[ERR]" + err.Message)
            Afficher_Erreur("Main_Regroupt_Support:" + err.Message, Init._LOG_FILE_, 1048576L)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same drop-then-transfer sequence for HABAPP.HABMEDIA into Media_Comm.
    ''' </summary>
    Private Function Main_Media_Comm() As Boolean
        Try

            RaiseEvent Send_Message("Debut Main_Media_Comm")
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Media_Comm", Type_Base.TBSQLServer)
            Transfer_Table_LnkORACLE_SQLSERVER("HABAPP.HABMEDIA", "Media_Comm")
            Return (True)

        Catch err As Exception
            RaiseEvent Send_Message("[ERR]" + err.Message)
            Afficher_Erreur("Main_Media_Comm:" + err.Message, Init._LOG_FILE_, 1048576L)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Same sequence for HABAFF.REVUEDOCUMENTAIRE, with a closing message sent only when the
    ''' transfer returns without an exception.
    ''' </summary>
    Private Function Revue_Documentaire() As Boolean
        Try
            RaiseEvent Send_Message("Debut Revue_Documentaire")
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Revue_Documentaire", Type_Base.TBSQLServer)
            Transfer_Table_LnkORACLE_SQLSERVER("HABAFF.REVUEDOCUMENTAIRE", "Revue_Documentaire")
            RaiseEvent Send_Message("Fin Revue_Documentaire")
            Return (True)

        Catch err As Exception
            RaiseEvent Send_Message("[ERR]" + err.Message)
            Afficher_Erreur("Revue_Documentaire:" + err.Message, Init._LOG_FILE_, 1048576L)
            Return (False)
        End Try
    End Function


#End Region

#Region "Sub Arret Threads"

    ''' <summary>
    ''' Selects the thread by the name given in the Start subs. Any other name does nothing.
    ''' Exceptions are swallowed, so calling this before a thread was started does nothing visible.
    ''' Abort raises ThreadAbortException inside the target thread, wherever it is running.
    ''' </summary>
    Public Sub Arret_Thread(ByVal Nom_Thread As String)
        Try
            Select Case Nom_Thread
                Case "Thread_Main_App"
                    _threadCalculs1.Abort()
                Case "Thread_Main_Transfert_Database"
                    _threadCalculs2.Abort()
            End Select

        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Sub Lancements Threads"

    ''' <summary>
    ''' Each call creates a new thread and overwrites _threadCalculs1. Only the most recently
    ''' started thread can then be stopped through Arret_Thread.
    ''' </summary>
    Public Sub Start_Main_App()
        Try
            _threadCalculs1 = New System.Threading.Thread(AddressOf Me.main_app)
            ' This name must stay equal to the Case label in Arret_Thread.
            _threadCalculs1.Name = "Thread_Main_App"
            _threadCalculs1.Start()

        Catch ex As Exception
            Afficher_Erreur(ex.Message, Init._LOG_FILE_, 1048576L)
        End Try

    End Sub

    ''' <summary>
    ''' Each call overwrites _threadCalculs2 in the same way. Start errors are logged but not
    ''' reported to the caller.
    ''' </summary>
    Public Sub Start_Main_Transfert_Database()
        Try
            _threadCalculs2 = New System.Threading.Thread(AddressOf Me.Main_Transfert_Database)
            ' This name must stay equal to the Case label in Arret_Thread.
            _threadCalculs2.Name = "Thread_Main_Transfert_Database"
            _threadCalculs2.Start()

        Catch ex As Exception
            Afficher_Erreur(ex.Message, Init._LOG_FILE_, 1048576L)
        End Try

    End Sub
#End Region

End Class
