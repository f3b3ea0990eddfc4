CREATE TABLE Compta_Affaire (Num_Affaire nvarchar(8), Num_Region nvarchar(2), Type_Travaux_Habitat nvarchar(50), RefCom nvarchar(20), RefOpe nvarchar(20), Type_Affaire nvarchar(1));
CREATE TABLE Compta_Facture_Client (Num_Facture nvarchar(10), Num_Affaire nvarchar(8), Type_Facture nvarchar(1), Libelle_Facture nvarchar(50), Taux_TVA double, Avoir nvarchar(1), Acquittee integer);
CREATE TABLE Compta_Facture_Partenaire (Num_Piece nvarchar(20), Num_Affaire nvarchar(8), SIREN nvarchar(9), Taux_TVA nvarchar(10), Categorie_Facture nvarchar(50), Date_Creation date);
CREATE TABLE Compta_StructureCCH (Num_Structure nvarchar(20), Siren nvarchar(9), Sous_Traitant integer, Exempte_TVA integer);
CREATE TABLE Compta_Fournisseur (Siren nvarchar(9), Sous_Traitant integer, Exempte_TVA integer);
