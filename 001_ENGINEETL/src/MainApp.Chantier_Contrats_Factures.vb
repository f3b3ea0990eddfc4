' Recomputes money totals per project in the Chantier table, one column per function. Each total
' is the sum of Montant_HT or Montant_HT_DEEE from a contract, penalty or invoice table, matched
' on Num_Affaire. Every function builds its SQL in the shared ChaineSQL field and runs it through
' Init._CON_SQLSERVER_.Requete_Modifier. On success it raises Statut_Actu with a fixed step number
' out of 33 and returns True; on an exception it reports through Send_Message and Afficher_Erreur
' and returns False. Most functions first write the sum (NULL where nothing matches) to every
' project, then turn those NULLs into 0, so that order must be kept. Facture_Client_Libre first
' copies invoice lines from the linked server SS_HABICOPY into a work table, and
' Facture_Client_Total adds penalties on top of an invoice sum.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports ETL_FCT_GENE.FCT_GENE

Partial Public Class MainApp

#Region "Méthode direct managment"

#End Region

#Region "Méthode référencement"

#End Region

#Region "Méthode Migration"

    '''''''''''''''''''''''''''''''''''''''''
    '' Mise à jour du statut de la base
    ''''''''''''''''''''''''''''''''''''''''''
#Region "Maj table chantier"
    ''' <summary>
    ''' Sums contracts and amendments that have neither a client signature date nor a CH signature
    ''' date. The inner join with Affaire_Travaux keeps only affairs flagged Faisabilite = 1, and a
    ''' contract with no Affaire_Travaux row drops out entirely.
    ''' </summary>
    Private Function Contrat_Non_Signe() As Boolean
        Try
            'Calcul du montant HT des travaux non facturés couvert par un contrat non signé
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Non_Signe= (SELECT Sum(Contrat_Avenant.Montant_HT) AS Somme_Montant "
            ChaineSQL &= "FROM Contrat_Avenant INNER JOIN Affaire_Travaux ON Contrat_Avenant.Num_Affaire = Affaire_Travaux.Num_Affaire_Travaux "
            ' Both date tests must hold, so a contract signed by only one side is excluded.
            ' Example: an unsigned 1200 and an 800 with a client date on the same affair give
            ' 1200.
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Contrat_Avenant.Num_Affaire AND (((Contrat_Avenant.Date_Sign_Client) Is Null) And ((Contrat_Avenant.Date_Sign_CH) Is Null) And ((Affaire_Travaux.Faisabilite) = 1)) "
            ' The GROUP BY sits in a subquery already limited to one Num_Affaire, so it yields at
            ' most one row, which the scalar assignment needs. When no row matches, the column
            ' becomes NULL.
            ChaineSQL &= " GROUP BY Contrat_Avenant.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' The sum UPDATE has no outer WHERE, so every project without an unsigned contract
            ' received NULL. This pass turns those into 0 and must run after the sum.
            ChaineSQL = "UPDATE Chantier SET Chantier.Contrat_Non_Signe=0 WHERE Contrat_Non_Signe IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' Each function hard-codes its own step number, so changing the call order does not
            ' renumber the progress messages.
            RaiseEvent Statut_Actu("Chantier : Données modifiées 7/33")
            Return True
        Catch ex As Exception
            ' If the sum statement failed, the column keeps its previous values. If the zero-fill
            ' failed, NULLs remain. Either way the caller only sees False.
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Contrat_Non_Signe:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes penalty lines whose Penalite_KDP flag is 0, while Penalite_KDP takes the lines flagged
    ''' 1. A line with a NULL flag fails both comparisons and is counted in neither total.
    ''' </summary>
    Private Function Penalite_GEOD() As Boolean
        Try
            'Calcul du montant HT des pénalités signifiés par la GEOD à facturer au client pour le chantier
            ChaineSQL = "UPDATE Chantier SET Chantier.Penalite_GEOD= (SELECT Sum(Facture_Client_Penalites.Montant_HT) AS Somme_Montant "
            ChaineSQL &= "FROM Facture_Client_Penalites WHERE Chantier.Num_Affaire=Facture_Client_Penalites.Num_Affaire AND (((Facture_Client_Penalites.Penalite_KDP) = 0)) "
            ChaineSQL &= "GROUP BY Facture_Client_Penalites.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Penalite_GEOD=0 WHERE Penalite_GEOD IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 8/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Penilite_GEOD:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Works on the same table as Penalite_GEOD but with the flag equal to 1. Facture_Client_Total
    ''' adds only the flag-0 lines, so these penalties stay outside that total.
    ''' </summary>
    Private Function Penalite_KDP() As Boolean
        Try
            'Calcul du montant HT des pénalités qualité à facturer au client pour le chantier
            ChaineSQL = "UPDATE Chantier SET Chantier.Penalite_KDP= (SELECT Sum(Facture_Client_Penalites.Montant_HT) AS Somme_Montant "
            ChaineSQL &= "FROM Facture_Client_Penalites WHERE Chantier.Num_Affaire=Facture_Client_Penalites.Num_Affaire AND (((Facture_Client_Penalites.Penalite_KDP) = 1)) "
            ChaineSQL &= "GROUP BY Facture_Client_Penalites.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Penalite_KDP=0 WHERE Penalite_KDP IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 9/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Penalite_KDP:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Client_Situation() As Boolean
        Try
            'Calcul du montant HT à facturer au client par jalon pour le chantier
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Situation= (SELECT Sum(Facture_Client_Travaux.Montant_HT) AS Somme_Montant FROM Facture_Client_Travaux "
            ' Excludes two type labels and the 'Facture produits' label by exact string
            ' comparison. A row whose Libelle_Type_Facture or Libelle_Facture is NULL makes the <>
            ' test unknown, so it is left out as well.
            ChaineSQL &= " WHERE Chantier.Num_Affaire=Facture_Client_Travaux.Num_Affaire AND (((Facture_Client_Travaux.Libelle_Type_Facture)<>'Facture non liée à une situation' And (Facture_Client_Travaux.Libelle_Type_Facture)<>'Facture liée à un bilan avant achat') AND ((Facture_Client_Travaux.Libelle_Facture)<>'Facture produits')) "
            ChaineSQL &= " GROUP BY Facture_Client_Travaux.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Situation=0 WHERE Facture_Client_Situation IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 10/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Client_Situation:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Nets the free invoices, those not tied to a situation, read from the remote HABFACC tables.
    ''' Credit notes are subtracted from invoices.
    ''' </summary>
    Private Function Facture_Client_Libre() As Boolean
        Try
            'Calcul du montant HT à facturer au client hors situation pour le chantier
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Temp_FactureLibre", Type_Base.TBSQLServer)
            ' The remote query is kept as text in @MyString and only later embedded in OPENQUERY.
            ' OPENQUERY accepts a literal string, not a variable, so the full statement has to be
            ' assembled and run through EXEC.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL &= "set @MyString =  '"
            ChaineSQL &= "SELECT HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT AS Num_Affaire, HABFACC.HABFACTCLIENTMTS.MTHT, HABFACC.HABFACTURECLIENTS.FACTUREAVOIR "
            ChaineSQL &= "FROM HABFACC.HABFACTURECLIENTS INNER JOIN HABFACC.HABFACTCLIENTMTS ON HABFACC.HABFACTURECLIENTS.FACTURECLIENT_ID = HABFACC.HABFACTCLIENTMTS.FACTURECLIENT_ID "
            ' Only invoice headers with MOTIFFACTCLIENT 3 or 4 are read. Each amount line joined
            ' from HABFACTCLIENTMTS becomes one row of the work table, carrying its header's
            ' FACTUREAVOIR flag.
            ChaineSQL &= "WHERE (((HABFACC.HABFACTURECLIENTS.MOTIFFACTCLIENT) = 3 Or (HABFACC.HABFACTURECLIENTS.MOTIFFACTCLIENT) = 4)) "
            ChaineSQL &= "ORDER BY HABFACC.HABFACTURECLIENTS.AFFAIRECLIENT' "
            ' REPLACE doubles every single quote in the stored query so it survives being nested
            ' as a quoted literal inside the OPENQUERY text. The SELECT ... INTO then creates
            ' Temp_FactureLibre in the database behind Init._CON_SQLSERVER_.
            ChaineSQL &= " set @MyString =  N' SELECT * INTO Temp_FactureLibre FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL &= " EXEC    (@MyString)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            'Modification des montants en négatif pour les avoirs
            ChaineSQL = "UPDATE Temp_FactureLibre SET MTHT = -1*MTHT WHERE FACTUREAVOIR=1"
            ' Credit notes are negated in place so the SUM below nets them. Example: lines of 1000
            ' and 300 plus a credit note of 200 sum to 1100.
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            'Calcul du montant HT à facturer au client hors situation pour le chantier
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Libre= (SELECT Sum(Temp_FactureLibre.MTHT) AS Somme_Montant FROM Temp_FactureLibre "
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Temp_FactureLibre.Num_Affaire GROUP BY Temp_FactureLibre.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Libre=0 WHERE Facture_Client_Libre IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' Removes the work table once the totals are written. On an exception this line is
            ' skipped, and the table stays until the drop at the start of the next call.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "Temp_FactureLibre", Type_Base.TBSQLServer)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 11/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Client_Libre" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Client_Produit() As Boolean
        Try
            'Calcul du montant HT des produits facturés au chantier pour le chantier
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Produit= (SELECT Sum(Facture_Client_Travaux.Montant_HT) AS Somme_Montant "
            ' Picks exactly the lines that the Situation, Travaux and Total sums exclude through
            ' their 'Facture produits' test.
            ChaineSQL &= "FROM Facture_Client_Travaux WHERE Chantier.Num_Affaire=Facture_Client_Travaux.Num_Affaire AND (((Facture_Client_Travaux.Libelle_Facture)='Facture produits')) "
            ChaineSQL &= " GROUP BY Facture_Client_Travaux.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Produit=0 WHERE Facture_Client_Produit IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 12/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Client_Produit:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Client_Travaux() As Boolean
        Try
            'Calcul du montant HT des travaux facturés au chantier pour le chantier
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Travaux= (SELECT Sum(Facture_Client_Travaux.Montant_HT) AS Somme_Montant FROM Facture_Client_Travaux "
            ' Excludes product lines and lines of type 'Facture Liée à EAT'. Facture_Client_Total
            ' repeats this filter twice, so changing it here alone would make the two totals
            ' diverge.
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Facture_Client_Travaux.Num_Affaire AND (((Facture_Client_Travaux.Libelle_Facture)<>'Facture produits') AND Facture_Client_Travaux.Libelle_Type_Facture<>'Facture Liée à EAT') "
            ChaineSQL &= " GROUP BY Facture_Client_Travaux.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Travaux=0 WHERE Facture_Client_Travaux IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 13/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Client_Travaux:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Client_DEEE() As Boolean
        Try
            'Calcul du montant HT des travaux facturés au chantier pour le chantier
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_DEEE= (SELECT Sum(Facture_Client_Travaux.Montant_HT_DEEE) AS Somme_Montant FROM Facture_Client_Travaux "
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Facture_Client_Travaux.Num_Affaire GROUP BY Facture_Client_Travaux.Num_Affaire "
            ' SUM ignores NULL amounts, so HAVING drops only projects whose DEEE amounts are all
            ' NULL. Those projects, like projects with no lines at all, get NULL and are set to 0
            ' below. No label filter applies here.
            ChaineSQL &= "HAVING (((Sum(Facture_Client_Travaux.Montant_HT_DEEE)) Is Not Null))) "
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_DEEE=0 WHERE Facture_Client_DEEE IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 14/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Client_DEEE:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Client_Total() As Boolean
        Try
            'Calcul du montant HT total des travaux facturés au client (hors produit et traite, inclus les pénalités facturés chez Cetelem)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Total=0 WHERE Facture_Client_Total IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Client_Total= (SELECT Sum(Facture_Client_Travaux.Montant_HT) AS Somme_Montant FROM Facture_Client_Travaux "
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Facture_Client_Travaux.Num_Affaire AND (((Facture_Client_Travaux.Libelle_Facture)<>'Facture produits') AND Facture_Client_Travaux.Libelle_Type_Facture<>'Facture Liée à EAT') "
            ChaineSQL &= " GROUP BY Facture_Client_Travaux.Num_Affaire)"
            ' The outer WHERE limits the overwrite to projects with at least one qualifying
            ' invoice line. Any other project keeps the value the column held before this call.
            ChaineSQL &= " WHERE chantier.Num_Affaire IN(SELECT Num_Affaire FROM Facture_Client_Travaux "
            ChaineSQL &= " WHERE Facture_Client_Travaux.Libelle_Facture<>'Facture produits' AND Facture_Client_Travaux.Libelle_Type_Facture<>'Facture Liée à EAT')"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' Adds the flag-0 penalty sum, the same figure Penalite_GEOD stores, and only for
            ' projects listed by the IN filter, so the inner subquery always finds a matching
            ' group. Example: invoice lines totalling 5000 and penalties of 300 give 5300.
            ChaineSQL = "UPDATE Chantier SET Facture_Client_Total= Facture_Client_Total + ("
            ChaineSQL &= "SELECT T.Somme_Montant FROM ("
            ChaineSQL &= "SELECT Sum(Facture_Client_Penalites.Montant_HT) AS Somme_Montant, Facture_Client_Penalites.Num_Affaire "
            ChaineSQL &= "FROM Facture_Client_Penalites WHERE Facture_Client_Penalites.Penalite_KDP = 0 "
            ChaineSQL &= " GROUP BY Facture_Client_Penalites.Num_Affaire) AS T"
            ChaineSQL &= " WHERE Chantier.Num_Affaire = T.Num_Affaire) "
            ChaineSQL &= " WHERE Chantier.Num_Affaire IN ( Select Facture_Client_Penalites.Num_Affaire "
            ChaineSQL &= " FROM Facture_Client_Penalites WHERE Facture_Client_Penalites.Penalite_KDP = 0 "
            ChaineSQL &= " GROUP BY Facture_Client_Penalites.Num_Affaire) "
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 15/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Client_Total:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts only partner lines with the interface-managed product label. Like every
    ''' Facture_Partenaire_* total, it skips lines whose Num_Piece is NULL.
    ''' </summary>
    Private Function Facture_Partenaire_Produit() As Boolean
        Try
            'Calcul du montant HT des produits facturés par la centrale d'achat
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Produit=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' This UPDATE has no outer WHERE and rewrites every row after the reset above, leaving
            ' NULL where no line matches. The last statement turns those into 0.
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Produit=(SELECT Sum(Facture_Partenaire_Travaux.Montant_HT) AS Somme_Montant "
            ChaineSQL &= "FROM Facture_Partenaire_Travaux WHERE Chantier.Num_Affaire=Facture_Partenaire_Travaux.Num_Affaire AND (((Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture Produit CAMIF gérée par interface') AND ((Facture_Partenaire_Travaux.Num_Piece) Is Not Null)) "
            ChaineSQL &= " GROUP BY Facture_Partenaire_Travaux.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Produit=0 WHERE Facture_Partenaire_Produit IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 16/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Partenaire_Produit:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Partenaire_Honoraire() As Boolean
        Try
            'Calcul du montant HT des d'honoraire liés à un déboursé facturés par la centrale d'achat
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Honoraire=(SELECT Sum(Facture_Partenaire_Travaux.Montant_HT) AS Somme_Montant "
            ChaineSQL &= "FROM Facture_Partenaire_Travaux "
            ' Accepts both honoraire labels, tied or not to a déboursé. The 'not tied' label is
            ' also summed by Facture_Partenaire_Libre, so such a line feeds both totals.
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Facture_Partenaire_Travaux.Num_Affaire AND (((Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture Honoraire liée à un déboursé' Or (Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture Honoraire non liée à un déboursé') AND ((Facture_Partenaire_Travaux.Num_Piece) Is Not Null)) "
            ChaineSQL &= " GROUP BY Facture_Partenaire_Travaux.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Honoraire=0 WHERE Facture_Partenaire_Honoraire IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 17/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Partenaire_Honoraire:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Partenaire_Entreprise() As Boolean
        Try
            'Calcul du montant HT des entreprises de travaux liés à un déboursé facturés par la centrale d'achat
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Entreprise=(SELECT Sum(Facture_Partenaire_Travaux.Montant_HT) AS Somme_Montant "
            ' Only the label tied to a déboursé counts here. The non-tied entreprise label goes to
            ' Facture_Partenaire_Libre instead.
            ChaineSQL &= "FROM Facture_Partenaire_Travaux WHERE Chantier.Num_Affaire=Facture_Partenaire_Travaux.Num_Affaire AND (((Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture Entreprise liée à un déboursé') AND ((Facture_Partenaire_Travaux.Num_Piece) Is Not Null)) "
            ChaineSQL &= " GROUP BY Facture_Partenaire_Travaux.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Entreprise=0 WHERE Facture_Partenaire_Entreprise IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 18/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Partenaire_Entreprise:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Partenaire_Centrale() As Boolean
        Try
            'Calcul du montant HT des fournitures autre que produit liés à un déboursé facturés par la centrale d'achat
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Centrale=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Centrale=(SELECT Sum(Facture_Partenaire_Travaux.Montant_HT) AS Somme_Montant "
            ' The doubled quote in d''achat escapes the apostrophe inside the SQL literal. This
            ' label and the Num_Piece test must match the IN filter below exactly, or some updated
            ' rows would find no group and receive NULL.
            ChaineSQL &= "FROM Facture_Partenaire_Travaux WHERE Chantier.Num_Affaire=Facture_Partenaire_Travaux.Num_Affaire AND (((Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture centrale d''achat lié à un déboursé') AND ((Facture_Partenaire_Travaux.Num_Piece) Is Not Null)) "
            ChaineSQL &= " GROUP BY Facture_Partenaire_Travaux.Num_Affaire)"
            ChaineSQL &= " WHERE Chantier.Num_Affaire IN ( SELECT Num_Affaire FROM Facture_Partenaire_Travaux"
            ChaineSQL &= " WHERE Facture_Partenaire_Travaux.Libelle_Type_Facture='Facture centrale d''achat lié à un déboursé'"
            ChaineSQL &= " AND Facture_Partenaire_Travaux.Num_Piece Is Not Null)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 19/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Partenaire_Centrale:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Partenaire_Libre() As Boolean
        Try
            'Calcul du montant HT des fournitures autre que produit non liés à un déboursé facturés par la centrale d'achat
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Libre=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Libre=(SELECT Sum(Facture_Partenaire_Travaux.Montant_HT) AS Somme_Montant FROM Facture_Partenaire_Travaux "
            ' Groups the three labels not tied to a déboursé: centrale d'achat, entreprise and
            ' honoraire. A line of one of these labels without a piece number is ignored.
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Facture_Partenaire_Travaux.Num_Affaire AND (((Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture centrale d''achat non lié à un déboursé' Or (Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture Entreprise non liée à un déboursé' Or (Facture_Partenaire_Travaux.Libelle_Type_Facture)='Facture Honoraire non liée à un déboursé') AND ((Facture_Partenaire_Travaux.Num_Piece) Is Not Null)) "
            ChaineSQL &= " GROUP BY Facture_Partenaire_Travaux.Num_Affaire)"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_Libre=0 WHERE Facture_Partenaire_Libre IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 20/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Partenaire_Libre:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
    Private Function Facture_Partenaire_DEEE() As Boolean
        Try
            'Calcul du montant HT des produits facturés par la centrale d'achat
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_DEEE=0"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ' Sums Montant_HT_DEEE over every partner line with a piece number, whatever its type
            ' label, so it spans the lines of all the other partner totals. The HAVING test works
            ' as in Facture_Client_DEEE, and the zero-fill below covers the projects it drops.
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_DEEE=(SELECT Sum(Facture_Partenaire_Travaux.Montant_HT_DEEE) AS Somme_Montant FROM Facture_Partenaire_Travaux "
            ChaineSQL &= "WHERE Chantier.Num_Affaire=Facture_Partenaire_Travaux.Num_Affaire AND (((Facture_Partenaire_Travaux.Num_Piece) Is Not Null)) "
            ChaineSQL &= " GROUP BY Facture_Partenaire_Travaux.Num_Affaire "
            ChaineSQL &= "HAVING (((Sum(Facture_Partenaire_Travaux.Montant_HT_DEEE)) Is Not Null))) "
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            ChaineSQL = "UPDATE Chantier SET Chantier.Facture_Partenaire_DEEE=0 WHERE Facture_Partenaire_DEEE IS NULL"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)
            RaiseEvent Statut_Actu("Chantier : Données modifiées 21/33")
            Return True
        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Facture_Partenaire_DEEE:" + ex.Message, Init._LOG_FILE_, 1048576L)
            Return False
        End Try
    End Function
#End Region

#End Region


End Class
