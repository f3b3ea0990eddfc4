' Shared helpers: a log writer, text-file line reading and appending, folder creation, a ddMMyy
' date formatter, and cleaners that turn blank or mixed text into numeric strings. Most helpers
' catch their own exceptions and route them to Afficher_Erreur, which also logs progress messages.
' If the log cannot be written, the error appears in a message box instead.
Imports System.Data.OleDb

Module Fonctions
    Public Function Is_Nothing(ByVal Cell As Object) As Boolean
        Try
            Return (Cell Is Nothing Or Cell Is DBNull.Value)
        Catch ex As System.Exception
            Afficher_Erreur(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Despite its name this is the log writer: each call appends the current time and a
    ''' tab-indented message to &lt;AssemblyName&gt;_Log.LOG beside the executable, then closes the
    ''' file.
    ''' </summary>
    Public Sub Afficher_Erreur(ByVal Message_Erreur As String)
        Try

            Dim Chemin As String = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
            Dim ofichier As System.IO.StreamWriter

            ' Ecriture du message
            ofichier = System.IO.File.AppendText(Chemin + "\" + My.Application.Info.AssemblyName + "_Log.LOG")
            ofichier.WriteLine(Now() + vbNewLine & Chr(9) + Message_Erreur & vbNewLine & vbCr)
            ofichier.Close()
        Catch ex As System.Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Sub Afficher_Message(ByVal Message As String)
        System.Windows.Forms.MessageBox.Show(Message, My.Application.Info.AssemblyName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Reads num_ligne + 1 lines and keeps the last, so num_ligne = 2 returns the third line. Past
    ''' the end of the file ReadLine gives Nothing, and a missing or unreadable file gives an empty
    ''' string.
    ''' </summary>
    Public Function Lecture_fichier(ByVal Chemin_Fichier As String, ByVal num_ligne As Integer) As String
        Dim my_stream_msg As System.IO.StreamReader = Nothing
        Dim msg_promo As String
        Dim erreur As System.Exception

        msg_promo = ""

        Try
            my_stream_msg = New System.IO.StreamReader(Chemin_Fichier)

            For i As Integer = 0 To num_ligne
                msg_promo = my_stream_msg.ReadLine
            Next

        Catch erreur
            'fichier non trouve
            msg_promo = ""
        Finally
            If my_stream_msg IsNot Nothing Then
                my_stream_msg.Close()
            End If
        End Try

        Return msg_promo
    End Function

    Public Sub Ajouter_Ligne_Fichier(ByVal Chemin_Fichier As String, ByVal Ligne As String)
        Dim my_stream As System.IO.StreamWriter = Nothing

        Try
            ' Opens in append mode and reopens for every line; a line that cannot be written is
            ' logged.
            my_stream = New System.IO.StreamWriter(Chemin_Fichier, True)
            my_stream.WriteLine(Ligne)
        Catch ex As System.Exception
            Afficher_Erreur(ex.Message)
        Finally
            If my_stream IsNot Nothing Then
                my_stream.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the folder already exists or was created; on failure it shows the error
    ''' and returns False.
    ''' </summary>
    Public Function Test_Existence_repertoire(ByVal Chemin_Repertoire As String) As Boolean
        Try
            Dim tst As Boolean

            tst = System.IO.Directory.Exists(Chemin_Repertoire)

            If Not tst Then
                System.IO.Directory.CreateDirectory(Chemin_Repertoire)
            End If

            Return True
        Catch ex As System.Exception
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
        Return False
    End Function

    Public Function Conversion_Date(ByVal Da As Date) As String
        Try
            ' The invariant culture keeps the two-digit day, month and year independent of the
            ' machine's regional settings.
            Conversion_Date = Da.ToString("ddMMyy", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            Return (Conversion_Date)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Function

    ' Return Zero on whitespace strings.
    Public Function If_String_Empty_Zero(ByVal test As String) As String
        ' In a string comparison Nothing equals an empty string, so null, empty, "." and a single
        ' space give "0"; any other text is returned trimmed.
        Select Case test
            Case Is = Nothing, "", ".", " "
                Return "0"
            Case Else
                Return Trim$(test)
        End Select
    End Function

    ' Return " " on whitespace strings.
    Public Function If_String_Empty_Space(ByVal test As String) As String
        ' Trimming before matching means any all-space text also gives an empty string; other text
        ' is passed untrimmed to If_String_to_Int.
        Select Case Trim$(test)
            Case Is = Nothing, "", ".", " "
                Return ""
            Case Else
                Return If_String_to_Int(test)
        End Select
    End Function

    ''' <summary>
    ''' A string that parses whole as an Integer is returned as is. Otherwise only the single
    ''' characters that parse, the digits, are kept, e.g. "A1-2" gives "12". chaine must not be
    ''' Nothing on that path, since its Length is read.
    ''' </summary>
    Public Function If_String_to_Int(ByVal chaine As String) As String
        Dim i As Integer = 0
        If Is_String_a_int(chaine) = True Then
            Return chaine
        Else
            i = 0
            If_String_to_Int = ""
            Do
                If Is_String_a_int(Mid(chaine, i + 1, 1)) Then
                    If_String_to_Int = If_String_to_Int & Mid(chaine, i + 1, 1)
                    Debug.Print(If_String_to_Int)
                End If
                i += 1
            Loop Until i >= chaine.Length
            Return If_String_to_Int
        End If
    End Function

    ' If the string contains a value, return true.
    Public Function Is_String_a_int(ByVal value As String) As Boolean
        Dim int_value As Integer
        If Integer.TryParse(value, int_value) Then
            Select Case int_value
                Case 0
                    Return True
                Case Else
                    Return True
            End Select

        Else
            ' Else return false.
            Return False
        End If
    End Function

End Module
