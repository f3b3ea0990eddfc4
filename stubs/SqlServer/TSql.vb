' Part of the SQL Server stand-in: runs the T-SQL batches that the suite sends on SQLite.
' declare, set @v = <string expression>, set dateformat and EXEC (@v) are evaluated here; the other
' statements are rewritten where T-SQL and SQLite differ (linked servers, Oracle outer joins, nested
' joins, SELECT INTO, UPDATE FROM, TOP, CONVERT/CAST to date, day-first dates, string +), then run by
' SQLite.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>
''' Runs a T-SQL batch on a SQLite connection. Executer reads the batch as tokens and evaluates
''' DECLARE, SET and EXEC (...) itself, keeping variables in a table that each EXEC call starts
''' afresh. It passes the text between those statements to Executer_Sql, which splits it at
''' semicolons, rewrites each statement with Traduire and runs it. Result sets go to Resultats, and
''' the rows changed by other statements are summed in Modifiees. Other databases and linked servers
''' are reached by attaching their SQLite files, recorded in the shared Attachees list so that each
''' is attached once.
''' </summary>
Public Class Lot

    Private ReadOnly Cn As SqliteConnection
    Private ReadOnly Base As String
    Private ReadOnly Attachees As List(Of String)
    Private ReadOnly Params As List(Of KeyValuePair(Of String, Object))
    Public ReadOnly Resultats As New List(Of Resultat)
    Public Modifiees As Integer = -1

    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    Public Sub New(C As SqliteConnection, NomBase As String, Attachees As List(Of String), P As List(Of KeyValuePair(Of String, Object)))
        Cn = C
        Base = NomBase
        Me.Attachees = Attachees
        Params = P
    End Sub

#Region "Lot T-SQL"

    ' Tokens: string literals (with N), @variables, words, whitespace, one-character symbols.
    Private Shared ReadOnly Jeton As New Regex("\G(?:(?<s>N?'(?:[^']|'')*')|(?<v>@\w+)|(?<w>[\w#$]+)|(?<e>\s+|--[^\n]*)|(?<p>.))", RegexOptions.Singleline)

    Private Class Lecteur_Lot
        Public Jetons As New List(Of Match)
        Public Pos As Integer
        Public Sub New(Texte As String)
            Dim M As Match = Jeton.Match(Texte)
            While M.Success AndAlso M.Length > 0
                If Not M.Groups("e").Success Then Jetons.Add(M)
                M = M.NextMatch()
            End While
        End Sub
        Public Function Fin() As Boolean
            Return Pos >= Jetons.Count
        End Function
        Public Function Voir(Optional Decalage As Integer = 0) As String
            Return If(Pos + Decalage < Jetons.Count, Jetons(Pos + Decalage).Value, "")
        End Function
        Public Function Lire() As String
            Pos += 1
            Return Jetons(Pos - 1).Value
        End Function
        Public Sub Attendre(T As String)
            If Not String.Equals(Lire(), T, StringComparison.OrdinalIgnoreCase) Then Throw New SqliteException("Incorrect syntax near '" & Voir(-1) & "', " & T & " expected.")
        End Sub
    End Class

    Public Sub Executer(Texte As String)
        Dim Vars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim L As New Lecteur_Lot(Texte)
        Dim Debut As Integer = -1
        While Not L.Fin()
            Dim Mot As String = L.Voir().ToUpperInvariant()
            Dim Suivant As String = L.Voir(1)
            Dim Controle As Boolean = Mot = "DECLARE" OrElse (Mot = "SET" AndAlso (Suivant.StartsWith("@") OrElse Suivant.ToUpperInvariant() = "DATEFORMAT")) OrElse (Mot = "EXEC" AndAlso Suivant = "(")
            If Not Controle Then
                If Debut < 0 Then Debut = L.Jetons(L.Pos).Index
                L.Pos += 1
                Continue While
            End If
            If Debut >= 0 Then Executer_Sql(Texte.Substring(Debut, L.Jetons(L.Pos).Index - Debut))
            Debut = -1
            L.Lire()
            Select Case Mot
                Case "DECLARE"
                    Do
                        ' The declared type is skipped, so every variable holds text. SQL Server
                        ' converts an assigned value to the declared type, for example truncating
                        ' a longer string to a varchar(n).
                        Vars(L.Lire()) = Nothing
                        L.Lire()
                        If L.Voir() = "(" Then
                            While L.Lire() <> ")" : End While
                        End If
                        If L.Voir() <> "," Then Exit Do
                        L.Lire()
                    Loop
                Case "SET"
                    If L.Voir().StartsWith("@") Then
                        Dim Nom As String = L.Lire()
                        L.Attendre("=")
                        Vars(Nom) = Expression(L, Vars)
                    Else
                        ' SET DATEFORMAT reads its argument and discards it. Day-first literals
                        ' are rewritten in Traduire and Cast_Date whatever the setting, whereas
                        ' SQL Server applies the chosen order.
                        L.Lire() : L.Lire()
                    End If
                Case Else
                    L.Attendre("(")
                    Dim Texte_Exec As String = Expression(L, Vars)
                    L.Attendre(")")
                    Executer(Texte_Exec)
            End Select
        End While
        If Debut >= 0 Then Executer_Sql(Texte.Substring(Debut))
    End Sub

    ' term (+ term)*, term: literal, @variable, REPLACE(e, e, e), CHAR(n), (e).
    Private Function Expression(L As Lecteur_Lot, Vars As Dictionary(Of String, String)) As String
        Dim Sb As New StringBuilder(Terme(L, Vars))
        While L.Voir() = "+"
            L.Lire()
            Sb.Append(Terme(L, Vars))
        End While
        Return Sb.ToString()
    End Function

    Private Function Terme(L As Lecteur_Lot, Vars As Dictionary(Of String, String)) As String
        Dim T As String = L.Lire()
        If T.StartsWith("'") OrElse T.StartsWith("N'") OrElse T.StartsWith("n'") Then
            Return T.Substring(T.IndexOf("'"c) + 1, T.Length - T.IndexOf("'"c) - 2).Replace("''", "'")
        ElseIf T.StartsWith("@") Then
            ' A NULL variable joins as an empty string here, while SQL Server, with
            ' CONCAT_NULL_YIELDS_NULL on by default, makes the whole + expression NULL. An
            ' undeclared variable throws KeyNotFoundException instead of SQL Server's "must
            ' declare the scalar variable" error.
            Return If(Vars(T), "")
        ElseIf T = "(" Then
            Dim V As String = Expression(L, Vars)
            L.Attendre(")")
            Return V
        End If
        Select Case T.ToUpperInvariant()
            Case "REPLACE"
                L.Attendre("(")
                Dim Source As String = Expression(L, Vars)
                L.Attendre(",")
                Dim Cherche As String = Expression(L, Vars)
                L.Attendre(",")
                Dim Remplace As String = Expression(L, Vars)
                L.Attendre(")")
                Return If(Cherche = "", Source, Source.Replace(Cherche, Remplace))
            Case "CHAR"
                L.Attendre("(")
                Dim Code As Integer = CInt(L.Lire())
                L.Attendre(")")
                ' ChrW accepts codes up to 65535, whereas SQL Server's CHAR returns NULL for a
                ' code outside 0 to 255.
                Return ChrW(Code)
        End Select
        Throw New SqliteException("Incorrect syntax near '" & T & "'.")
    End Function

#End Region

#Region "Instructions SQL"

    Private Sub Executer_Sql(Sql As String)
        For Each Instruction As String In Decouper(Sql)
            If Instruction.Trim() <> "" Then Executer_Instruction(Traduire(Instruction))
        Next
    End Sub

    ' Splits at the semicolons that lie outside literals and parentheses.
    Private Shared Function Decouper(Sql As String) As List(Of String)
        Dim Liste As New List(Of String)
        Dim Profondeur As Integer = 0
        Dim Debut As Integer = 0
        Dim DansChaine As Boolean = False
        For I As Integer = 0 To Sql.Length - 1
            Dim C As Char = Sql(I)
            If C = "'"c Then
                DansChaine = Not DansChaine
            ElseIf Not DansChaine Then
                If C = "("c Then Profondeur += 1
                If C = ")"c Then Profondeur -= 1
                If C = ";"c AndAlso Profondeur = 0 Then
                    Liste.Add(Sql.Substring(Debut, I - Debut))
                    Debut = I + 1
                End If
            End If
        Next
        Liste.Add(Sql.Substring(Debut))
        Return Liste
    End Function

    Private Sub Executer_Instruction(Sql As String)
        Dim Into As Match = Regex.Match(Sql, "^\s*SELECT\s+(?<c>.*?)\s+INTO\s+(?<t>[\w\.]+)\s+(?<f>FROM\b.*)$", Opt)
        If Into.Success AndAlso Profondeur(Sql, Into.Groups("t").Index) = 0 Then
            ' SELECT ... INTO T creates T with the declared types of the selected columns.
            Dim Selection As String = "SELECT " & Into.Groups("c").Value & " " & Into.Groups("f").Value
            Dim Colonnes As New List(Of String)
            Using Cmd As SqliteCommand = Commande(Selection)
                Using R As SqliteDataReader = Cmd.ExecuteReader()
                    For I As Integer = 0 To R.FieldCount - 1
                        Colonnes.Add("[" & R.GetName(I) & "] " & If(R.GetDataTypeName(I), ""))
                    Next
                End Using
            End Using
            Using Cmd As SqliteCommand = Commande("CREATE TABLE " & Into.Groups("t").Value & " (" & String.Join(", ", Colonnes) & ")")
                Cmd.ExecuteNonQuery()
            End Using
            Sql = "INSERT INTO " & Into.Groups("t").Value & " " & Selection
        End If
        Using Cmd As SqliteCommand = Commande(Sql)
            Using R As SqliteDataReader = Cmd.ExecuteReader()
                If R.FieldCount > 0 Then
                    Resultats.Add(New Resultat(R))
                ElseIf R.RecordsAffected >= 0 Then
                    Modifiees = Math.Max(Modifiees, 0) + R.RecordsAffected
                End If
            End Using
        End Using
    End Sub

    Private Function Commande(Sql As String) As SqliteCommand
        Dim Cmd As New SqliteCommand(Sql, Cn)
        If Params IsNot Nothing Then
            For Each P As KeyValuePair(Of String, Object) In Params
                If Sql.IndexOf(P.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then Cmd.Parameters.AddWithValue(P.Key, Valeur_Sqlite(P.Value))
            Next
        End If
        Return Cmd
    End Function

    ' A parameter whose text is a dd/MM/yyyy date is stored as an ISO date.
    Private Shared Function Valeur_Sqlite(V As Object) As Object
        If TypeOf V Is String Then
            Dim M As Match = Regex.Match(CStr(V), "^(\d{2})/(\d{2})/(\d{4})$")
            ' A string parameter such as 05/03/2020 is sent as 2020-03-05. SQL Server receives the
            ' text of a string parameter unchanged.
            If M.Success Then Return M.Groups(3).Value & "-" & M.Groups(2).Value & "-" & M.Groups(1).Value
        End If
        Return V
    End Function

    Public Shared Function Texte_Date(D As DateTime) As String
        Return If(D.TimeOfDay = TimeSpan.Zero, D.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), D.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
    End Function

#End Region

#Region "Traduction"

    Private Function Traduire(Sql As String) As String
        ' OPENQUERY(L, 'q') runs q on L's schema files, attached under their schema names.
        Sql = Regex.Replace(Sql, "OPENQUERY\s*\(\s*(\w+)\s*,\s*'((?:[^']|'')*)'\s*\)", Function(M) Serveur_Lie(M.Groups(1).Value, "") & "(" & Jointures_Oracle(Alias_Oracle(M.Groups(2).Value.Replace("''", "'"))) & ")", RegexOptions.IgnoreCase)
        Sql = Hors_Chaines(Sql, Function(S)
                                    S = Regex.Replace(S, "\b(\w+)\.\.(\w+)\.", Function(M) Serveur_Lie(M.Groups(1).Value, M.Groups(2).Value) & M.Groups(2).Value & ".")
                                    S = Regex.Replace(S, "\b(\w+)\.dbo\.", AddressOf Nom_Base, RegexOptions.IgnoreCase)
                                    ' Table names compare without regard to case, as under SQL Server's default collation.
                                    S = Regex.Replace(S, "\bINFORMATION_SCHEMA\.TABLES\b", "(SELECT name COLLATE NOCASE AS TABLE_NAME FROM sqlite_master WHERE type = 'table')", RegexOptions.IgnoreCase)
                                    S = Regex.Replace(S, "\bCONVERT\s*\(\s*date\s*,", "date(", RegexOptions.IgnoreCase)
                                    S = Regex.Replace(S, "\b(SYSDATE\b(?!\s*\()|SYSDATETIMEOFFSET\s*\(\s*\))", "GETDATE()", RegexOptions.IgnoreCase)
                                    Return S
                                End Function)
        ' A dd/mm/yyyy literal compared with a value is read day first, as under a French login.
        Sql = Regex.Replace(Sql, "([=<>])\s*'(\d{2})/(\d{2})/(\d{4})'", "$1'$4-$3-$2'")
        Sql = Regex.Replace(Sql, "'(\d{2})/(\d{2})/(\d{4})'(\s*[=<>])", "'$3-$2-$1'$4")
        Sql = Jointures_Imbriquees(Sql)
        Sql = Chaines_Jointes(Sql)
        Sql = Cast_Date(Sql)
        Sql = Top(Sql)
        Sql = Update_From(Sql)
        Return Sql
    End Function

    ' Applies a rewrite to the parts of the text that lie outside string literals.
    Public Shared Function Hors_Chaines(Sql As String, Reecrire As Func(Of String, String)) As String
        Dim Sb As New StringBuilder()
        Dim Parties As String() = Regex.Split(Sql, "('(?:[^']|'')*')")
        For I As Integer = 0 To Parties.Length - 1
            Sb.Append(If(I Mod 2 = 0, Reecrire(Parties(I)), Parties(I)))
        Next
        Return Sb.ToString()
    End Function

    ' N'...' is a plain literal; + beside a literal joins strings.
    Private Shared Function Chaines_Jointes(Sql As String) As String
        Dim Parties As String() = Regex.Split(Sql, "('(?:[^']|'')*')")
        For I As Integer = 0 To Parties.Length - 1 Step 2
            If I + 1 < Parties.Length Then
                Parties(I) = Regex.Replace(Parties(I), "(?<![\w@])N$", "", RegexOptions.IgnoreCase)
                Parties(I) = Regex.Replace(Parties(I), "\+(\s*)$", "||$1")
            End If
            If I > 0 Then Parties(I) = Regex.Replace(Parties(I), "^(\s*)\+", "$1||")
        Next
        Return String.Concat(Parties)
    End Function

    Private Shared Function Profondeur(Sql As String, Position As Integer) As Integer
        Dim P As Integer = 0
        Dim DansChaine As Boolean = False
        For I As Integer = 0 To Position - 1
            If Sql(I) = "'"c Then DansChaine = Not DansChaine
            If Not DansChaine AndAlso Sql(I) = "("c Then P += 1
            If Not DansChaine AndAlso Sql(I) = ")"c Then P -= 1
        Next
        Return P
    End Function

    ' Position of the parenthesis that closes the one opened before Debut, or the end.
    Private Shared Function Fermeture(Sql As String, Debut As Integer) As Integer
        Dim P As Integer = 0
        Dim DansChaine As Boolean = False
        For I As Integer = Debut To Sql.Length - 1
            If Sql(I) = "'"c Then DansChaine = Not DansChaine
            If DansChaine Then Continue For
            If Sql(I) = "("c Then P += 1
            If Sql(I) = ")"c Then
                If P = 0 Then Return I
                P -= 1
            End If
        Next
        Return Sql.Length
    End Function

    ' CAST(x AS date) is date(x); a dd/mm/yyyy literal is read day first (set dateformat dmy).
    Private Shared Function Cast_Date(Sql As String) As String
        Dim M As Match = Regex.Match(Sql, "\bCAST\s*\(", RegexOptions.IgnoreCase)
        While M.Success
            Dim Fin As Integer = Fermeture(Sql, M.Index + M.Length)
            Dim Interieur As String = Sql.Substring(M.Index + M.Length, Fin - M.Index - M.Length)
            Dim D As Match = Regex.Match(Interieur, "^(.*)\s+as\s+date\s*$", Opt)
            If D.Success AndAlso Fin < Sql.Length Then
                Dim Valeur As String = Regex.Replace(D.Groups(1).Value.Trim(), "^'(\d{2})/(\d{2})/(\d{4})'$", "'$3-$2-$1'")
                Sql = Sql.Substring(0, M.Index) & "date(" & Valeur & ")" & Sql.Substring(Fin + 1)
            End If
            M = New Regex("\bCAST\s*\(", RegexOptions.IgnoreCase).Match(Sql, M.Index + 1)
        End While
        Return Sql
    End Function

    ' UPDATE TOP (n) T SET ... WHERE c updates n rows of c.
    Private Shared Function Top(Sql As String) As String
        Dim U As Match = Regex.Match(Sql, "^\s*UPDATE\s+TOP\s*\(\s*(\d+)\s*\)\s+([\w\.]+)\s+SET\s+(.*?)\s+WHERE\s+(.*)$", Opt)
        If Not U.Success Then Return Sql
        ' Without a WHERE the statement stays as it is, and SQLite rejects the TOP. SQL Server
        ' also accepts UPDATE TOP (n) with no WHERE.
        Return "UPDATE " & U.Groups(2).Value & " SET " & U.Groups(3).Value & " WHERE rowid IN (SELECT rowid FROM " & U.Groups(2).Value & " WHERE " & U.Groups(4).Value & " LIMIT " & U.Groups(1).Value & ")"
    End Function

    ' UPDATE X SET X.a = ... FROM X [AS] x {, Y | INNER JOIN Y ON c} [WHERE w]: SQLite names the
    ' target once, takes the other tables in FROM and the join condition in WHERE.
    Private Shared Function Update_From(Sql As String) As String
        Dim U As Match = Regex.Match(Sql, "^\s*UPDATE\s+(?<cible>\w+)\s+SET\s+(?<set>.*)$", Opt)
        If Not U.Success Then Return Sql
        Dim Reste As String = U.Groups("set").Value
        Dim From As Match = Regex.Match(Reste, "\sFROM\s", RegexOptions.IgnoreCase)
        While From.Success AndAlso Profondeur(Reste, From.Index) <> 0
            From = From.NextMatch()
        End While
        Dim Sets As String = If(From.Success, Reste.Substring(0, From.Index), Reste)
        Sets = Regex.Replace(Sets, "(^|,)\s*\w+\.(\w+)\s*=", "$1 $2 =")
        Dim Cible As String = U.Groups("cible").Value
        If Not From.Success Then Return "UPDATE " & Cible & " SET " & Sets
        Dim Tables As String = Reste.Substring(From.Index + From.Length)
        Dim Where As String = ""
        Dim W As Match = Regex.Match(Tables, "\sWHERE\s", RegexOptions.IgnoreCase)
        While W.Success AndAlso Profondeur(Tables, W.Index) <> 0
            W = W.NextMatch()
        End While
        If W.Success Then
            Where = Tables.Substring(W.Index + W.Length)
            Tables = Tables.Substring(0, W.Index)
        End If
        Dim Premier As Match = Regex.Match(Tables, "^\s*(?<t>\w+)(?:\s+(?:AS\s+)?(?<a>(?!INNER\b|LEFT\b|JOIN\b)\w+))?\s*(?<suite>,|INNER\s+JOIN\b|$)(?<reste>.*)$", Opt)
        If Not Premier.Success Then Return Sql
        Dim Alias_ As String = If(Premier.Groups("a").Success, Premier.Groups("a").Value, Premier.Groups("t").Value)
        If Not String.Equals(Alias_, Cible, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(Premier.Groups("t").Value, Cible, StringComparison.OrdinalIgnoreCase) Then Return Sql
        Dim Autres As String = Premier.Groups("reste").Value
        If Premier.Groups("suite").Value.ToUpperInvariant().StartsWith("INNER") Then
            Dim Jointure As Match = Regex.Match(Autres, "^\s*(?<t>\w+(?:\s+(?:AS\s+)?(?!ON\b)\w+)?)\s+ON\s+(?<c>.*?)(?<j>\s(?:INNER|LEFT)\s+JOIN\s.*)?$", Opt)
            If Not Jointure.Success Then Return Sql
            Autres = Jointure.Groups("t").Value & Jointure.Groups("j").Value
            Where = "(" & Jointure.Groups("c").Value & ")" & If(Where = "", "", " AND (" & Where & ")")
        End If
        Return "UPDATE " & Premier.Groups("t").Value & If(Premier.Groups("a").Success, " AS " & Alias_, "") & " SET " & Sets & If(Autres.Trim() = "", "", " FROM " & Autres) & If(Where = "", "", " WHERE " & Where)
    End Function

    ' A token of the join rewrites: a word, a literal, a symbol, white space, or a group in parentheses
    ' (Enfants); Avant and Apres hold the parentheses that a rewrite adds around it.
    Private Class Noeud
        Public Texte As String = ""
        Public Enfants As List(Of Noeud)
        Public Avant As String = ""
        Public Apres As String = ""
        Public ReadOnly Property Mot As String
            Get
                Return If(Enfants Is Nothing, Texte.Trim().ToUpperInvariant(), "")
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return Avant & If(Enfants Is Nothing, Texte, "(" & String.Concat(Enfants) & ")") & Apres
        End Function
    End Class

    Private Shared ReadOnly Jeton_Sql As New Regex("'(?:[^']|'')*'|\[[^\]]*\]|[\w#@$]+|\s+|.", RegexOptions.Singleline)

    ' The tokens of the text, each parenthesised group as one node; Nothing when the parentheses do not pair.
    Private Shared Function Arbre(Sql As String) As List(Of Noeud)
        Dim Pile As New Stack(Of List(Of Noeud))
        Pile.Push(New List(Of Noeud))
        For Each M As Match In Jeton_Sql.Matches(Sql)
            If M.Value = "(" Then
                Pile.Push(New List(Of Noeud))
            ElseIf M.Value = ")" Then
                If Pile.Count = 1 Then Return Nothing
                Dim Groupe As List(Of Noeud) = Pile.Pop()
                Pile.Peek().Add(New Noeud With {.Enfants = Groupe})
            Else
                Pile.Peek().Add(New Noeud With {.Texte = M.Value})
            End If
        Next
        Return If(Pile.Count = 1, Pile.Pop(), Nothing)
    End Function

    ' The nodes that are not white space.
    Private Shared Function Significatifs(Noeuds As List(Of Noeud)) As List(Of Noeud)
        Return Noeuds.Where(Function(N) N.Enfants IsNot Nothing OrElse N.Texte.Trim() <> "").ToList()
    End Function

    Private Shared ReadOnly Fins_Clause As String() = {"WHERE", "GROUP", "ORDER", "HAVING", "UNION", "EXCEPT", "INTERSECT", "LIMIT"}

    ' Oracle's outer-join mark: SELECT .. FROM A, B WHERE A.x = B.y (+) AND w runs as
    ' SELECT .. FROM A LEFT JOIN B ON A.x = B.y WHERE w, each marked table joined on its marked conditions.
    Private Shared Function Jointures_Oracle(Requete As String) As String
        If Not Regex.IsMatch(Requete, "\(\s*\+\s*\)") Then Return Requete
        Dim Noeuds As List(Of Noeud) = Arbre(Requete)
        If Noeuds Is Nothing Then Return Requete
        Dim From As Integer = Noeuds.FindIndex(Function(N) N.Mot = "FROM")
        Dim Where As Integer = Noeuds.FindIndex(Function(N) N.Mot = "WHERE")
        If From < 0 OrElse Where < From Then Return Requete
        Dim Fin As Integer = Noeuds.FindIndex(Where + 1, Function(N) Fins_Clause.Contains(N.Mot))
        If Fin < 0 Then Fin = Noeuds.Count
        ' The tables of FROM, split at the commas, and the conditions of WHERE, split at AND.
        Dim Tables As New List(Of String) From {""}
        For I As Integer = From + 1 To Where - 1
            If Noeuds(I).Mot = "," Then Tables.Add("") Else Tables(Tables.Count - 1) &= Noeuds(I).ToString()
        Next
        Dim Conditions As New List(Of String) From {""}
        For I As Integer = Where + 1 To Fin - 1
            If Noeuds(I).Mot = "AND" Then Conditions.Add("") Else Conditions(Conditions.Count - 1) &= Noeuds(I).ToString()
        Next
        Dim Jointures As New SortedDictionary(Of Integer, List(Of String))
        Dim Restantes As New List(Of String)
        For Each C As String In Conditions
            Dim Marque As Match = Regex.Match(C, "([\w\.]+)\.\w+\s*\(\s*\+\s*\)")
            Dim T As Integer = If(Marque.Success, Tables.FindIndex(Function(X) Nomme(X, Marque.Groups(1).Value)), -1)
            If T < 0 Then
                Restantes.Add(C)
            Else
                If Not Jointures.ContainsKey(T) Then Jointures(T) = New List(Of String)
                Jointures(T).Add(Regex.Replace(C, "\s*\(\s*\+\s*\)", ""))
            End If
        Next
        Dim Sb As New StringBuilder(String.Concat(Noeuds.Take(From + 1)))
        Sb.Append(String.Join(",", Enumerable.Range(0, Tables.Count).Where(Function(I) Not Jointures.ContainsKey(I)).Select(Function(I) Tables(I))))
        For Each J As KeyValuePair(Of Integer, List(Of String)) In Jointures
            Sb.Append(" LEFT JOIN " & Tables(J.Key).Trim() & " ON " & String.Join(" AND ", J.Value.Select(Function(C) C.Trim())))
        Next
        If Restantes.Count > 0 Then Sb.Append(" WHERE " & String.Join(" AND ", Restantes.Select(Function(C) C.Trim())))
        Return Sb.Append(" ").Append(String.Concat(Noeuds.Skip(Fin))).ToString()
    End Function

    ' Oracle names a table that has an alias by its alias alone: schema.alias.column is an invalid identifier.
    Private Shared Function Alias_Oracle(Requete As String) As String
        For Each A As Match In Regex.Matches(Requete, "\b\w+\.\w+\s+(?!(?:AS|ON|LEFT|RIGHT|INNER|FULL|JOIN|WHERE|GROUP|ORDER|UNION|FROM)\b)(\w+)", RegexOptions.IgnoreCase)
            If Regex.IsMatch(Requete, "\b\w+\." & A.Groups(1).Value & "\.\w", RegexOptions.IgnoreCase) Then Throw New SqliteException("ORA-00904: """ & A.Groups(1).Value & """: invalid identifier")
        Next
        Return Requete
    End Function

    ' Whether a FROM item (name [[AS] alias]) is the table that a column's qualifier names.
    Private Shared Function Nomme(Table As String, Qualifiant As String) As Boolean
        Dim Mots As String() = Regex.Split(Table.Trim(), "\s+(?:AS\s+)?", RegexOptions.IgnoreCase)
        If Mots.Length > 1 Then Return String.Equals(Mots(Mots.Length - 1), Qualifiant, StringComparison.OrdinalIgnoreCase)
        Return String.Equals(Mots(0), Qualifiant, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Mots(0).Substring(Mots(0).LastIndexOf("."c) + 1), Qualifiant, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Joins nested without parentheses, A LEFT JOIN B LEFT JOIN C ON c1 ON c2 (each ON closes the
    ' nearest open JOIN), get the parentheses that SQLite needs: A LEFT JOIN (B LEFT JOIN C ON c1) ON c2.
    Private Shared Function Jointures_Imbriquees(Sql As String) As String
        If Not Regex.IsMatch(Sql, "\bJOIN\b", RegexOptions.IgnoreCase) Then Return Sql
        Dim Noeuds As List(Of Noeud) = Arbre(Sql)
        If Noeuds Is Nothing Then Return Sql
        Imbriquer(Noeuds)
        Return String.Concat(Noeuds)
    End Function

    ' Rewrites each FROM clause of the nodes, and a group that is a join without SELECT, groups first.
    Private Shared Sub Imbriquer(Noeuds As List(Of Noeud))
        For Each N As Noeud In Noeuds
            If N.Enfants IsNot Nothing Then Imbriquer(N.Enfants)
        Next
        Dim S As List(Of Noeud) = Significatifs(Noeuds)
        If S.Count = 0 Then Return
        If S(0).Mot <> "SELECT" AndAlso Not S.Any(Function(N) N.Mot = "FROM") Then
            Clause(S)
            Return
        End If
        For I As Integer = 0 To S.Count - 1
            If S(I).Mot = "FROM" Then
                Dim Fin As Integer = S.FindIndex(I + 1, Function(N) Fins_Clause.Contains(N.Mot) OrElse N.Mot = "FROM")
                Clause(S.GetRange(I + 1, If(Fin < 0, S.Count, Fin) - I - 1))
            End If
        Next
    End Sub

    ' One segment of a FROM clause: T a table or group, J a join keyword, O an ON and its condition, "," a comma.
    Private Class Segment
        Public Genre As String
        Public Premier As Noeud
        Public Dernier As Noeud
    End Class

    Private Shared ReadOnly Mots_Jointure As String() = {"LEFT", "RIGHT", "FULL", "INNER", "OUTER", "JOIN"}

    Private Shared Sub Clause(S As List(Of Noeud))
        Dim Segments As New List(Of Segment)
        For I As Integer = 0 To S.Count - 1
            Dim Dernier As Segment = Segments.LastOrDefault()
            Dim Genre As String
            If S(I).Mot = "," OrElse S(I).Mot = "ON" Then
                Genre = If(S(I).Mot = "ON", "O", ",")
            ElseIf Mots_Jointure.Contains(S(I).Mot) AndAlso S.Skip(I).TakeWhile(Function(N) Mots_Jointure.Contains(N.Mot)).Any(Function(N) N.Mot = "JOIN") Then
                ' LEFT OUTER JOIN is one keyword.
                If Dernier IsNot Nothing AndAlso Dernier.Genre = "J" AndAlso Dernier.Dernier.Mot <> "JOIN" Then Dernier.Dernier = S(I) : Continue For
                Genre = "J"
            ElseIf Dernier IsNot Nothing AndAlso (Dernier.Genre = "T" OrElse Dernier.Genre = "O") Then
                ' A table's alias, or the rest of a condition.
                Dernier.Dernier = S(I)
                Continue For
            Else
                Genre = "T"
            End If
            Segments.Add(New Segment With {.Genre = Genre, .Premier = S(I), .Dernier = S(I)})
        Next
        Dim P As Integer = 0
        Dim Ajouts As New List(Of Segment)
        Do
            If Not Operande(Segments, P, False, Ajouts) Then Return
            If P >= Segments.Count Then Exit Do
            If Segments(P).Genre <> "," Then Return
            P += 1
        Loop
        For Each A As Segment In Ajouts
            A.Premier.Avant &= "("
            A.Dernier.Apres &= ")"
        Next
    End Sub

    ' A table followed by its joins; a right-hand table that has joins of its own is put in parentheses.
    Private Shared Function Operande(Segments As List(Of Segment), ByRef P As Integer, Imbrique As Boolean, Ajouts As List(Of Segment)) As Boolean
        If P >= Segments.Count OrElse Segments(P).Genre <> "T" Then Return False
        Dim Groupe As New Segment With {.Premier = Segments(P).Premier, .Dernier = Segments(P).Dernier}
        P += 1
        Dim Jointe As Boolean = False
        While P < Segments.Count AndAlso Segments(P).Genre = "J"
            P += 1
            If Not Operande(Segments, P, True, Ajouts) Then Return False
            If P >= Segments.Count OrElse Segments(P).Genre <> "O" Then Return False
            Groupe.Dernier = Segments(P).Dernier
            P += 1
            Jointe = True
        End While
        If Imbrique AndAlso Jointe Then Ajouts.Add(Groupe)
        Return True
    End Function

    ' Attaches the schema files of a linked server (one schema, or all when Schema is "").
    Private Function Serveur_Lie(Serveur As String, Schema As String) As String
        Dim Dossier As String = ConfigurationManager.AppSettings(Serveur.ToUpperInvariant())
        If Dossier Is Nothing OrElse Not Directory.Exists(Dossier) Then Throw New SqliteException("Could not find server '" & Serveur & "' in sys.servers.")
        For Each Fichier As String In Directory.GetFiles(Dossier, If(Schema = "", "*", Schema) & ".db")
            Attacher(Path.GetFileNameWithoutExtension(Fichier), Fichier)
        Next
        Return ""
    End Function

    Private Sub Attacher(Nom As String, Fichier As String)
        If Attachees.Contains(Nom.ToUpperInvariant()) Then Return
        Using Cmd As New SqliteCommand("ATTACH DATABASE @f AS [" & Nom & "]", Cn)
            Cmd.Parameters.AddWithValue("@f", Fichier)
            Cmd.ExecuteNonQuery()
        End Using
        Attachees.Add(Nom.ToUpperInvariant())
    End Sub

    ' Db.dbo.T reaches Db.db, the current database is main.
    Private Function Nom_Base(M As Match) As String
        Dim Nom As String = M.Groups(1).Value
        If String.Equals(Nom, Base, StringComparison.OrdinalIgnoreCase) Then Return ""
        Attacher(Nom, Path.Combine(SqlServer.DataFolder, Nom & ".db"))
        Return Nom & "."
    End Function

#End Region

End Class

#Region "Fonctions"

' The functions that the suite's SQL calls where SQLite has none: T-SQL's GETDATE (which
' SYSDATETIMEOFFSET() and Oracle's SYSDATE become), YEAR and Oracle's CHR, two-argument CONCAT,
' TO_DATE.
Public Module Fonctions_Sql

    Public Sub Enregistrer()
        For Each T As Type In {GetType(F_GETDATE), GetType(F_YEAR), GetType(F_CHR), GetType(F_CONCAT), GetType(F_TO_DATE)}
            SqliteFunction.RegisterFunction(T)
        Next
    End Sub

End Module

<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class F_GETDATE
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        ' Returns text to the second. SQL Server's GETDATE returns a datetime with fractions of a
        ' second, and SYSDATETIMEOFFSET, which Traduire turns into this call, also carries the
        ' time-zone offset.
        Return Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="YEAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class F_YEAR
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
        ' Takes the first four characters of the value's text, so it gives the year only when that
        ' text begins with a four-digit year, as the ISO text from GETDATE and TO_DATE does. SQL
        ' Server's YEAR converts the value to a date first.
        Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).Substring(0, 4))
    End Function
End Class

<SqliteFunction(Name:="CHR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class F_CHR
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        ' A NULL argument makes CInt throw, whereas Oracle's CHR(NULL) gives NULL.
        Return ChrW(CInt(args(0))).ToString()
    End Function
End Class

<SqliteFunction(Name:="CONCAT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class F_CONCAT
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Dim A As String = If(IsDBNull(args(0)), "", Convert.ToString(args(0), CultureInfo.InvariantCulture))
        Dim B As String = If(IsDBNull(args(1)), "", Convert.ToString(args(1), CultureInfo.InvariantCulture))
        ' An empty result is NULL, as in Oracle, where the empty string is NULL. SQL Server's
        ' CONCAT returns an empty string and accepts more than two arguments.
        Return If(A & B = "", CObj(DBNull.Value), A & B)
    End Function
End Class

' TO_DATE(text, 'DD/MM/YYYY') gives the ISO date.
<SqliteFunction(Name:="TO_DATE", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class F_TO_DATE
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If IsDBNull(args(0)) Then Return DBNull.Value
        Dim Format As String = CStr(args(1)).Replace("DD", "dd").Replace("YYYY", "yyyy").Replace("HH24", "HH").Replace("MI", "mm").Replace("SS", "ss")
        ' Returns ISO text, not a date value as Oracle's TO_DATE does. ParseExact throws
        ' FormatException on any text that does not match the format exactly.
        Return Lot.Texte_Date(DateTime.ParseExact(CStr(args(0)), Format, CultureInfo.InvariantCulture))
    End Function
End Class

#End Region
