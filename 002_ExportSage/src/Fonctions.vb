' Supports a batch export. Errors get a timestamp and go to a size-capped log file, to the main
' form's error box unless Auto_quitter is "1", and to Log_Mail, which Envoie_Mail later sends as
' the body of one email. Recuperer_Axe2 reads a site's region, works type and RefOpe from the
' database and maps the codes through TB_Region and TB_Travaux into one Separateur-joined string.
' Other routines move a fixed set of input files between folders and rewrite or inspect text
' files. Every routine catches its own exceptions, and the two log writers report theirs by MsgBox
' rather than through Afficher_Erreur.
Imports System.IO
Imports System.Text
Imports System.Data.OleDb
Imports System.Net.Mail


Module Fonctions


#Region "LOGS"


#Region "Vidé une partie du fichier de log"
    ''' <summary>
    ''' Keeps the log under _MAX_SIZE_LOG_ before Texte is appended. Once the file has more
    ''' characters than that limit, leading lines are dropped until eight times the combined length
    ''' of Texte and the kept text no longer exceeds it, and the file is replaced by the kept text.
    ''' For example, with a limit of 8000 and a 20-character Texte, trimming starts above 8000
    ''' characters and stops at 980 or fewer.
    ''' </summary>
    Public Sub Vider_Log(ByVal Nom_Fichier As String, ByVal Texte As String)
        Try
            Dim Sr As StreamReader
            Dim Sw As StreamWriter
            Dim Ch As String

            ' A log that does not exist yet has nothing to trim; the next write creates it.
            If Not File.Exists(Nom_Fichier) Then Return
            Sr = New StreamReader(Nom_Fichier)
            Ch = Sr.ReadToEnd

            If Ch.Length > CInt(_MAX_SIZE_LOG_) Then
                'Si les derniers caractères forment une fin de ligne, on la coupe
                If Right(Ch, 2) = ControlChars.NewLine Then Ch = Left(Ch, Len(Ch) - 2)

                'On supprime une ligne
                While (Len(Texte) + Len(Ch)) * 8 > _MAX_SIZE_LOG_
                    ' Drops text up to the next LF after position 1, which ends a line on both
                    ' systems, so the kept text starts with that LF. Each pass needs such a LF;
                    ' otherwise InStr returns 0, Mid rejects a start of 0 and the Catch shows the
                    ' message.
                    Ch = Mid(Ch, InStr(2, Ch, ControlChars.Lf))
                End While

                ' The reader must release the file before it can be deleted and recreated under
                ' the same name.
                Sr.Close()
                File.Delete(Nom_Fichier)
                Sw = File.CreateText(Nom_Fichier)
                Sw.Write(Ch.ToArray, 0, Len(Ch))
                Sw.Dispose()
                Sw.Close()
            End If

            ' Closes the reader when no trimming was needed; after a rewrite this second Close
            ' does nothing.
            Sr.Close()

        Catch ex As Exception
            MsgBox("Vider_Log : " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Opens or creates the file for writing and moves to its end, so each call appends Texte plus
    ''' a line ending after the earlier lines.
    ''' </summary>
    Public Sub Ajouter_Ligne_Fichier(ByVal Nom_Fichier As String, ByVal Texte As String)
        Try
            Dim FS As New FileStream(Nom_Fichier, FileMode.OpenOrCreate, FileAccess.Write)
            Dim Sr As New StreamWriter(FS)
            FS.Position = FS.Length
            Sr.WriteLine(Texte)
            ' Disposing the writer also closes the underlying stream, so the later Close calls
            ' repeat work already done.
            Sr.Dispose()
            Sr.Close()
            Sr = Nothing
            FS.Dispose()
            FS.Close()
            FS = Nothing
        Catch ex As Exception
            MsgBox("Ajouter_Ligne_Fichier : " & ex.Message)
        End Try
    End Sub

#End Region


#End Region


#Region "FONCTIONS MODULES"


    ''' <summary>
    ''' Looks Reg up in the first column of TB_Region and returns the second-column value of that
    ''' row. When no row matches, i ends at the row count and the index is out of range, so the
    ''' Catch logs the error and returns Nothing.
    ''' </summary>
    Public Function Region_Axe2(ByVal Reg As String) As String
        Try
            Dim i As Integer = 0
            Dim Trouve As Boolean = False
            While Not (Trouve) And i < TB_Region.GetLength(0)
                If TB_Region(i, 0) = Reg Then
                    Trouve = True
                Else
                    i = i + 1
                End If
            End While
            Region_Axe2 = TB_Region(i, 1)
        Catch ex As Exception
            Afficher_Erreur("Region_Axe2 : " & ex.Message)
            Region_Axe2 = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same lookup against TB_Travaux, with the same logged error and Nothing result for an unknown
    ''' code.
    ''' </summary>
    Public Function Type_Travaux_Axe2(ByVal Tra As String) As String
        Try
            Dim i As Integer = 0
            Dim Trouve As Boolean = False
            While Not (Trouve) And i < TB_Travaux.GetLength(0)
                If TB_Travaux(i, 0) = Tra Then
                    Trouve = True
                Else
                    i = i + 1
                End If
            End While
            Type_Travaux_Axe2 = TB_Travaux(i, 1)
        Catch ex As Exception
            Afficher_Erreur("Type_Travaux_Axe2 : " & ex.Message)
            Type_Travaux_Axe2 = Nothing
        End Try
    End Function
    Public Function ExistFile(ByVal Chemin As String) As Boolean
        Try

            ' Late-bound COM call to the Windows Scripting FileSystemObject; a failure to create
            ' or call it is logged and reported as a missing file.
            Dim FSO As Object = CreateObject("Scripting.FileSystemObject")
            If Not FSO.FileExists(Chemin) Then
                ExistFile = False
                Exit Function
            Else
                ExistFile = True
                Exit Function
            End If

        Catch ex As Exception
            Afficher_Erreur("ExistFile : " & ex.Message)
            ExistFile = False
        End Try
    End Function

#End Region

#Region "GESTION DES ERREURS"
    ''' <summary>
    ''' Central error sink, used by every routine below, that records Message in three places: the
    ''' form, the log file and the mail list.
    ''' </summary>
    Public Sub Afficher_Erreur(ByVal Message As String)
        Try

            ' With Auto_quitter set to "1" the form is not touched, but the message is still
            ' logged and queued for the mail.
            If Auto_quitter <> "1" Then
                Frm_Main.txt_err.Visible = True
                Frm_Main.txt_err.Text = Frm_Main.txt_err.Text & Message & vbNewLine
            End If

            ' Trimming runs before the append so the size check already counts the new message.
            ' Now is read separately for each of the three uses, so their timestamps can differ
            ' across a second boundary.
            Vider_Log(_FICHIER_LOG_, Now & " : " & Message)
            Ajouter_Ligne_Fichier(_FICHIER_LOG_, Now & " : " & Message)
            Log_Mail.Add(Now & " : " & Message)

        Catch ex As Exception
            MsgBox("Afficher_Erreur : " & ex.Message)
        End Try
    End Sub
#End Region

#Region "MODIFICATION FICHIER"

    ''' <summary>
    ''' Rewrites the file in place with each CR CR CR LF shortened to CR CR LF, reading it in the
    ''' system ANSI code page and writing it back as UTF-8.
    ''' </summary>
    Public Sub Modif_Ligne_Fichier(ByVal Chemin_Fichier As String)
        'TEST SI DOUBLE SAUT DE LIGNE
        Try
            Dim Ch_Fichier As String
            Dim FileRead As IO.FileStream
            Dim sw As IO.StreamReader


            FileRead = New FileStream(Chemin_Fichier, FileMode.Open, FileAccess.Read)
            sw = New StreamReader(FileRead, System.Text.Encoding.Default)
            Ch_Fichier = sw.ReadToEnd
            ' Replace makes one left-to-right pass, so four CRs before an LF become three, not
            ' two.
            Ch_Fichier = Replace(Ch_Fichier, ControlChars.Cr & ControlChars.Cr & ControlChars.NewLine, ControlChars.Cr & ControlChars.NewLine)
            sw.Close()
            sw = Nothing
            FileRead.Close()
            FileRead = Nothing
            'ne pas mettre à jour ces lignes entre la lecture et l'écriture

            File.Delete(Chemin_Fichier)
            Dim F As IO.FileStream
            Dim Sr As IO.StreamWriter
            F = New IO.FileStream(Chemin_Fichier, IO.FileMode.Create, IO.FileAccess.Write)
            ' A StreamWriter with Encoding.UTF8 writes a byte order mark at the start of the new
            ' file.
            Sr = New IO.StreamWriter(F, System.Text.Encoding.UTF8)
            Sr.Write(Ch_Fichier)
            Sr.Flush()
            Sr.Close()
            Sr = Nothing
            F.Close()
            F = Nothing
        Catch ex As Exception
            Afficher_Erreur("Modif_Ligne_Fichier : " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one line per character of the file to c:\tt.txt, giving its Asc code and the
    ''' character itself; an empty file produces no lines.
    ''' </summary>
    Public Sub lecture_byte_fichier(ByVal Chemin_Fichier As String)
        Try
            Dim Ch_Fichier As String
            Dim FileRead As IO.FileStream
            Dim sw As IO.StreamReader
            Dim F As IO.FileStream
            Dim Sr As IO.StreamWriter

            FileRead = New FileStream(Chemin_Fichier, FileMode.Open, FileAccess.Read)
            F = New IO.FileStream("c:\tt.txt", IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
            sw = New StreamReader(FileRead, System.Text.Encoding.Default)
            Sr = New IO.StreamWriter(F)
            Ch_Fichier = sw.ReadToEnd
            While Not Ch_Fichier = ""

                ' Asc gives the character's code in the current ANSI code page, not its Unicode
                ' value.
                Sr.WriteLine("num : " & Asc(Mid(Ch_Fichier, 1, 1)) & " - char : " & Mid(Ch_Fichier, 1, 1))
                Ch_Fichier = Mid(Ch_Fichier, 2)
            End While

            sw.Close()
            sw = Nothing
            FileRead.Close()
            FileRead = Nothing
            Sr.Close()
            Sr = Nothing
            F.Close()
            F = Nothing

        Catch ex As Exception
            Afficher_Erreur("lecture_byte_fichier : " & ex.Message)
        End Try
    End Sub


#End Region


#Region "DONNEES - LECTURE"
    ''' <summary>
    ''' Counts lines as ReadLine returns them, so a final line ending adds no extra line: "a" CRLF
    ''' "b" CRLF counts 2. A read error is logged and also gives 0, the same result as an empty
    ''' file.
    ''' </summary>
    Public Function Nb_Lignes_Fichier(ByVal Chemin_Fichier As String) As Integer
        Try

            Dim FileRead As IO.FileStream
            Dim sw As IO.StreamReader
            Dim Texte As String
            FileRead = New FileStream(Chemin_Fichier, FileMode.Open, FileAccess.Read)
            sw = New StreamReader(FileRead)
            Nb_Lignes_Fichier = 0
            Texte = sw.ReadLine

            ' Counting stops at end of file only; an empty line counts.
            While Texte IsNot Nothing
                Nb_Lignes_Fichier = Nb_Lignes_Fichier + 1
                Texte = sw.ReadLine

            End While
            sw.Close()
            sw = Nothing
            FileRead.Close()
            FileRead = Nothing

        Catch ex As Exception
            Afficher_Erreur("Nb_Lignes_Fichier : " & ex.Message)
            Nb_Lignes_Fichier = 0
        End Try
    End Function

#Region "DONNEES - LECTURE"

    ''' <summary>
    ''' Returns region code, works-type code, Num_Chantier and RefOpe joined by Separateur, taken
    ''' from the first row of either table that has this number. It returns an empty string when
    ''' neither table has it and Nothing on a database error.
    ''' </summary>
    Public Function Recuperer_Axe2(ByVal Num_Chantier As String) As String
        Try

            Dim conn = New OleDbConnection(_CONNECTION_ & _DB_PILOTAGE_)
            Dim objCmd As OleDbCommand = New OleDbCommand
            Dim reader As OleDbDataReader
            Dim Resultat As String = ""

            objCmd.CommandText = "SELECT Num_Region, Type_Travaux_Habitat, RefOpe "
            ' OleDb parameters are positional, so the two values added below fill the two question
            ' marks in order; UNION drops rows that are identical in both tables.
            objCmd.CommandText += " FROM( SELECT Num_Region, Type_Travaux_Habitat, RefOpe FROM Affaire_Service WHERE Num_Affaire_Service=? UNION "
            objCmd.CommandText += " SELECT Num_Region, Type_Travaux_Habitat, RefOpe FROM Affaire_Travaux WHERE Num_Affaire_Travaux=?)"
            objCmd.Parameters.AddWithValue("?", Num_Chantier)
            objCmd.Parameters.AddWithValue("?", Num_Chantier)


            objCmd.Connection = conn
            conn.Open()

            reader = objCmd.ExecuteReader

            If reader.Read Then

                If Not IsDBNull(reader("Num_Region")) Then
                    ' An unknown region code is logged by Region_Axe2, and its Nothing result
                    ' concatenates as an empty field.
                    Resultat = Region_Axe2(reader("Num_Region")) & Separateur
                Else
                    Afficher_Erreur("Région absente sur le chantier " & Num_Chantier)
                    Resultat = Separateur
                End If
                ' Concatenating an empty string turns a null works type into an empty code before
                ' the lookup.
                Resultat = Resultat & Type_Travaux_Axe2(reader("Type_Travaux_Habitat") & "") & Separateur


                Resultat = Resultat & Num_Chantier & Separateur

                ' A null RefOpe concatenates as an empty string, leaving the last field empty.
                Resultat = Resultat & reader("RefOpe")

            End If
            objCmd = Nothing
            reader.Close()
            reader = Nothing
            conn.Close()
            conn = Nothing
            Return Resultat
        Catch ex As Exception
            Afficher_Erreur("Recuperer_Axe2 : " & ex.Message)
            Return Nothing
        End Try
    End Function
#End Region

#End Region


#Region "COPIE DES FICHIERS"

    ''' <summary>
    ''' Moves each of six fixed input files from Repertoire_Source_Sage to
    ''' Repertoire_Destination_Sage by copy then delete; a missing file is logged and the others
    ''' still move. Paths are joined by plain concatenation, so both folder values must end with a
    ''' separator.
    ''' </summary>
    Public Sub Copie_Fichier_Sans_Traitement()
        Try
            Dim Lst_Fichiers As New List(Of String)
            Lst_Fichiers.Add(Fichier_adchalbe)
            Lst_Fichiers.Add(Fichier_bachalbe)
            Lst_Fichiers.Add(Fichier_bechalbe)
            Lst_Fichiers.Add(Fichier_lichalbe)
            Lst_Fichiers.Add(Fichier_Fact_Client_Entree)
            Lst_Fichiers.Add(Fichier_Fact_Part_Entree)
            For i = 0 To Lst_Fichiers.Count - 1
                If ExistFile(Repertoire_Source_Sage & Lst_Fichiers(i)) Then
                    ' File.Copy without overwrite throws when the destination already exists; the
                    ' single Try around the loop then skips the remaining files and leaves this
                    ' source in place.
                    File.Copy(Repertoire_Source_Sage & Lst_Fichiers(i), Repertoire_Destination_Sage & Lst_Fichiers(i))
                    File.Delete(Repertoire_Source_Sage & Lst_Fichiers(i))
                Else
                    Afficher_Erreur("Le fichier est inconnu : " & Repertoire_Source_Sage & Lst_Fichiers(i))
                End If
            Next
            Lst_Fichiers.Clear()
            Lst_Fichiers = Nothing
        Catch ex As Exception
            Afficher_Erreur("Copie_Fichier_Sans_Traitement : " & ex.Message)
        End Try
    End Sub


#End Region


#Region "ENVOI MAIL LOGS"
    ''' <summary>
    ''' Envoie du log par email
    ''' </summary>
    ''' <param name="Chemins_Pieces_Jointes">tableau de chemins de fichiers qui seront joints au mail</param>
    Public Sub Envoie_Mail(Optional ByVal Chemins_Pieces_Jointes() As String = Nothing)
        Try
            Dim client As SmtpClient
            Dim i As Integer
            Dim mail As MailMessage
            mail = New MailMessage
            client = New  _
              SmtpClient(_ADRESSE_SERVER_SMTP_, _PORT_SMTP_)
            i = 0

            mail.From = New MailAddress(_ADRESSE_MAIL_EXPED_)

            ' Every address in Lst_Adresses_Mail becomes a To recipient.
            For i = 0 To Lst_Adresses_Mail.Length - 1
                mail.To.Add(Lst_Adresses_Mail(i))
            Next
            ' Attachments are optional; with Nothing the mail carries only its body.
            If Chemins_Pieces_Jointes Is Nothing Then
            Else
                For i = 0 To Chemins_Pieces_Jointes.Length - 1
                    mail.Attachments.Add(New Attachment(Chemins_Pieces_Jointes(i)))
                Next
            End If

            mail.Subject = _OBJET_MAIL_ & " - " & FormatDateTime(Now, DateFormat.GeneralDate)
            mail.Body = "Bonjour," & ControlChars.NewLine & "Veuillez trouver ci-dessous le log des interfaces Sage de ce jour."
            ' Each Log_Mail entry, already timestamped by Afficher_Erreur, follows the greeting on
            ' its own line. The list is not cleared here, so a second send repeats the same
            ' entries.
            For i = 0 To Log_Mail.Count - 1
                mail.Body = mail.Body & ControlChars.NewLine & Log_Mail(i)
            Next

            ' Send is synchronous. An SMTP failure goes to Afficher_Erreur, which adds it to
            ' Log_Mail after this mail's body was built.
            client.Send(mail)
            client = Nothing
            mail = Nothing

        Catch ex As Exception
            Afficher_Erreur("Envoie_Mail : " & ex.Message)
        End Try
    End Sub
#End Region

End Module
