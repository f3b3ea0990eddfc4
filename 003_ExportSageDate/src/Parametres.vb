''' <summary>
''' Two lookup tables held as two-column string arrays, with the source value in column 0 and its
''' axis code in column 1. Both stay empty until Init_Param has run.
''' </summary>
Module Parametres

    ' -TABLEAU
    Public TB_Region(10, 1) As String
    ''' <summary>
    ''' Declared with 9 rows, of which only rows 0 to 4 are filled. TB_Region likewise has 11 rows
    ''' with rows 0 to 8 filled. The unfilled rows stay Nothing.
    ''' </summary>
    Public TB_Travaux(8, 1) As String

    ''' <summary>
    ''' Fills the code tables that Region_Axe2 and Type_Travaux_Axe2 read.
    ''' </summary>
    Public Sub Init_Param()
        ' Création du tableau Région. 
        TB_Region(0, 0) = "1"
        TB_Region(1, 0) = "2"
        TB_Region(2, 0) = "3"
        TB_Region(3, 0) = "4"
        TB_Region(4, 0) = "5"
        TB_Region(5, 0) = "6"
        TB_Region(6, 0) = "7"
        TB_Region(7, 0) = "8"
        TB_Region(8, 0) = "9"
        TB_Region(0, 1) = "R1"
        TB_Region(1, 1) = "R2"
        TB_Region(2, 1) = "R3"
        TB_Region(3, 1) = "R4"
        TB_Region(4, 1) = "R5"
        TB_Region(5, 1) = "R6"
        TB_Region(6, 1) = "R7"
        TB_Region(7, 1) = "R8"
        TB_Region(8, 1) = "R9"

        ' Création du tableau des type de travaux
        TB_Travaux(0, 0) = "Rénovation"
        TB_Travaux(1, 0) = "CMI"
        TB_Travaux(2, 0) = "Aménagement"
        TB_Travaux(3, 0) = "HHI"
        TB_Travaux(4, 0) = "Bilan avant achat"
        ' Codes are four characters, with short names padded with "_".
        TB_Travaux(0, 1) = "RENO"
        TB_Travaux(1, 1) = "CMI_"
        TB_Travaux(2, 1) = "AMNT"
        TB_Travaux(3, 1) = "HHI_"
        TB_Travaux(4, 1) = "BAA_"
    End Sub

End Module
