CREATE TABLE Affaire_Travaux (Num_Affaire_Travaux nvarchar(20), Etat_Affaire nvarchar(50), Motif_CCH_Non_Prise_VAT nvarchar(255), Necessite_Etude_Faisabilite nvarchar(50), Date_Creation date);
