Public Class ADIPbk99Tests
    <Fact>
    Public Sub Encriptar_then_Desencriptar_gives_back_all_256_character_codes()
        Dim Texto As String = String.Concat(Enumerable.Range(0, 256).Select(Function(C) Chr(C)))
        Dim Cifrado As String = Encriptar(Texto)
        Assert.NotEqual(Texto, Cifrado)
        Assert.Equal(Texto, Desencriptar(Cifrado))
    End Sub

    <Fact>
    Public Sub Convertir_IP_keeps_an_address_and_looks_a_name_up_once_in_5_seconds()
        Assert.Equal("10.1.2.3", Convertir_IP("10.1.2.3"))
        Anterior_Tick_Dyndns = 0
        Assert.Equal("127.0.0.1", Convertir_IP("localhost"))
        Assert.Equal("127.0.0.1", Convertir_IP("no-such-host.invalid"))
    End Sub
End Class
