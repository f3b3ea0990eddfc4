' Fills the local Debourses table from the SS_HABICOPY linked server in five loads: initial
' service orders, amended orders, central purchasing products, fees, and amended fees. Each method
' builds one T-SQL batch in the shared ChaineSQL field. The batch wraps a remote SELECT in
' OPENQUERY and inserts its rows by position. The method then runs UPDATEs that fill the columns
' the insert left NULL. Most labelling UPDATEs match only rows whose column is still NULL, so each
' load's labels land on the rows it just added, and OS has to run before the others. Each method
' reports progress through Send_Message, logs any exception and returns False.
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO

Imports ETL_FCT_GENE


Partial Public Class MainApp

    'DECLARATION

    'declaration des evenements

#Region "Debourses"
    ''' <summary>
    ''' Loads only initial service orders, those whose OSINITIAL_ID is null. It then stamps type
    ''' 'OS' and os_modificatif 0 with no WHERE clause, so any rows already in Debourses from the
    ''' other loaders would be relabelled too.
    ''' </summary>
    Private Function OS() As Boolean
        Try

            ' The batch first stores the remote query text in @MyString. It then replaces
            ' @MyString with an INSERT whose source is OPENQUERY over that text. REPLACE doubles
            ' every single quote so the query can sit inside the quoted OPENQUERY argument; a
            ' remote literal 'x' becomes ''x''.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAFF.HABORDSERVICE.NOMLOT, HABAFF.HABORDSERVICE.ARTISANCH, "
            ChaineSQL += "HABAFF.HABORDSERVICE.DATSIGNOS, HABAFF.HABORDSERVICE.OSSIGNE, HABAFF.HABORDSERVICE.TXAVCMT, HABAFF.HABTYPMARCHE.LIBELLE, "
            ChaineSQL += "HABAFF.HABORDRESERVICEMT.MTHT, HABAFF.HABORDRESERVICEMT.TXTVA, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABORDSERVICE.ORDSERVICE_ID "
            ' The LEFT joins keep orders that have no market type or amount row, leaving LIBELLE
            ' or MTHT NULL. The INNER join drops orders whose affair is missing. An order with
            ' several amount rows yields one Debourses row for each.
            ChaineSQL += "FROM ((HABAFF.HABORDSERVICE LEFT JOIN HABAFF.HABTYPMARCHE ON HABAFF.HABORDSERVICE.TYPMARCHE_ID = HABAFF.HABTYPMARCHE.TYPMARCHE_ID) "
            ChaineSQL += "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABORDSERVICE.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABORDRESERVICEMT ON HABAFF.HABORDSERVICE.ORDSERVICE_ID = HABAFF.HABORDRESERVICEMT.ORDSERVICE_ID "
            ChaineSQL += "WHERE HABAFF.HABORDSERVICE.OSINITIAL_ID Is Null' "
            ' SELECT * maps the remote columns onto this list by position, so both orders must
            ' match: NOMLOT to Nom_Lot, ARTISANCH to Fournisseur_ID, DATSIGNOS to
            ' Date_Signature_OS, and so on down to ORDSERVICE_ID to Debourses_ID.
            ChaineSQL += "set @MyString =  N' INSERT INTO Debourses ( Nom_Lot, Fournisseur_ID, Date_Signature_OS, Os_Signe, "
            ChaineSQL += "Taux_Avancement_Lot, Libelle_Type_Marche, Montant_HT, Taux_TVA, Num_Affaire, Debourses_ID) "
            ' The tripled quotes close the outer literal around the concatenation, so the executed
            ' text reads OPENQUERY(SS_HABICOPY,'...') with the escaped query in between.
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Debourses : Données récupèrées 1/5")

            'modif des champs 
            ChaineSQL = "UPDATE Debourses SET Type_Debourses='OS', os_modificatif=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'supprimer les valeurs vide
            ChaineSQL = "UPDATE Debourses SET Montant_HT=0 WHERE Montant_HT IS NULL"
            ' These defaults filter only on NULL, so they reach every row in the table, not just
            ' this load's rows. NULL amounts from the LEFT JOIN become 0 and NULL suppliers become
            ' an empty string.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Debourses SET fournisseur_id='' WHERE fournisseur_id IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            Return True

        Catch ex As Exception
            ' Statements sent before the failing one are not undone here. The caller only receives
            ' False, while the message goes to the event and to the log file through
            ' Afficher_Erreur.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("OS:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads amended service orders, meaning rows whose OSINITIAL_ID points at another order. That
    ''' initial order (HABORDSERVICE_1) supplies the affair. Lot, supplier, dates, amount and market
    ''' type come from the amendment itself.
    ''' </summary>
    Private Function OS_Modif() As Boolean
        Try

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAFF.HABORDSERVICE.NOMLOT, HABAFF.HABORDSERVICE.ARTISANCH, "
            ChaineSQL += "HABAFF.HABORDSERVICE.DATSIGNOS, HABAFF.HABORDSERVICE.OSSIGNE, HABAFF.HABORDSERVICE.TXAVCMT, HABAFF.HABTYPMARCHE.LIBELLE, "
            ' Unlike OS, no VAT rate is selected, so Taux_TVA stays NULL for these rows.
            ' OSINITIAL_ID fills OS_Initial_ID, placed before ORDSERVICE_ID to match the column
            ' list.
            ChaineSQL += "HABAFF.HABORDRESERVICEMT.MTHT, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABORDSERVICE.OSINITIAL_ID, HABAFF.HABORDSERVICE.ORDSERVICE_ID "
            ' The INNER self-join keeps only amendments whose initial order exists in the remote
            ' table.
            ChaineSQL += "FROM (((HABAFF.HABORDSERVICE INNER JOIN HABAFF.HABORDSERVICE HABORDSERVICE_1 "
            ChaineSQL += "ON HABAFF.HABORDSERVICE.OSINITIAL_ID = HABORDSERVICE_1.ORDSERVICE_ID) "
            ChaineSQL += "INNER JOIN HABAFF.HABAFFAIRE ON HABORDSERVICE_1.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABORDRESERVICEMT ON HABAFF.HABORDSERVICE.ORDSERVICE_ID = HABAFF.HABORDRESERVICEMT.ORDSERVICE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABTYPMARCHE ON HABAFF.HABORDSERVICE.TYPMARCHE_ID = HABAFF.HABTYPMARCHE.TYPMARCHE_ID' "
            ChaineSQL += "set @MyString =  N' INSERT INTO Debourses ( Nom_Lot, Fournisseur_ID, Date_Signature_OS, Os_Signe, "
            ChaineSQL += "Taux_Avancement_Lot, Libelle_Type_Marche, Montant_HT, Num_Affaire, OS_Initial_ID, Debourses_ID ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Debourses : Données récupèrées 2/5")

            'modif des champs 
            ChaineSQL = "UPDATE Debourses SET Type_Debourses='OS' WHERE Type_Debourses IS NULL"
            ' Rows from OS already carry 'OS', so the NULL filter limits this label to rows this
            ' method just inserted.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Setting 1 here, while OS rows were given 0, is what tells amended orders apart from
            ' initial ones inside the 'OS' type.
            ChaineSQL = "UPDATE Debourses SET os_modificatif=1 WHERE os_modificatif IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'supprimer les valeurs vide
            ChaineSQL = "UPDATE Debourses SET Montant_HT=0 WHERE Montant_HT IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Debourses SET fournisseur_id='' WHERE fournisseur_id IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("OS_Modif:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads central purchasing products: supplier, amount, VAT and affair for each product, with
    ''' PRODCENTACHAT_ID stored as Debourses_ID. Lot, dates and market type are not inserted and
    ''' stay NULL.
    ''' </summary>
    Private Function Produit_Central() As Boolean
        Try
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABAFF.HABPRODCENTACHAT.FOURPRODUITCH, HABAFF.HABPRODCENTACHATMT.MTHT, HABAFF.HABPRODCENTACHATMT.TXTVA, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABPRODCENTACHAT.PRODCENTACHAT_ID "
            ChaineSQL += "FROM (HABAFF.HABPRODCENTACHAT LEFT JOIN HABAFF.HABPRODCENTACHATMT ON HABAFF.HABPRODCENTACHAT.PRODCENTACHAT_ID = HABAFF.HABPRODCENTACHATMT.PRODCENTACHAT_ID) "
            ChaineSQL += "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABPRODCENTACHAT.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID' "
            ChaineSQL += "set @MyString =  N' INSERT INTO Debourses ( Fournisseur_ID, Montant_HT, Taux_TVA, Num_Affaire, Debourses_ID ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Debourses : Données récupèrées 3/5")

            ' Only the rows inserted by this method still have NULL type and os_modificatif, so
            ' 'CA' and 0 land on them alone.
            ChaineSQL = "UPDATE Debourses SET Type_Debourses='CA' WHERE Type_Debourses IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Debourses SET os_modificatif=0 WHERE os_modificatif IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'supprimer les valeurs vide
            ChaineSQL = "UPDATE Debourses SET Montant_HT=0 WHERE Montant_HT IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Debourses SET fournisseur_id='' WHERE fournisseur_id IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' This default filters only on a NULL label. It therefore also reaches earlier OS rows
            ' whose LEFT JOIN found no market type.
            ChaineSQL = "UPDATE Debourses SET libelle_type_marche='Contrat' WHERE libelle_type_marche IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Produit_Central:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads fees with TYPHONO = 1 in two passes split on FOURNISSEURID being NULL or not, so each
    ''' fee row matches only one pass. Without a supplier, the structure is found through the
    ''' affair's CCHAFFAIRE. With one, it is found through the fee's NUMSTRUCTUREFOURNISSEUR.
    ''' </summary>
    Private Function Honoraires() As Boolean
        Try

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, HABFOU.HABSTRUCTURECCH.SIREN, HABFOU.HABSTRUCTURECCH.RAISONSOCIALE, "
            ChaineSQL += "HABAFF.HABTYPMARCHE.LIBELLE, HABAFF.HABHONORAIREMT.MTHT,  HABAFF.HABHONORAIREMT.TXTVA, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABHONORAIRE.HONORAIRE_ID "
            ChaineSQL += " , HABAFF.HABHONORAIRE.DATEVALIDATION, HABAFF.HABHONORAIRE.VALIDER, HABAFF.HABHONORAIRE.NUMERO, HABAFF.HABHONORAIRE.HABHONOINIT_ID "
            ' The first pass links the affair through HABAFFAIRE.HONORAIRE_ID, the second through
            ' the fee's AFFAIRE_ID. Both are LEFT joins, so a fee with no matching affair is still
            ' inserted, with a NULL Num_Affaire.
            ChaineSQL += "FROM (((HABAFF.HABHONORAIRE LEFT JOIN HABAFF.HABAFFAIRE ON HABAFF.HABHONORAIRE.HONORAIRE_ID = HABAFF.HABAFFAIRE.HONORAIRE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABTYPMARCHE ON HABAFF.HABHONORAIRE.TYPMARCHE_ID = HABAFF.HABTYPMARCHE.TYPMARCHE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABHONORAIREMT ON HABAFF.HABHONORAIRE.HONORAIRE_ID = HABAFF.HABHONORAIREMT.HONORAIRE_ID) "
            ChaineSQL += "LEFT JOIN HABFOU.HABSTRUCTURECCH ON HABAFF.HABAFFAIRE.CCHAFFAIRE = HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE"
            ChaineSQL += " WHERE HABAFF.HABHONORAIRE.TYPHONO=1 AND HABAFF.HABHONORAIRE.FOURNISSEURID IS NULL' "
            ' Fee fields are reused in the order-shaped columns by position: DATEVALIDATION goes
            ' to Date_Signature_OS, VALIDER to OS_Signe, NUMERO to OS_Modificatif and
            ' HABHONOINIT_ID to OS_Initial_ID.
            ChaineSQL += "set @MyString =  N' INSERT INTO Debourses ( Structure_ID, Siren, Raison_Sociale, Libelle_Type_Marche, "
            ChaineSQL += "Montant_HT, Taux_TVA, Num_Affaire, Debourses_ID, Date_Signature_OS, OS_Signe, OS_Modificatif, OS_Initial_ID ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            '--------------------------------------------

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += " SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID,"
            ChaineSQL += " HABFOU.HABSTRUCTURECCH.SIREN,"
            ChaineSQL += " HABFOU.HABSTRUCTURECCH.RAISONSOCIALE,"
            ChaineSQL += " HABAFF.HABTYPMARCHE.LIBELLE,"
            ChaineSQL += " HABAFF.HABHONORAIREMT.MTHT,"
            ChaineSQL += " HABAFF.HABHONORAIREMT.TXTVA,"
            ChaineSQL += " HABAFF.HABAFFAIRE.AFFAIRECLIENT,"
            ChaineSQL += " HABAFF.HABHONORAIRE.HONORAIRE_ID,"
            ChaineSQL += " HABAFF.HABHONORAIRE.DATEVALIDATION,"
            ChaineSQL += " HABAFF.HABHONORAIRE.VALIDER,"
            ChaineSQL += " HABAFF.HABHONORAIRE.NUMERO,"
            ChaineSQL += " HABAFF.HABHONORAIRE.HABHONOINIT_ID"
            ChaineSQL += " FROM (((HABAFF.HABHONORAIRE"
            ChaineSQL += " LEFT JOIN HABAFF.HABAFFAIRE"
            ChaineSQL += " ON HABAFF.HABHONORAIRE.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID)"
            ChaineSQL += " LEFT JOIN HABAFF.HABTYPMARCHE"
            ChaineSQL += " ON HABAFF.HABHONORAIRE.TYPMARCHE_ID = HABAFF.HABTYPMARCHE.TYPMARCHE_ID)"
            ChaineSQL += " LEFT JOIN HABAFF.HABHONORAIREMT"
            ChaineSQL += " ON HABAFF.HABHONORAIRE.HONORAIRE_ID = HABAFF.HABHONORAIREMT.HONORAIRE_ID)"
            ChaineSQL += " LEFT JOIN HABFOU.HABSTRUCTURECCH"
            ChaineSQL += " ON HABAFF.HABHONORAIRE.NUMSTRUCTUREFOURNISSEUR = HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE"
            ' The closing quote here ends the remote query text, just as the trailing quote does
            ' in the first pass.
            ChaineSQL += " WHERE HABAFF.HABHONORAIRE.TYPHONO = 1 AND HABAFF.HABHONORAIRE.FOURNISSEURID IS NOT NULL'"
            ChaineSQL += "set @MyString =  N' INSERT INTO Debourses ( Structure_ID, Siren, Raison_Sociale, Libelle_Type_Marche, "
            ChaineSQL += "Montant_HT, Taux_TVA, Num_Affaire, Debourses_ID, Date_Signature_OS, OS_Signe, OS_Modificatif, OS_Initial_ID ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)


            RaiseEvent Send_Message("Debourses : Données récupèrées 4/5")

            'modif des champs 
            ChaineSQL = "UPDATE Debourses SET Type_Debourses='H' WHERE Type_Debourses IS NULL"
            ' Type 'H' reaches the rows from both passes, whose type was left NULL. os_modificatif
            ' becomes 0 only where NUMERO was NULL; otherwise NUMERO's value stays. Fournisseur_ID
            ' is not inserted and not defaulted here, so it stays NULL on these rows.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Debourses SET os_modificatif=0 WHERE os_modificatif IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'supprimer les valeurs vide
            ChaineSQL = "UPDATE Debourses SET Montant_HT=0 WHERE Montant_HT IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Only the two fee loaders raise Statut_Actu in addition to Send_Message.
            RaiseEvent Statut_Actu("Debourses : Modif Champs 4/5")

            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Honoraires:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads amended fees. HABHONORAIRE2 is a fee whose HABHONOINIT_ID points at the initial fee.
    ''' Affair and structure come from the initial fee, while market type, amount, VAT and
    ''' validation fields come from the amendment. The INNER join drops initial fees that have no
    ''' amendment.
    ''' </summary>
    Private Function Honoraires_Mod() As Boolean
        Try

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += "SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, HABFOU.HABSTRUCTURECCH.SIREN, HABFOU.HABSTRUCTURECCH.RAISONSOCIALE, "
            ' Debourses_ID receives the initial fee's HONORAIRE_ID. OS_Initial_ID receives
            ' HABHONOINIT_ID, which the join makes equal to it. So an initial fee with two
            ' amendments yields two rows sharing that id and differing in amount and NUMERO.
            ChaineSQL += "HABAFF.HABTYPMARCHE.LIBELLE, HABAFF.HABHONORAIREMT.MTHT,  HABAFF.HABHONORAIREMT.TXTVA, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABHONORAIRE.HONORAIRE_ID "
            ChaineSQL += " , HABHONORAIRE2.DATEVALIDATION, HABHONORAIRE2.VALIDER, HABHONORAIRE2.NUMERO, HABHONORAIRE2.HABHONOINIT_ID "
            ChaineSQL += "FROM ((((HABAFF.HABHONORAIRE LEFT JOIN HABAFF.HABAFFAIRE ON HABAFF.HABHONORAIRE.HONORAIRE_ID = HABAFF.HABAFFAIRE.HONORAIRE_ID) "
            ChaineSQL += " INNER JOIN HABAFF.HABHONORAIRE HABHONORAIRE2 ON HABHONORAIRE2.HABHONOINIT_ID=HABAFF.HABHONORAIRE.HONORAIRE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABTYPMARCHE ON HABHONORAIRE2.TYPMARCHE_ID = HABAFF.HABTYPMARCHE.TYPMARCHE_ID) "
            ChaineSQL += "LEFT JOIN HABAFF.HABHONORAIREMT ON HABHONORAIRE2.HONORAIRE_ID = HABAFF.HABHONORAIREMT.HONORAIRE_ID) "
            ChaineSQL += "LEFT JOIN HABFOU.HABSTRUCTURECCH ON HABAFF.HABAFFAIRE.CCHAFFAIRE = HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE WHERE HABAFF.HABHONORAIRE.FOURNISSEURID IS NULL' "
            ChaineSQL += "set @MyString =  N' INSERT INTO Debourses ( Structure_ID, Siren, Raison_Sociale, Libelle_Type_Marche, "
            ChaineSQL += "Montant_HT, Taux_TVA, Num_Affaire, Debourses_ID, Date_Signature_OS, OS_Signe, OS_Modificatif, OS_Initial_ID ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ChaineSQL += " SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID,"
            ChaineSQL += " HABFOU.HABSTRUCTURECCH.SIREN,"
            ChaineSQL += " HABFOU.HABSTRUCTURECCH.RAISONSOCIALE,"
            ChaineSQL += " HABAFF.HABTYPMARCHE.LIBELLE,"
            ChaineSQL += " HABAFF.HABHONORAIREMT.MTHT,"
            ChaineSQL += "  HABAFF.HABHONORAIREMT.TXTVA,"
            ChaineSQL += " HABAFF.HABAFFAIRE.AFFAIRECLIENT,"
            ChaineSQL += " HABAFF.HABHONORAIRE.HONORAIRE_ID,"
            ChaineSQL += " HABHONORAIRE2.DATEVALIDATION,"
            ChaineSQL += " HABHONORAIRE2.VALIDER,"
            ChaineSQL += " HABHONORAIRE2.NUMERO,"
            ChaineSQL += " HABHONORAIRE2.HABHONOINIT_ID"
            ChaineSQL += " FROM ((((HABAFF.HABHONORAIRE"
            ChaineSQL += " LEFT JOIN HABAFF.HABAFFAIRE"
            ChaineSQL += " ON HABAFF.HABHONORAIRE.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID)"
            ChaineSQL += " INNER JOIN HABAFF.HABHONORAIRE HABHONORAIRE2"
            ChaineSQL += " ON HABHONORAIRE2.HABHONOINIT_ID = HABAFF.HABHONORAIRE.HONORAIRE_ID)"
            ChaineSQL += " LEFT JOIN HABAFF.HABTYPMARCHE"
            ChaineSQL += " ON HABHONORAIRE2.TYPMARCHE_ID = HABAFF.HABTYPMARCHE.TYPMARCHE_ID)"
            ChaineSQL += " LEFT JOIN HABAFF.HABHONORAIREMT"
            ChaineSQL += " ON HABHONORAIRE2.HONORAIRE_ID = HABAFF.HABHONORAIREMT.HONORAIRE_ID)"
            ChaineSQL += " LEFT JOIN HABFOU.HABSTRUCTURECCH"
            ' In this pass the structure is matched by STRUCTURE_ID against the initial fee's
            ' FOURNISSEURID, not by NUMSTRUCTURE as in Honoraires.
            ChaineSQL += " ON HABFOU.HABSTRUCTURECCH.STRUCTURE_ID = HABAFF.HABHONORAIRE.FOURNISSEURID"
            ChaineSQL += " WHERE HABAFF.HABHONORAIRE.FOURNISSEURID IS NOT NULL'"
            ChaineSQL += "set @MyString =  N' INSERT INTO Debourses ( Structure_ID, Siren, Raison_Sociale, Libelle_Type_Marche, "
            ChaineSQL += "Montant_HT, Taux_TVA, Num_Affaire, Debourses_ID, Date_Signature_OS, OS_Signe, OS_Modificatif, OS_Initial_ID ) "
            ChaineSQL += " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("Debourses : Données récupèrées 5/5")

            'modif des champs 
            ChaineSQL = "UPDATE Debourses SET Type_Debourses='H' WHERE Type_Debourses IS NULL"
            ' Both fee loaders write 'H', so amended fees differ from initial ones only through
            ' OS_Initial_ID and the NUMERO kept in OS_Modificatif, not through Type_Debourses.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Debourses SET os_modificatif=0 WHERE os_modificatif IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            'supprimer les valeurs vide
            ChaineSQL = "UPDATE Debourses SET Montant_HT=0 WHERE Montant_HT IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Debourses : Modif Champs 5/5")

            Return True

        Catch ex As Exception
            ' As in the other loaders, rows already inserted by the first pass stay in Debourses
            ' when the second pass or an UPDATE fails.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Honoraires_Mod:" & ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function

#End Region

End Class
