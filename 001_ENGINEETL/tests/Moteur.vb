Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports Mono.Data.Sqlite
Imports ENGINE_ETL

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the engine as the window does: a MainApp, its INI, Start_Main_App, the events, then
''' Start_Main_Transfert_Database. The source is the Oracle stand-in's folder that the SQL Server
''' stand-in also reaches as SS_HABICOPY and SS_TELRIRIA (run/oracle); the warehouse is ETL_Test.
''' </summary>
Public Class Moteur
    Public Shared ReadOnly Run As String = Environment.GetEnvironmentVariable("SUITE_RUN")
    Public ReadOnly Dossier As String = Path.Combine(Path.GetTempPath(), "etl_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Travaux As New List(Of String)
    Public ReadOnly Engine As New MainApp()

    Public Sub New()
        Directory.CreateDirectory(Dossier)
        For Each Fichier As String In Directory.GetFiles(Path.Combine(Run, "oracle"), "*.db")
            Dim Schema As String = Path.GetFileNameWithoutExtension(Fichier)
            For Each Table As String In Lire(Schema, "SELECT name FROM sqlite_master WHERE type = 'table'")
                Oracle(Schema, "DELETE FROM " & Table)
            Next
        Next
        AddHandler Engine.Send_Message, Sub(M) Messages.Add(M)
        AddHandler Engine.Work, Sub(M) Travaux.Add(M)
        ' RaiseEvent evaluates its argument, the load itself, only when the event has a handler.
        AddHandler Engine.One_Work_Done, Sub(M) Travaux.Add(M)
    End Sub

    ''' <summary>Runs SQL on one schema file of the Oracle stand-in.</summary>
    Public Sub Oracle(ByVal Schema As String, ByVal Sql As String)
        Using Cn As New SqliteConnection("Data Source=" & Path.Combine(Run, "oracle", Schema & ".db"))
            Cn.Open()
            Using Cmd As New SqliteCommand(Sql, Cn)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Function Lire(ByVal Schema As String, ByVal Sql As String) As List(Of String)
        Dim Liste As New List(Of String)
        Using Cn As New SqliteConnection("Data Source=" & Path.Combine(Run, "oracle", Schema & ".db"))
            Cn.Open()
            Using R As SqliteDataReader = New SqliteCommand(Sql, Cn).ExecuteReader()
                While R.Read() : Liste.Add(R.GetString(0)) : End While
            End Using
        End Using
        Return Liste
    End Function

    ''' <summary>Runs T-SQL on the warehouse through the SQL Server stand-in; the first rows of the first column.</summary>
    Public Shared Function Entrepot(ByVal Sql As String) As List(Of Object)
        Dim Valeurs As New List(Of Object)
        Using Cn As New SqlConnection("Server=127.0.0.1;Database=ETL_Test;User Id=u;Password=p")
            Cn.Open()
            Using R As SqlDataReader = New SqlCommand(Sql, Cn).ExecuteReader()
                While R.Read() : Valeurs.Add(R(0)) : End While
            End Using
        End Using
        Return Valeurs
    End Function

    ''' <summary>Recreates the warehouse's parameter tables, then runs the given inserts.</summary>
    Public Shared Sub Parametres(ByVal Lignes As String)
        Entrepot("DROP TABLE IF EXISTS Param_Facture; DROP TABLE IF EXISTS Param_Affaire; DROP TABLE IF EXISTS Param_Penalite;" &
                 File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Parametres.sql")) & Lignes)
    End Sub

    ''' <summary>The last working day, as Habicopy_Update expects it: Friday on a Monday.</summary>
    Public Shared Function Dernier_Jour_Ouvre() As String
        Return Today.AddDays(If(Today.DayOfWeek = DayOfWeek.Monday, -3, -1)).ToString("yyyy-MM-dd")
    End Function

    ''' <summary>Rows dated on the last working day in the five tables that Habicopy_Update checks.</summary>
    Public Sub Sources_A_Jour()
        Dim Jour As String = Dernier_Jour_Ouvre()
        Oracle("HABAPP", "INSERT INTO HABAPPEL (DATAPPEL) VALUES ('" & Jour & "')")
        Oracle("HABAFF", "INSERT INTO HABAFFAIRE (DATCREAT) VALUES ('" & Jour & "'); INSERT INTO HABAVENANT (DATCREATION) VALUES ('" & Jour & "')")
        Oracle("HABFACC", "INSERT INTO HABFACTURECLIENTS (DATECREATION) VALUES ('" & Jour & "')")
        Oracle("HABFACF", "INSERT INTO HABFACTUREFOURS (DATECREATION) VALUES ('2020-01-01'); INSERT INTO HABFACTUREFOURS (DATECREATION) VALUES ('" & Jour & "')")
    End Sub

    Public Sub Lancer(ByVal Min_Update As Integer)
        Dim Ini As String = Path.Combine(Dossier, "ENGINE_ETL.ini")
        File.WriteAllText(Ini, "[FICHIERS]" & vbLf & "_LOG_FILE_=" & Path.Combine(Dossier, "etl.log") & vbLf &
            "_BAT_TRANSFERT_ACCESS_=" & Path.Combine(Run, "..", "stubs", "bat", "Transfert_Access.sh") & vbLf &
            "[DONNEES]" & vbLf & "_CONNECTION_STRING_=Data Source=" & Path.Combine(Run, "oracle") & ";User Id=u;Password=p" & vbLf &
            "_CONNECTION_STRING_SORTIE_=Provider=SQLOLEDB;Data Source=127.0.0.1;Initial Catalog=ETL_Test;User ID=u;Password=p" & vbLf &
            "[PARAMETRES]" & vbLf & "_MIN_UPDATE_HABICOPY_=" & Min_Update & vbLf &
            "[SERVICE]" & vbLf & "_SERVICE_SQLSERVER_=MSSQLSERVER" & vbLf)
        Engine.Init._INI_FILE_ = Ini
        Engine.Start_Main_App()
        ' main_app raises Fin_Thread at its end, unless it stopped on an error.
        Assert.True(Engine._threadCalculs1.Join(TimeSpan.FromMinutes(10)))
    End Sub

    Public Sub Transferer(ByVal Fichier_Pilotage As String)
        Environment.SetEnvironmentVariable("ETL_SQLSERVER_DB", Path.Combine(Run, "sqlserver", "ETL_Test.db"))
        Environment.SetEnvironmentVariable("ETL_ACCESS_DB", Fichier_Pilotage)
        Engine.Start_Main_Transfert_Database()
        Assert.True(Engine._threadCalculs2.Join(TimeSpan.FromMinutes(1)))
    End Sub
End Class

Public Class Habicopy_Tests

    Private Shared ReadOnly Controles As String() = {"Analysing_Date_Creation_Appels : OK", "Analysing_Date_Creation_Affaires_Travaux : OK", "Analysing_Date_Creation_Contrats : OK", "Analysing_Date_Creation_Factures_Clients : OK", "Analysing_Date_Creation_Factures_Partenaires : OK"}

    <Fact>
    Public Sub Les_cinq_tables_a_jour_passent_le_controle()
        Dim M As New Moteur()
        M.Sources_A_Jour()

        M.Lancer(5)

        Assert.Equal("Connexion Oracle OK", M.Messages(0))
        Assert.Equal(Controles, M.Messages.Skip(1).Take(5).ToArray())
        Assert.Contains("Connexion SQLServer OK", M.Messages)
    End Sub

    <Fact>
    Public Sub Trois_tables_en_retard_sous_le_minimum_arretent_le_chargement()
        Dim M As New Moteur()
        Dim Jour As String = Moteur.Dernier_Jour_Ouvre()
        Dim Ancien As String = Today.AddDays(-10).ToString("yyyy-MM-dd")
        M.Oracle("HABAPP", "INSERT INTO HABAPPEL (DATAPPEL) VALUES ('" & Jour & "')")
        M.Oracle("HABAFF", "INSERT INTO HABAFFAIRE (DATCREAT) VALUES ('" & Ancien & "'); INSERT INTO HABCONTRAT (DATCREATION) VALUES ('" & Ancien & "')")
        M.Oracle("HABFACC", "INSERT INTO HABFACTURECLIENTS (DATECREATION) VALUES ('" & Jour & "')")
        M.Oracle("HABFACF", "INSERT INTO HABFACTUREFOURS (DATECREATION) VALUES ('" & Ancien & "')")

        ' The engine then shows its message box, which fails at once without a display.
        M.Lancer(4)

        Assert.Equal({"Connexion Oracle OK", Controles(0), Controles(3)}, M.Messages.ToArray())
        Assert.Empty(M.Travaux)
        Assert.Contains("La base de données Habicopy n'est pas à jour", File.ReadAllText(Path.Combine(M.Dossier, "etl.log")))
    End Sub

End Class
