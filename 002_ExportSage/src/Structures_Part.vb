''' <summary>
''' Declares value-type records for an export: an invoice header, a line that embeds that header
''' with amount and account fields, and a group of five lines. Every field is a String, so dates and
''' amounts are held as text.
''' </summary>
Module Structures_Part

    Structure S_Ligne_Part
        ''' <summary>
        ''' As a Structure, the header is copied into each line on assignment, so editing one line's
        ''' header leaves the others unchanged.
        ''' </summary>
        Dim En_Tete_Generale As S_En_Tete_Generale_Part

        Dim Type_Montant As String
        Dim Montant As String
        Dim Sens_Ecriture As String
        Dim Compte_Compta As String
        Dim Type_TVA As String
        Dim Axe2 As String
        Dim Type_Piece As String
    End Structure

    Structure S_En_Tete_Generale_Part
        Dim SIREN As String
        Dim SIRET As String
        Dim Num_Fact_Part As String
        Dim Date_Facture As String
        Dim En_Tete As String
        Dim Mode_Reglement As String
        Dim En_Tete_2 As String
        Dim Num_Facture_GEOD As String
        Dim Num_Chantier As String
        Dim Date_Creation_Facture As String
        Dim Date_Echeance_Facture As String
    End Structure

    Structure S_Lignes_Globales_Part
        Dim Ligne_Part_TTC As S_Ligne_Part
        Dim Ligne_Part_TVA As S_Ligne_Part
        Dim Ligne_Part_HT As S_Ligne_Part
        Dim Ligne_Part_D3E_TVA As S_Ligne_Part
        Dim Ligne_Part_D3E_HT As S_Ligne_Part
    End Structure

End Module
