Imports Oracle.DataAccess.Client

Partial Public Class MainApp

    ''' <summary>
    ''' Chooses the target engine when a table is dropped; the Chantier steps pass TBSQLServer with
    ''' the output connection string.
    ''' </summary>
    Public Enum Type_Base
        TBOracle
        TBSQLServer
        TBAccess
    End Enum

    Public Class Erreur_ETL
    End Class

    ''' <summary>
    ''' The Oracle source: one connection and the reader of the last query.
    ''' </summary>
    Public Class DBOracle
        Private Cn As OracleConnection
        ''' <summary>
        ''' Holds only the reader of the latest query, so rows must be read before the next
        ''' Requete_Lire call replaces it.
        ''' </summary>
        Public Oreader As OracleDataReader

        ''' <summary>
        ''' Must run before any query, because Cn stays Nothing until then.
        ''' </summary>
        Public Sub Ouvrir_Base(ByVal Connection_String As String)
            Cn = New OracleConnection(Connection_String)
            Cn.Open()
        End Sub

        Public Sub Fermer_Base()
            ' The open reader is closed before its connection.
            If Oreader IsNot Nothing Then Oreader.Close()
            Cn.Close()
        End Sub

        Public Function Requete_Lire(ByVal Requete As String) As Boolean
            If Oreader IsNot Nothing Then Oreader.Close()
            Oreader = New OracleCommand(Requete, Cn).ExecuteReader()
            ' Errors come out as exceptions, so the result is True whenever the method returns.
            Return True
        End Function

        Public Function Requete_Modifier(ByVal Requete As String) As Boolean
            Call New OracleCommand(Requete, Cn).ExecuteNonQuery()
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The SQL Server warehouse through ADODB; Reader holds the rows of the last query.
    ''' </summary>
    Public Class DBSQLServer
        Private Cn As ADODB.Connection
        Public Reader As ADODB.Recordset

        Public Sub Ouvrir_Base(ByVal Connection_String As String)
            Cn = New ADODB.Connection
            Cn.Open(Connection_String)
        End Sub

        Public Sub Fermer_Base()
            Cn.Close()
        End Sub

        Public Function Requete_Lire(ByVal Requete As String) As Boolean
            Reader = New ADODB.Recordset
            ' A static cursor keeps a fixed copy of the result rows.
            Reader.Open(Requete, Cn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Return True
        End Function

        Public Function Requete_Modifier(ByVal Requete As String) As Boolean
            ' Main_Chantier sends every statement through here, including the multi-statement
            ' batch that declares a variable and runs EXEC.
            Cn.Execute(Requete)
            Return True
        End Function
    End Class

    ''' <summary>
    ''' The Access database through ADODB, opened on cn's connection string.
    ''' </summary>
    Public Class DBAccess
        Public cn As New ADODB.Connection

        ''' <summary>
        ''' The connection string must be set on cn beforehand, and Mode is set before Open because
        ''' it takes effect when the connection opens.
        ''' </summary>
        Public Sub Ouvrir_Base(ByVal Mode As ADODB.ConnectModeEnum)
            cn.Mode = Mode
            cn.Open(cn.ConnectionString)
        End Sub
    End Class

End Class
