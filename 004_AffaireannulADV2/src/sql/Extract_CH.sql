CREATE TABLE Affaire_annulee_ADV2 (Num_Affaire nvarchar(20), Motif_Ann nvarchar(255), Date_annulation date);
