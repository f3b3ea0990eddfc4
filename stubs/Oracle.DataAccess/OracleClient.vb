' Stand-in for Oracle's ODP.NET client and the Oracle server: "Data Source" names a folder of
' SQLite files, one per schema (HABAPP.db, HABAFF.db, ...), attached under their schema names so
' that HABAPP.HABAPPEL.DATAPPEL works.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Client

    Public Class OracleConnection
        Private ReadOnly Dossier As String
        Friend Sqlite As SqliteConnection

        Public Sub New(ByVal ConnectionString As String)
            Dim B As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Dossier = CStr(B("Data Source"))
        End Sub

        Public Sub Open()
            If Not Directory.Exists(Dossier) Then Throw New OracleException("ORA-12154: TNS:could not resolve the connect identifier specified: " & Dossier)
            Sqlite = New SqliteConnection("Data Source=:memory:")
            Sqlite.Open()
            For Each Fichier As String In Directory.GetFiles(Dossier, "*.db")
                Using Cmd As New SqliteCommand("ATTACH DATABASE @f AS [" & Path.GetFileNameWithoutExtension(Fichier) & "]", Sqlite)
                    Cmd.Parameters.AddWithValue("@f", Fichier)
                    Cmd.ExecuteNonQuery()
                End Using
            Next
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub
    End Class

    Public Class OracleCommand
        Private ReadOnly Sql As String
        Private ReadOnly Cn As OracleConnection

        Public Sub New(ByVal CommandText As String, ByVal Connection As OracleConnection)
            Sql = CommandText
            Cn = Connection
        End Sub

        ''' <summary>
        ''' Unlike ODP.NET's OracleCommand, this one has no Parameters collection: the SQL text runs
        ''' as given, so any values must already be written into it.
        ''' </summary>
        Public Function ExecuteReader() As OracleDataReader
            Try
                Using Cmd As New SqliteCommand(Sql, Cn.Sqlite)
                    Using R As SqliteDataReader = Cmd.ExecuteReader()
                        Return New OracleDataReader(R)
                    End Using
                End Using
            Catch ex As SqliteException
                Throw New OracleException(ex.Message)
            End Try
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Using Cmd As New SqliteCommand(Sql, Cn.Sqlite)
                    Return Cmd.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New OracleException(ex.Message)
            End Try
        End Function
    End Class

    ' The rows are read whole when the query runs, so that no SQLite statement stays open and the
    ' files stay free for writers, as an Oracle reader never blocks a writer.
    Public Class OracleDataReader
        Private ReadOnly Noms As New List(Of String)
        Private ReadOnly Lignes As New List(Of Object())
        Private Position As Integer = -1

        Friend Sub New(ByVal Reader As SqliteDataReader)
            For I As Integer = 0 To Reader.FieldCount - 1
                Noms.Add(Reader.GetName(I))
            Next
            While Reader.Read()
                Dim Ligne(Reader.FieldCount - 1) As Object
                Reader.GetValues(Ligne)
                Lignes.Add(Ligne)
            End While
        End Sub

        Public Function Read() As Boolean
            Position += 1
            Return Position < Lignes.Count
        End Function

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return Lignes(Position)(Noms.FindIndex(Function(N) String.Equals(N, Name, StringComparison.OrdinalIgnoreCase)))
            End Get
        End Property

        ''' <summary>
        ''' Empty, because the rows are held in memory. The reader still answers after Close, where
        ''' an ODP.NET reader is unusable once closed.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class OracleException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace
