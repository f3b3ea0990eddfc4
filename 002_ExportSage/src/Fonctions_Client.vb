Option Explicit On
Option Strict On
Option Infer Off

Imports System.Math

''' <summary>
''' The three writers share one 17-column row layout in the same file. Columns 1-5 come from
''' Corps_En_Tete and 12-17 from Corps_Pied; only 6-11 differ by line kind. A column moved in one
''' writer must move in all three.
''' </summary>
Module Fonctions_Client

    '** Ajoute une facture Client au fichier import
    '*******************************************************************************************************************
    Public Sub Ecrire_Ligne_Facture(ByVal Ligne_Facture As Structures_Client.S_Ligne_Facture)
        '*******************************************************************************************************************

        Try

            ' Values are joined without quoting or escaping, so a value that contains Separateur
            ' would shift every later column of the row.
            Dim Ligne As String

            Ligne = Ligne_Facture.Corps_En_Tete.Num_Fact_Client & Separateur '  1 N° PIECE 
            Ligne = Ligne & Ligne_Facture.Corps_En_Tete.EnTete1 & Separateur '  2 EnTete 1 
            Ligne = Ligne & Ligne_Facture.Corps_En_Tete.Num_Chantier & Separateur '  3 N° Chantier 
            Ligne = Ligne & Ligne_Facture.Corps_En_Tete.Date_Facture & Separateur '  4 Date 
            Ligne = Ligne & Ligne_Facture.Corps_En_Tete.EnTete2 & Separateur '  5 EnTete 2 
            ' An unused column still gets its separator so that each later value stays at its
            ' fixed position; every row carries exactly 16 separators.
            Ligne = Ligne & "" & Separateur '  6 Non utilisé - Montant HT
            Ligne = Ligne & Ligne_Facture.Montant_TTC & Separateur '  7 Montant_TTC 
            Ligne = Ligne & Ligne_Facture.Corps_En_Tete.Devise & Separateur '  8 Devise 
            Ligne = Ligne & "" & Separateur '  9 Non utilisé 
            Ligne = Ligne & "" & Separateur ' 10 Non utilisé 
            Ligne = Ligne & "" & Separateur ' 11 Non utilisé 
            Ligne = Ligne & Ligne_Facture.Corps_Pied.Compte_Compta & Separateur ' 12 Compte Comptable Créditeur 
            Ligne = Ligne & Ligne_Facture.Corps_Pied.Sens_Ecriture & Separateur ' 13 Sens 
            Ligne = Ligne & Ligne_Facture.Corps_Pied.Axe2 & Separateur ' 14 Axe 2 
            Ligne = Ligne & Ligne_Facture.Corps_Pied.Type_Facture & Separateur ' 15 Type Facture 
            Ligne = Ligne & Ligne_Facture.Corps_Pied.Type_Ecriture & Separateur ' 16 Type Ecriture 
            ' Column 17 takes no trailing separator; adding one would make an 18th, empty column.
            Ligne = Ligne & Ligne_Facture.Corps_Pied.Section_Analytique ' 17 Section Analytique 

            ' The row is written only once it is fully built, so a failure while building it
            ' writes nothing for this line.
            Call Ajouter_Ligne_Fichier(Fichier_Fact_Client_Sortie, Ligne)

        Catch ex As Exception

            ' The error is shown and then swallowed, so the caller is never told and the other
            ' lines of the same invoice are still written.
            Call Afficher_Erreur(ex.Message)

        End Try

    End Sub

    '** Ajoute une Ligne de Tx de TVA Client au fichier import
    '*******************************************************************************************************************
    Public Sub Ecrire_Ligne_Tx_TVA(ByVal Ligne_Tx_TVA As Structures_Client.S_Ligne_Tx_TVA)
        '*******************************************************************************************************************

        Try

            Dim Ligne As String

            Ligne = Ligne_Tx_TVA.Corps_En_Tete.Num_Fact_Client & Separateur '  1 N° PIECE 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_En_Tete.EnTete1 & Separateur '  2 EnTete 1 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_En_Tete.Num_Chantier & Separateur '  3 N° Chantier 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_En_Tete.Date_Facture & Separateur '  4 Date 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_En_Tete.EnTete2 & Separateur '  5 EnTete 2 
            Ligne = Ligne & "" & Separateur '  6 Non utilisé 
            Ligne = Ligne & "" & Separateur '  7 Non utilisé 
            Ligne = Ligne & "" & Separateur '  8 Non utilisé 
            ' On a rate line, columns 9-11 carry the VAT data and 6-8 stay empty.
            Ligne = Ligne & Ligne_Tx_TVA.Type_TVA & Separateur '  9 Type TVA 
            Ligne = Ligne & Ligne_Tx_TVA.Taux_TVA & Separateur ' 10 Taux TVA 
            Ligne = Ligne & Ligne_Tx_TVA.Montant_TVA & Separateur ' 11 Montant TVA 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_Pied.Compte_Compta & Separateur ' 12 Compte Comptable Créditeur 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_Pied.Sens_Ecriture & Separateur ' 13 Sens 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_Pied.Axe2 & Separateur ' 14 Axe 2 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_Pied.Type_Facture & Separateur ' 15 Type Facture 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_Pied.Type_Ecriture & Separateur ' 16 Type Ecriture 
            Ligne = Ligne & Ligne_Tx_TVA.Corps_Pied.Section_Analytique ' 17 Section Analytique 

            Call Ajouter_Ligne_Fichier(Fichier_Fact_Client_Sortie, Ligne)

        Catch ex As Exception

            Call Afficher_Erreur(ex.Message)

        End Try

    End Sub

    '** Ajoute une Ligne de Montant de TVA Client au fichier import
    '*******************************************************************************************************************
    Public Sub Ecrire_Ligne_Montant_TVA(ByVal Ligne_Montant_TVA As Structures_Client.S_Ligne_Montant_TVA)
        '*******************************************************************************************************************

        Try

            Dim Ligne As String

            Ligne = Ligne_Montant_TVA.Corps_En_Tete.Num_Fact_Client & Separateur '  1 N° PIECE 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_En_Tete.EnTete1 & Separateur '  2 EnTete 1 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_En_Tete.Num_Chantier & Separateur '  3 N° Chantier 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_En_Tete.Date_Facture & Separateur '  4 Date 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_En_Tete.EnTete2 & Separateur '  5 EnTete 2 
            ' On an amount line, column 6 holds the HT amount; the total line leaves it empty and
            ' fills only column 7.
            Ligne = Ligne & Ligne_Montant_TVA.Montant_HT & Separateur '  6 Montant HT 
            Ligne = Ligne & Ligne_Montant_TVA.Montant_TTC & Separateur '  7 Montant TTC 
            Ligne = Ligne & "" & Separateur '  8 Non utilisé 
            Ligne = Ligne & Ligne_Montant_TVA.Type_TVA & Separateur '  9 Type TVA 
            Ligne = Ligne & "" & Separateur ' 10 Non utilisé 
            Ligne = Ligne & "" & Separateur ' 11 Non utilisé 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_Pied.Compte_Compta & Separateur ' 12 Compte Comptable Créditeur 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_Pied.Sens_Ecriture & Separateur ' 13 Sens 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_Pied.Axe2 & Separateur ' 14 Axe 2 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_Pied.Type_Facture & Separateur ' 15 Type Facture 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_Pied.Type_Ecriture & Separateur ' 16 Type Ecriture 
            Ligne = Ligne & Ligne_Montant_TVA.Corps_Pied.Section_Analytique ' 17 Section Analytique 

            Call Ajouter_Ligne_Fichier(Fichier_Fact_Client_Sortie, Ligne)

        Catch ex As Exception

            Call Afficher_Erreur(ex.Message)

        End Try

    End Sub


End Module
