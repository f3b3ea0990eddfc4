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
        Moteur.Parametres("INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Categorie_Facture, Libelle_Facture) VALUES ('5', 'Client', 1, 'Service', 'Bilan');" &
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
    Public Sub Les_montants_d_une_affaire_en_double_et_les_libelles_a_apostrophe()
        Dim M As New Moteur()
        M.Sources_A_Jour()
        ' A0000001 stands on two rows of HABAFFAIRE, with a contract each: one with no planned cost,
        ' then one of 1200 over two VAT lines. S0000001 is a service affair.
        M.Oracle("HABAFF", "INSERT INTO HABTYPTRAV VALUES (3, 'Cuisine'); INSERT INTO HABTYPTRAV VALUES (4, 'Salle d''eau');" &
                 "INSERT INTO HABAFFAIRE (AFFAIRE_ID, AFFAIRECLIENT, CLIENT, TYPTRAVRGPT_ID, CONTRAT_ID, FAISABCH) VALUES (1, 'A0000001', 'C1', 3, 10, 1);" &
                 "INSERT INTO HABAFFAIRE (AFFAIRE_ID, AFFAIRECLIENT, CLIENT, TYPTRAVRGPT_ID, CONTRAT_ID, FAISABCH) VALUES (2, 'A0000001', 'C1', 3, 11, 1);" &
                 "INSERT INTO HABAFFAIRE (AFFAIRE_ID, AFFAIRECLIENT, CLIENT, TYPTRAVRGPT_ID, TYPTRAVCCH_ID) VALUES (3, 'S0000001', 'C2', 4, 3);" &
                 "INSERT INTO HABCONTRAT (CONTRAT_ID, MTDEBOURSEPREVU, ACCEPTE) VALUES (10, 0, 0); INSERT INTO HABCONTRAT (CONTRAT_ID, MTDEBOURSEPREVU, ACCEPTE) VALUES (11, 1200, 0);" &
                 "INSERT INTO HABCONTRATMT (CONTRAT_ID, MTHT, TXTVA) VALUES (10, 100, 20); INSERT INTO HABCONTRATMT (CONTRAT_ID, MTHT, TXTVA) VALUES (11, 200, 20); INSERT INTO HABCONTRATMT (CONTRAT_ID, MTHT, TXTVA) VALUES (11, 300, 5.5);" &
                 "INSERT INTO HABMOTIF VALUES ('Trop cher', 7); INSERT INTO HABCONTRATEAT (CONTRATEAT_ID, AFFAIRE_ID, MOTIFREFUSCH) VALUES (5, 1, 7);" &
                 "INSERT INTO HABPROPOSITION (PROPOSITION_ID, AFFAIRE_ID) VALUES (1, 1);" &
                 "INSERT INTO HABHONORAIRE (HONORAIRE_ID, AFFAIRE_ID, FOURNISSEURID) VALUES (20, 1, '5'); INSERT INTO HABHONORAIRE (HONORAIRE_ID, HABHONOINIT_ID, NUMERO) VALUES (21, 20, 1)")
        ' Client invoices: products, a situation, and one linked to a study (EAT).
        M.Oracle("HABFACC", "INSERT INTO HABTYPFACTURESCLIENT VALUES ('Situation', 6); INSERT INTO HABTYPFACTURESCLIENT VALUES ('Facture Liée à EAT', 8);" &
                 "INSERT INTO HABFACTURECLIENTS (FACTURECLIENT_ID, TYPFACTURE_ID, AFFAIRECLIENT, LIBELLEFACTURE) VALUES (61, 6, 'A0000001', 'Facture produits');" &
                 "INSERT INTO HABFACTURECLIENTS (FACTURECLIENT_ID, TYPFACTURE_ID, AFFAIRECLIENT, LIBELLEFACTURE) VALUES (62, 6, 'A0000001', 'Situation 1');" &
                 "INSERT INTO HABFACTURECLIENTS (FACTURECLIENT_ID, TYPFACTURE_ID, AFFAIRECLIENT, LIBELLEFACTURE) VALUES (81, 8, 'A0000001', 'Etude');" &
                 "INSERT INTO HABFACTCLIENTMTS (FACTURECLIENT_ID, MTHT) VALUES (61, 50); INSERT INTO HABFACTCLIENTMTS (FACTURECLIENT_ID, MTHT) VALUES (62, 1000); INSERT INTO HABFACTCLIENTMTS (FACTURECLIENT_ID, MTHT) VALUES (81, 300)")
        ' Partner invoices of types 4 and 3, none of them a product, central or free invoice.
        M.Oracle("HABFACF", "INSERT INTO HABFACTUREFOURS (FACTUREFOUR_ID, TYPFACTURE_ID, AFFAIRECLIENT, NUMPIECE, MTHT) VALUES (41, 4, 'A0000001', 'P41', 70);" &
                 "INSERT INTO HABFACTUREFOURS (FACTUREFOUR_ID, TYPFACTURE_ID, AFFAIRECLIENT, NUMPIECE, MTHT) VALUES (42, 4, 'S0000001', 'P42', 80);" &
                 "INSERT INTO HABFACTUREFOURS (FACTUREFOUR_ID, TYPFACTURE_ID, AFFAIRECLIENT, MTHT) VALUES (31, 3, 'A0000001', 20)")
        Moteur.Parametres("INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Libelle_Type_Facture) VALUES ('6', 'Client', 0, 'Situation');" &
                          "INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Libelle_Type_Facture) VALUES ('8', 'Client', 0, 'Facture Liée à EAT');" &
                          "INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Categorie_Facture, Libelle_Facture_A_Exclure) VALUES ('4', 'Partenaire', 0, 'Centrale d''achat', 'Salle d''eau');" &
                          "INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Categorie_Facture, Libelle_Facture) VALUES ('4', 'Partenaire', 1, 'Maîtrise d''oeuvre', 'Salle d''eau');" &
                          "INSERT INTO Param_Facture (Type_Facture_ID, Facture, Facture_Service, Categorie_Facture) VALUES ('3', 'Partenaire', 1, 'Sous-traitance');" &
                          "INSERT INTO Param_Affaire (Type_Affaire, Type_Travaux) VALUES (1, '3'); INSERT INTO Param_Affaire (Type_Affaire, Type_Travaux) VALUES (2, '4')")

        M.Lancer(5)

        Assert.Empty(M.Travaux.Where(Function(T) T.EndsWith("False")))
        ' The service affair's second work type comes through its alias.
        Assert.Equal({"S0000001;Cuisine"}, Moteur.Entrepot("SELECT Num_Affaire_Service + ';' + Type_Travaux_CCH FROM Affaire_Service").ToArray())
        ' The contract's planned cost counts once, not once per VAT line.
        Assert.Equal({1200.0}, Moteur.Entrepot("SELECT SUM(Debourse_prevu) FROM Contrat_Avenant WHERE Modele = 'Contrat'").ToArray())
        ' Each of the affair's rows in Chantier takes its product amount off once; the invoice linked
        ' to EAT stays out of the client total; the partner amounts with no invoice stay at 0.
        Assert.Equal({"-50;1000;0"}, Moteur.Entrepot("SELECT DISTINCT CAST(CAST(Contrat_Signe_Clt_CH AS int) AS varchar) + ';' + CAST(CAST(Facture_Client_Total AS int) AS varchar) + ';' + CAST(CAST(Facture_Partenaire_Produit + Facture_Partenaire_Libre + Facture_Partenaire_DEEE AS int) AS varchar) FROM Chantier WHERE Num_Affaire = 'A0000001'").ToArray())
        ' Categories keep their apostrophe, and no leading blank.
        Assert.Equal({"Centrale d'achat"}, Moteur.Entrepot("SELECT Categorie_Facture FROM Facture_Partenaire_Travaux").ToArray())
        Assert.Equal({"Maîtrise d'oeuvre", "Sous-traitance"}, Moteur.Entrepot("SELECT Categorie_Facture FROM Facture_Partenaire_Service ORDER BY Categorie_Facture").ToArray())
        Assert.Equal({"Trop cher"}, Moteur.Entrepot("SELECT Motif_Refus_CH FROM Contrat_EAT").ToArray())
        Assert.Equal({0.0}, Moteur.Entrepot("SELECT Montant_Travaux_TTC FROM Proposition").ToArray())
        ' The supplier's fee amendment is loaded.
        Assert.Equal({"A0000001;H"}, Moteur.Entrepot("SELECT Num_Affaire + ';' + Type_Debourses FROM Debourses WHERE OS_Initial_ID = '20'").ToArray())
    End Sub

    <Fact>
    Public Sub Le_statut_d_une_structure_vient_de_ses_moach_jusqu_a_la_derniere_ligne()
        Dim M As New Moteur()
        M.Sources_A_Jour()
        ' Sorted by structure, descending: MOE4 alone, MOE3 alone with a status that has no label,
        ' MOE2's two rows, then MOE1 alone on the last row.
        M.Oracle("HABFOU", "INSERT INTO HABSTRUCTURECCH (STRUCTURE_ID, NUMSTRUCTURE) VALUES (1, 'MOE1'); INSERT INTO HABSTRUCTURECCH (STRUCTURE_ID, NUMSTRUCTURE) VALUES (2, 'MOE2');" &
                 "INSERT INTO HABSTRUCTURECCH (STRUCTURE_ID, NUMSTRUCTURE) VALUES (3, 'MOE3'); INSERT INTO HABSTRUCTURECCH (STRUCTURE_ID, NUMSTRUCTURE) VALUES (4, 'MOE4');" &
                 "INSERT INTO HABSTATUT VALUES ('Actif', 1); INSERT INTO HABSTATUT VALUES ('Radié', 2); INSERT INTO HABSTATUT VALUES ('Radiation en cours', 4);" &
                 "INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE) VALUES (11, 1, 1, 0);" &
                 "INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE) VALUES (21, 2, 4, 0); INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE, NUMMOACH) VALUES (22, 2, 2, 1, 'M22');" &
                 "INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE) VALUES (31, 3, 9, 1); INSERT INTO HABMOACH (MOACH_ID, STRUCTURE_ID, STATUT_ID, SIGNATAIRE) VALUES (41, 4, 1, 0);" &
                 "INSERT INTO HABCONTRATPART (CONTRATPART_ID, STRUCTURE_ID, DATDEBCONTRATPART) VALUES (1, 2, '2020-01-13')")

        M.Lancer(5)

        Assert.Contains("Main_StructureCCH : True", M.Travaux)
        Assert.Equal({"MOE1;Actif;0", "MOE2;Radiation en cours;1", "MOE3;;1", "MOE4;Actif;0"}, Moteur.Entrepot("SELECT Num_Structure + ';' + Statut + ';' + CAST(Moach_Signataire AS varchar) FROM StructureCCH ORDER BY Num_Structure").ToArray())
        ' The signing manager's partnership has begun and has no end date.
        Assert.Equal({"M22"}, Moteur.Entrepot("SELECT Num_Moach FROM Moach WHERE Date_Debut_Partenariat = '2020-01-13' AND Date_Fin_Partenariat IS NULL").ToArray())
        Assert.DoesNotContain("MOACH_TO_MOE", File.ReadAllText(Path.Combine(M.Dossier, "etl.log")))
    End Sub

End Class
