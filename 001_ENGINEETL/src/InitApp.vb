''' <summary>
''' Settings of the engine, read by Init_Param from the INI file beside the executable, and the
''' connections that the loads share.
''' </summary>
Public Class InitApp
    ''' <summary>
    ''' The path is taken from the running executable's startup folder, so the INI file is always
    ''' looked up beside the program, whatever the current directory is.
    ''' </summary>
    Public _INI_FILE_ As String = System.Windows.Forms.Application.StartupPath() & "\ENGINE_ETL.ini"
    Public _LOG_FILE_ As String
    Public _CONNECTION_STRING_ As String
    Public _CONNECTION_STRING_SORTIE_ As String
    Public _MIN_UPDATE_HABICOPY_ As Integer
    Public _BAT_TRANSFERT_ACCESS_ As String
    Public _SERVICE_SQLSERVER_ As String
    Public _SERVICE_USER_ As String
    Public _SERVICE_PASSWD_ As String

    Public _CON_ORACLE_ As MainApp.DBOracle
    Public _CON_ORACLE_2_ As MainApp.DBOracle
    Public _CON_SQLSERVER_ As MainApp.DBSQLServer
    Public _CON_SQLSERVER_2_ As MainApp.DBSQLServer

    ''' <summary>
    ''' GetCle returns "" when the file, the section or the key is missing, so each string setting
    ''' is left empty instead of raising an error.
    ''' </summary>
    Public Sub Init_Param()
        Dim CIni As New MainApp.ComINI
        _LOG_FILE_ = CIni.GetCle(_INI_FILE_, "FICHIERS", "_LOG_FILE_")
        _BAT_TRANSFERT_ACCESS_ = CIni.GetCle(_INI_FILE_, "FICHIERS", "_BAT_TRANSFERT_ACCESS_")
        _CONNECTION_STRING_ = CIni.GetCle(_INI_FILE_, "DONNEES", "_CONNECTION_STRING_")
        _CONNECTION_STRING_SORTIE_ = CIni.GetCle(_INI_FILE_, "DONNEES", "_CONNECTION_STRING_SORTIE_")
        ' CInt throws on "" or on non-numeric text, so a missing value stops Init_Param here,
        ' before the three service settings are read.
        _MIN_UPDATE_HABICOPY_ = CInt(CIni.GetCle(_INI_FILE_, "PARAMETRES", "_MIN_UPDATE_HABICOPY_"))
        _SERVICE_SQLSERVER_ = CIni.GetCle(_INI_FILE_, "SERVICE", "_SERVICE_SQLSERVER_")
        _SERVICE_USER_ = CIni.GetCle(_INI_FILE_, "SERVICE", "_SERVICE_USER_")
        _SERVICE_PASSWD_ = CIni.GetCle(_INI_FILE_, "SERVICE", "_SERVICE_PASSWD_")
    End Sub
End Class
