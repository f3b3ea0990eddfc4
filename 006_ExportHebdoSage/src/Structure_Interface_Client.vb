Option Explicit On

''' <summary>
''' The module exposes S_Client project-wide; Dim fields in a Structure are public.
''' </summary>
Module Structure_Interface_Client
    ''Export_Hebdo_Sage
    Structure S_Client
        ''' <summary>
        ''' Every field is a String stored as given, with no parsing or validation.
        ''' </summary>
        Dim Num_Client As String
        Dim Civilite As String
        Dim Nom As String
        Dim Prenom As String
        Dim Complement_Nom As String
        Dim Complement_Voie As String
        Dim Voie As String
        Dim Localite As String
        Dim CP As String
        Dim Ville As String
        Dim Pays As String
        ''' <summary>
        ''' Held as text, so its date format depends on whatever code fills it.
        ''' </summary>
        Dim Date_Maj As String
        Dim Tel_Dom As String
        Dim Tel_Pro As String
        Dim Tel_GSM As String
        Dim Email_Administratif As String
    End Structure

End Module
