' Part of the SQL Server stand-in: runs the T-SQL batches that the suite sends on SQLite.
' declare, set @v = <string expression>, set dateformat and EXEC (@v) are evaluated here; the other
' statements are rewritten where T-SQL and SQLite differ (linked servers, SELECT INTO, UPDATE FROM,
' TOP, CONVERT/CAST to date, string +), then run by SQLite.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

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
            Dim Controle As Boolean = Mot = "DECLARE" OrElse (Mot = "SET" AndAlso (Suivant.StartsWith("@") OrElse Suivant.ToUpperInvariant() = "DATEFORMAT")) OrElse ((Mot = "EXEC" OrElse Mot = "EXECUTE") AndAlso Suivant = "(")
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
            Case "CHAR", "NCHAR"
                L.Attendre("(")
                Dim Code As Integer = CInt(L.Lire())
                L.Attendre(")")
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
            If M.Success Then Return M.Groups(3).Value & "-" & M.Groups(2).Value & "-" & M.Groups(1).Value
        ElseIf TypeOf V Is DateTime Then
            Return Texte_Date(CDate(V))
        ElseIf TypeOf V Is Boolean Then
            Return If(CBool(V), 1, 0)
        ElseIf TypeOf V Is Decimal Then
            Return CDbl(V)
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
        Sql = Regex.Replace(Sql, "OPENQUERY\s*\(\s*(\w+)\s*,\s*'((?:[^']|'')*)'\s*\)", Function(M) Serveur_Lie(M.Groups(1).Value, "") & "(" & M.Groups(2).Value.Replace("''", "'") & ")", RegexOptions.IgnoreCase)
        Sql = Hors_Chaines(Sql, Function(S)
                                    S = Regex.Replace(S, "\b(\w+)\.\.(\w+)\.", Function(M) Serveur_Lie(M.Groups(1).Value, M.Groups(2).Value) & M.Groups(2).Value & ".")
                                    S = Regex.Replace(S, "\b(\w+)\.dbo\.", AddressOf Nom_Base, RegexOptions.IgnoreCase)
                                    S = Regex.Replace(S, "\bdbo\.", "", RegexOptions.IgnoreCase)
                                    S = Regex.Replace(S, "\bINFORMATION_SCHEMA\.TABLES\b", "(SELECT name AS TABLE_NAME FROM sqlite_master WHERE type = 'table')", RegexOptions.IgnoreCase)
                                    S = Regex.Replace(S, "\bCONVERT\s*\(\s*date\s*,", "date(", RegexOptions.IgnoreCase)
                                    S = Regex.Replace(S, "\(\s*max\s*\)", "", RegexOptions.IgnoreCase)
                                    S = Regex.Replace(S, "\b(SYSDATE\b(?!\s*\()|SYSDATETIMEOFFSET\s*\(\s*\))", "GETDATE()", RegexOptions.IgnoreCase)
                                    Return S
                                End Function)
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

    ' SELECT TOP n ... is SELECT ... LIMIT n; UPDATE TOP (n) T SET ... WHERE c updates n rows of c.
    Private Shared Function Top(Sql As String) As String
        Dim U As Match = Regex.Match(Sql, "^\s*UPDATE\s+TOP\s*\(\s*(\d+)\s*\)\s+([\w\.]+)\s+SET\s+(.*?)\s+WHERE\s+(.*)$", Opt)
        If U.Success Then
            Return "UPDATE " & U.Groups(2).Value & " SET " & U.Groups(3).Value & " WHERE rowid IN (SELECT rowid FROM " & U.Groups(2).Value & " WHERE " & U.Groups(4).Value & " LIMIT " & U.Groups(1).Value & ")"
        End If
        Dim M As Match = Regex.Match(Sql, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
        While M.Success
            Dim Fin As Integer = Fermeture(Sql, M.Index + M.Length)
            Sql = Sql.Substring(0, Fin) & " LIMIT " & M.Groups(1).Value & Sql.Substring(Fin)
            Sql = Sql.Substring(0, M.Index) & "SELECT " & Sql.Substring(M.Index + M.Length)
            M = Regex.Match(Sql, "\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
        End While
        Return Sql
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
' SYSDATETIMEOFFSET() and Oracle's SYSDATE become), YEAR, LEN and Oracle's CHR, two-argument
' CONCAT, TO_DATE.
Public Module Fonctions_Sql

    Public Sub Enregistrer()
        For Each T As Type In {GetType(F_GETDATE), GetType(F_YEAR), GetType(F_LEN), GetType(F_CHR), GetType(F_CONCAT), GetType(F_TO_DATE)}
            SqliteFunction.RegisterFunction(T)
        Next
    End Sub

End Module

<SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class F_GETDATE
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function
End Class

<SqliteFunction(Name:="YEAR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class F_YEAR
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
        Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).Substring(0, 4))
    End Function
End Class

<SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class F_LEN
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        If args(0) Is Nothing OrElse IsDBNull(args(0)) Then Return DBNull.Value
        Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="CHR", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class F_CHR
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Return ChrW(CInt(args(0))).ToString()
    End Function
End Class

<SqliteFunction(Name:="CONCAT", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class F_CONCAT
    Inherits SqliteFunction
    Public Overrides Function Invoke(args As Object()) As Object
        Dim A As String = If(IsDBNull(args(0)), "", Convert.ToString(args(0), CultureInfo.InvariantCulture))
        Dim B As String = If(IsDBNull(args(1)), "", Convert.ToString(args(1), CultureInfo.InvariantCulture))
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
        Return Lot.Texte_Date(DateTime.ParseExact(CStr(args(0)), Format, CultureInfo.InvariantCulture))
    End Function
End Class

#End Region
