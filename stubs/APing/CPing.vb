''' <summary>
''' Stand-in for the outside APing library that Convertir_IP uses to turn a host name into an
''' address: Open looks the name up, Ping sends an ICMP echo to the address found, and IPRem gives
''' that address as "address:port", the port being 0 since a ping has none.
''' </summary>
Public Class CPing
    Public Property HostName As String
    Private Direccion As IPAddress

    ''' <summary>Looks HostName up; True when it gives an IPv4 address.</summary>
    Public Function Open() As Boolean
        Try
            Direccion = Array.Find(Dns.GetHostAddresses(HostName), Function(D) D.AddressFamily = AddressFamily.InterNetwork)
        Catch ex As SocketException
            Direccion = Nothing
        End Try
        Return Direccion IsNot Nothing
    End Function

    ''' <summary>The round trip in milliseconds, or -1 when the address does not answer.</summary>
    Public Function Ping() As Integer
        Try
            Using Eco As New System.Net.NetworkInformation.Ping()
                Dim Respuesta As PingReply = Eco.Send(Direccion, 2000)
                If Respuesta.Status = IPStatus.Success Then Return CInt(Respuesta.RoundtripTime)
            End Using
        Catch ex As PingException
        End Try
        Return -1
    End Function

    Public ReadOnly Property IPRem As String
        Get
            Return New IPEndPoint(Direccion, 0).ToString()
        End Get
    End Property

    Public Sub Close()
        Direccion = Nothing
    End Sub
End Class
