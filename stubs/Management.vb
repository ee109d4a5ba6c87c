' Stand-in for WMI (System.Management), which Mono leaves unimplemented. Only the members that
' BBMASTER calls: Win32_BaseBoard's SerialNumber is this machine's id, read from the system's
' machine-id file, as there is no board serial here.
Namespace Global.System.Management

    Public Class SelectQuery
        Friend ReadOnly Classe As String

        Public Sub New(ByVal className As String)
            Classe = className
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly Consulta As SelectQuery

        Public Sub New(ByVal query As SelectQuery)
            Consulta = query
        End Sub

        Public Function [Get]() As List(Of ManagementObject)
            Dim Objetos As New List(Of ManagementObject)
            If Consulta.Classe = "Win32_BaseBoard" Then
                For Each Arquivo As String In {"/etc/machine-id", "/var/lib/dbus/machine-id"}
                    If IO.File.Exists(Arquivo) Then
                        Objetos.Add(New ManagementObject From {{"SerialNumber", IO.File.ReadAllText(Arquivo).Trim}})
                        Exit For
                    End If
                Next
            End If
            Return Objetos
        End Function
    End Class

    Public Class ManagementObject
        Inherits Dictionary(Of String, Object)
    End Class
End Namespace
