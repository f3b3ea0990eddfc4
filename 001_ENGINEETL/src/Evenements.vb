''' <summary>
''' Delegates of the events that MainApp raises; each carries one message.
''' </summary>
Public Delegate Sub Statut_ActuEventHandler(ByVal Message As String)
Public Delegate Sub Send_MessageEventHandler(ByVal Message As String)
Public Delegate Sub One_Work_DoneEventHandler(ByVal Message As String)
Public Delegate Sub Fin_ThreadEventHandler(ByVal Nom_Thread As String)
Public Delegate Sub WorkEventHandler(ByVal Message As String)
