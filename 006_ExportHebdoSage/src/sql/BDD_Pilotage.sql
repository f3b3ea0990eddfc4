CREATE TABLE MSYS_Client (Num_Client nvarchar(10), Civilite nvarchar(20), Nom nvarchar(40), Prenom nvarchar(40), Complement_Nom nvarchar(50), Complement_Voie nvarchar(50), Voie nvarchar(50), Localite nvarchar(50), CP nvarchar(6), Ville nvarchar(40), Pays nvarchar(40), Date_MAJ date, Tel_Dom nvarchar(20), Tel_Pro nvarchar(20), Tel_GSM nvarchar(20), Email_Administratif nvarchar(100));
CREATE TABLE Affaire_Travaux (Num_Affaire_Travaux nvarchar(8), Num_Client nvarchar(10), Etat_Affaire nvarchar(50));
CREATE TABLE Chantier (Num_Affaire nvarchar(8), Num_Client nvarchar(10), Etat_Affaire nvarchar(50), Date_Sign_CH date);
CREATE TABLE Affaire_Service (Num_Affaire_Service nvarchar(8), Num_Client nvarchar(10), Type_Travaux_Habitat nvarchar(50));
CREATE TABLE Facture_Client_Service (Num_Affaire nvarchar(8), Date_Facture date);
