''' <summary>
''' Stand-in for the access controller (a device): a console program that listens on 127.0.0.1 and
''' answers the commands that ADIPbk99 sends, from its memory.
'''
''' Start: Controller.exe PORT IMAGE [SECURITY_CODE] [COMMUNICATION_CODE]
''' (the codes default to 00000000 and 0000).
'''
''' Requests and replies are text, one byte per character, through Aes128E. Commands: @IA read a
''' block, @EA write a block, @VW store a user's time window, @VR read it, @NA read the level
''' descriptors. A wrong security code gives @E2, a wrong communication code @E1, anything else it
''' cannot take @E3; an error reply is the code padded with spaces to 20 characters.
'''
''' The image file, loaded at start (made when missing) and written back after each change:
'''   bytes 0 to 0x3FFFFF      memory: 0x4000 blocks of 256 bytes, 0xFF when new
'''   bytes 0x400000..0x4000FF the @NA descriptor text: a TAB before each descriptor, LF after the
'''                            last (0xFF when new)
'''   bytes 0x400100 onwards   time windows, 27 bytes for each user number 0 to 65535 at
'''                            0x400100 + 27 * user: ddMMyyhhmm (from), ddMMyyhhmm (to), field 8 (4),
'''                            field 9 (3); a user with none holds 20 zeros, "FFFF", "255"
''' </summary>
Module Controller
    Const Memoria As Integer = &H4000 * 256
    Const Descriptores As Integer = Memoria
    Const Ventanas As Integer = Descriptores + 256
    Const Ventana As Integer = 27
    Const SinVentana As String = "00000000000000000000FFFF255"

    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly Cerrojo As New Object()
    Private Imagen As Byte()
    Private Archivo As FileStream
    Private CodigoSeguridad As String = "00000000"
    Private CodigoComunicacion As String = "0000"

    Sub Main(ByVal Args As String())
        If Args.Length < 2 Then
            Console.Error.WriteLine("Controller.exe PORT IMAGE [SECURITY_CODE] [COMMUNICATION_CODE]")
            Environment.Exit(2)
        End If
        If Args.Length > 2 Then CodigoSeguridad = Args(2)
        If Args.Length > 3 Then CodigoComunicacion = Args(3)
        If File.Exists(Args(1)) Then
            Imagen = File.ReadAllBytes(Args(1))
        Else
            Imagen = New Byte(Ventanas + Ventana * 65536 - 1) {}
            For I As Integer = 0 To Ventanas - 1
                Imagen(I) = &HFF
            Next
            For Usuario As Integer = 0 To 65535
                Latin1.GetBytes(SinVentana, 0, Ventana, Imagen, Ventanas + Ventana * Usuario)
            Next
            File.WriteAllBytes(Args(1), Imagen)
        End If
        Archivo = New FileStream(Args(1), FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
        Dim Escucha As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Escucha.Start()
        Console.WriteLine("Controller listening on 127.0.0.1:" & Args(0))
        Do
            Dim Cliente As TcpClient = Escucha.AcceptTcpClient()
            Dim Hilo As New Thread(Sub() Atender(Cliente))
            Hilo.IsBackground = True
            Hilo.Start()
        Loop
    End Sub

    ''' <summary>Answers one connection's requests, in order, until it closes or breaks.</summary>
    Private Sub Atender(ByVal Cliente As TcpClient)
        Dim Aes As New Aes128E.Aes128E()
        Using Cliente
            Dim Red As NetworkStream = Cliente.GetStream()
            Try
                Do
                    Dim Entrada(287) As Byte
                    Dim Leidos As Integer = Leer(Red, Entrada, 0, 16)
                    If Leidos = 0 Then Exit Do
                    Dim Orden As String = Latin1.GetString(Aes.Desencriptar(Entrada.Take(Leidos).ToArray()))
                    ' A block write is 276 characters, 288 bytes once encrypted.
                    If Orden.StartsWith("@EA") AndAlso Leidos < 288 Then
                        Leidos = Leer(Red, Entrada, Leidos, 288)
                        Orden = Latin1.GetString(Aes.Desencriptar(Entrada.Take(Leidos).ToArray()))
                    End If
                    Dim Salida As Byte() = Aes.Encriptar(Latin1.GetBytes(Responder(Orden)))
                    Red.Write(Salida, 0, Salida.Length)
                Loop
            Catch Corte As IOException
                ' The client went away mid-request; the next connection is answered as usual.
            End Try
        End Using
    End Sub

    ''' <summary>Reads until at least Minimo bytes in whole 16-byte blocks are in; 0 when the
    ''' connection closes first.</summary>
    Private Function Leer(ByVal Red As NetworkStream, ByVal Entrada As Byte(), ByVal Leidos As Integer, ByVal Minimo As Integer) As Integer
        Do While Leidos < Minimo OrElse Leidos Mod 16 <> 0
            Dim N As Integer = Red.Read(Entrada, Leidos, Entrada.Length - Leidos)
            If N <= 0 Then Return 0
            Leidos += N
        Loop
        Return Leidos
    End Function

    Private Function Responder(ByVal Orden As String) As String
        Dim Comando As String = Left(Orden, 3)
        If Array.IndexOf({"@IA", "@EA", "@VW", "@VR", "@NA"}, Comando) < 0 Then Return Fallo("@E3")
        If Mid(Orden, 4, 8) <> CodigoSeguridad Then Return Fallo("@E2")
        If Mid(Orden, 12, 4) <> CodigoComunicacion Then Return Fallo("@E1")
        Dim Numero As Integer
        Select Case Comando
            Case "@IA", "@EA"
                If Not Integer.TryParse(Mid(Orden, 16, 5), Numero) OrElse Numero < 0 OrElse Numero >= &H4000 Then Return Fallo("@E3")
                If Comando = "@EA" Then
                    Grabar(Numero * 256, Latin1.GetBytes(Mid(Orden, 21, 256).PadRight(256, Chr(0))))
                    Return Left(Orden, 20) & "OK"
                End If
                Return Left(Orden, 20) & Latin1.GetString(Imagen, Numero * 256, 256) & vbLf
            Case "@NA"
                Return Left(Orden, 15).PadRight(20) & Latin1.GetString(Imagen, Descriptores, 256) & vbLf
            Case Else
                ' @VW.../NNNNN/ddMMyyhhmmddMMyyhhmm/F8/F9 and @VR.../NNNNN
                Dim Partes As String() = Orden.TrimEnd(Chr(0)).Substring(15).Split("/"c)
                If Partes.Length < 2 OrElse Not Integer.TryParse(Partes(1), Numero) OrElse Numero < 0 OrElse Numero > 65535 Then Return Fallo("@E3")
                If Comando = "@VR" Then Return Latin1.GetString(Imagen, Ventanas + Ventana * Numero, Ventana)
                If Partes.Length < 5 Then Return Fallo("@E3")
                Grabar(Ventanas + Ventana * Numero, Latin1.GetBytes(Left(Partes(2).PadRight(20, "0"c), 20) & Left(Partes(3).PadRight(4), 4) & Left(Partes(4).PadRight(3), 3)))
                Return Left(Orden, 20) & "OK"
        End Select
    End Function

    Private Function Fallo(ByVal Codigo As String) As String
        Return Codigo.PadRight(20)
    End Function

    ''' <summary>Changes the memory and writes the changed bytes back to the image file.</summary>
    Private Sub Grabar(ByVal Posicion As Integer, ByVal Datos As Byte())
        SyncLock Cerrojo
            Array.Copy(Datos, 0, Imagen, Posicion, Datos.Length)
            Archivo.Seek(Posicion, SeekOrigin.Begin)
            Archivo.Write(Datos, 0, Datos.Length)
            Archivo.Flush()
        End SyncLock
    End Sub
End Module
