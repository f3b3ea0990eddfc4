CREATE TABLE Param_Facture (Type_Facture_ID nvarchar(22), Facture nvarchar(20), Facture_Service integer, Categorie_Facture nvarchar(50), Libelle_Type_Facture nvarchar(100), Libelle_Facture nvarchar(100), Libelle_Facture_A_Exclure nvarchar(100));
CREATE TABLE Param_Affaire (Type_Affaire integer, Type_Travaux nvarchar(100));
CREATE TABLE Param_Penalite (Motif_Facture nvarchar(100), Libelle nvarchar(100), Penalite integer);
