' Stand-in for the ADODB COM library: Connection and Recordset over Mono's System.Data.SqlClient,
' so that they talk to the SQL Server stand-in. A recordset is static and scrollable: its rows are
' read whole into memory when it opens; Update writes one changed value back to the server.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Enum ConnectModeEnum
    adModeReadWrite = 3
End Enum

Public Enum CursorTypeEnum
    adOpenUnspecified = -1
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockUnspecified = -1
    adLockOptimistic = 3
End Enum

Public Class Connection
    Public Property ConnectionString As String = ""
    Public Property Mode As ConnectModeEnum
    Friend Sql As SqlConnection

    Public Sub Open(Optional ByVal ConnectionString As String = "")
        If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
        ' An ADO connection string names its provider; SqlClient takes the rest.
        Dim B As New DbConnectionStringBuilder() With {.ConnectionString = Me.ConnectionString}
        B.Remove("Provider")
        Sql = New SqlConnection(B.ConnectionString)
        Sql.Open()
    End Sub

    ''' <summary>
    ''' ADO's Execute returns a Recordset and stops after the CommandTimeout, 30 seconds by default.
    ''' This one returns nothing and, with a timeout of 0, waits for the statement however long it
    ''' runs.
    ''' </summary>
    Public Sub Execute(ByVal CommandText As String)
        Using Cmd As New SqlCommand(CommandText, Sql)
            Cmd.CommandTimeout = 0
            Cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Close()
        Sql.Close()
    End Sub
End Class

Public Class Field
    Private ReadOnly Rs As Recordset
    Private ReadOnly Index As Integer

    Friend Sub New(ByVal R As Recordset, ByVal I As Integer)
        Rs = R
        Index = I
    End Sub

    Public ReadOnly Property Value As Object
        Get
            Return Rs.Ligne()(Index)
        End Get
    End Property
End Class

Public Class Fields
    Private ReadOnly Rs As Recordset

    Friend Sub New(ByVal R As Recordset)
        Rs = R
    End Sub

    ' A field by its name or its position.
    Default Public ReadOnly Property Item(ByVal Name As Object) As Field
        Get
            If TypeOf Name Is Integer Then Return New Field(Rs, CInt(Name))
            Dim I As Integer = Rs.Noms.FindIndex(Function(N) String.Equals(N, CStr(Name), StringComparison.OrdinalIgnoreCase))
            If I < 0 Then Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & Name)
            Return New Field(Rs, I)
        End Get
    End Property
End Class

Public Class Recordset
    Friend Noms As New List(Of String)
    Private ReadOnly Lignes As New List(Of Object())
    Private Position As Integer
    Private Source As String
    Private Cn As Connection

    Public ReadOnly Property Fields As Fields
        Get
            Return New Fields(Me)
        End Get
    End Property

    ''' <summary>
    ''' CursorType and LockType are ignored: every recordset here is static and can be updated,
    ''' where ADO's defaults are a forward-only, read-only cursor.
    ''' </summary>
    Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Object, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified)
        Me.Source = CStr(Source)
        Cn = CType(ActiveConnection, Connection)
        Using Cmd As New SqlCommand(Me.Source, Cn.Sql)
            Cmd.CommandTimeout = 0
            Using R As SqlDataReader = Cmd.ExecuteReader()
                For I As Integer = 0 To R.FieldCount - 1
                    Noms.Add(R.GetName(I))
                Next
                While R.Read()
                    Dim Valeurs(R.FieldCount - 1) As Object
                    R.GetValues(Valeurs)
                    Lignes.Add(Valeurs)
                End While
            End Using
        End Using
        Position = 0
    End Sub

    Friend Function Ligne() As Object()
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Return Lignes(Position)
    End Function

    Public ReadOnly Property RecordCount As Integer
        Get
            Return Lignes.Count
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return Position < 0 OrElse Position >= Lignes.Count
        End Get
    End Property

    Public Sub MoveFirst()
        Position = 0
    End Sub

    Public Sub MoveLast()
        Position = Lignes.Count - 1
    End Sub

    Public Sub MoveNext()
        ' ADO raises an error on MoveNext once EOF is already True. Here the position stops one
        ' past the last row and the call does nothing.
        If Position < Lignes.Count Then Position += 1
    End Sub

    ''' <summary>
    ''' Sets one field of the current row and writes it back: the row of the source table that
    ''' matches the source's condition and every value read.
    ''' </summary>
    Public Sub Update(ByVal Field As Object, ByVal Value As Object)
        Dim Valeurs As Object() = Ligne()
        Dim Index As Integer = Noms.FindIndex(Function(N) String.Equals(N, CStr(Field), StringComparison.OrdinalIgnoreCase))
        Dim Table As String = Regex.Match(Source, "\bFROM\s+([\w\.\[\]]+)", RegexOptions.IgnoreCase).Groups(1).Value
        Dim Condition As Match = Regex.Match(Source, "\bWHERE\b(.*?)(\bGROUP\s+BY\b|\bORDER\s+BY\b|;|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Using Cmd As New SqlCommand()
            Cmd.Connection = Cn.Sql
            Dim Sql As String = "UPDATE TOP (1) " & Table & " SET [" & Noms(Index) & "] = @valeur WHERE " & If(Condition.Success, "(" & Condition.Groups(1).Value & ")", "1 = 1")
            Cmd.Parameters.AddWithValue("@valeur", Value)
            For I As Integer = 0 To Noms.Count - 1
                If IsDBNull(Valeurs(I)) Then
                    Sql &= " AND [" & Noms(I) & "] IS NULL"
                Else
                    Sql &= " AND [" & Noms(I) & "] = @c" & I
                    Cmd.Parameters.AddWithValue("@c" & I, Valeurs(I))
                End If
            Next
            Cmd.CommandText = Sql
            Cmd.ExecuteNonQuery()
        End Using
        Valeurs(Index) = Value
    End Sub

    Public Sub Close()
        Lignes.Clear()
        Position = 0
    End Sub
End Class
