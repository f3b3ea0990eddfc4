''' <summary>
''' Record shapes for one client invoice: S_Lignes_Globales bundles a single invoice line with a
''' list of TVA-rate lines and a list of TVA-amount lines. Every line type embeds the same
''' S_Corps_En_Tete header and S_Corps_Pied footer shapes; being Structures, they are copied by
''' value on assignment, so editing one line's header leaves the other lines unchanged. All fields
''' are strings, amounts and dates included.
''' </summary>
Module Structures_Client
    Public Structure S_Corps_En_Tete
        Public Num_Fact_Client As String
        Public EnTete1 As String
        Public Num_Chantier As String
        Public Date_Facture As String
        Public EnTete2 As String
        Public Devise As String
    End Structure

    Public Structure S_Corps_Pied
        Public Compte_Compta As String
        Public Sens_Ecriture As String
        Public Axe2 As String
        Public Type_Facture As String
        Public Type_Ecriture As String
        Public Section_Analytique As String
    End Structure

    Public Structure S_Ligne_Facture
        Public Corps_En_Tete As S_Corps_En_Tete
        Public Montant_TTC As String
        Public Corps_Pied As S_Corps_Pied
    End Structure

    Public Structure S_Ligne_Montant_TVA
        Public Corps_En_Tete As S_Corps_En_Tete
        Public Type_TVA As String
        Public Montant_HT As String
        Public Montant_TTC As String
        Public Corps_Pied As S_Corps_Pied
    End Structure

    Public Structure S_Ligne_Tx_TVA
        Public Corps_En_Tete As S_Corps_En_Tete
        Public Type_TVA As String
        Public Taux_TVA As String
        Public Montant_TVA As String
        Public Corps_Pied As S_Corps_Pied
    End Structure

    Public Structure S_Lignes_Globales
        Public Ligne_Fac As S_Ligne_Facture
        Public Lignes_Tx_TVA As List(Of S_Ligne_Tx_TVA)
        Public Lignes_Mtt_TVA As List(Of S_Ligne_Montant_TVA)
    End Structure

End Module
