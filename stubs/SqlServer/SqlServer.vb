' Stand-in for the SQL Server server: a console program that speaks enough TDS on 127.0.0.1
' for Mono's System.Data.SqlClient, and runs the statements on SQLite files, one per database
' (<data folder>/<Database>.db). Settings (SqlServer.exe.config): Port, DataFolder, and one key per
' linked server naming its folder of SQLite files, one per schema.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Configuration
Imports Mono.Data.Sqlite

Module SqlServer

    Public DataFolder As String

    Sub Main()
        Dim Port As Integer = CInt(If(ConfigurationManager.AppSettings("Port"), "1433"))
        DataFolder = If(ConfigurationManager.AppSettings("DataFolder"), "data")
        Directory.CreateDirectory(DataFolder)
        Fonctions_Sql.Enregistrer()
        Dim Ecoute As New TcpListener(IPAddress.Loopback, Port)
        Ecoute.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & Port & ", data in " & Path.GetFullPath(DataFolder))
        Do
            Dim Client As TcpClient = Ecoute.AcceptTcpClient()
            Dim T As New Thread(Sub() Call New Session(Client).Run())
            T.IsBackground = True
            T.Start()
        Loop
    End Sub

End Module

Public Class Session

    Private ReadOnly Client As TcpClient
    Private ReadOnly Flux As NetworkStream
    Private Cn As SqliteConnection
    Private Base As String
    Private ReadOnly Attachees As New List(Of String)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(C As TcpClient)
        Client = C
        Flux = C.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim Type As Byte
                Dim Msg As Byte() = Lire_Message(Type)
                If Msg Is Nothing Then Exit Do
                Select Case Type
                    Case &H12 : Envoyer(Reponse_PreLogin())
                    Case &H10 : Envoyer(Login(Msg))
                    Case &H1 : Envoyer(Executer(Texte_Batch(Msg), Nothing, False))
                    Case &H3
                        Dim Params As New List(Of KeyValuePair(Of String, Object))
                        Dim Requete As String = Lire_Rpc(Msg, Params)
                        Envoyer(Executer(Requete, Params, True))
                    ' SQL Server cancels the running batch on an attention packet. Here each batch
                    ' has finished before the next packet is read, so the reply only acknowledges
                    ' it.
                    Case &H6 : Envoyer(Fin(&HFD, &H20, 0, 0))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine("Session : " & ex.ToString())
        Finally
            If Cn IsNot Nothing Then Cn.Dispose()
            Client.Close()
        End Try
    End Sub

#Region "Paquets"

    Private Function Lire_Octets(N As Integer) As Byte()
        Dim B(N - 1) As Byte
        Dim Lu As Integer = 0
        While Lu < N
            Dim K As Integer = Flux.Read(B, Lu, N - Lu)
            If K <= 0 Then Return Nothing
            Lu += K
        End While
        Return B
    End Function

    Private Function Lire_Message(ByRef Type As Byte) As Byte()
        Dim Ms As New MemoryStream()
        Do
            Dim Entete As Byte() = Lire_Octets(8)
            If Entete Is Nothing Then Return Nothing
            Type = Entete(0)
            Dim Longueur As Integer = Entete(2) * 256 + Entete(3)
            Dim Corps As Byte() = Lire_Octets(Longueur - 8)
            If Corps Is Nothing Then Return Nothing
            Ms.Write(Corps, 0, Corps.Length)
            If (Entete(1) And 1) = 1 Then Return Ms.ToArray()
        Loop
    End Function

    Private Sub Envoyer(Donnees As Byte())
        ' Packets are cut at 4096 bytes whatever size the client asked for in its login, and no
        ' packet-size change is announced to it.
        Const Taille As Integer = 4096 - 8
        Dim Pos As Integer = 0
        Dim Numero As Byte = 1
        Do
            Dim N As Integer = Math.Min(Taille, Donnees.Length - Pos)
            Dim Dernier As Boolean = Pos + N >= Donnees.Length
            Dim P(N + 7) As Byte
            P(0) = 4
            P(1) = If(Dernier, CByte(1), CByte(0))
            P(2) = CByte((N + 8) >> 8)
            P(3) = CByte((N + 8) And &HFF)
            P(6) = Numero
            Array.Copy(Donnees, Pos, P, 8, N)
            Flux.Write(P, 0, P.Length)
            Pos += N
            Numero = CByte((Numero + 1) And &HFF)
            If Dernier Then Exit Do
        Loop
    End Sub

#End Region

#Region "Connexion"

    Private Function Reponse_PreLogin() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator, then the data.
        Dim Options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim Ms As New MemoryStream()
        Dim Pos As Integer = Options.Length * 5 + 1
        For I As Integer = 0 To Options.Length - 1
            Ms.WriteByte(CByte(I))
            Ms.WriteByte(CByte(Pos >> 8)) : Ms.WriteByte(CByte(Pos And &HFF))
            Ms.WriteByte(0) : Ms.WriteByte(CByte(Options(I).Length))
            Pos += Options(I).Length
        Next
        Ms.WriteByte(&HFF)
        For Each O As Byte() In Options
            Ms.Write(O, 0, O.Length)
        Next
        Return Ms.ToArray()
    End Function

    Private Function Login(Msg As Byte()) As Byte()
        ' Only the database name is read from the login. User name and password are never checked,
        ' so every login succeeds, where SQL Server would refuse bad credentials.
        Dim Ib As Integer = BitConverter.ToUInt16(Msg, 68)
        Dim Cch As Integer = BitConverter.ToUInt16(Msg, 70)
        Base = Encoding.Unicode.GetString(Msg, Ib, Cch * 2)
        If Base = "" Then Base = "master"
        ' A database that has no file is not refused as SQL Server would refuse it: opening the
        ' SQLite connection creates an empty file of that name.
        Cn = New SqliteConnection("Data Source=" & Path.Combine(DataFolder, Base & ".db"))
        Cn.Open()
        ' Two sessions writing the same database file wait for each other at most 10 seconds and
        ' then fail with a SQLite busy error, whereas SQL Server waits on locks without limit by
        ' default.
        Using Cmd As New SqliteCommand("PRAGMA busy_timeout = 10000", Cn)
            Cmd.ExecuteNonQuery()
        End Using
        Dim W As New Jetons()
        ' LOGINACK: interface, TDS 7.4 (high byte first), program name, version.
        Dim Ack As New Jetons()
        Ack.Octet(1)
        Ack.Octets(New Byte() {&H74, 0, 0, 4})
        Ack.BTexte("SQL Server stand-in")
        Ack.Octets(New Byte() {11, 0, 0, 0})
        W.Octet(&HAD) : W.Court(Ack.Longueur) : W.Octets(Ack.Tableau)
        Dim Env As New Jetons()
        Env.Octet(1) : Env.BTexte(Base) : Env.BTexte("master")
        W.Octet(&HE3) : W.Court(Env.Longueur) : W.Octets(Env.Tableau)
        Env = New Jetons()
        Env.Octet(7) : Env.Octet(5) : Env.Octets(Collation) : Env.Octet(0)
        W.Octet(&HE3) : W.Court(Env.Longueur) : W.Octets(Env.Tableau)
        W.Octets(Fin(&HFD, 0, 0, 0))
        Return W.Tableau
    End Function

#End Region

#Region "Requetes"

    Private Function Texte_Batch(Msg As Byte()) As String
        Dim Entetes As Integer = BitConverter.ToInt32(Msg, 0)
        Return Encoding.Unicode.GetString(Msg, Entetes, Msg.Length - Entetes)
    End Function

    ' RPC: only sp_executesql (statement, declarations, then the typed parameters).
    Private Function Lire_Rpc(Msg As Byte(), Params As List(Of KeyValuePair(Of String, Object))) As String
        Dim L As New Lecteur(Msg, BitConverter.ToInt32(Msg, 0))
        Dim NomProc As Integer = L.Court()
        ' The procedure name or id is skipped unchecked, so every RPC runs as sp_executesql: the
        ' statement comes first, the declarations are dropped, and the remaining parameters are
        ' bound.
        If NomProc = &HFFFF Then L.Court() Else L.Texte(NomProc)
        L.Court()
        Dim Valeurs As New List(Of KeyValuePair(Of String, Object))
        While L.Pos < Msg.Length
            Dim Nom As String = L.Texte(L.Octet())
            L.Octet()
            Valeurs.Add(New KeyValuePair(Of String, Object)(Nom, L.Valeur()))
        End While
        For I As Integer = 2 To Valeurs.Count - 1
            Params.Add(Valeurs(I))
        Next
        Return CStr(Valeurs(0).Value)
    End Function

    Private Function Executer(Sql As String, Params As List(Of KeyValuePair(Of String, Object)), Rpc As Boolean) As Byte()
        Dim W As New Jetons()
        Dim JetonFin As Byte = If(Rpc, CByte(&HFE), CByte(&HFD))
        Try
            Dim L As New Lot(Cn, Base, Attachees, Params)
            L.Executer(Sql)
            For Each Res As Resultat In L.Resultats
                Res.Ecrire(W, Collation)
                W.Octets(Fin(If(Rpc, CByte(&HFF), CByte(&HFD)), &H11, &HC1, Res.Lignes.Count))
            Next
            If Rpc Then W.Octet(&H79) : W.Entier(0)
            If L.Modifiees >= 0 Then
                W.Octets(Fin(JetonFin, &H10, 0, L.Modifiees))
            Else
                W.Octets(Fin(JetonFin, 0, 0, 0))
            End If
        Catch ex As Exception
            Console.WriteLine("Erreur : " & ex.Message & " dans " & Sql)
            W = New Jetons()
            Dim E As New Jetons()
            ' Every failure is reported as error 50000, state 1, severity 16, whatever SQL Server
            ' would have raised; only the message tells failures apart.
            E.Entier(50000) : E.Octet(1) : E.Octet(16)
            E.Court(Math.Min(ex.Message.Length, 4000)) : E.Unicode(Left(ex.Message, 4000))
            E.BTexte("") : E.BTexte("") : E.Entier(1)
            W.Octet(&HAA) : W.Court(E.Longueur) : W.Octets(E.Tableau)
            W.Octets(Fin(JetonFin, 2, 0, 0))
        End Try
        Return W.Tableau
    End Function

    Private Shared Function Fin(Jeton As Byte, Etat As Integer, Commande As Integer, Nombre As Long) As Byte()
        Dim W As New Jetons()
        W.Octet(Jeton) : W.Court(Etat) : W.Court(Commande) : W.Long(Nombre)
        Return W.Tableau
    End Function

#End Region

End Class

' One result set, read whole before it is sent; each column's type fits all its values, or is
' its declared type when it has none.
Public Class Resultat

    Public Noms As New List(Of String)
    Public Types As New List(Of Char)
    Public Lignes As New List(Of Object())

    Public Sub New(R As SqliteDataReader)
        For I As Integer = 0 To R.FieldCount - 1
            Noms.Add(R.GetName(I))
            Types.Add(Type_Declare(R.GetDataTypeName(I)))
        Next
        While R.Read()
            Dim Ligne(R.FieldCount - 1) As Object
            For I As Integer = 0 To R.FieldCount - 1
                Ligne(I) = R.GetValue(I)
                If Not IsDBNull(Ligne(I)) Then Types(I) = Elargir(Types(I), Ligne(I))
            Next
            Lignes.Add(Ligne)
        End While
        For I As Integer = 0 To Types.Count - 1
            If Types(I) = "?"c Then Types(I) = "s"c
        Next
    End Sub

    ' The narrowest type that holds both the column's type so far and the value: integers widen to
    ' floats, anything else mixed to text.
    Private Shared Function Elargir(T As Char, V As Object) As Char
        Dim K As Char = If(TypeOf V Is Long OrElse TypeOf V Is Integer, "i"c, If(TypeOf V Is Double OrElse TypeOf V Is Single OrElse TypeOf V Is Decimal, "f"c, If(TypeOf V Is DateTime, "d"c, "s"c)))
        If T = "?"c OrElse T = K Then Return K
        If "if".Contains(T) AndAlso "if".Contains(K) Then Return "f"c
        Return "s"c
    End Function

    Private Shared Function Type_Declare(T As String) As Char
        T = If(T, "").ToUpperInvariant()
        If T = "" Then Return "?"c
        If T.Contains("INT") Then Return "i"c
        If T.Contains("DATE") OrElse T.Contains("TIME") Then Return "d"c
        If T.Contains("REAL") OrElse T.Contains("FLOA") OrElse T.Contains("DOUB") OrElse T.Contains("NUM") OrElse T.Contains("DEC") OrElse T.Contains("MONEY") Then Return "f"c
        Return "s"c
    End Function

    Public Sub Ecrire(W As Jetons, Collation As Byte())
        W.Octet(&H81) : W.Court(Noms.Count)
        For I As Integer = 0 To Noms.Count - 1
            W.Entier(0) : W.Court(1)
            ' Only bigint, float, datetime and nvarchar(max) columns are sent, chosen from the
            ' values, where SQL Server sends each column's declared type.
            Select Case Types(I)
                Case "i"c : W.Octet(&H26) : W.Octet(8)
                Case "f"c : W.Octet(&H6D) : W.Octet(8)
                Case "d"c : W.Octet(&H6F) : W.Octet(8)
                Case Else : W.Octet(&HE7) : W.Court(&HFFFF) : W.Octets(Collation)
            End Select
            W.BTexte(Noms(I))
        Next
        For Each Ligne As Object() In Lignes
            W.Octet(&HD1)
            For I As Integer = 0 To Ligne.Length - 1
                Dim V As Object = Ligne(I)
                If IsDBNull(V) Then
                    If Types(I) = "s"c Then W.Long(-1) Else W.Octet(0)
                    Continue For
                End If
                Select Case Types(I)
                    Case "i"c : W.Octet(8) : W.Long(Convert.ToInt64(V))
                    Case "f"c : W.Octet(8) : W.Octets(BitConverter.GetBytes(Convert.ToDouble(V)))
                    Case "d"c
                        Dim D As DateTime = Convert.ToDateTime(V)
                        W.Octet(8)
                        W.Entier(CInt((D.Date - New DateTime(1900, 1, 1)).TotalDays))
                        W.Entier(CInt(Math.Round(D.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim B As Byte() = Encoding.Unicode.GetBytes(If(TypeOf V Is DateTime, Lot.Texte_Date(CDate(V)), Convert.ToString(V, Globalization.CultureInfo.InvariantCulture)))
                        W.Long(B.Length)
                        If B.Length > 0 Then W.Entier(B.Length) : W.Octets(B)
                        W.Entier(0)
                End Select
            Next
        Next
    End Sub

End Class

' Writes TDS tokens, little-endian.
Public Class Jetons
    Private ReadOnly Ms As New MemoryStream()
    Public ReadOnly Property Tableau As Byte()
        Get
            Return Ms.ToArray()
        End Get
    End Property
    Public ReadOnly Property Longueur As Integer
        Get
            Return CInt(Ms.Length)
        End Get
    End Property
    Public Sub Octet(B As Integer)
        Ms.WriteByte(CByte(B And &HFF))
    End Sub
    Public Sub Octets(B As Byte())
        Ms.Write(B, 0, B.Length)
    End Sub
    Public Sub Court(V As Integer)
        Octets(BitConverter.GetBytes(CUShort(V And &HFFFF)))
    End Sub
    Public Sub Entier(V As Integer)
        Octets(BitConverter.GetBytes(V))
    End Sub
    Public Sub [Long](V As Long)
        Octets(BitConverter.GetBytes(V))
    End Sub
    Public Sub Unicode(S As String)
        Octets(Encoding.Unicode.GetBytes(S))
    End Sub
    Public Sub BTexte(S As String)
        Octet(S.Length) : Unicode(S)
    End Sub
End Class

' Reads the typed values of an RPC call.
Public Class Lecteur
    Private ReadOnly B As Byte()
    Public Pos As Integer
    Public Sub New(Donnees As Byte(), Debut As Integer)
        B = Donnees
        Pos = Debut
    End Sub
    Public Function Octet() As Integer
        Pos += 1
        Return B(Pos - 1)
    End Function
    Public Function Court() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(B, Pos - 2)
    End Function
    Public Function Octets(N As Integer) As Byte()
        Dim R(N - 1) As Byte
        Array.Copy(B, Pos, R, 0, N)
        Pos += N
        Return R
    End Function
    Public Function Texte(NbCar As Integer) As String
        Return Encoding.Unicode.GetString(Octets(NbCar * 2))
    End Function

    ' The types that SqlClient sends for the suite's parameters: intn, floatn and nvarchar.
    Public Function Valeur() As Object
        Dim Type As Integer = Octet()
        Select Case Type
            Case &H26, &H6D
                Octet()
                Dim N As Integer = Octet()
                Return If(N = 0, DBNull.Value, Nombre(Type, N))
            Case &HE7
                Court()
                Octets(5)
                Dim N As Integer = Court()
                Return If(N = &HFFFF, DBNull.Value, CObj(Encoding.Unicode.GetString(Octets(N))))
            Case Else
                ' Any other parameter type throws outside Executer's handler, so Run catches it
                ' and closes the whole connection instead of returning an error for the call.
                Throw New NotSupportedException("type TDS " & Type)
        End Select
    End Function

    Private Function Nombre(Type As Integer, N As Integer) As Object
        Dim D As Byte() = Octets(N)
        If Type = &H6D Then Return BitConverter.ToDouble(D, 0)
        Dim V As Long = 0
        For I As Integer = N - 1 To 0 Step -1
            V = (V << 8) Or D(I)
        Next
        If N > 1 AndAlso N < 8 AndAlso (D(N - 1) And &H80) <> 0 Then V -= 1L << (8 * N)
        Return V
    End Function
End Class
