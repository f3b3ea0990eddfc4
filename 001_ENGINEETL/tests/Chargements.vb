Imports System.IO
Imports System.Linq
Imports Mono.Data.Sqlite

Public Class Chargements_Tests

    <Fact>
    Public Sub Un_passage_remplit_l_entrepot_puis_le_transfert_copie_dans_Pilotage()
        Dim M As New Moteur()
        M.Sources_A_Jour()
        ' declare / EXEC OPENQUERY(SS_HABICOPY): Produit_Torvevan joins the order to its affair.
        ' Affaire_Mercatique: of its optional sides the affair matches only its support; Affaire_Travaux
        ' takes it through its work type 3.
        M.Oracle("HABAFF", "INSERT INTO HABAFFAIRE (AFFAIRE_ID, AFFAIRECLIENT, CODSUPPORT_ID, TYPDOMICIL_ID, MEDIA_ID, TYPTRAVRGPT_ID, CLIENT, REFOPE) VALUES (1, 'A0000001', 7, 99, 99, 3, 'C1', 'OP1');" &
                 "INSERT INTO HABPRODCAMIF (PRODCAMIF_ID, AFFAIRE_ID, MTHT, MTTTC, TXTVA, NUMCOMMANDE, DATCOMMANDE) VALUES (11, 1, 100, 120, 20, 'CMD1', '2026-01-05');" &
                 "INSERT INTO HABPRODCAMIF (PRODCAMIF_ID, AFFAIRE_ID, MTHT, MTTTC, TXTVA, NUMCOMMANDE, DATCOMMANDE) VALUES (12, 9, 50, 60, 20, 'CMD9', '2026-01-06')")
        ' SELECT * INTO from SS_TELRIRIA: COD_Support copies HABCODSUPPORT.
        M.Oracle("HABAFF", "INSERT INTO HABCODSUPPORT (CODSUPPORT_ID, LIBELLE, CODAPPEL) VALUES (7, 'Salon', 'FV01')")
        ' Param_Facture rows drive Facture_Client_Service (type 5) and Facture_Client_Travaux (type 6),
        ' which brings the affair, with no contract, into Chantier.
        M.Oracle("HABFACC", "INSERT INTO HABTYPFACTURESCLIENT (TYPFACTURE_ID, LIBELLETYPFACTURE) VALUES (5, 'Service');" &
                 "INSERT INTO HABTYPFACTURESCLIENT (TYPFACTURE_ID, LIBELLETYPFACTURE) VALUES (6, 'Situation');" &
                 "INSERT INTO HABFACTURECLIENTS (FACTURECLIENT_ID, TYPFACTURE_ID, AFFAIRECLIENT, NUMFACTURECLIENT) VALUES (51, 5, 'A0000001', 'FC51');" &
                 "INSERT INTO HABFACTURECLIENTS (FACTURECLIENT_ID, TYPFACTURE_ID, AFFAIRECLIENT, NUMFACTURECLIENT) VALUES (61, 6, 'A0000001', 'FC61');" &
                 "INSERT INTO HABFACTCLIENTMTS (FACTURECLIENT_ID, MTHT, TAUXTVA, MTTTC) VALUES (51, 100, 20, 120);" &
                 "INSERT INTO HABFACTCLIENTMTS (FACTURECLIENT_ID, MTHT, TAUXTVA, MTTTC) VALUES (61, 10, 20, 12)")
        Moteur.Entrepot("DROP TABLE IF EXISTS Param_Facture; DROP TABLE IF EXISTS Param_Affaire; DROP TABLE IF EXISTS Param_Penalite;" &
                        File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Parametres.sql")) &
                        "INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Categorie_Facture, Libelle_Facture) VALUES ('5', 'Client', 1, 'Service', 'Bilan');" &
                        "INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Libelle_Type_Facture) VALUES ('6', 'Client', 0, 'Situation');" &
                        "INSERT INTO Param_Affaire (Type_Affaire, Type_Travaux) VALUES (1, '3')")

        ' The second run works over the warehouse of the first.
        M.Lancer(5)
        M.Lancer(5)

        ' Every one of the 44 loads ends True on both runs.
        Assert.Equal(88, M.Travaux.Where(Function(T) T.EndsWith("True")).Count())
        Assert.Equal({"Salon"}, Moteur.Entrepot("SELECT Libelle_Code_Support FROM Affaire_Mercatique WHERE Num_Affaire = 'A0000001' AND Media IS NULL AND Mode_Occupation IS NULL").ToArray())
        Assert.Equal({"A0000001;C1;OP1"}, Moteur.Entrepot("SELECT Num_Affaire + ';' + Num_Client + ';' + RefOpe FROM Chantier WHERE Type_Travaux_Contrat IS NULL").ToArray())

        Assert.Contains("Main_Produit_Torvevan : True", M.Travaux)
        Assert.Equal({"A0000001;120;CMD1"}, Moteur.Entrepot("SELECT Num_Affaire + ';' + CAST(CAST(Montant_TTC AS int) AS varchar) + ';' + Num_Commande FROM Produit_Torvevan").ToArray())
        Assert.Equal({"7;Salon;FV01"}, Moteur.Entrepot("SELECT CAST(CODSUPPORT_ID AS varchar) + ';' + LIBELLE + ';' + CODAPPEL FROM COD_Support").ToArray())
        Assert.Contains("Main_Facture_Client_Service : True", M.Travaux)
        Assert.Equal({"FC51"}, Moteur.Entrepot("SELECT Num_Facture FROM Facture_Client_Service").ToArray())

        Dim Pilotage As String = Path.Combine(M.Dossier, "BDD_Pilotage.mdb")
        M.Transferer(Pilotage)

        Assert.Contains("Transfert_Access : True", M.Travaux)
        Using Cn As New SqliteConnection("Data Source=" & Pilotage)
            Cn.Open()
            Assert.Equal("CMD1", New SqliteCommand("SELECT Num_Commande FROM Produit_Torvevan", Cn).ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub Le_statut_d_une_structure_vient_de_ses_moach_jusqu_a_la_derniere_ligne()
        Dim M As New Moteur()
        M.Sources_A_Jour()
        ' Sorted by structure, descending: MOE2's two rows, then MOE1 alone on the last row.
        M.Oracle("HABFOU", "INSERT INTO HABSTRUCTURECCH (STRUCTURE_ID, NUMSTRUCTURE) VALUES (1, 'MOE1'); INSERT INTO HABSTRUCTURECCH (STRUCTURE_ID, NUMSTRUCTURE) VALUES (2, 'MOE2');" &
                 "INSERT INTO HABSTATUT VALUES ('Actif', 1); INSERT INTO HABSTATUT VALUES ('Radié', 2); INSERT INTO HABSTATUT VALUES ('Radiation en cours', 4);" &
                 "INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE) VALUES (11, 1, 1, 0);" &
                 "INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE) VALUES (21, 2, 4, 0); INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE) VALUES (22, 2, 2, 1)")

        M.Lancer(5)

        Assert.Contains("Main_StructureCCH : True", M.Travaux)
        Assert.Equal({"MOE1;Actif;0", "MOE2;Radiation en cours;1"}, Moteur.Entrepot("SELECT Num_Structure + ';' + Statut + ';' + CAST(Moach_Signataire AS varchar) FROM StructureCCH ORDER BY Num_Structure").ToArray())
        Assert.DoesNotContain("MOACH_TO_MOE", File.ReadAllText(Path.Combine(M.Dossier, "etl.log")))
    End Sub

End Class
