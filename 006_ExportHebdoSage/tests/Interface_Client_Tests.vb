Imports System.IO
Imports Mono.Data.Sqlite
Imports Export_Hebdo_Sage

Public Class Interface_Client_Tests

    ''' <summary>
    ''' Dates are relative to today, so the rows fall inside or outside the window whatever day the
    ''' test runs.
    ''' </summary>
    Private Shared Function Jour(ByVal Decalage As Integer) As String
        Return Today.AddDays(Decalage).ToString("yyyy-MM-dd")
    End Function

    ''' <summary>The settings of the export over a Pilotage file of a folder of the test's own, created from Sql.</summary>
    Private Shared Function Parametrer(ByVal Sql As String) As String
        ' Each call makes a new folder and database, so no run sees another's rows.
        Dim Dossier As String = Path.Combine(Path.GetTempPath(), "hebdo_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dossier)
        Dim Base As String = Path.Combine(Dossier, "BDD_Pilotage.mdb")
        Using Cn As New SqliteConnection("Data Source=" & Base)
            Cn.Open()
            Using Cmd As New SqliteCommand(Sql, Cn)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
        Paramètres._CONNECTION_ = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
        Paramètres._DB_PILOTAGE_ = Base
        Paramètres.Separateur = ";"
        ' With the window at -7 days, rows dated 1, 2 or 3 days ago fall inside and a row 30 days
        ' old falls outside.
        Paramètres.NbJour = -7
        Paramètres.Fichier_Hebdo_Client_Sortie = Path.Combine(Dossier, "Hebdo_Client.txt")
        ' The counters are shared module fields, reset so that each test counts only its own
        ' lines.
        Paramètres.Nb_Lignes_traitees_Client = 0
        Paramètres.Nb_Lignes_ecrites_Client = 0
        Return Dossier
    End Function

    <Fact>
    Public Sub Les_clients_des_trois_sources_dans_la_fenetre_sont_ecrits_une_fois()
        Dim Sql As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BDD_Pilotage.sql"))
        For Each Client As String In {"C1", "C2", "C3", "C4", "C5"}
            ' Only C4 was updated 30 days ago.
            Dim Maj As String = If(Client = "C4", Jour(-30), Jour(-2))
            Sql &= "INSERT INTO MSYS_Client VALUES ('" & Client & "', 'M.', 'Nom" & Client & "', 'Prenom', NULL, 'Bat A', 'rue des Lilas', 'Loc', '75001', 'Paris', 'France', '" & Maj & "', '0101', NULL, '0606', 'c@x.fr');"
        Next
        ' C1: a works affair in a counted state; C4: the same, updated before the window;
        ' C5: an affair in an excluded state.
        Sql &= "INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Num_Client, Etat_Affaire) VALUES ('T1', 'C1', 'Opération en cours'); INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Num_Client, Etat_Affaire) VALUES ('T1B', 'C1', 'Chantier signé');"
        Sql &= "INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Num_Client, Etat_Affaire) VALUES ('T4', 'C4', 'Opération en cours'); INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Num_Client, Etat_Affaire) VALUES ('T5', 'C5', 'Sans suite');"
        ' C2: a worksite signed inside the window in a counted state; C3: a "Bilan avant achat" service invoice.
        Sql &= "INSERT INTO Chantier (Num_Affaire, Num_Client, Etat_Affaire, Date_Sign_CH) VALUES ('H2', 'C2', 'Réceptionnée avec réserves', '" & Jour(-1) & "');"
        Sql &= "INSERT INTO Affaire_Service (Num_Affaire_Service, Num_Client, Type_Travaux_Habitat) VALUES ('S3', 'C3', 'Bilan avant achat'); INSERT INTO Facture_Client_Service VALUES ('S3', '" & Jour(-3) & "')"
        Parametrer(Sql)

        Interface_Client.Traitement_Interface_Client()

        Dim Lignes As String() = File.ReadAllLines(Paramètres.Fichier_Hebdo_Client_Sortie)
        ' Sorted because only the set of lines is checked, not their order.
        Array.Sort(Lignes)
        ' CStr(CDate(...)) renders the date in the current culture, which is the form the expected
        ' lines use.
        Dim Date_Maj As String = CStr(CDate(Jour(-2)))
        Assert.Equal({"C1;M.;NomC1;Prenom;;Bat A;rue des Lilas;Loc;75001;Paris;France;" & Date_Maj & ";0101;;0606;c@x.fr",
                      "C2;M.;NomC2;Prenom;;Bat A;rue des Lilas;Loc;75001;Paris;France;" & Date_Maj & ";0101;;0606;c@x.fr",
                      "C3;M.;NomC3;Prenom;;Bat A;rue des Lilas;Loc;75001;Paris;France;" & Date_Maj & ";0101;;0606;c@x.fr"}, Lignes)
        ' C1 has two counted affairs but only one line, and C4 and C5 are absent, so three lines
        ' are read and three are written.
        Assert.Equal(3, Paramètres.Nb_Lignes_traitees_Client)
        Assert.Equal(3, Paramètres.Nb_Lignes_ecrites_Client)
        Assert.Equal("OK", Paramètres.Liaison_Pilotage)
    End Sub

    <Fact>
    Public Sub Une_ligne_non_ecrite_est_journalisee_et_une_base_illisible_arrete_l_export()
        ' The log sits beside the test runner's executable.
        Dim Log As String = Path.Combine(Path.GetDirectoryName(Windows.Forms.Application.ExecutablePath), "Export_Hebdo_Sage_Log.LOG")
        ' The output folder does not exist.
        Dim Dossier As String = Parametrer(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BDD_Pilotage.sql")) &
                                           "INSERT INTO MSYS_Client (Num_Client, Date_MAJ) VALUES ('C1', '" & Jour(-1) & "'); INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Num_Client, Etat_Affaire) VALUES ('T1', 'C1', 'Opération en cours')")
        ' Writing into a missing folder fails, and the logged message names that folder.
        Paramètres.Fichier_Hebdo_Client_Sortie = Path.Combine(Dossier, "absent", "Hebdo_Client.txt")

        Interface_Client.Traitement_Interface_Client()

        Assert.Contains(Path.Combine(Dossier, "absent"), File.ReadAllText(Log))

        ' A Pilotage file without its tables: the failure reaches the caller.
        Parametrer("CREATE TABLE Autre (x integer)")
        ' ThrowsAny accepts any exception type.
        Assert.ThrowsAny(Of Exception)(Sub() Interface_Client.Traitement_Interface_Client())
    End Sub

End Class
