''' <summary>
''' Tests three helpers of the shared module: text encryption, host name lookup and block reads. The
''' lookup test sets the cache fields Anterior_Tick_Dyndns and Anterior_IP_Dyndns directly, so it
''' can force a lookup or show that one was skipped. The block read runs against a device inside the
''' test that splits each reply in two.
''' </summary>
Public Class ADIPbk99Tests
    <Fact>
    Public Sub Encriptar_then_Desencriptar_gives_back_all_256_character_codes()
        Dim Texto As String = String.Concat(Enumerable.Range(0, 256).Select(Function(C) Chr(C)))
        Dim Cifrado As String = Encriptar(Texto)
        ' The cipher text must differ from the input, so an identity function would not pass.
        Assert.NotEqual(Texto, Cifrado)
        Assert.Equal(Texto, Desencriptar(Cifrado))
    End Sub

    <Fact>
    Public Sub Convertir_IP_keeps_an_address_and_looks_a_name_up_once_in_5_seconds()
        Assert.Equal("10.1.2.3", Convertir_IP("10.1.2.3"))
        Anterior_Tick_Dyndns = 0
        Assert.Equal("127.0.0.1", Convertir_IP("localhost"))
        Anterior_IP_Dyndns = "10.9.8.7"
        Assert.Equal("10.9.8.7", Convertir_IP("localhost"))
        ' A name that cannot be resolved gives "", even right after a cached lookup.
        Assert.Equal("", Convertir_IP("no-such-host.invalid"))
    End Sub

    <Fact>
    Public Sub Leer_Bloque_takes_replies_that_arrive_in_two_parts()
        Using Banco As New Banco()
            Dim Escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Banco.Puerto)
            Escucha.Start()
            ' A device that answers each @IA request with the echo, 256 copies of the block
            ' number's last digit and LF, sent as 100 bytes and, a little later, the rest.
            Dim Dispositivo As New Threading.Thread(
                Sub()
                    Using Cliente As Net.Sockets.TcpClient = Escucha.AcceptTcpClient()
                        Dim Red As Net.Sockets.NetworkStream = Cliente.GetStream()
                        Dim Orden(31) As Byte
                        Do While Red.Read(Orden, 0, 32) > 0
                            Dim Texto As String = Desencriptar(System.Text.Encoding.Default.GetString(Orden))
                            ' Characters 16 to 20 of the request hold the five-digit block number,
                            ' so character 20 is its last digit, for example 5 for block 00005.
                            Dim Respuesta As Byte() = System.Text.Encoding.Default.GetBytes(Encriptar(Left(Texto, 20) & StrDup(256, Mid(Texto, 20, 1)) & vbLf))
                            ' The reply is 277 characters long, so Leer_Bloque has to keep reading
                            ' past these first 100 bytes until the rest arrives.
                            Red.Write(Respuesta, 0, 100)
                            Threading.Thread.Sleep(100)
                            Red.Write(Respuesta, 100, Respuesta.Length - 100)
                        Loop
                    End Using
                End Sub) With {.IsBackground = True}
            Dispositivo.Start()
            Dim Bloque As String = ""
            Leer_Bloque("127.0.0.1", Banco.Puerto, 5, "00000000", "0000", Bloque, "")
            Assert.Equal(StrDup(256, "5"), Bloque)
            ' The device accepts only one connection, so block 6 is answered only if Leer_Bloque
            ' keeps using the first connection.
            Leer_Bloque("127.0.0.1", Banco.Puerto, 6, "00000000", "0000", Bloque, "")
            Assert.Equal(StrDup(256, "6"), Bloque)
            Escucha.Stop()
        End Using
    End Sub
End Class
