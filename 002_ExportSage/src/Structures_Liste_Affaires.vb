''' <summary>
''' Record shape for a business-list line: an Axe2 value paired with the client's number, civility
''' and names, all stored as strings.
''' </summary>
Module Structures_Liste_Affaires
    Public Structure S_Info_Client
        Public Num_Client As String
        Public Civilite As String
        Public Nom_Client As String
        Public Prenom_Client As String
    End Structure

    Public Structure S_Ligne_Affaire
        Public Axe2 As String
        Public Info_Client As S_Info_Client
    End Structure
End Module
