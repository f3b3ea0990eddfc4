' Stand-in for the Windows service manager (Mono's ServiceController throws NotImplementedException):
' a plain stand-in, compiled into the engine, that keeps each service's state in memory and
' prints each change.
Namespace Global.System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        Running = 4
    End Enum

    Public Class ServiceController
        Private Shared ReadOnly Etats As New Dictionary(Of String, ServiceControllerStatus)
        Private ReadOnly Nom As String

        Public Sub New(ByVal Name As String)
            Nom = Name
        End Sub

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                SyncLock Etats
                    Return If(Etats.ContainsKey(Nom), Etats(Nom), ServiceControllerStatus.Running)
                End SyncLock
            End Get
        End Property

        Public Sub [Stop]()
            Changer(ServiceControllerStatus.Stopped)
        End Sub

        Public Sub Start()
            Changer(ServiceControllerStatus.Running)
        End Sub

        Public Sub WaitForStatus(ByVal Desired As ServiceControllerStatus, ByVal Timeout As TimeSpan)
            If Status <> Desired Then Throw New TimeoutException("service " & Nom)
        End Sub

        Private Sub Changer(ByVal Etat As ServiceControllerStatus)
            SyncLock Etats
                Etats(Nom) = Etat
            End SyncLock
            Console.WriteLine("Service " & Nom & " : " & Etat.ToString())
        End Sub
    End Class

End Namespace
