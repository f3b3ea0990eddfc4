' Stand-in for the Jet OLE DB provider (Mono's System.Data.OleDb throws NotImplementedException):
' compiled into each program that uses OleDb, where these types shadow the framework's. "Data Source"
' names the SQLite file that stands for the .mdb; Jet's "?" parameters are bound by position; the
' Jet functions that the programs' SQL calls (DateAdd, Date, Len) are SQLite functions.
Imports System.Data.Common
Imports System.Globalization
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend Sqlite As SqliteConnection
        Private ReadOnly Fichier As String

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(Jet_DateAdd))
            SqliteFunction.RegisterFunction(GetType(Jet_Date))
            SqliteFunction.RegisterFunction(GetType(Jet_Len))
        End Sub

        Public Sub New(ByVal ConnectionString As String)
            Dim B As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Fichier = CStr(B("Data Source")).Replace("\"c, "/"c)
        End Sub

        Public Sub Open()
            If Not IO.File.Exists(Fichier) Then Throw New OleDbException("Could not find file '" & Fichier & "'.")
            Sqlite = New SqliteConnection("Data Source=" & Fichier)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Valeurs As New List(Of Object)

        ''' <summary>
        ''' Returns the value itself, not an OleDbParameter as the framework's method does. The
        ''' parameter name is dropped, so only the order of the calls counts.
        ''' </summary>
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As Object
            Valeurs.Add(value)
            Return value
        End Function
    End Class

    Public Class OleDbCommand
        Public Property CommandText As String
        Public Property Connection As OleDbConnection
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Private Function Commande() As SqliteCommand
            Dim Cmd As New SqliteCommand(CommandText, Connection.Sqlite)
            For Each V As Object In Parameters.Valeurs
                If TypeOf V Is DateTime Then
                    V = CDate(V).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture).Replace(" 00:00:00", "")
                ElseIf TypeOf V Is Boolean Then
                    V = If(CBool(V), -1, 0)
                ElseIf V Is Nothing Then
                    V = DBNull.Value
                End If
                Cmd.Parameters.Add(New SqliteParameter() With {.Value = V})
            Next
            Return Cmd
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Try
                Using Cmd As SqliteCommand = Commande()
                    Using R As SqliteDataReader = Cmd.ExecuteReader()
                        Return New OleDbDataReader(R)
                    End Using
                End Using
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message)
            End Try
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Using Cmd As SqliteCommand = Commande()
                    Return Cmd.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message)
            End Try
        End Function
    End Class

    ' The rows are read whole when the command runs, so that no SQLite statement holds the file
    ' while the programs write through another connection, as Jet lets them.
    Public Class OleDbDataReader
        Private ReadOnly Noms As New List(Of String)
        Private ReadOnly Lignes As New List(Of Object())
        Private Position As Integer = -1

        Friend Sub New(ByVal R As SqliteDataReader)
            For I As Integer = 0 To R.FieldCount - 1
                Noms.Add(R.GetName(I))
            Next
            While R.Read()
                Dim Valeurs(R.FieldCount - 1) As Object
                R.GetValues(Valeurs)
                Lignes.Add(Valeurs)
            End While
        End Sub

        Public Function Read() As Boolean
            Position += 1
            Return Position < Lignes.Count
        End Function

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Dim I As Integer = Noms.FindIndex(Function(N) String.Equals(N, Name, StringComparison.OrdinalIgnoreCase))
                If I < 0 Then Throw New IndexOutOfRangeException(Name)
                Return Lignes(Position)(I)
            End Get
        End Property

        ''' <summary>
        ''' Empty, because the rows are already in memory. Unlike the framework's reader, Read and
        ''' Item still work after Close.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class OleDbException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ' DateAdd('d', number, date): the programs add days only.
    <SqliteFunction(Name:="DateAdd", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class Jet_DateAdd
        Inherits SqliteFunction
        ''' <summary>
        ''' args(0), the interval, is never read, so 'm' or 'yyyy' would still add days. Jet's
        ''' DateAdd honours the interval and keeps the time of day, while this result is a date as
        ''' text with no time.
        ''' </summary>
        Public Overrides Function Invoke(ByVal args As Object()) As Object
            If IsDBNull(args(2)) Then Return DBNull.Value
            Dim D As DateTime = DateTime.Parse(Convert.ToString(args(2), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
            Return D.AddDays(Convert.ToInt32(args(1), CultureInfo.InvariantCulture)).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function
    End Class

    <SqliteFunction(Name:="Date", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class Jet_Date
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args As Object()) As Object
            Return DateTime.Today.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End Function
    End Class

    ' Jet compares a number with a text by value; the programs compare Len with text ('14'), so
    ' the length comes back as text.
    <SqliteFunction(Name:="Len", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class Jet_Len
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal args As Object()) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            Return Convert.ToString(args(0), CultureInfo.InvariantCulture).Length.ToString(CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
