' Copies structure data from the SS_HABICOPY linked server, read through OPENQUERY, into the
' output SQL Server database: status and signatory flags, unavailability dates and reasons on
' StructureCCH, and a rebuilt StructureCCH_Administratif table. Each function builds its statement
' in the shared ChaineSQL field, reads through Init._CON_SQLSERVER_, and writes through
' Init._CON_SQLSERVER_, a local connection or a second connection in Init._CON_SQLSERVER_2_. The
' row-by-row functions open that second connection themselves, then close it and set it to Nothing
' when they finish, while MOACH_TO_MOE_2 expects it to be open already. Every function returns
' True on success, and on an exception it raises Send_Message, logs through Afficher_Erreur and
' returns False.
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports ETL_FCT_GENE.FCT_GENE
Imports ETL_FCT_GENE.FCT_GENE_WS
Imports System.Data.OleDb
Imports System.IO.Ports



Partial Public Class MainApp

    ''' <summary>
    ''' Sets Statut and Moach_Signataire on StructureCCH by walking the linked-server rows with two
    ''' readers over the same result. The first reader marks the current row, and the second is a
    ''' lookahead that shows how far rows of the same NUMSTRUCTURE run. The query sorts by
    ''' NUMSTRUCTURE and then STATUT_ID, both descending, so the rows of one structure are adjacent
    ''' and are merged into a single UPDATE.
    ''' </summary>
    Private Function MOACH_TO_MOE() As Boolean

        Try

            Dim BOOL_GROUPAGE As Boolean
            Dim BOOL_SIGNATAIRE As Boolean
            Dim BOOL_RADIE As Boolean
            Dim Statut As String = ""
            Dim Signataire As String = ""
            ' This separate connection carries only the UPDATE statements, so writes do not move
            ' either reading cursor.
            Dim Application_Param As DBSQLServer

            Application_Param = New DBSQLServer
            Dim numrecord = 0

            Application_Param.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            ChaineSQL = "SELECT * FROM OPENQUERY(SS_HABICOPY,'SELECT HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, "
            ChaineSQL = ChaineSQL + " HABFOU.HABMOACH.SIGNATAIRE, HABFOU.HABMOACH.STATUT_ID, HABFOU.HABMOACH.MOACH_ID, "
            ChaineSQL = ChaineSQL + " HABFOU.HABSTATUT.LIBELLE FROM HABFOU.HABSTRUCTURECCH RIGHT JOIN HABFOU.HABMOACH "
            ChaineSQL = ChaineSQL + " ON HABFOU.HABSTRUCTURECCH.STRUCTURE_ID = HABFOU.HABMOACH.STRUCTURE_ID "
            ChaineSQL = ChaineSQL + " LEFT JOIN HABFOU.HABSTATUT ON HABFOU.HABMOACH.STATUT_ID = HABFOU.HABSTATUT.STATUT_ID "
            ChaineSQL = ChaineSQL + " ORDER BY HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE desc,HABFOU.HABMOACH.STATUT_ID desc ')"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            ' The same query runs on a second connection to get an independent cursor over
            ' identical rows, which is moved one row ahead of the first so that consecutive rows
            ' can be compared.
            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            Init._CON_SQLSERVER_2_.Requete_Lire(ChaineSQL)
            ' Both results come from the same query, so their counts match; with no rows, nothing
            ' is updated and the method still returns True.
            If Init._CON_SQLSERVER_.Reader.RecordCount <> 0 And Init._CON_SQLSERVER_2_.Reader.RecordCount <> 0 Then
                Init._CON_SQLSERVER_.Reader.MoveFirst()
                Init._CON_SQLSERVER_2_.Reader.MoveFirst()
                Do While Not Init._CON_SQLSERVER_.Reader.EOF
                    ' numrecord counts outer iterations, which are merged structures rather than
                    ' rows. With 10 rows forming 6 structures, the progress messages end at 6/10.
                    numrecord = numrecord + 1
                    ' The status label is NULL when the LEFT JOIN to HABSTATUT finds no match.
                    ' Such a row writes an empty status and is not merged with its neighbours.
                    If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("libelle").Value) Then
                        Statut = ""
                        If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value) Then
                            Signataire = ""
                        Else
                            Signataire = Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value
                        End If
                        ' The lookahead moves on with this row, so that it stays one row ahead.
                        Init._CON_SQLSERVER_2_.Reader.MoveNext()

                    Else

                        If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value) Then
                            Signataire = ""
                        End If

                        ' Traitement de groupage

                        If Not Init._CON_SQLSERVER_2_.Reader.EOF Then

                            Init._CON_SQLSERVER_2_.Reader.MoveNext()
                            ' Past the last row, the lookahead is parked on the last row so its
                            ' Fields can still be read; it may then sit on the current row and
                            ' compare equal to it.
                            If Init._CON_SQLSERVER_2_.Reader.EOF Then
                                Init._CON_SQLSERVER_2_.Reader.MoveLast()
                            End If

                            ' A next row with no label or no signatory cannot be merged, so this
                            ' row's own label and signatory are written.
                            If IsDBNull(Init._CON_SQLSERVER_2_.Reader.Fields("libelle").Value) Then
                                Statut = Init._CON_SQLSERVER_.Reader.Fields("libelle").Value
                                Signataire = Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value & ""
                            Else

                                If IsDBNull(Init._CON_SQLSERVER_2_.Reader.Fields("Signataire").Value) Then
                                    Statut = Init._CON_SQLSERVER_.Reader.Fields("libelle").Value
                                    Signataire = Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value & ""
                                Else
                                    ' If the next row belongs to a different structure, the
                                    ' current structure has a single row. Its own status and
                                    ' signatory are used, and BOOL_GROUPAGE skips the merge loop.
                                    If Init._CON_SQLSERVER_.Reader.Fields("NumStructure").Value <> Init._CON_SQLSERVER_2_.Reader.Fields("NumStructure").Value Then
                                        BOOL_GROUPAGE = True
                                        Statut = Init._CON_SQLSERVER_.Reader.Fields("libelle").Value
                                        Signataire = Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value & ""
                                    End If

                                    ' While the current and lookahead rows share NUMSTRUCTURE,
                                    ' both readers advance in step and the flags accumulate over
                                    ' the whole run. The loop stops at the first differing row or
                                    ' at the end of the result.
                                    Do While Not Init._CON_SQLSERVER_.Reader.EOF And (BOOL_GROUPAGE = False)

                                        If Init._CON_SQLSERVER_2_.Reader.EOF Then
                                            Init._CON_SQLSERVER_2_.Reader.MoveLast()
                                        End If
                                        If Init._CON_SQLSERVER_.Reader.Fields("NumStructure").Value = Init._CON_SQLSERVER_2_.Reader.Fields("NumStructure").Value Then
                                            ' A signatory of 1 on either row wins, and
                                            ' BOOL_SIGNATAIRE keeps it at 1 for the rest of the
                                            ' run even if later pairs are both 0.
                                            If Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value = 1 Or Init._CON_SQLSERVER_2_.Reader.Fields("Signataire").Value = 1 Then
                                                Signataire = 1
                                                BOOL_SIGNATAIRE = True
                                            ElseIf Init._CON_SQLSERVER_.Reader.Fields("Signataire").Value = 0 And Init._CON_SQLSERVER_2_.Reader.Fields("Signataire").Value = 0 And BOOL_SIGNATAIRE = False Then
                                                Signataire = 0
                                            Else
                                                Signataire = 1
                                            End If

                                            'Statut

                                            If Init._CON_SQLSERVER_.Reader.Fields("statut_id").Value = 1 Or Init._CON_SQLSERVER_2_.Reader.Fields("statut_id").Value = 1 Then
                                                Statut = "Actif"
                                            ElseIf Init._CON_SQLSERVER_.Reader.Fields("statut_id").Value = 4 Or Init._CON_SQLSERVER_2_.Reader.Fields("statut_id").Value = 4 Then
                                                Statut = "Radiation en cours"
                                                BOOL_RADIE = True
                                            ElseIf Init._CON_SQLSERVER_.Reader.Fields("statut_id").Value = 2 And Init._CON_SQLSERVER_2_.Reader.Fields("statut_id").Value = 2 And BOOL_RADIE = False Then
                                                Statut = "Radié"
                                            End If

                                            ' Both readers advance together, which keeps the
                                            ' lookahead one row ahead.
                                            Init._CON_SQLSERVER_.Reader.MoveNext()
                                            Init._CON_SQLSERVER_2_.Reader.MoveNext()

                                            ' When the current reader runs out, it is put back on
                                            ' the last row so the UPDATE below can still read
                                            ' NumStructure, and the merge ends. The MoveNext after
                                            ' the UPDATE then ends the outer loop.
                                            If Init._CON_SQLSERVER_.Reader.EOF Then
                                                Init._CON_SQLSERVER_.Reader.MoveLast()
                                                BOOL_GROUPAGE = True
                                            End If
                                        Else
                                            BOOL_GROUPAGE = True
                                        End If
                                    Loop
                                    ' BOOL_RADIE is cleared here for each merged structure, while
                                    ' BOOL_GROUPAGE and BOOL_SIGNATAIRE are cleared after the
                                    ' UPDATE.
                                    BOOL_RADIE = False
                                End If
                            End If
                        End If


                    End If
                    ' One UPDATE runs per outer iteration, keyed by the current reader's
                    ' NumStructure, which after a merge is still the merged structure. Single
                    ' quotes are doubled so a quote inside a value stays part of the literal, and
                    ' a NULL NumStructure becomes an empty key.
                    ChaineSQL = "UPDATE StructureCCH Set Statut='" + Replace(Statut, "'", "''") + "', Moach_Signataire='" + Replace(Signataire, "'", "''") + "' WHERE Num_Structure='" & Replace(Init._CON_SQLSERVER_.Reader.Fields("NumStructure").Value & "", "'", "''") & "'"
                    Application_Param.Requete_Modifier(ChaineSQL)
                    ' After a merge the current reader sits on the last row of the run. With rows
                    ' A1, A2, B1, it stops on A2, and this step moves it to B1, where the
                    ' lookahead already is.
                    Init._CON_SQLSERVER_.Reader.MoveNext()
                    BOOL_GROUPAGE = False
                    BOOL_SIGNATAIRE = False
                    RaiseEvent Statut_Actu("StructureCCH : Modif données 2/4 - " & numrecord & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)

                Loop
            End If

            ' Only the readers, the second connection and the local connection are closed; the
            ' connection behind Init._CON_SQLSERVER_ stays open.
            Init._CON_SQLSERVER_.Reader.Close()
            Init._CON_SQLSERVER_.Reader = Nothing
            Init._CON_SQLSERVER_2_.Reader.Close()
            Init._CON_SQLSERVER_2_.Reader = Nothing
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            Application_Param.Fermer_Base()
            Application_Param = Nothing
            MOACH_TO_MOE = True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("MOACH_TO_MOE:" & ex.Message, Init._LOG_FILE_, 1048576)
            MOACH_TO_MOE = False
        End Try
    End Function

    ''' <summary>
    ''' Set-based variant that copies each structure's status and signatory rows into the work table
    ''' TMP_MOACH, then derives Statut and Moach_Signataire with ordered UPDATEs. The remote query
    ''' inner-joins the three tables, so only rows with a matching status are copied.
    ''' </summary>
    Private Function MOACH_TO_MOE_2() As Boolean

        Try
            ' Dropping the table first lets SELECT INTO create it even when an earlier run left it
            ' behind.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMP_MOACH", Type_Base.TBSQLServer)
            ChaineSQL = "SELECT * INTO TMP_MOACH FROM OPENQUERY(SS_HABICOPY,'SELECT HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE,"
            ChaineSQL = ChaineSQL + " HABFOU.HABMOACH.SIGNATAIRE, HABFOU.HABMOACH.STATUT_ID FROM "
            ChaineSQL = ChaineSQL + " HABFOU.HABSTRUCTURECCH,HABFOU.HABMOACH,HABFOU.HABSTATUT WHERE "
            ChaineSQL = ChaineSQL + " HABFOU.HABSTRUCTURECCH.STRUCTURE_ID = HABFOU.HABMOACH.STRUCTURE_ID "
            ChaineSQL = ChaineSQL + " AND HABFOU.HABMOACH.STATUT_ID = HABFOU.HABSTATUT.STATUT_ID ')"
            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' The order of the status UPDATEs sets precedence. Actif is written unconditionally,
            ' and the three later statements fill only rows whose Statut is still NULL. A
            ' structure with STATUT_ID 1 and 4 ends as Actif, and one with 4 and 2 ends as
            ' Radiation en cours. Updating the derived table T changes StructureCCH, because T
            ' selects only that table's column.
            ChaineSQL = "UPDATE T SET T.Statut='Actif'"
            ChaineSQL = ChaineSQL + " FROM (SELECT StructureCCH.Statut FROM StructureCCH, TMP_MOACH"
            ChaineSQL = ChaineSQL + " WHERE StructureCCH.Num_Structure=TMP_MOACH.NUMSTRUCTURE AND "
            ChaineSQL = ChaineSQL + " TMP_MOACH.STATUT_ID=1) T"
            ' Writes go through Init._CON_SQLSERVER_2_, which this method does not open, so that
            ' connection must already be open when it is called.
            Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE T SET T.Statut='Radiation en cours'"
            ChaineSQL = ChaineSQL + " FROM (SELECT StructureCCH.Statut FROM StructureCCH, TMP_MOACH"
            ChaineSQL = ChaineSQL + " WHERE StructureCCH.Num_Structure=TMP_MOACH.NUMSTRUCTURE AND "
            ChaineSQL = ChaineSQL + " TMP_MOACH.STATUT_ID=4 AND StructureCCH.Statut IS NULL) T"
            Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE T SET T.Statut='Radié'"
            ChaineSQL = ChaineSQL + " FROM (SELECT StructureCCH.Statut FROM StructureCCH, TMP_MOACH"
            ChaineSQL = ChaineSQL + " WHERE StructureCCH.Num_Structure=TMP_MOACH.NUMSTRUCTURE AND "
            ChaineSQL = ChaineSQL + " TMP_MOACH.STATUT_ID=2 AND StructureCCH.Statut IS NULL) T"
            Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE T SET T.Statut='Prospect'"
            ChaineSQL = ChaineSQL + " FROM (SELECT StructureCCH.Statut FROM StructureCCH, TMP_MOACH"
            ChaineSQL = ChaineSQL + " WHERE StructureCCH.Num_Structure=TMP_MOACH.NUMSTRUCTURE AND "
            ChaineSQL = ChaineSQL + " TMP_MOACH.STATUT_ID=3 AND StructureCCH.Statut IS NULL) T"
            Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

            ' Every structure is reset to 0 first, so that only structures with at least one
            ' TMP_MOACH row whose SIGNATAIRE is 1 end at 1, and structures without rows end at 0.
            ChaineSQL = "UPDATE StructureCCH SET Moach_Signataire=0"
            Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

            ChaineSQL = "UPDATE T SET Moach_Signataire=1 FROM (SELECT StructureCCH.Moach_Signataire FROM StructureCCH, TMP_MOACH"
            ChaineSQL = ChaineSQL + " WHERE StructureCCH.Num_Structure=TMP_MOACH.NUMSTRUCTURE AND "
            ChaineSQL = ChaineSQL + " TMP_MOACH.SIGNATAIRE=1) T"
            Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

            ' If a statement above throws, the work table remains, and the Drop_Table at the start
            ' of the next run clears it.
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "TMP_MOACH", Type_Base.TBSQLServer)

            MOACH_TO_MOE_2 = True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("MOACH_TO_MOE:" & ex.Message, Init._LOG_FILE_, 1048576)
            MOACH_TO_MOE_2 = False
        End Try
    End Function

    ''' <summary>
    ''' Writes Date_Debut_Indispo and Date_Fin_Indispo on StructureCCH for structures flagged
    ''' DISPONIBLE = 0 on the linked server. The remote query yields one row per structure and
    ''' distinct end date, holding the latest start for that end date. The sort puts the latest
    ''' start first for each structure, and only that first row is written.
    ''' </summary>
    Private Function Indispo_MOE() As Boolean

        Try
            ' These are declared as Object so they can hold either a date value or an empty string
            ' for NULL; both become text by concatenation in the UPDATE.
            Dim DateDebut, DateFin As Object

            Dim IdeRefEncours As String
            Dim ItemBouclageOK As Boolean

            Dim numrecord = 0

            ChaineSQL = "SELECT * FROM OPENQUERY(SS_HABICOPY,'"

            ChaineSQL = ChaineSQL + "SELECT HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, Max(HABFOU.HABINDISPOSTRUCTURE.DATDEBINDISPO) AS DATDEBINDISPO, "
            ChaineSQL = ChaineSQL + "HABFOU.HABINDISPOSTRUCTURE.DATFININDISPO, HABFOU.HABSTRUCTURECCH.DISPONIBLE "
            ChaineSQL = ChaineSQL + "FROM HABFOU.HABSTRUCTURECCH LEFT JOIN HABFOU.HABINDISPOSTRUCTURE ON HABFOU.HABSTRUCTURECCH.STRUCTURE_ID = HABFOU.HABINDISPOSTRUCTURE.STRUCTURE_ID "
            ChaineSQL = ChaineSQL + "GROUP BY HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, HABFOU.HABINDISPOSTRUCTURE.DATFININDISPO, HABFOU.HABSTRUCTURECCH.DISPONIBLE "
            ChaineSQL = ChaineSQL + "HAVING HABFOU.HABSTRUCTURECCH.DISPONIBLE = 0 "
            ChaineSQL = ChaineSQL + "ORDER BY HABFOU.HABSTRUCTURECCH.STRUCTURE_ID, Max(HABFOU.HABINDISPOSTRUCTURE.DATDEBINDISPO) DESC, HABFOU.HABINDISPOSTRUCTURE.DATFININDISPO DESC')"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            If Init._CON_SQLSERVER_.Reader.RecordCount > 0 Then
                Init._CON_SQLSERVER_.Reader.MoveFirst()
                Do While Not Init._CON_SQLSERVER_.Reader.EOF

                    numrecord = numrecord + 1
                    ' A structure with no unavailability rows still appears through the LEFT JOIN
                    ' with NULL dates, and empty strings are written for it.
                    If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("DATDEBINDISPO").Value) Then
                        DateDebut = ""
                    Else
                        DateDebut = Init._CON_SQLSERVER_.Reader.Fields("DATDEBINDISPO").Value
                    End If

                    If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("DATFININDISPO").Value) Then
                        DateFin = ""
                    Else
                        DateFin = Init._CON_SQLSERVER_.Reader.Fields("DATFININDISPO").Value
                    End If

                    ' Dates are written in the string form produced by VB conversion, so the
                    ' stored text follows the current culture.
                    ChaineSQL = "UPDATE StructureCCH Set Date_Debut_Indispo='" & Replace(DateDebut & "", "'", "''") & "', Date_Fin_Indispo='" & Replace(DateFin & "", "'", "''") & "' WHERE Structure_ID='" & Replace(Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value & "", "'", "''") & "'"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                    ' After the first row is written, the remaining rows with the same
                    ' Structure_ID are passed over. With rows for structures 7, 7 and 9, the first
                    ' 7 is written and the reader stops on 9, ready for the next iteration, or at
                    ' EOF.
                    IdeRefEncours = Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value
                    ItemBouclageOK = False

                    Do While Not Init._CON_SQLSERVER_.Reader.EOF And (ItemBouclageOK = False)
                        If Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value = IdeRefEncours Then
                            Init._CON_SQLSERVER_.Reader.MoveNext()
                        Else
                            ItemBouclageOK = True
                        End If
                    Loop
                    ' numrecord counts structures, so the messages end below RecordCount whenever
                    ' a structure has several rows.
                    RaiseEvent Statut_Actu("StructureCCH : Modif données 3/4 - " & numrecord & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)

                Loop
            End If

            ' Only the reader of Init._CON_SQLSERVER_ is released; its connection stays open.
            Init._CON_SQLSERVER_.Reader.Close()
            Init._CON_SQLSERVER_.Reader = Nothing
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            Indispo_MOE = True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Indispo_MOE:" & ex.Message, Init._LOG_FILE_, 1048576)
            Indispo_MOE = False

        End Try
    End Function

    ''' <summary>
    ''' Writes Motif_Indispo on StructureCCH using the reason label of each structure's
    ''' unavailability with the latest start date. That is the first row for each structure after
    ''' sorting by STRUCTURE_ID and start date descending, using the same first-row-per-structure
    ''' walk as Indispo_MOE.
    ''' </summary>
    Private Function Motif_Indispo_MOE() As Boolean

        Try
            Dim MotifIndispo As String
            Dim IdeRefEncours As String
            Dim ItemBouclageOK As Boolean

            Dim numrecord = 0

            ChaineSQL = "SELECT * FROM OPENQUERY(SS_HABICOPY,'"

            ChaineSQL = ChaineSQL + "SELECT HABFOU.HABINDISPOSTRUCTURE.STRUCTURE_ID, HABFOU.HABINDISPOSTRUCTURE.DATDEBINDISPO, HABFOU.HABINDISPOSTRUCTURE.DATFININDISPO, HABFOU.HABMOTIFINDISPOSTRUCTURE.LIBELLE "
            ' The RIGHT JOIN keeps unavailability rows whose reason id has no match, and their
            ' NULL label is written as an empty reason.
            ChaineSQL = ChaineSQL + "FROM HABFOU.HABMOTIFINDISPOSTRUCTURE RIGHT JOIN HABFOU.HABINDISPOSTRUCTURE ON HABFOU.HABMOTIFINDISPOSTRUCTURE.MOTIFINDISPOSTRUCTURE_ID = HABFOU.HABINDISPOSTRUCTURE.MOTIFINDISPO_ID "
            ChaineSQL = ChaineSQL + "ORDER BY HABFOU.HABINDISPOSTRUCTURE.STRUCTURE_ID, HABFOU.HABINDISPOSTRUCTURE.DATDEBINDISPO DESC')"
            Init._CON_SQLSERVER_.Requete_Lire(ChaineSQL)

            Init._CON_SQLSERVER_2_ = New DBSQLServer
            Init._CON_SQLSERVER_2_.Ouvrir_Base(Init._CONNECTION_STRING_SORTIE_)

            If Init._CON_SQLSERVER_.Reader.RecordCount <> 0 Then
                Init._CON_SQLSERVER_.Reader.MoveFirst()
                Do While Not Init._CON_SQLSERVER_.Reader.EOF
                    numrecord = numrecord + 1
                    If IsDBNull(Init._CON_SQLSERVER_.Reader.Fields("libelle").Value) Then
                        MotifIndispo = ""
                    Else
                        MotifIndispo = Init._CON_SQLSERVER_.Reader.Fields("libelle").Value
                    End If

                    ' Traitement des groupages

                    ChaineSQL = "UPDATE StructureCCH Set Motif_Indispo='" + Replace(MotifIndispo, "'", "''") + "' WHERE Structure_ID='" & Replace(Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value & "", "'", "''") & "' AND Disponible=0"
                    Init._CON_SQLSERVER_2_.Requete_Modifier(ChaineSQL)

                    IdeRefEncours = Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value
                    ItemBouclageOK = False

                    ' Older unavailabilities of the same structure are skipped, so only the most
                    ' recent reason is written.
                    Do While Not Init._CON_SQLSERVER_.Reader.EOF And (ItemBouclageOK = False)
                        If Init._CON_SQLSERVER_.Reader.Fields("Structure_ID").Value = IdeRefEncours Then
                            Init._CON_SQLSERVER_.Reader.MoveNext()
                        Else
                            ItemBouclageOK = True
                        End If
                    Loop
                    RaiseEvent Statut_Actu("StructureCCH : Modif données 4/4 - " & numrecord & "/" & Init._CON_SQLSERVER_.Reader.RecordCount)
                Loop
            End If

            Init._CON_SQLSERVER_.Reader.Close()
            Init._CON_SQLSERVER_.Reader = Nothing
            Init._CON_SQLSERVER_2_.Fermer_Base()
            Init._CON_SQLSERVER_2_ = Nothing

            Motif_Indispo_MOE = True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Motif_Indispo_MOE:" & ex.Message, Init._LOG_FILE_, 1048576)
            Motif_Indispo_MOE = False

        End Try
    End Function

    ''' <summary>
    ''' Rebuilds StructureCCH_Administratif by dropping and recreating it, then fills it with one
    ''' INSERT from the linked server through dynamic SQL.
    ''' </summary>
    Private Function Main_StructureCCH_Administratif() As Boolean

        Try
            Drop_Table(Init._CONNECTION_STRING_SORTIE_, "StructureCCH_Administratif", Type_Base.TBSQLServer)
            ' Num_Structure holds at most nine characters. The column order here need not match
            ' the remote query, because the INSERT names its columns.
            ChaineSQL = "Create table StructureCCH_Administratif (Num_Structure varchar(9),"
            ChaineSQL = ChaineSQL + "Telephone varchar(20), "
            ChaineSQL = ChaineSQL + "Portable varchar(20), "
            ChaineSQL = ChaineSQL + "Num_TORVEVAN_B_To_B varchar(20), "
            ChaineSQL = ChaineSQL + "Certifie_Qualicert integer, "
            ChaineSQL = ChaineSQL + "Date_Debut_Qualicert date, "
            ChaineSQL = ChaineSQL + "Date_Fin_Qualicert date, "
            ChaineSQL = ChaineSQL + "ISO9000 int, Autre_Certification int, "
            ChaineSQL = ChaineSQL + "Libelle_Autre_Certif varchar(50), "
            ChaineSQL = ChaineSQL + "Adhesion_Centre_Gestion int, "
            ChaineSQL = ChaineSQL + "Soumis_Declaration_Annuelle int, "
            ChaineSQL = ChaineSQL + "Num_Intracommunautaire varchar(255), "
            ChaineSQL = ChaineSQL + "DUNS varchar(255), "
            ChaineSQL = ChaineSQL + "Capital_Social real, "
            ChaineSQL = ChaineSQL + "Affacturage int, "
            ChaineSQL = ChaineSQL + "Delai_Reglement varchar(255), "
            ChaineSQL = ChaineSQL + "Taux_Escompte varchar(255), "
            ChaineSQL = ChaineSQL + "Nb_Salarie varchar(255), "
            ChaineSQL = ChaineSQL + "Num_Identification_TVA varchar(50), "
            ChaineSQL = ChaineSQL + "Exempte_TVA int, "
            ChaineSQL = ChaineSQL + "Code_APE varchar(50), "
            ChaineSQL = ChaineSQL + "Fonction_Fournisseur varchar(50), "
            ChaineSQL = ChaineSQL + "Registre int, "
            ChaineSQL = ChaineSQL + "Ville_Registre varchar(50), "
            ChaineSQL = ChaineSQL + "Num_Immat_Registre varchar(50))"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            RaiseEvent Send_Message("StructureCCH_Administratif : Table créée")

            ' The batch assembles its statement in T-SQL. @MyString first holds the remote SELECT
            ' and is then replaced by an INSERT … SELECT * FROM OPENQUERY. The query argument of
            ' OPENQUERY is that SELECT with every single quote doubled, because OPENQUERY takes it
            ' as a string literal, and EXEC runs the result.
            ChaineSQL = "declare @MyString varchar(max)"
            ChaineSQL = ChaineSQL + "set @MyString =  '"
            ChaineSQL = ChaineSQL + "SELECT HABFOU.HABSTRUCTURECCH.NUMSTRUCTURE, HABFOU.HABSTRUCTURECCH.TELEPHONE, HABFOU.HABSTRUCTURECCH.PORTABLE, HABFOU.HABSTRUCTURECCH.NUMCAMIFBTOB, HABFOU.HABSTRUCTURECCH.CERTIFIEQUALICERT, HABFOU.HABSTRUCTURECCH.DATDEBCERTIFQUALICERT, HABFOU.HABSTRUCTURECCH.DATFINCERTIFQUALICERT, HABFOU.HABSTRUCTURECCH.ISISO9000, HABFOU.HABSTRUCTURECCH.AUTRECERTIF, HABFOU.HABSTRUCTURECCH.LIBELLEAUTRECERTIF, HABFOU.HABSTRUCTURECCH.ADHESIONCG, HABFOU.HABSTRUCTURECCH.SOUMISDECLANNUELLE, HABFOU.HABSTRUCTURECCH.NUMINTRACOMM, HABFOU.HABSTRUCTURECCH.DUNS, HABFOU.HABSTRUCTURECCH.CAPITALSOCIAL, HABFOU.HABSTRUCTURECCH.AFFACTURAGE, HABFOU.HABSTRUCTURECCH.DELAIREGLEMENT, HABFOU.HABSTRUCTURECCH.TAUXESCOMPTE, HABFOU.HABSTRUCTURECCH.NBSALARIE, HABFOU.HABSTRUCTURECCH.NUMIDENTIFICATIONTVA, HABFOU.HABSTRUCTURECCH.EXEMPTETVA, HABFOU.HABSTRUCTURECCH.CODAPE, HABFOU.HABSTRUCTURECCH.FONCTIONFOURNISSEUR, HABFOU.HABSTRUCTURECCH.REGISTRE, HABFOU.HABSTRUCTURECCH.VILLEREGISTRE, HABFOU.HABSTRUCTURECCH.NUMIMMATREGISTRE "
            ChaineSQL = ChaineSQL + "FROM HABFOU.HABSTRUCTURECCH' "
            ' This column list pairs by position with the remote SELECT list because SELECT * is
            ' used, so adding or reordering a column means changing both lists in the same order.
            ChaineSQL = ChaineSQL + "set @MyString =  N' INSERT INTO StructureCCH_Administratif (Num_Structure, Telephone, Portable, Num_TORVEVAN_B_To_B, Certifie_Qualicert, Date_Debut_Qualicert, Date_Fin_Qualicert, ISO9000, Autre_Certification, Libelle_Autre_Certif, Adhesion_Centre_Gestion, Soumis_Declaration_Annuelle, Num_Intracommunautaire, DUNS, Capital_Social, Affacturage, Delai_Reglement, Taux_Escompte, Nb_Salarie, Num_Identification_TVA, Exempte_TVA, Code_APE, Fonction_Fournisseur, Registre, Ville_Registre, Num_Immat_Registre ) "
            ' The ''' ends with the quote that opens the OPENQUERY literal, and REPLACE(@MyString,
            ' '''', '''''') replaces each single quote in the inner text with two.
            ChaineSQL = ChaineSQL + " SELECT * FROM OPENQUERY(SS_HABICOPY,''' + REPLACE(@MyString, '''', '''''') + ''')' "
            ChaineSQL = ChaineSQL + " EXEC    (@MyString)"

            Init._CON_SQLSERVER_.Requete_Modifier(ChaineSQL)

            ' This message is reached only if the load statement returned without throwing.
            RaiseEvent Send_Message("StructureCCH_Administratif : Données récupèrées")

            Main_StructureCCH_Administratif = True

        Catch ex As Exception
            RaiseEvent Send_Message("[ERR]" & ex.Message)
            Afficher_Erreur("Main_StructureCCH_Administratif:" & ex.Message, Init._LOG_FILE_, 1048576)
            Main_StructureCCH_Administratif = False
        End Try
    End Function

End Class
