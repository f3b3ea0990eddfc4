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

        Public Function ExecuteReader() As OracleDataReader
            Try
                Return New OracleDataReader(New SqliteCommand(Sql, Cn.Sqlite).ExecuteReader())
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

    Public Class OracleDataReader
        Private ReadOnly R As SqliteDataReader

        Friend Sub New(ByVal Reader As SqliteDataReader)
            R = Reader
        End Sub

        Public Function Read() As Boolean
            Return R.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal Name As String) As Object
            Get
                Return R(Name)
            End Get
        End Property

        Public Sub Close()
            R.Close()
        End Sub
    End Class

    Public Class OracleException
        Inherits Exception
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

End Namespace
