' Rolls up per-affair amounts into the Chantier table and rebuilds two extra tables from the
' HABAFF schema, all through SQL text run on Init._CON_SQLSERVER_. The Chantier methods fill one
' column each, either from a correlated sum over Facture_Partenaire_Travaux or Debourses, or by
' copying a column from tmp_Chantier_Agr, which must already be filled. Most of them then turn
' NULL results into 0. Every method builds its text in the shared ChaineSQL field, raises
' Statut_Actu or Send_Message on success, and on any exception sends an "[ERR]" message, logs
' through FCT_GENE.Afficher_Erreur and returns False.
Imports ETL_FCT_GENE

Partial Public Class MainApp

#Region "Declaration Variable"
    'Systeme de gestion des erreurs
    'Information a afficher sur le label du formulaire principal

#End Region

#Region "Import"

#Region "Main_Chantier"

    '------------------------------------------------------------------------------------------------
    '-- Module Chantier
    '------------------------------------------------------------------------------------------------


    ''' <summary>
    ''' Met à jour le montant total de facture partenaire par chantier
    ''' </summary>
    Private Function Facture_Partenaire_Total() As Boolean
        Try
            ' Correlated subquery: each Chantier row gets the sum of Montant_HT of its own
            ' Num_Affaire lines; an affair with no qualifying line gets NULL, which the next
            ' statement turns into 0.
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Total=(SELECT Sum(Facture_Partenaire_Travaux.Montant_HT) AS Somme_Montant FROM Facture_Partenaire_Travaux "
            ' Lines with a NULL Libelle_Type_Facture are also left out, because NULL <> 'text' is
            ' not true in SQL; lines without Num_Piece are left out too.
            ChaineSQL += " WHERE Chantier.Num_Affaire=Facture_Partenaire_Travaux.Num_Affaire AND (((Facture_Partenaire_Travaux.Libelle_Type_Facture)<>'Facture Produit TORVEVAN gérée par interface') AND (Facture_Partenaire_Travaux.Libelle_Type_Facture<>'Facture Liée à EAT') AND ((Facture_Partenaire_Travaux.Num_Piece) Is Not Null)) "
            ChaineSQL += " AND Facture_Partenaire_Travaux.Validation=1"
            ChaineSQL += " GROUP BY Facture_Partenaire_Travaux.Num_Affaire)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Must run after the sum, since the sum writes NULL for affairs without qualifying
            ' invoices; e.g. an affair with no validated invoice ends at 0, not NULL.
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Total=0 WHERE Facture_Partenaire_Total IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' The listener of Statut_Actu gets this as step 22 of 33; the following methods report
            ' 23 to 33.
            RaiseEvent Statut_Actu("Chantier : Données modifiées 22/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            ' Any failure in either statement ends here, so the caller only sees False and the
            ' logged text with the method name prefixed.
            FCT_GENE.Afficher_Erreur("Facture_Partenaire_Total:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Met à jour le montant des OS signés par chantier
    ''' </summary>
    Private Function Debourse_Entreprise_Signe() As Boolean
        Try

            ' Here the NULL reset runs before the sum, because the sum below only touches affairs
            ' that have signed OS lines and would never produce a NULL.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Entreprise_Signe=0 WHERE Debourse_Entreprise_Signe IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Adds only Debourses lines with Type_Debourses 'OS' and Os_Signe 1; e.g. signed OS of
            ' 1000 and 500 plus an unsigned OS of 300 give 1500.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Entreprise_Signe=(SELECT Sum(Debourses.Montant_HT) AS Somme_Montant FROM Debourses "
            ChaineSQL += "WHERE Chantier.Num_Affaire=Debourses.Num_Affaire AND (((Debourses.Type_Debourses)='OS') AND ((Debourses.Os_Signe)=1)) "
            ChaineSQL += "GROUP BY Debourses.Num_Affaire)"
            ' Affairs without any signed OS are not touched, so they keep their earlier value (0
            ' if it was NULL).
            ChaineSQL += " WHERE Chantier.Num_Affaire IN(SELECT Num_Affaire FROM Debourses WHERE "
            ChaineSQL += " Debourses.Type_Debourses='OS' AND Debourses.Os_Signe=1)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 23/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Debourse_Entreprise_Signe:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Met à jour le montant total des OS par chantier
    ''' </summary>
    Private Function Debourse_Entreprise_Total() As Boolean
        Try

            ' Sums every 'OS' line whether signed or not, so for the same affair this is at least
            ' the signed amount when amounts are positive; e.g. 1000 + 500 + 300 gives 1800.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Entreprise_Total=(SELECT Sum(Debourses.Montant_HT) AS Somme_Montant FROM Debourses "
            ChaineSQL += "WHERE Chantier.Num_Affaire=Debourses.Num_Affaire AND (((Debourses.Type_Debourses)='OS')) "
            ChaineSQL += "GROUP BY Debourses.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Affairs with no 'OS' line get NULL from the sum and are set to 0 here.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Entreprise_Total=0 WHERE Debourse_Entreprise_Total IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 24/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Debourse_Entreprise_Total:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Met à jour le montant d'honoraire par chantier
    ''' </summary>
    Private Function Debourse_Honoraire() As Boolean
        Try
            ' Same pattern with Type_Debourses 'H'; the closing parenthesis and GROUP BY are
            ' joined without a space, which SQL Server still parses.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Honoraire=(SELECT Sum(Debourses.Montant_HT) AS Somme_Montant FROM Debourses "
            ChaineSQL += "WHERE Chantier.Num_Affaire=Debourses.Num_Affaire AND (((Debourses.Type_Debourses)='H'))"
            ChaineSQL += "GROUP BY Debourses.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Honoraire=0 WHERE Debourse_Honoraire IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 25/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Debourse_Honoraire:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Met à jour le montant des Os signés et lies à des honoraires par chantier
    ''' </summary>
    Private Function Debourse_Honoraire_Signe() As Boolean
        Try
            ' Adds only 'H' lines with Os_Signe 1; unlike Debourse_Entreprise_Signe, every affair
            ' is updated and the next statement zeroes those without a match.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Honoraire_Signe=(SELECT Sum(Debourses.Montant_HT) AS Somme_Montant FROM Debourses "
            ChaineSQL += "WHERE Chantier.Num_Affaire=Debourses.Num_Affaire AND (((Debourses.Type_Debourses)='H')) AND ((Debourses.Os_Signe)=1)"
            ChaineSQL += "GROUP BY Debourses.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Honoraire_Signe=0 WHERE Debourse_Honoraire_Signe IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 26/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Debourse_Honoraire_Signe:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Met à jour le montant des débourses centrale par chantier
    ''' </summary>
    Private Function Debourse_Centrale() As Boolean
        Try
            ' Same pattern with Type_Debourses 'CA'.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Centrale=(SELECT Sum(Debourses.Montant_HT) AS Somme_Montant FROM Debourses "
            ChaineSQL += "WHERE Chantier.Num_Affaire=Debourses.Num_Affaire AND (((Debourses.Type_Debourses)='CA')) "
            ChaineSQL += "GROUP BY Debourses.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Centrale=0 WHERE Debourse_Centrale IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 27/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Debourse_Centrale:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Met à jour le montant total de debourses
    ''' </summary>
    Private Function Debourse_Total() As Boolean
        Try
            ' No type filter: every Debourses line of the affair counts, including 'OS', 'H' and
            ' 'CA' lines and any other type.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Total=(SELECT Sum(Debourses.Montant_HT) AS Somme_Montant FROM Debourses "
            ChaineSQL += "WHERE Chantier.Num_Affaire=Debourses.Num_Affaire GROUP BY Debourses.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Affairs with no Debourses line at all end at 0.
            ChaineSQL = "UPDATE Chantier SET Chantier.Debourse_Total=0 WHERE Debourse_Total IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 28/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Debourse_Total:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ajoute et renseigne le taux de marge fixe par chantier
    ''' </summary>
    Private Function Taux_Marge_Fixe() As Boolean
        Try
            ' Adds the column on each run; if taux_marge_fixe already exists SQL Server raises an
            ' error and the method returns False before the two updates below.
            ChaineSQL = "ALTER TABLE chantier ADD taux_marge_fixe real"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Resets every affair to 0 so only the affairs listed next keep a non-zero rate.
            ChaineSQL = "UPDATE chantier SET taux_marge_fixe=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' The listed Num_Affaire values get 7.72; any other affair stays at 0.
            ChaineSQL = "UPDATE chantier SET taux_marge_fixe=7.72 WHERE Num_Affaire IN('0405307','0716681','0716682'"
            ChaineSQL += ", '0716683')"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 29/33")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Taux_Marge_Fixe:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Récupère les informations de marge théorique par chantier 
    ''' </summary>
    Private Function Marge_Theorique_GEOD() As Boolean
        Try

            'Mise à jour de la table chantier

            ChaineSQL = "UPDATE chantier"
            ' UPDATE ... FROM join: only affairs present in tmp_Chantier_Agr are changed; if it
            ' holds several rows for one Num_Affaire, SQL Server applies one of them with no
            ' defined choice.
            ChaineSQL += " SET Marge_Theorique= tmp_Chantier_Agr.Marge_Theo "
            ChaineSQL += " FROM Chantier INNER JOIN tmp_Chantier_Agr ON"
            ChaineSQL += " tmp_Chantier_Agr.Num_Affaire = Chantier.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' Covers both affairs whose earlier value was NULL and affairs where
            ' tmp_Chantier_Agr.Marge_Theo itself is NULL.
            ChaineSQL = "UPDATE Chantier SET Marge_Theorique=0 WHERE Marge_Theorique IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 30/33")
            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Marge_Theorique_GEOD:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Récupère les informations de la marge theo validé par chantier 
    ''' </summary>
    Private Function Marge_Theorique_Valide_GEOD() As Boolean
        Try

            'Mise à jour de la table chantier

            ChaineSQL = "UPDATE chantier"
            ' Same join pattern as Marge_Theorique_GEOD, copying Marge_Theo_Valide; affairs absent
            ' from tmp_Chantier_Agr keep their earlier value.
            ChaineSQL += " SET Marge_Theo_Valide = tmp_Chantier_Agr.Marge_Theo_Valide "
            ChaineSQL += " FROM Chantier INNER JOIN tmp_Chantier_Agr ON"
            ChaineSQL += " tmp_Chantier_Agr.Num_Affaire = Chantier.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Marge_Theo_Valide=0 WHERE Marge_Theo_Valide IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 31/33")
            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Marge_Theo_Valide_GEOD:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Récupère les informations de marge reelle par chantier 
    ''' </summary>
    Private Function Marge_Reelle_GEOD() As Boolean
        Try

            'Mise à jour de la table chantier

            ChaineSQL = "UPDATE chantier"
            ' Same join pattern, copying Marge_Reelle from tmp_Chantier_Agr.
            ChaineSQL += " SET Marge_Reelle = tmp_Chantier_Agr.Marge_Reelle "
            ChaineSQL += " FROM Chantier INNER JOIN tmp_Chantier_Agr ON"
            ChaineSQL += " tmp_Chantier_Agr.Num_Affaire = Chantier.Num_Affaire"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Marge_Reelle=0 WHERE Marge_Reelle IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 32/33")
            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Marge_Reelle_GEOD:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies Dispo_Sur_Facture from tmp_Chantier_Agr into Dispo_Facture with the same join and
    ''' NULL-to-0 steps as the margin methods, and reports the last step, 33 of 33.
    ''' </summary>
    Private Function Dispo_facture_GEOD() As Boolean
        Try

            ChaineSQL = "UPDATE chantier"
            ChaineSQL += " SET Dispo_Facture = tmp_Chantier_Agr.Dispo_Sur_Facture "
            ChaineSQL += " FROM Chantier INNER JOIN tmp_Chantier_Agr ON"
            ChaineSQL += " tmp_Chantier_Agr.Num_Affaire = Chantier.Num_Affaire"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE Chantier SET Dispo_Facture=0 WHERE Dispo_Facture IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Statut_Actu("Chantier : Données modifiées 33/33")
            Return True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Dispo_facture_GEOD:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

    '------------------------------------------------------------------------------------------------
    '-- Fin Module Chantier
    '------------------------------------------------------------------------------------------------

#End Region

#Region "Main_Complement"

    Private Function Main_Chantier_Complement() As Boolean
        Try
            ' The table is dropped and created again on each run, so its content always comes
            ' fully from the latest remote read.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Chantier_Complement", Type_Base.TBSQLServer)
            ' Column order here must match the remote SELECT order, because the insert below uses
            ' SELECT * and maps columns by position.
            ChaineSQL = "create table Chantier_Complement (Num_Affaire varchar(8), Libelle_Type_DM varchar(50), " & _
            "Date_Depot_DM date, Date_Obt_DM date, Date_Dem_DO_Mouv date, Date_Obt_DO_Mouv date, " & _
            "Libelle_AssureurDO varchar(50), Necessite_DO integer, Demande_DO_CH integer, Date_Demande_GL date, " & _
            "Date_Obtention_GL date, Pret_Obtenu integer, Doc_Chez_Ch integer, " & _
            "Recepisse_Chez_Ch integer, Attestation_Propriete_Torvevan integer)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Chantier_Complement : Table créée")

            ' Builds one T-SQL batch: @MyString first holds the remote SELECT text, then is
            ' replaced by the INSERT statement that wraps it, and is finally run with EXEC.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ' These 15 columns feed the 15 insert columns in order; adding, removing or moving one
            ' here shifts every later value into the wrong column.
            ChaineSQL += "SELECT HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABDECLMAIRIE.LIBELLE, " & _
            "HABAFF.HABCONDSUSP.DATDEPOTDM, HABAFF.HABCONDSUSP.DATOBTDM, HABAFF.HABCONDSUSP.DATDEMDOMOUV, " & _
            "HABAFF.HABCONDSUSP.DATOBTDOMOUV, HABAFF.HABASSUREURDO.LIBELLE AS LIBA, " & _
            "HABAFF.HABCONDSUSP.BESOINASSURDOMOUV, HABAFF.HABCONDSUSP.SOUSCRIPTIONCH, " & _
            "HABAFF.HABCONTRATCMI.DATDEMGARLIV, HABAFF.HABCONTRATCMI.DATOBTGARLIV, " & _
            "HABAFF.HABCONDSUSP.PRETOBTENU, HABAFF.HABCONDSUSP.DOCCHEZCH, " & _
            "HABAFF.HABCONDSUSP.RECEPISSECHEZCH, HABAFF.HABCONTRAT.ATTESTPROPRIETE "
            ' The inner join keeps only HABAFFAIRE rows with a matching HABCONDSUSP row; the left
            ' joins keep them when the mairie declaration, the DO insurer or the CMI contract is
            ' missing, and the right join keeps them when no HABCONTRAT row matches.
            ChaineSQL += "FROM (HABAFF.HABCONTRAT RIGHT JOIN (((HABAFF.HABCONDSUSP LEFT JOIN " & _
            "HABAFF.HABDECLMAIRIE ON HABAFF.HABCONDSUSP.DECLMAIRIE_ID = HABAFF.HABDECLMAIRIE.DECLMAIRIE_ID) " & _
            "LEFT JOIN HABAFF.HABASSUREURDO ON HABAFF.HABCONDSUSP.ASSUREURDO_ID = " & _
            "HABAFF.HABASSUREURDO.ASSUREURDO_ID) INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABCONDSUSP.CONDSUSP_ID = " & _
            "HABAFF.HABAFFAIRE.CONDSUSP_ID) ON HABAFF.HABCONTRAT.CONTRAT_ID = HABAFF.HABAFFAIRE.CONTRAT_ID) " & _
            "LEFT JOIN HABAFF.HABCONTRATCMI ON HABAFF.HABCONTRAT.CONTRATCMI_ID = HABAFF.HABCONTRATCMI.CONTRATCMI_ID' "
            ' OPENQUERY only takes a literal query string, so the SELECT is spliced into dynamic
            ' SQL; REPLACE doubles each single quote so that the inner text stays a valid literal.
            ChaineSQL += "set @MyString =  N' INSERT INTO Chantier_Complement ( Num_Affaire, " & _
            "Libelle_Type_DM, Date_Depot_DM, Date_Obt_DM, Date_Dem_DO_Mouv, Date_Obt_DO_Mouv, " & _
            "Libelle_AssureurDO, Necessite_DO, Demande_DO_CH, Date_Demande_GL, Date_Obtention_GL, " & _
            "Pret_Obtenu, Doc_Chez_Ch, Recepisse_Chez_Ch, Attestation_Propriete_Torvevan ) " & _
            " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ' Runs the built INSERT ... OPENQUERY on the linked server SS_HABICOPY; a failure on
            ' the remote side surfaces as an exception from Requete_Modifier.
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Chantier_Complement : Données récupèrées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Chantier_Complement:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

#End Region

#Region "Main_Reclamation"

    Private Function Main_Reclamation() As Boolean
        Try
            ' Dropped and recreated on each run, like Chantier_Complement, so reclamations come
            ' only from the latest remote read.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Reclamation", Type_Base.TBSQLServer)
            ChaineSQL = "create table Reclamation(Num_Reclamation varchar(22), Num_Affaire varchar(8), " & _
            "Date_Debut date, Date_Fin date, Commentaire text, Libelle_Type_Reclamation varchar(50))"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Reclamation : Table créée")

            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL += "set @MyString =  '"
            ' The six remote columns map by position onto the six columns of the Reclamation
            ' table.
            ChaineSQL += "SELECT HABAFF.HABRECLAMATION.NUMRECLAMATION, HABAFF.HABAFFAIRE.AFFAIRECLIENT, HABAFF.HABRECLAMATION.DATDEB, "
            ChaineSQL += "HABAFF.HABRECLAMATION.DATFIN, HABAFF.HABRECLAMATION.COMMENTRECLAMATION, HABAFF.HABTYPRECLAMATION.LIBELLE "
            ' The right join keeps reclamations without a type, leaving Libelle_Type_Reclamation
            ' NULL; the inner join keeps only reclamations linked to an affair.
            ChaineSQL += "FROM (HABAFF.HABTYPRECLAMATION RIGHT JOIN HABAFF.HABRECLAMATION ON HABAFF.HABTYPRECLAMATION.TYPRECLAMATION_ID = HABAFF.HABRECLAMATION.TYPRECLAMATION_ID) "
            ChaineSQL += "INNER JOIN HABAFF.HABAFFAIRE ON HABAFF.HABRECLAMATION.AFFAIRE_ID = HABAFF.HABAFFAIRE.AFFAIRE_ID' "
            ' Same quote doubling and OPENQUERY wrapping as in Main_Chantier_Complement, run
            ' through SS_HABICOPY by the EXEC below.
            ChaineSQL += "set @MyString =  N' INSERT INTO Reclamation ( Num_Reclamation, Num_Affaire, " & _
            "Date_Debut, Date_Fin, Commentaire, Libelle_Type_Reclamation ) " & _
            " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL += " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Send_Message("Reclamation : Données récupèrées")

            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            FCT_GENE.Afficher_Erreur("Main_Reclamation:" & ex.Message, Init._LOG_FILE_, 1048576)
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
