' Exchanges encrypted command frames with a networked device over one shared TCP connection, so
' that numbered data blocks can be read and written. Leer_Bloque and Grabar_Bloque build the text
' command and pass it through Leer_Datos or Grabar_Datos to the _IP functions. Those functions
' resolve the address, open or reuse tcpClient01, encrypt with Encriptar, send, read the reply and
' decrypt it. Replies beginning "@E" are turned into messages in the language chosen by
' CLAVE_IDIOMA, and retries happen at several layers. The remaining routines convert between bit,
' hex and character text, parse numbers, access INI files, wait while pumping UI messages and set
' the cursor. tcpClient01, Sw_Error_Abrir_Puerto and the lookup cache are module-level, so every
' exchange works on the same connection and flags.
Imports System.Threading
Imports System
Imports System.Text
Imports System.Diagnostics
Imports System.Windows.Forms
Imports System.Net.Sockets
Imports Aes128E

Module ADIPbk99

    ''' <summary>
    ''' Bound to the 64-bit tick counter, which gives milliseconds since system start; the Long
    ''' return type matches its 64-bit result.
    ''' </summary>
    Declare Function GetTickCount Lib "kernel32" Alias "GetTickCount64" () As Long
'-------------------------LECTURA INI----------------------------------------------------------
    Private Declare Function GetPrivateProfileString Lib "kernel32" _
          Alias "GetPrivateProfileStringA" _
       (ByVal lpApplicationName As String, _
          ByVal lpKeyName As String, ByVal lpDefault As String, _
          ByVal lpReturnedString As String, ByVal nSize As Int32, _
          ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' With lpKeyName passed as 0 the API receives a null key, and it then returns every key name
    ''' in the section, each ended by a null character.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" _
          Alias "GetPrivateProfileStringA" _
       (ByVal lpApplicationName As String, _
          ByVal lpKeyName As Int32, ByVal lpDefault As String, _
          ByVal lpReturnedString As String, ByVal nSize As Int32, _
          ByVal lpFileName As String) As Int32
'-----------------------------END---------------------------------------------------------------
'-------------------------GRABAR  INI----------------------------------------------------------
    Private Declare Function WritePrivateProfileString Lib "kernel32" _
          Alias "WritePrivateProfileStringA" _
       (ByVal lpApplicationName As String, _
          ByVal lpKeyName As String, ByVal lpString As String, _
          ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Passing 0 as lpString sends a null value, which makes the API delete the key.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" _
          Alias "WritePrivateProfileStringA" _
       (ByVal lpApplicationName As String, _
          ByVal lpKeyName As String, ByVal lpString As Int32, _
          ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' With both key and value passed as 0, the API deletes the whole section.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" _
          Alias "WritePrivateProfileStringA" _
       (ByVal lpApplicationName As String, _
          ByVal lpKeyName As Int32, ByVal lpString As Int32, _
          ByVal lpFileName As String) As Int32
'---------------------------END--------------------------------------------------------
    Private Declare Function GetPrivateProfileSection Lib "kernel32" _
          Alias "GetPrivateProfileSectionA" _
       (ByVal lpAppName As String, _
          ByVal lpReturnedString As String, _
          ByVal nSize As Int32, ByVal lpFileName As String) As Int32


'----------------------------------------------------------------------------------------------------------------------------------------------------------
'-------------------------IDIOMAS----------------------------------------------------------

        Public tContenidos() As String
        ''' <summary>
        ''' Selects the message language; only "ES", "FR" and "EN" produce text, and any other value
        ''' shows an empty message box.
        ''' </summary>
        Public CLAVE_IDIOMA As String
        Public Ruta_App As String


        Function Cargar_Idioma(ByVal Formulario As String, ByVal Nombre_Control As String) As String

                Cargar_Idioma = Nombre_Control    'motivo desactivacion acceso a la base de datos de las traducciones para poder llamar a libreria desde la DLL
              
    End Function

        Function Mensaje(ByVal Formulario As String, ByVal Codigo As Integer) As String


            Mensaje = CStr(Codigo)     'motivo desactivacion acceso a la base de datos de las traducciones para poder llamar a libreria desde la DLL
       
    End Function

    ''' <summary>
    ''' Bloque is ByRef and carries the result back: the block payload on success, the raw reply on
    ''' a device error code, or "ERROR".
    ''' </summary>
    Public Sub Leer_Bloque(ByVal IP As String, ByVal Puerto As Integer, ByVal Numero_Bloque As Double, ByVal Codigo_Seguridad As String, ByVal Codigo_Comunicacion As String, ByRef Bloque As String, ByVal Tipo_Lectura As String)
        ' Leer_Datos has no handler of its own, so an exception raised inside it lands here and
        ' Resume reruns the whole call.
        On Error GoTo Error_Handler
        Dim Contador_Errores As Integer = 0
        Dim Mensaje_Error As String
        Dim DatosR() As Byte = Nothing
        Dim Instruccion As String
        Dim Fase As String = "01"
        Fase = "02"
        Fase = "04"
        ' Set first so that a failure before the reply is decoded leaves the caller with "ERROR"
        ' rather than an earlier value.
        Bloque = "ERROR"
        Fase = "05"
        Fase = "06"
        ' For Numero_Bloque 42 the number part is "00042"; the "S" read sends no block number, and
        ' the "V" read puts a "/" before it.
        Instruccion = "@IA" & Codigo_Seguridad & Codigo_Comunicacion & Format(Numero_Bloque, "00000")
        If Tipo_Lectura = "S" Then Instruccion = "@NA" & Codigo_Seguridad & Codigo_Comunicacion
        If Tipo_Lectura = "V" Then Instruccion = "@VR" & Codigo_Seguridad & Codigo_Comunicacion & "/" & Format(Numero_Bloque, "00000")

        DatosR = Leer_Datos(IP, Puerto, Instruccion)

        Fase = "07"
        ' On @E1 to @E6 the sub returns with Bloque still holding this whole reply text; only the
        ' NOIP case resets it to "ERROR".
        Bloque = System.Text.Encoding.Default.GetString(DatosR)

        Fase = "08"
        Mensaje_Error = ""
        ' Each code shows a message and stops without retrying here; retries for mismatched
        ' replies already happened in Leer_Datos.
        If Mid(Bloque, 1, 3) = "@E1" Then
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Error en código de comunicación"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Erreur code communication"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Error on communication code"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque, 1, 3) = "@E2" Then
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Error en código de seguridad"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Erreur code sécurité"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Error on security code"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque, 1, 3) = "@E3" Then
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Orden incorrecta"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Ordre incorrecte"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Incorrect order"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque, 1, 3) = "@E4" Then
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Error en la trama"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = ""
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = ""
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque, 1, 3) = "@E5" Then
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Número de set excesivo"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Numéro de set excessif"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Number of set excessive"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque, 1, 3) = "@E6" Then
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "No se ha podido comunicar con el dispositivo ZALVINOR"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Communication non établie avec l'ZALVINOR"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Could not connect with the ZALVINOR"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque, 1, 4) = "NOIP" Then
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Error en código de comunicación"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Erreur code communication"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Error on communication code"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Bloque = "ERROR"
            Exit Sub
        End If

        Fase = "09"
        ' A reply starting with "@" begins with the 20 echoed header bytes that Leer_Datos
        ' compared, so the payload is taken from character 21, at most 256 characters.
        If Mid(Bloque, 1, 1) = "@" Then
            Bloque = Mid(Bloque, 21, 256)
        Else
            Bloque = Mid(Bloque, 1, 79)
        End If
        Fase = "10"
        Exit Sub
Error_Handler:
        ' Contador_Errores is never reset inside the sub, so it counts failures over the whole
        ' call: 14 retries one second apart, and the 15th failure shows the last Fase reached.
        Contador_Errores = Contador_Errores + 1
        If Contador_Errores < 15 Then
            Call Esperar(1)
            Resume
        Else
            Call Visualizar_Error("ElaNetF Read_Process: " & Fase)
        End If
    End Sub

        Function Leer_Datos(ByVal IP As String, ByVal Puerto As Integer, ByVal Mensaje_Datos As String) As Byte()
            Dim Chars As Byte()
            Dim Chars2 As Byte()
            Dim Enc As New System.Text.ASCIIEncoding
            Dim Contador As Integer
            Contador = 0

            Do
                Chars2 = Leer_Datos_IP(IP, Puerto, Mensaje_Datos)

                ' Leer_Datos_IP returns "NOIP" in its first four bytes when the connection could
                ' not be opened.
                If Chr(Chars2(0)) = "N" And Chr(Chars2(1)) = "O" And Chr(Chars2(2)) = "I" And Chr(Chars2(3)) = "P" Then
                    Chars2 = Enc.GetBytes(Space(75))
                    ' A port that could not be opened is reported as @E6 without retrying.
                    Chars2(0) = Asc("@")
                    Chars2(1) = Asc("E")
                    Chars2(2) = Asc("6")
                    Chars = Chars2
                    Exit Do
                Else
                    Chars = Chars2
                End If


                ' Any device error reply is returned to the caller at once, without the echo
                ' checks below.
                If Chr(Chars(0)) & Chr(Chars(1)) = "@E" Then Exit Do

                Dim Error_Comparacion As Boolean = True
                ' "@NA" and "@VR" replies are accepted as they arrive, because Error_Comparacion
                ' stays True for them.
                If Mid(Mensaje_Datos, 1, 3) = "@NA" Then
                ElseIf Mid(Mensaje_Datos, 1, 3) = "@VR" Then
                Else
                    ' Mensaje_Datos is ByVal in Leer_Datos_IP, so this still compares against the
                    ' plain command; the reply must repeat its first 20 characters.
                    For L = 0 To 19
                        If Chars(L) = Asc(Mid(Mensaje_Datos, L + 1, 1)) Then
                        Else
                            Error_Comparacion = False
                            Exit For
                        End If
                    Next

                    If Mid(Mensaje_Datos, 1, 3) = "@EE" Or
                       Mid(Mensaje_Datos, 1, 3) = "@AR" Or
                       Mid(Mensaje_Datos, 1, 3) = "@SR" Or
                       Mid(Mensaje_Datos, 1, 3) = "@RR" Or
                       Mid(Mensaje_Datos, 1, 2) = "@D" Or
                       Mid(Mensaje_Datos, 1, 2) = "@F" Then

                    Else
                        ' For all other commands the reply must hold a line feed (10) at byte 276,
                        ' the 277th byte, so it has to be at least that long.
                        If Chars(276) <> 10 Then Error_Comparacion = False
                    End If

                End If

                If Not Error_Comparacion Then
                Else
                    Exit Do
                End If


                ' Only failed checks reach this counter; the 21st failure ends the loop with the
                ' @E6 marker in a 75-byte space-filled buffer.
                Contador = Contador + 1
                If Contador > 20 Then
                    Chars2 = Enc.GetBytes(Space(75))
                    Chars2(0) = Asc("@")
                    Chars2(1) = Asc("E")
                    Chars2(2) = Asc("6")
                    Chars = Chars2

                    Exit Do

                End If
            Loop

            Leer_Datos = Chars
        End Function

        Function Leer_Datos_IP(ByVal IP As String, ByVal Puerto As Integer, ByVal Mensaje_Datos As String) As Byte()
            ' A zero-filled 8201-byte buffer that is used only to carry the NOIP and @E6 markers,
            ' with the rest of its bytes left at zero.
            Dim DatosRecibidos(8200) As Byte
            On Error GoTo Error_Handler

            Dim NET As NetworkStream
            Dim Direccion As String
            Dim DatosT() As Byte
            Dim RespuestaT() As Byte
            Dim Respuesta As String
            Dim Leidos, Parte As Integer

            ' Host names are turned into an address here; an empty result makes the connect fail,
            ' so the NOIP path is taken.
            Direccion = Convertir_IP(IP)

            Sw_Error_Abrir_Puerto = False
            Call Abrir_Puerto_IP(Direccion, Puerto)
            If Sw_Error_Abrir_Puerto Then
                DatosRecibidos(0) = Asc("N")
                DatosRecibidos(1) = Asc("O")
                DatosRecibidos(2) = Asc("I")
                DatosRecibidos(3) = Asc("P")
                Leer_Datos_IP = DatosRecibidos
                Exit Function
            End If

            ' This only reassigns the local copy of the command, so the caller's plain text is
            ' unchanged.
            Mensaje_Datos = Encriptar(Mensaje_Datos)
            NET = tcpClient01.GetStream()
            DatosT = Encoding.Default.GetBytes(Mensaje_Datos)
            NET.Write(DatosT, 0, DatosT.Length)

            ' 288 bytes is eighteen 16-byte AES blocks. Reading goes on until the reply holds whole
            ' blocks and no more of it has arrived, and only the bytes read are decrypted.
            ReDim RespuestaT(287)
            Leidos = 0
            Do
                Parte = NET.Read(RespuestaT, Leidos, 288 - Leidos)
                Leidos = Leidos + Parte
            Loop While Parte > 0 And Leidos < 288 And (Leidos Mod 16 <> 0 Or NET.DataAvailable)
            ' Shrinks the buffer to the bytes actually read. For example, 40 bytes arriving would
            ' keep the loop going until 48, and then 48 bytes are kept.
            ReDim Preserve RespuestaT(Leidos - 1)
            Respuesta = System.Text.Encoding.Default.GetString(RespuestaT)

            Respuesta = Desencriptar(Respuesta)

            RespuestaT = Encoding.Default.GetBytes(Respuesta)

            Leer_Datos_IP = RespuestaT
            Exit Function

Error_Handler:
            ' Any exception from the connect, write, read or decryption steps ends up here and is
            ' reported upward as the device-unreachable code.
            DatosRecibidos(0) = Asc("@")
            DatosRecibidos(1) = Asc("E")
            DatosRecibidos(2) = Asc("6")
            Leer_Datos_IP = DatosRecibidos
            Exit Function
        End Function

        ''' <summary>
        ''' Connects the shared client when it is not connected. It tries a second time on a freshly
        ''' created client, and sets Sw_Error_Abrir_Puerto only when both attempts fail.
        ''' </summary>
        Sub Abrir_Puerto_IP(ByVal IP As String, ByVal Puerto As Integer)
            On Error GoTo Error_Handler
            Sw_Error_Abrir_Puerto = False
            Dim Contador As Integer
            Contador = 0
Siguiente:
            Contador = Contador + 1
            ' While the client is still connected, the IP and Puerto arguments are not used and
            ' the existing connection is reused.
            If tcpClient01.Connected = False Then
                tcpClient01.Connect(IP, Puerto)
            End If
            Exit Sub


Error_Handler:
            ' On the first failure the old client is closed and replaced, because a socket whose
            ' connect has failed is not reused, and control jumps back to try once more.
            If Contador = 1 Then
                If Not tcpClient01 Is Nothing Then tcpClient01.Close()
                tcpClient01 = New System.Net.Sockets.TcpClient()
                Resume Siguiente
            End If

            ' A second failure is reported only through this flag; the sub itself returns
            ' normally.
            Sw_Error_Abrir_Puerto = True
        End Sub
        ''' <summary>
        ''' Cache for the last host name lookup in Convertir_IP: the tick when it was made, the
        ''' address it found and the name that was looked up.
        ''' </summary>
        Public Anterior_Tick_Dyndns As Double
        Public Anterior_IP_Dyndns As String
        Public Anterior_Host_Dyndns As String

        ''' <summary>
        ''' Returns the input unchanged when it has four dot-separated non-blank parts. Otherwise it
        ''' treats the input as a host name and takes the address from a ping reply, reusing a
        ''' lookup made within the last 5000 ms. Any error gives an empty string.
        ''' </summary>
        Function Convertir_IP(ByVal Ip As String) As String
            Dim pingSender As APing.CPing = New APing.CPing()
            Dim Para As String
            Para = Ip
            On Error GoTo Error_Handler
            Convertir_IP = Para
            Dim A As String = ""
            Dim B As String = ""
            Dim C As String = ""
            Dim D As String = ""

            If InStr(1, Para, ".") <> 0 Then
                A = Mid(Para, 1, InStr(1, Para, ".") - 1)
                Para = Mid(Para, InStr(1, Para, ".") + 1, Len(Para))
                If InStr(1, Para, ".") <> 0 Then
                    B = Mid(Para, 1, InStr(1, Para, ".") - 1)
                    Para = Mid(Para, InStr(1, Para, ".") + 1, Len(Para))
                    If InStr(1, Para, ".") <> 0 Then
                        C = Mid(Para, 1, InStr(1, Para, ".") - 1)
                        Para = Mid(Para, InStr(1, Para, ".") + 1, Len(Para))
                        If InStr(1, Para, ".") <> 0 Then
                            D = Mid(Para, 1, InStr(1, Para, ".") - 1)
                        Else
                            D = Para
                        End If
                    End If
                End If
            End If

            ' Only the shape is checked, not whether the parts are numbers, so a name such as
            ' "a.b.c.d", or anything with more parts, is also returned unchanged.
            If Trim(A) <> "" And Trim(B) <> "" And Trim(C) <> "" And Trim(D) <> "" Then
                Convertir_IP = Ip
                Exit Function
            End If


            Dim IP_Nuevo As String
            Dim Tick_Actual As Double
            Tick_Actual = GetTickCount()
            ' Within 5000 ms of the last lookup of the same name, its result is reused without
            ' pinging.
            If (Tick_Actual - Anterior_Tick_Dyndns) < 5000 And Ip = Anterior_Host_Dyndns Then
                IP_Nuevo = Anterior_IP_Dyndns
            Else
                Para = ""
                pingSender.HostName = Ip
                If pingSender.Open() = True Then
                    Dim Respuesta As Integer
                    Respuesta = pingSender.Ping()
                    If Respuesta <> -1 Then
                        Para = pingSender.IPRem
                    Else
                        Para = ""
                    End If
                    pingSender.Close()
                End If
                ' The reply text is cut at the first ":". When there is no ":" (a failed open or
                ' ping leaves Para empty), Mid gets a negative length and raises, so the handler
                ' returns "" and the cache tick is not updated.
                IP_Nuevo = Mid(Para, 1, InStr(1, Para, ":") - 1)
                Anterior_Tick_Dyndns = GetTickCount()
                Anterior_Host_Dyndns = Ip
            End If
            ' The resolved address is stored even when it comes from the cache, so it stays paired
            ' with Anterior_Host_Dyndns.
            Anterior_IP_Dyndns = IP_Nuevo
            Convertir_IP = IP_Nuevo
            Exit Function
Error_Handler:
            Convertir_IP = ""
        End Function

        ''' <summary>
        ''' Busy-waits for the given number of seconds, compared with DateDiff in whole seconds,
        ''' while pumping UI messages; zero returns at once.
        ''' </summary>
        Sub Esperar(ByVal Segundos As Long)
            Dim INICIO As DateTime
            If Segundos = 0 Then Exit Sub
            INICIO = Now()
            While Math.Abs(DateDiff("s", Now(), INICIO)) < Segundos
                ' Because messages are pumped, other UI handlers can run during the wait,
                ' including ones that use the same shared connection.
                DoEvents()
            End While

        End Sub

        Sub DoEvents()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>
        ''' Shows the description and number of the current Err, so it is meant to be called from an
        ''' error handler before Err is cleared; Texto becomes the box title and nothing is
        ''' returned.
        ''' </summary>
        Function Visualizar_Error(ByVal Texto) As String
            On Error Resume Next
            MsgBox(Err.Description & " " & Err.Number, MsgBoxStyle.OkOnly, Texto)
        End Function

        ''' <summary>
        ''' Reads the bit text from the right, so "0101" adds 1 and 4, giving 5; any character other
        ''' than "1" counts as zero.
        ''' </summary>
        Function Pasar_Bits_A_Numero(ByVal Texto As String) As Long
            Dim ELemento As Integer
            Dim RESULTADO As Long
            RESULTADO = 0
            Dim MIPOS As Integer
            Dim TEXTOS As String
            TEXTOS = Texto
            ELemento = 0

            For MIPOS = 1 To Len(TEXTOS)
                If Right(TEXTOS, 1) = "1" Then
                    RESULTADO = RESULTADO + (2 ^ ELemento)
                End If
                TEXTOS = Left(TEXTOS, Len(TEXTOS) - 1)
                ELemento = ELemento + 1
            Next MIPOS

            Pasar_Bits_A_Numero = RESULTADO
        End Function

        ''' <summary>
        ''' Emits bits from weight 8 down and stops once the rest is zero, then pads the right with
        ''' zeros: 4 gives "01", padded to "0100", and 0 gives "0000".
        ''' </summary>
        Function Pasar_Ascii_a_4_Bits(ByVal Numero) As String
            Dim INUMERO As Integer
            Dim ESCALON As Integer
            Dim SNX As String
            INUMERO = Numero
            SNX = ""
            ESCALON = 8
            Do While INUMERO > 0
                If INUMERO >= ESCALON Then
                    SNX = SNX & "1"
                    INUMERO = INUMERO - ESCALON
                Else
                    SNX = SNX & "0"
                End If
                ESCALON = ESCALON / 2
            Loop
            If Len(SNX) < 4 Then
                SNX = Left(SNX & "00000000", 4)
            End If
            Pasar_Ascii_a_4_Bits = SNX
        End Function

        ''' <summary>
        ''' Same method as the 4-bit version from weight 128: 65 gives "01000001".
        ''' </summary>
        Function Pasar_Ascii_a_8_Bits(ByVal Numero) As String
            Dim INUMERO As Integer
            Dim ESCALON As Integer
            Dim SNX As String
            INUMERO = Numero
            SNX = ""
            ESCALON = 128
            Do While INUMERO > 0
                If INUMERO >= ESCALON Then
                    SNX = SNX & "1"
                    INUMERO = INUMERO - ESCALON
                Else
                    SNX = SNX & "0"
                End If
                ESCALON = ESCALON / 2
            Loop
            If Len(SNX) < 8 Then
                SNX = Left(SNX & "00000000", 8)
            End If
            Pasar_Ascii_a_8_Bits = SNX
        End Function

        ''' <summary>
        ''' Same method from weight 32768, padded to 16 characters: 256 gives "0000000100000000".
        ''' </summary>
        Function Pasar_Ascii_a_16_Bits(ByVal Numero) As String
            Dim INUMERO As Integer
            Dim ESCALON As Long
            Dim SNX As String
            INUMERO = Numero
            SNX = ""
            ESCALON = 32768
            Do While INUMERO > 0
                If INUMERO >= ESCALON Then
                    SNX = SNX & "1"
                    INUMERO = INUMERO - ESCALON
                Else
                    SNX = SNX & "0"
                End If
                ESCALON = ESCALON / 2
            Loop
            If Len(SNX) < 16 Then
                SNX = Left(SNX & "0000000000000000", 16)
            End If
            Pasar_Ascii_a_16_Bits = SNX
        End Function

        ''' <summary>
        ''' Expands each uppercase hex digit to four bits: "A5" gives "10100101". Any other
        ''' character, lowercase included, adds nothing.
        ''' </summary>
        Function Pasar_A_Binario(ByVal Serie As String) As String
            Dim SNread As String
            Dim SNwork As String
            Dim SNX As String
            SNread = Serie
            SNwork = ""
            Do While Len(SNread) >= 1
                SNX = Left(SNread, 1)
                If SNX = "0" Then SNwork = SNwork & "0000"
                If SNX = "1" Then SNwork = SNwork & "0001"
                If SNX = "2" Then SNwork = SNwork & "0010"
                If SNX = "3" Then SNwork = SNwork & "0011"
                If SNX = "4" Then SNwork = SNwork & "0100"
                If SNX = "5" Then SNwork = SNwork & "0101"
                If SNX = "6" Then SNwork = SNwork & "0110"
                If SNX = "7" Then SNwork = SNwork & "0111"
                If SNX = "8" Then SNwork = SNwork & "1000"
                If SNX = "9" Then SNwork = SNwork & "1001"
                If SNX = "A" Then SNwork = SNwork & "1010"
                If SNX = "B" Then SNwork = SNwork & "1011"
                If SNX = "C" Then SNwork = SNwork & "1100"
                If SNX = "D" Then SNwork = SNwork & "1101"
                If SNX = "E" Then SNwork = SNwork & "1110"
                If SNX = "F" Then SNwork = SNwork & "1111"
                SNread = Right(SNread, Len(SNread) - 1)
            Loop
            Pasar_A_Binario = SNwork
        End Function

        ''' <summary>
        ''' Converts pairs of hex digits into characters: "41" becomes Chr(65), "A". A trailing odd
        ''' digit is dropped, and an unknown digit counts as zero.
        ''' </summary>
        Function Pasar_A_Caracter(ByVal Serie As String) As String
            Dim Entero As Integer
            Dim Primera As String
            Dim SNread As String
            Dim SNwork As String
            Dim SNX As String
            Dim SNY As String
            SNread = Serie
            SNwork = ""
            Do While Len(SNread) >= 2
                SNX = Left(SNread, 2)
                Primera = Left(SNX, 1)
                SNY = Right(SNX, 1)
                Entero = 0
                If Primera = "0" Then Entero = 0
                If Primera = "1" Then Entero = 16
                If Primera = "2" Then Entero = 32
                If Primera = "3" Then Entero = 48
                If Primera = "4" Then Entero = 64
                If Primera = "5" Then Entero = 80
                If Primera = "6" Then Entero = 96
                If Primera = "7" Then Entero = 112
                If Primera = "8" Then Entero = 128
                If Primera = "9" Then Entero = 144
                If Primera = "A" Then Entero = 160
                If Primera = "B" Then Entero = 176
                If Primera = "C" Then Entero = 192
                If Primera = "D" Then Entero = 208
                If Primera = "E" Then Entero = 224
                If Primera = "F" Then Entero = 240
                If SNY = "1" Then Entero = Entero + 1
                If SNY = "2" Then Entero = Entero + 2
                If SNY = "3" Then Entero = Entero + 3
                If SNY = "4" Then Entero = Entero + 4
                If SNY = "5" Then Entero = Entero + 5
                If SNY = "6" Then Entero = Entero + 6
                If SNY = "7" Then Entero = Entero + 7
                If SNY = "8" Then Entero = Entero + 8
                If SNY = "9" Then Entero = Entero + 9
                If SNY = "A" Then Entero = Entero + 10
                If SNY = "B" Then Entero = Entero + 11
                If SNY = "C" Then Entero = Entero + 12
                If SNY = "D" Then Entero = Entero + 13
                If SNY = "E" Then Entero = Entero + 14
                If SNY = "F" Then Entero = Entero + 15
                SNwork = SNwork & Chr(Entero)
                If SNX = "0000" Then SNwork = SNwork & "0"
                SNread = Right(SNread, Len(SNread) - 2)
            Loop
            Pasar_A_Caracter = SNwork
        End Function

        ''' <summary>
        ''' Converts each group of four bits into a hex digit: "10100101" gives "A5". Leftover bits
        ''' at the end are dropped, and a group that is not pure 0/1 adds nothing.
        ''' </summary>
        Function Pasar_A_Hex(ByVal Serie As String) As String
            Dim SNread As String
            Dim SNwork As String
            Dim SNX As String
            SNread = Serie
            SNwork = ""
            Do While Len(SNread) >= 4
                SNX = Left(SNread, 4)
                If SNX = "0000" Then SNwork = SNwork & "0"
                If SNX = "0001" Then SNwork = SNwork & "1"
                If SNX = "0010" Then SNwork = SNwork & "2"
                If SNX = "0011" Then SNwork = SNwork & "3"
                If SNX = "0100" Then SNwork = SNwork & "4"
                If SNX = "0101" Then SNwork = SNwork & "5"
                If SNX = "0110" Then SNwork = SNwork & "6"
                If SNX = "0111" Then SNwork = SNwork & "7"
                If SNX = "1000" Then SNwork = SNwork & "8"
                If SNX = "1001" Then SNwork = SNwork & "9"
                If SNX = "1010" Then SNwork = SNwork & "A"
                If SNX = "1011" Then SNwork = SNwork & "B"
                If SNX = "1100" Then SNwork = SNwork & "C"
                If SNX = "1101" Then SNwork = SNwork & "D"
                If SNX = "1110" Then SNwork = SNwork & "E"
                If SNX = "1111" Then SNwork = SNwork & "F"
                SNread = Right(SNread, Len(SNread) - 4)
            Loop
            Pasar_A_Hex = SNwork
        End Function

        ''' <summary>
        ''' Parses a number written with "," as the decimal mark and "." as the thousands mark;
        ''' DBNull and empty text give 0.
        ''' </summary>
        Function Valor(ByVal Texto) As Double
            Dim Tamano As Integer
            If IsDBNull(Texto) Then Texto = ""
            Tamano = Len(Texto)
            If Tamano = 0 Then
                Valor = 0
                Exit Function
            End If
            ' "1.234,56" becomes "1 234.56", and Val skips the blank to give 1234.56; if Val fails
            ' the result stays 0.
            Texto = Replace(Texto, ".", " ")
            Texto = Replace(Texto, ",", ".")

            On Error Resume Next
            Valor = Val(Texto)

        End Function

        ''' <summary>
        ''' Reads one INI value into a 255-character buffer, so longer values are cut off.
        ''' </summary>
        Function LeeINI(ByVal Archivo As String, ByVal Seccion As String, ByVal Clave As String, ByVal porDefecto As String) As String
            Dim cadena As String
            Dim resul As Int32
            cadena = New String(Chr(0), 255)
            resul = GetPrivateProfileString(Seccion, Clave, porDefecto, cadena, Len(cadena), Archivo)
            ' A missing key makes the API copy the default and return its length; 0 means the
            ' value and the default were both empty, and porDefecto is returned in that case too.
            If resul = 0 Then
                LeeINI = porDefecto
            Else
                LeeINI = Left(cadena, resul)
            End If
        End Function

        ''' <summary>
        ''' The API result is kept but not checked, so a failed write goes unnoticed by callers.
        ''' </summary>
        Sub GrabaINI(ByVal Archivo As String, ByVal Seccion As String, ByVal Clave As String, ByVal Text As String)
            Dim resul As Int32
            resul = WritePrivateProfileString(Seccion, Clave, Text, Archivo)
        End Sub

        ''' <summary>
        ''' Meant to be paired with Flecha, which restores the arrow cursor after a long operation.
        ''' </summary>
        Sub Reloj(ByVal Formulario As System.Windows.Forms.Form)
            Formulario.Cursor = Cursors.WaitCursor
        End Sub

        Sub Flecha(ByVal Formulario As System.Windows.Forms.Form)

            Formulario.Cursor = Cursors.Arrow
        End Sub

        ''' <summary>
        ''' Maps each character to a byte with Asc, encrypts the byte array with Aes128E, and maps
        ''' the result back to characters with Chr, so the ciphertext travels as a string of the
        ''' same code page. Empty text becomes an empty array.
        ''' </summary>
        Function Encriptar(ByVal Texto As String) As String
            Dim Numeros() As Byte = Nothing
            Dim Totales() As Byte = Nothing
            Dim Aes As New Aes128E.Aes128E
            Dim Caracteres As String
            Dim X As Double
            Caracteres = ""
            X = Len(Texto) - 1
            ReDim Numeros(X)
            For I = 0 To X
                Numeros(I) = Asc(Mid(Texto, I + 1, 1))
            Next
            Totales = Aes.Encriptar(Numeros)
            For I = 0 To Totales.Count - 1
                Caracteres = Caracteres & Chr(Totales(I))
            Next
            Encriptar = Caracteres
        End Function

        ''' <summary>
        ''' Mirror of Encriptar: characters become bytes with Asc, Aes128E decrypts them, and Chr
        ''' rebuilds the text.
        ''' </summary>
        Function Desencriptar(ByVal Texto As String) As String
            Dim Numeros() As Byte = Nothing
            Dim Totales() As Byte = Nothing
            Dim Aes As New Aes128E.Aes128E
            Dim Caracteres As String
            Dim X As Double
            Caracteres = ""
            X = Len(Texto) - 1
            ReDim Numeros(X)
            For I As Integer = 0 To X
                Numeros(I) = Asc(Mid(Texto, I + 1, 1))
            Next
            Totales = Aes.Desencriptar(Numeros)
            For I = 0 To Totales.Count - 1
                Caracteres = Caracteres & Chr(Totales(I))
            Next
            Desencriptar = Caracteres
        End Function

        ''' <summary>
        ''' Set by Abrir_Puerto_IP when both connect attempts fail, and read by Leer_Datos_IP right
        ''' after the call.
        ''' </summary>
        Public Sw_Error_Abrir_Puerto As Boolean
        ''' <summary>
        ''' Outcome of the last Grabar_Bloque: cleared at the start, and set on a device error, on
        ''' 50 failed attempts or after repeated exceptions.
        ''' </summary>
        Public Error_Grabar_Datos As Boolean
        ''' <summary>
        ''' The single connection shared by reads and writes; Abrir_Puerto_IP may replace it with a
        ''' new instance.
        ''' </summary>
        Public tcpClient01 As New System.Net.Sockets.TcpClient()

    Public Sub Grabar_Bloque(ByVal IP As String, ByVal Puerto As Integer, ByVal Numero_Bloque As Double, ByVal Codigo_Seguridad As String, ByVal Codigo_Comunicacion As String, ByVal Bloque As String)
        On Error GoTo Error_Handler
        Error_Grabar_Datos = False
        Dim Contador_Errores As Integer = 0
        Dim Bloque_Escribir() As System.Byte
        Dim Bloque_Leido() As System.Byte
        Dim Bloque_Escribir_Chr As String
        Dim Bloque_Leido_Chr As String
        Dim Instruccion As String
        Dim Fase As String = "01"
        Fase = "06"
        Dim Reintentos As Integer
        Dim Linea As String
        Dim Linea1 As String
        Dim i As Integer

        Reintentos = 0
Reintentar:
        Fase = "07"
        Contador_Errores = 0
        Fase = "08"
        ' For Numero_Bloque 7 and a Bloque of "@VWxyz", the "@VW" branch sends "@VW" plus the
        ' codes, "/00007/" and "xyz"; any other Bloque is appended whole after "@EA", the codes
        ' and "00007".
        Instruccion = "@EA" & Codigo_Seguridad & Codigo_Comunicacion & Format(Numero_Bloque, "00000") & Bloque
        If Mid(Bloque, 1, 3) = "@VW" Then Instruccion = Mid(Bloque, 1, 3) & Codigo_Seguridad & Codigo_Comunicacion & "/" & Format(Numero_Bloque, "00000") & "/" & Mid(Bloque, 4, Len(Bloque))
        Bloque_Escribir = System.Text.Encoding.Default.GetBytes(Instruccion)
        Fase = "09"
        Fase = "10"
        ' Grabar_Datos has no handler, so exceptions from it come to the handler below, which
        ' reruns this call.
        Bloque_Leido = Grabar_Datos(IP, Puerto, Instruccion)

        Fase = "11"
        Bloque_Escribir_Chr = System.Text.Encoding.Default.GetString(Bloque_Escribir)
        Bloque_Leido_Chr = System.Text.Encoding.Default.GetString(Bloque_Leido)
        Dim Mensaje_Error As String
        Fase = "12"
        Fase = "13"
        ' Only @E1 to @E3 stop at once; @E4 to @E6, and the 76-space reply given when nothing
        ' arrives, fall to the OK check and are retried.
        If Mid(Bloque_Leido_Chr, 1, 3) = "@E1" Then
            Error_Grabar_Datos = True
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Error en código de comunicación"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Erreur code communication"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Error on communication code"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque_Leido_Chr, 1, 3) = "@E2" Then
            Error_Grabar_Datos = True
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Error en código de seguridad"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Erreur code sécurité"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Error on security code"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Mid(Bloque_Leido_Chr, 1, 3) = "@E3" Then
            Error_Grabar_Datos = True
            If CLAVE_IDIOMA = "ES" Then Mensaje_Error = "Orden incorrecta"
            If CLAVE_IDIOMA = "FR" Then Mensaje_Error = "Ordre incorrecte"
            If CLAVE_IDIOMA = "EN" Then Mensaje_Error = "Incorrect order"
            MsgBox(Mensaje_Error, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "ADIPbk99")
            Exit Sub
        ElseIf Not (Mid(Bloque_Leido_Chr, 21, 2) = "OK") And Not (Mid(Bloque_Leido_Chr, 1, 2) = "OK") Then
            Fase = "14"
            Reintentos = Reintentos + 1
            Fase = "15"
            ' The counter is kept across GoTo passes, so at most 50 commands are sent before the
            ' hex dump is shown.
            If Reintentos < 50 Then
                'Salto sin Error
                GoTo Reintentar
            Else
                Fase = "16"
                Linea = ""
                Linea1 = ""
                ' Each character's code is written in hex without padding and joined with ".", so
                ' "@" followed by a line feed gives "40.A"; the dump shows the plain command and
                ' the decrypted reply.
                For i = 1 To Len(Bloque_Escribir_Chr)
                    If Trim(Linea) <> "" Then Linea = Linea & "."
                    Linea = Linea & Hex(Asc(Mid(Bloque_Escribir_Chr, i, 1)))
                Next i
                For i = 1 To Len(Bloque_Leido_Chr)
                    If Trim(Linea1) <> "" Then Linea1 = Linea1 & "."
                    Linea1 = Linea1 & Hex(Asc(Mid(Bloque_Leido_Chr, i, 1)))
                Next i

                Fase = "17"
                MsgBox("Error in " & vbLf & "DEBUG S: " & Linea & vbLf & "DEBUG R: " & Linea1, MsgBoxStyle.Question, "Block - " & Numero_Bloque)
                Fase = "18"
                Error_Grabar_Datos = True
            End If
        End If
        Fase = "19"
        Exit Sub
Error_Handler:
        ' Contador_Errores is reset at Reintentar, so each send attempt gets its own 14 retries,
        ' one second apart, before the error is shown.
        Contador_Errores = Contador_Errores + 1
        If Contador_Errores < 15 Then
            Call Esperar(1)
            Resume
        Else
            Error_Grabar_Datos = True
            Call Visualizar_Error("ElaNetF  Write_Process: " & Fase)
        End If
    End Sub


    Function Grabar_Datos(ByVal IP As String, ByVal Puerto As Integer, ByVal Mensaje_Datos As String) As Byte()
        Grabar_Datos = Grabar_Datos_IP(IP, Puerto, Mensaje_Datos)

    End Function

    ''' <summary>
    ''' Sends one encrypted write command and returns the 32-byte decrypted reply. When nothing
    ''' arrives within the polling window it returns 76 spaces instead.
    ''' </summary>
    Function Grabar_Datos_IP(ByVal IP As String, ByVal Puerto As Integer, ByVal Mensaje_Datos As String) As Byte()
        ' Default result of 76 spaces, returned when the stream cannot both read and write or when
        ' no reply arrives.
        Dim Dat() As Byte = Encoding.Default.GetBytes(Space(76))
        Dim NET As NetworkStream
        Dim DatosT() As Byte
        Dim RespuestaT() As Byte
        Dim Respuesta As String
        Dim Intentos As Integer
        Dim Espera As Double
        Dim Leidos, Parte As Integer
        ' The address is used as given, with no name lookup, unlike the read path.
        Call Abrir_Puerto_IP(IP, Puerto)

        Mensaje_Datos = Encriptar(Mensaje_Datos)
        NET = tcpClient01.GetStream()

        If NET.CanWrite = True And NET.CanRead = True Then
            DatosT = Encoding.Default.GetBytes(Mensaje_Datos)
            NET.Write(DatosT, 0, DatosT.Length)
            ReDim RespuestaT(31)
            Intentos = 0
            Espera = 0
            ' Polls with sleeps growing by 10 ms: 10, 20, up to 1000 ms on the 100th pass, so it
            ' gives up after about 50.5 seconds in all.
            Do
                Intentos = Intentos + 1
                If Intentos > 100 Then GoTo Salir
                Espera = Espera + 10
                If Espera > 1000 Then Espera = 1000
                If Espera Then System.Threading.Thread.Sleep(Espera)
                If NET.DataAvailable Then Exit Do
            Loop

            ' 32 bytes is two 16-byte AES blocks, read until all of them have arrived.
            Leidos = 0
            Do
                Parte = NET.Read(RespuestaT, Leidos, 32 - Leidos)
                Leidos = Leidos + Parte
            Loop While Parte > 0 And Leidos < 32
            ' The full 32-byte buffer is decrypted even if the connection closed early, with the
            ' missing bytes left as zeros.
            Respuesta = System.Text.Encoding.Default.GetString(RespuestaT)

            Respuesta = Desencriptar(Respuesta)

            RespuestaT = Encoding.Default.GetBytes(Respuesta)
            Dat = RespuestaT
        End If

' Reached both after a reply and when polling ran out; in the second case Dat still holds the
' spaces.
Salir:
        Grabar_Datos_IP = Dat
    End Function

End Module
