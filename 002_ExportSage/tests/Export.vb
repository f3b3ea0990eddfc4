Imports System.IO
Imports System.Linq
Imports Mono.Data.Sqlite
Imports Export_Sage
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's settings read from its shipped INI, its folders and the two Access stand-in
''' files under a folder of the test's own.
''' </summary>
Public Class Export
    ''' <summary>
    ''' A new folder under the temp path for each Export. It ends in "/" because every path below is
    ''' built by appending to it.
    ''' </summary>
    Public ReadOnly Dossier As String = Path.Combine(Path.GetTempPath(), "sage_" & Guid.NewGuid().ToString("N")) & "/"

    ''' <summary>
    ''' Builds the folder tree and a copy of the shipped INI, with each "=run/" replaced by this
    ''' folder and "Auto=1" replaced by the given value. It then creates the two databases and an
    ''' empty log, and loads the settings from that copy, so the settings the INI gives as run/
    ''' paths point under Dossier.
    ''' </summary>
    Public Sub New(ByVal Auto As String)
        For Each Sous_Dossier As String In {"sage/source", "sage/destination", "sage/sauvegarde", "sage/eat", "access"}
            Directory.CreateDirectory(Dossier & Sous_Dossier)
        Next
        Dim Base As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Ini As String = Dossier & "Export_Sage.ini"
        ' If the shipped INI holds no "Auto=1", the Auto argument has no effect.
        File.WriteAllText(Ini, File.ReadAllText(Path.Combine(Base, "Export_Sage.ini")).Replace("=run/", "=" & Dossier).Replace("Auto=1", "Auto=" & Auto))
        ' Each script creates the schema of its file. The tests add rows later through the same
        ' method.
        Base_Access("BDD_Compta", File.ReadAllText(Path.Combine(Base, "BDD_Compta.sql")))
        Base_Access("BDD_Pilotage", File.ReadAllText(Path.Combine(Base, "BDD_Pilotage.sql")))
        File.WriteAllText(Dossier & "Export_Sage.log", "")
        Parametres.Init_Param()
        Parametres.Recup_Param_INI(Ini)
    End Sub

    ''' <summary>
    ''' Runs Sql, which may hold several statements separated by ";", against the SQLite file
    ''' access/Nom.mdb. SQLite creates the file on first open.
    ''' </summary>
    Public Sub Base_Access(ByVal Nom As String, ByVal Sql As String)
        Using Cn As New SqliteConnection("Data Source=" & Dossier & "access/" & Nom & ".mdb")
            Cn.Open()
            Using Cmd As New SqliteCommand(Sql, Cn)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row. SQLite gives COUNT(*) as a Long, so the tests
    ''' compare it with 1L.
    ''' </summary>
    Public Function Pilotage(ByVal Sql As String) As Object
        Using Cn As New SqliteConnection("Data Source=" & Dossier & "access/BDD_Pilotage.mdb")
            Cn.Open()
            Return New SqliteCommand(Sql, Cn).ExecuteScalar()
        End Using
    End Function
End Class

''' <summary>
''' Every test builds its own Export and so rewrites the shared module settings. The assembly
''' attribute above runs the tests one at a time so that no test reads another's settings.
''' </summary>
Public Class Export_Tests

    <Fact>
    Public Sub Main_complete_la_signaletique_fournisseur_supprime_la_source_et_envoie_le_log()
        Dim E As New Export("0")
        ' These flags are set after the INI is loaded, so these values win over the file for this
        ' run.
        EXEC_LST_AFF = "N" : EXEC_PART_EAT = "N" : EXEC_CLI_EAT = "N"
        ' Fields are separated by "%", with the SIREN third. F1's SIREN is in StructureCCH and
        ' F2's only in Fournisseurs. In the e-mail file, the 20 joined empties put the address in
        ' field 23, counting from 0.
        File.WriteAllLines(E.Dossier & "sage/source/fochalbe.txt", {"F1%Dupont SA%111111111%x", "F2%Martin%222222222%y"})
        ' The e-mail file holds an empty line before the supplier's e-mail.
        File.WriteAllLines(E.Dossier & "sage/source/bechalbe.txt", {"", "B%b%111111111%" & String.Join("%", Enumerable.Repeat("", 20)) & "%dupont@x.fr"})
        ' F2 has two Fournisseurs rows, and the expected output takes the 14-digit one,
        ' 22222222200022, shown in groups of 3-3-3-5 as "222 222 222 00022". F1's flag 1 comes
        ' from StructureCCH_Administratif.
        E.Base_Access("BDD_Pilotage", "INSERT INTO StructureCCH VALUES ('VMO1', '111111111', '11111111100011');" &
                      "INSERT INTO StructureCCH_Administratif VALUES ('VMO1', 1);" &
                      "INSERT INTO Fournisseurs VALUES ('222222222', '22222222200022'); INSERT INTO Fournisseurs VALUES ('222222222', '2222')")
        Dim Mail_Log As String = Environment.GetEnvironmentVariable("MAIL_LOG")
        ' The length before the run, so that only mail written by this run is read below.
        Dim Avant As Long = New FileInfo(Mail_Log).Length

        General.main()

        Assert.Equal({"F1%Dupont SA%111111111%x%1%111 111 111 00011%dupont@x.fr", "F2%Martin%222222222%y%0%222 222 222 00022%"},
                     File.ReadAllLines(E.Dossier & "sage/destination/fochalbe.txt"))
        Assert.False(File.Exists(E.Dossier & "sage/source/fochalbe.txt"))
        ' The source is kept in a folder named by today's date in yyyy-MM-dd form.
        Assert.True(File.Exists(E.Dossier & "sage/sauvegarde/" & Format(Now, "yyyy-MM-dd") & "/fochalbe.txt"))
        ' A pause for the mail to reach the log file before it is read.
        Threading.Thread.Sleep(500)
        ' FileShare.ReadWrite lets the file be read while another process may still have it open
        ' for writing.
        Using Sr As New StreamReader(New FileStream(Mail_Log, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Sr.BaseStream.Position = Avant
            Dim Mail As String = Sr.ReadToEnd()
            Assert.Contains("Subject: Interfaces Sage", Mail)
            Assert.Contains("Fichier Signaletique Fournisseur source supprim", Mail)
        End Using

        ' An empty supplier file gives an empty output file, closed for the steps after it.
        File.WriteAllText(E.Dossier & "sage/source/fochalbe.txt", "")
        ' Runs the supplier step alone again, this time on the empty file.
        Sign_Four.Sign_Fournisseur()
        ' FileShare.None opens only if no other handle on the file is still open, which is how the
        ' test shows the output was closed.
        Using Sortie As New FileStream(E.Dossier & "sage/destination/fochalbe.txt", FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Equal(0L, Sortie.Length)
        End Using
    End Sub

    ''' <summary>A fixed-width client invoice line: header, total, then the VAT blocks of 42 characters.</summary>
    Private Shared Function Ligne_Client(ByVal Num As String, ByVal Ttc As String, ByVal Blocs As String()) As String
        ' Worked size: "FC0000001" (9 characters) plus the 26-character header text plus 45 spaces
        ' is 80, so Substring keeps it whole. Then 80 + 12 + 3 + 5 puts the first block at column
        ' 100.
        Return (Num & "ENTETE01A000001 15/06/2025" & Space(45)).Substring(0, 80) & Ttc.PadLeft(12) & "EUR" & Space(5) & String.Concat(Blocs)
    End Function

    Private Shared Function Bloc(ByVal Type As String, ByVal Taux As String, ByVal Tva As String, ByVal Ht As String, ByVal Ttc As String) As String
        ' 1 + 5 + 12 + 12 + 12 = 42 characters per block.
        Return Type & Taux.PadLeft(5) & Tva.PadLeft(12) & Ht.PadLeft(12) & Ttc.PadLeft(12)
    End Function

    <Fact>
    Public Sub Le_fichier_client_ecrit_entete_TVA_HT_et_le_bloc_D3E()
        Dim E As New Export("1")
        E.Base_Access("BDD_Compta", "INSERT INTO Compta_Facture_Client (Num_Facture, Num_Affaire, Type_Facture, Taux_TVA, Avoir) VALUES ('FC0000001', 'A000001', 'W', 20, '0');" &
                      "INSERT INTO Compta_Facture_Client (Num_Facture, Num_Affaire, Type_Facture, Taux_TVA, Avoir) VALUES ('FC0000002', 'A000001', 'W', 20, '0')")
        ' Type "2" at rate 20,00: VAT 20,00 on 100,00 HT, for 120,00 TTC.
        Dim Tva20 As String = Bloc("2", "20,00", "20,00", "100,00", "120,00")
        ' The first invoice ends right after its one block; the second has a fifth, D3E, block.
        File.WriteAllLines(E.Dossier & "sage/source/faccli.txt", {Ligne_Client("FC0000001", "120,00", {Tva20}),
                                                                  Ligne_Client("FC0000002", "125,00", {Tva20, Space(42), Space(42), Space(42), Bloc("0", "0,00", "0,00", "5,00", "5,00")})})

        ' The fifth block of FC0000002 begins at column 100 + 4 × 42 = 268. The expected lines
        ' show that the three blank blocks write nothing and the fifth adds an HT line of 5,00.
        ' Each output line is split on ";", and only fields 0, 5, 6, 10, 11 and 12 are kept for
        ' the comparison.
        FacClient.Parcourir_Fichier_FacClient(E.Dossier & "sage/source/faccli.txt")

        ' Piece, HT, TTC, VAT amount, account and side of each line written.
        Assert.Equal({"FC0000001;;120,00;;411100;D", "FC0000001;;;20,00;445720;C", "FC0000001;100,00;120,00;;706100;C",
                      "FC0000002;;125,00;;411100;D", "FC0000002;;;20,00;445720;C", "FC0000002;100,00;120,00;;706100;C", "FC0000002;5,00;5,00;;706100;C"},
                     File.ReadAllLines(Fichier_Fact_Client_Sortie).Select(Function(L) String.Join(";", L.Split(";"c).Where(Function(C, I) {0, 5, 6, 10, 11, 12}.Contains(I)))).ToArray())
    End Sub

    <Fact>
    Public Sub La_liste_des_affaires_d_un_jour_ecrit_axe_et_client_et_retient_le_client_une_fois()
        Dim E As New Export("1")
        ' A1 is signed on the day asked, while A9 is signed the day after and so is left out. S1
        ' enters through its service invoice of the same day.
        E.Base_Access("BDD_Pilotage", "INSERT INTO MSYS_Ref_semaine VALUES ('2026-12-10', 2026, 12, 10); INSERT INTO MSYS_Ref_semaine VALUES ('2026-12-11', 2026, 12, 11);" &
                      "INSERT INTO Chantier (Num_Affaire, Date_Sign_CH) VALUES ('A1', '2026-12-10'); INSERT INTO Chantier (Num_Affaire, Date_Sign_CH) VALUES ('A9', '2026-12-11');" &
                      "INSERT INTO Affaire_Travaux (Num_Affaire_Travaux, Num_Client, Num_Region, Type_Travaux_Habitat, RefOpe) VALUES ('A1', 'C1', '3', 'Rénovation', 'OP1');" &
                      "INSERT INTO Affaire_Service (Num_Affaire_Service, Num_Client, Num_Region, Type_Travaux_Habitat, RefOpe) VALUES ('S1', 'C1', '2', 'Bilan avant achat', 'OP2');" &
                      "INSERT INTO Facture_Client_Service VALUES ('S1', '2026-12-10');" &
                      "INSERT INTO Affaire_Mercatique VALUES ('A1', 'M.', 'Dupont', 'Jean'); INSERT INTO Affaire_Mercatique VALUES ('S1', 'M.', 'Dupont', 'Jean')")

        ' Region "3" with "Rénovation" becomes R3 and RENO, and region "2" with "Bilan avant
        ' achat" becomes R2 and BAA_.
        Liste_Affaires.Recuperer_Liste_Affaires("2026-12-10")

        ' Sorted because only the lines, not their order, are checked.
        Assert.Equal({"R2;BAA_;S1;OP2;C1;M.;Dupont;Jean", "R3;RENO;A1;OP1;C1;M.;Dupont;Jean"},
                     File.ReadAllLines(Fichier_Liste_Affaires_Sortie).OrderBy(Function(L) L).ToArray())
        ' C1 owns both affairs, yet MSYS_INTER_SAGE holds one row for it.
        Assert.Equal(1L, E.Pilotage("SELECT COUNT(*) FROM MSYS_INTER_SAGE WHERE Num_Client = 'C1'"))
    End Sub

    Private Shared Function Ligne_Eat(ByVal Siret As String, ByVal Piece As String, ByVal Type As String, ByVal Compte As String) As String
        ' Fields, counting from 0: siret, then "FAC-" and the piece, the date at 2, the piece at
        ' 6, the affair at 7, the kind at 8, the account at 11, an empty field at 12 and the date
        ' again at 18. Fields 2, 6, 7 and 8 are what the EAT procedures read, and 11 and 12 are
        ' what they rewrite.
        Return Siret & ";FAC-" & Piece & ";15/06/2025;;;;" & Piece & ";A1;" & Type & ";;;" & Compte & ";;;;;;;15/06/2025"
    End Function

    <Fact>
    Public Sub Le_fichier_partenaire_EAT_recoit_comptes_et_types_de_TVA()
        Dim E As New Export("1")
        ' Supplier 111111111 has flags 0, 0 and supplier 222222222 has flags 1, 0. Their expected
        ' types differ: "2" against "200".
        E.Base_Access("BDD_Compta", "INSERT INTO Compta_Affaire (Num_Affaire, Type_Affaire) VALUES ('A1', 'W');" &
                      "INSERT INTO Compta_Facture_Partenaire (Num_Piece, Num_Affaire, Taux_TVA) VALUES ('P1', 'A1', '20');" &
                      "INSERT INTO Compta_Facture_Partenaire (Num_Piece, Num_Affaire, Taux_TVA) VALUES ('P2', 'A1', '20');" &
                      "INSERT INTO Compta_Fournisseur VALUES ('111111111', 0, 0); INSERT INTO Compta_Fournisseur VALUES ('222222222', 1, 0)")
        File.WriteAllLines(Fichier_facPartenaireEat, {Ligne_Eat("11111111100011", "P1", "TTC", "401000"), Ligne_Eat("11111111100011", "P1", "TVA", "x"), Ligne_Eat("11111111100011", "P1", "HT", "x"),
                                                      Ligne_Eat("22222222200022", "P2", "TVA", "x"), Ligne_Eat("22222222200022", "P2", "HT", "x")})

        facPartenaireEat.Parcourir_Fichier_FacPartEat()

        Dim Lignes As String() = File.ReadAllLines(Fichier_facPartenaireEat)
        Assert.Equal(Ligne_Eat("11111111100011", "P1", "TTC", "401000"), Lignes(0))
        ' A standard partner: 20 % account and type; a subcontractor after 2013: reverse charge.
        Assert.Equal({"445620", "2", "604100", "2", "445621", "200", "604110", "200"},
                     Lignes.Skip(1).SelectMany(Function(L) L.Split(";"c).Skip(11).Take(2)).ToArray())
        ' Sortie no longer exists because it was moved over the input.
        Assert.False(File.Exists(Fichier_facPartenaireEat_Sortie))

        ' An empty file stays in place, empty.
        File.WriteAllText(Fichier_facPartenaireEat, "")
        ' An empty input still goes through create, delete and move, and ends as an empty file.
        facPartenaireEat.Parcourir_Fichier_FacPartEat()
        Assert.Equal("", File.ReadAllText(Fichier_facPartenaireEat))
        Assert.False(File.Exists(Fichier_facPartenaireEat_Sortie))
    End Sub

    <Fact>
    Public Sub Le_fichier_client_EAT_recoit_comptes_et_types_de_TVA()
        Dim E As New Export("1")
        ' Through the rate lookup, 20 gives "2", 5.5 gives "5" and 19.6 gives "3", the second
        ' field of each pair checked below.
        E.Base_Access("BDD_Compta", "INSERT INTO Compta_Facture_Client (Num_Facture, Num_Affaire, Type_Facture, Taux_TVA, Avoir) VALUES ('F1', 'A1', 'W', 20, '0');" &
                      "INSERT INTO Compta_Facture_Client (Num_Facture, Num_Affaire, Type_Facture, Taux_TVA, Avoir) VALUES ('F2', 'A1', 'W', 5.5, '1');" &
                      "INSERT INTO Compta_Facture_Client (Num_Facture, Num_Affaire, Type_Facture, Taux_TVA, Avoir) VALUES ('F3', 'A1', 'P', 19.6, '0')")
        File.WriteAllLines(Fichier_facClientEat, {Ligne_Eat("C1", "F1", "TTC", "411100"), Ligne_Eat("C1", "F1", "TVA", "x"), Ligne_Eat("C1", "F1", "HT", "x"),
                                                  Ligne_Eat("C1", "F2", "TVA", "x"), Ligne_Eat("C1", "F2", "HT", "x"),
                                                  Ligne_Eat("C1", "F3", "TVA", "x"), Ligne_Eat("C1", "F3", "HT", "x")})

        facClientEat.Parcourir_Fichier_FacCliEat()

        Dim Lignes As String() = File.ReadAllLines(Fichier_facClientEat)
        Assert.Equal(Ligne_Eat("C1", "F1", "TTC", "411100"), Lignes(0))
        ' An invoice at 20 % on a works affair; a credit note at 5,5 %; an invoice for damages at 19,6 %.
        Assert.Equal({"445720", "2", "706100", "2", "445705", "5", "709100", "5", "445719", "3", "706400", "3"},
                     Lignes.Skip(1).SelectMany(Function(L) L.Split(";"c).Skip(11).Take(2)).ToArray())
        ' The output was moved over the input.
        Assert.False(File.Exists(Fichier_facClientEat_Sortie))
    End Sub

    <Fact>
    Public Sub Un_log_trop_long_garde_ses_dernieres_lignes_entieres_et_recoit_la_nouvelle()
        Dim E As New Export("1")
        ' The first line of a log that does not exist yet creates it, with no message box waiting.
        File.Delete(E.Dossier & "Export_Sage.log")
        ' Runs on a background thread with a 30-second wait, so a blocking message box can neither
        ' hang the test nor keep the process alive.
        Dim Premiere As New Threading.Thread(Sub() Afficher_Erreur("premiere"))
        Premiere.IsBackground = True
        Premiere.Start()
        Dim Fini As Boolean = Premiere.Join(TimeSpan.FromSeconds(30))
        ' A message box left waiting is closed, so that the run can end.
        If Not Fini Then Application.OpenForms.Cast(Of Form)().ToList().ForEach(Sub(Boite) Boite.Invoke(Sub() Boite.Close()))
        Assert.True(Fini)
        Assert.EndsWith(" : premiere", File.ReadAllText(E.Dossier & "Export_Sage.log").TrimEnd())

        ' Each line is 18 characters plus its line end, so the 50 lines take at least 950 bytes.
        Dim Lignes As String() = Enumerable.Range(1, 50).Select(Function(I) "ligne " & I.ToString("00") & " : message").ToArray()
        File.WriteAllLines(E.Dossier & "Export_Sage.log", Lignes)
        ' This is below the log's size, so the next message must trim the log first.
        _MAX_SIZE_LOG_ = "800"

        Afficher_Erreur("nouvelle")

        ' Blank lines are dropped before comparing.
        Dim Log As String() = File.ReadAllLines(E.Dossier & "Export_Sage.log").Where(Function(L) L <> "").ToArray()
        Assert.EndsWith(" : nouvelle", Log.Last())
        Dim Gardees As String() = Log.Take(Log.Length - 1).ToArray()
        Assert.NotEmpty(Gardees)
        ' The kept lines must be the last lines of the old log, whole and in their order.
        Assert.Equal(Lignes.Skip(Lignes.Length - Gardees.Length), Gardees)
    End Sub

End Class
