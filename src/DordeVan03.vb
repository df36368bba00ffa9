''' <summary>
''' Reads a user table and an event log from a remote unit through Leer_Bloque, using the entered
''' address, port and two code fields, and writes them as two semicolon-separated CSV files. Load
''' fills the fields from two INI files, and FormClosing writes them back. cmdConvertir_Click
''' validates the fields, asks for confirmation, deletes existing output files and then calls
''' Leer_Datos_Central. Leer_Datos_Central disables the controls, pulls numbered blocks into
''' strings, decodes them into per-user arrays and event records, writes each requested file and,
''' unless a runtime error is raised, closes the form. CLAVE_IDIOMA chooses Spanish, French or
''' English text for the Mensaje field and for the captions set in Traducir_Formulario.
''' </summary>
Public Class DordeVan03

    ''' <summary>
    ''' Holds the text of the next message box. Each use resets it to "" before choosing the ES, FR
    ''' or EN wording, so any other CLAVE_IDIOMA value shows an empty message.
    ''' </summary>
    Dim Mensaje As String

    ''' <summary>
    ''' Settings are saved on every close, including the close at the end of each run. Connection
    ''' fields go to ZalvinorBK.INI and file paths to Dordevan.INI, under the same keys Load reads.
    ''' </summary>
    Private Sub DordeVan03_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Values are trimmed before saving, so Load gets them back without surrounding spaces.
        GrabaINI(".\ZalvinorBK.INI", "LOAD", "IP1", Trim(TextBox1.Text)) ' grabo
        GrabaINI(".\ZalvinorBK.INI", "LOAD", "IP2", Trim(TextBox2.Text)) ' grabo
        GrabaINI(".\ZalvinorBK.INI", "LOAD", "IP3", Trim(TextBox3.Text)) ' grabo
        GrabaINI(".\ZalvinorBK.INI", "LOAD", "IP4", Trim(TextBox4.Text)) ' grabo
        GrabaINI(".\ZalvinorBK.INI", "LOAD", "PORT", Trim(TextBox5.Text)) ' grabo
        GrabaINI(".\ZalvinorBK.INI", "LOAD", "CS", Trim(TextBox6.Text)) ' grabo
        GrabaINI(".\ZalvinorBK.INI", "LOAD", "CC", Trim(TextBox7.Text)) ' grabo
        GrabaINI(".\Dordevan.INI", "LOAD", "FILE", Trim(TextBox8.Text)) ' grabo
        GrabaINI(".\Dordevan.INI", "LOAD", "FILEE", Trim(TextBox9.Text)) ' grabo

    End Sub

    ''' <summary>
    ''' Hides the progress bar and clears the status label until a run starts, then fills the
    ''' connection and path fields from the two INI files.
    ''' </summary>
    Private Sub DordeVan03_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Barra2.Visible = False
        Label4.Text = ""


        TextBox1.Text = LeeINI(".\ZalvinorBK.ini", "LOAD", "IP1", "192")
        TextBox2.Text = LeeINI(".\ZalvinorBK.ini", "LOAD", "IP2", "168")
        TextBox3.Text = LeeINI(".\ZalvinorBK.ini", "LOAD", "IP3", "1")
        TextBox4.Text = LeeINI(".\ZalvinorBK.ini", "LOAD", "IP4", "123")
        TextBox5.Text = LeeINI(".\ZalvinorBK.ini", "LOAD", "PORT", "19123")
        TextBox6.Text = LeeINI(".\ZalvinorBK.ini", "LOAD", "CS", "00000000")
        TextBox7.Text = LeeINI(".\ZalvinorBK.ini", "LOAD", "CC", "0000")
        TextBox8.Text = LeeINI(".\Dordevan.ini", "LOAD", "FILE", "C:\users.csv")
        TextBox9.Text = LeeINI(".\Dordevan.ini", "LOAD", "FILEE", "C:\events.csv")


        ' Runs after the fields are filled, so it changes only the title, labels and tooltip and
        ' leaves the text box contents alone.
        Traducir_Formulario()
    End Sub
   
    ''' <summary>
    ''' Checks everything before anything is deleted or read. The seven connection fields must be
    ''' non-blank and are checked in order, and focus moves to the first blank one. At least one
    ''' output path is required. The user then confirms, and existing output files are deleted only
    ''' after a second confirmation.
    ''' </summary>
    Private Sub cmdConvertir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConvertir.Click
        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Debe indicar un valor"
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Indiquer une valeur"
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Must indicate a value"

        If Trim(TextBox1.Text) = "" Then
            TextBox1.Focus()
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        If Trim(TextBox2.Text) = "" Then
            TextBox2.Focus()
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        If Trim(TextBox3.Text) = "" Then
            TextBox3.Focus()
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        If Trim(TextBox4.Text) = "" Then
            TextBox4.Focus()
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        If Trim(TextBox5.Text) = "" Then
            TextBox5.Focus()
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        If Trim(TextBox6.Text) = "" Then
            TextBox6.Focus()
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        If Trim(TextBox7.Text) = "" Then
            TextBox7.Focus()
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Debe indicar un nombre de archivo"
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Indiquer nom de fichier"
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Enter file name"

        ' Both paths blank stops here. One blank path is allowed, and Leer_Datos_Central then
        ' writes only the other file.
        If Trim(TextBox8.Text) = "" And Trim(TextBox9.Text) = "" Then
            MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)
            Exit Sub
        End If

        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Está seguro de efectuar la importación?"
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Vous êtes sûr de faire l'importation?"
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Are you sure to do the import?"

        ' DefaultButton2 makes No the default, so pressing Enter cancels the import.
        If MsgBox(Mensaje, MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, Me.Name) = MsgBoxResult.No Then Exit Sub

        Dim Tamano, Tamano1 As Double
        Tamano = 0
        Tamano1 = 0


        ' FileLen raises an error for a missing file; with Resume Next the size stays 0, so the
        ' file counts as absent. This setting stays in force for the rest of this procedure,
        ' including the Kill calls.
        On Error Resume Next
        Tamano = FileLen(Trim(TextBox8.Text))

        Tamano1 = FileLen(Trim(TextBox9.Text))

        ' A zero-length file also reads as 0, so it is neither offered for overwrite nor deleted.
        ' The later FileOpen in Output mode empties it anyway.
        If Tamano <> 0 Or Tamano1 <> 0 Then
            Mensaje = ""
            If CLAVE_IDIOMA = "ES" Then Mensaje = "Ya existe un archivo con el nombre indicado, desea sobreescribirlo?"
            If CLAVE_IDIOMA = "FR" Then Mensaje = "The fichier existe déjà, voulez vous remplacer?"
            If CLAVE_IDIOMA = "EN" Then Mensaje = "The file already exists. Do you want overwrite?"


            ' Answering No cancels the whole run, even when only the events file exists, and
            ' returns focus to the users path.
            If MsgBox(Mensaje, MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo, Me.Name) = MsgBoxResult.No Then
                TextBox8.Focus()
                Exit Sub
            Else
                ' Every jump to FIN_PROCESO in Leer_Datos_Central comes before either file is
                ' opened, so a read that stops early leaves no new output at these paths.
                If Tamano <> 0 Then Kill(Trim(TextBox8.Text))
                If Tamano1 <> 0 Then Kill(Trim(TextBox9.Text))
            End If
        End If

        Leer_Datos_Central()
    End Sub
   
    Private Sub Leer_Datos_Central()
        Dim Dato, DatoS1, Codigo, Hora_Evento, DatoBIN, Datos As String
        Dim Anio, Horas As Double
        Dim ARCHIVO, i, z, j As Integer
        Dim Inicio, Mes, Dia, Minutos, Segundos As Double
        ' Sized 0 to 65536, so slots 1 to 0x10000 can be indexed directly by user number.
        Dim Nombres(65536), Usuario, Fecha_Evento, Nombre, Nivel, Evento As String
        Dim Grupos(65536) As Double
        Dim Codigos(65536), DB10F(65536), DB11F(65536), DB12F(65536), DB13F(65536), DB14F(65536), DB15F(65536) As String
        Dim Vacio As Boolean
        Dim ip, Descriptores As String
        Dim Puerto As Double
        Dim MensajeEr As String

        ' Indexed by tab position in the mode S reply. A reply with more than 100 tabs goes past
        ' the upper bound and ends the run through messagebox.
        Dim Valor_Desc(100) As String '  users

        On Error GoTo messagebox
        ' Controls stay disabled for the whole transfer because the loops call DoEvents. Both exit
        ' labels enable them again.
        Deshabilitar_Botones()

        ' MensajeEr records the last stage reached, and messagebox shows it. For example, BK-06
        ' means the error came while splitting names.
        MensajeEr = "BK-01"

        ip = Trim(TextBox1.Text) & "." & Trim(TextBox2.Text) & "." & Trim(TextBox3.Text) & "." & Trim(TextBox4.Text)
        Puerto = Valor(TextBox5.Text)

        MensajeEr = "BK-02"

        Barra2.Minimum = 0
        ' One bar step per block of the user pass: 0x100 to 0x25FF is 0x2500 = 9472 blocks.
        Barra2.Maximum = &H2500

        ' Adds 0x4000 - 0x3000 = 4096 steps for the event pass, giving 13568 in all. Mode V and S
        ' calls do not move the bar.
        If Trim(TextBox9.Text) <> "" Then Barra2.Maximum = Barra2.Maximum + &H4000 - &H3000
        Barra2.Value = 0
        Barra2.Visible = True


        MensajeEr = "BK-03"

        DatoS1 = ""

        ' The joined reply is consumed below as 0x10000 one-character groups, 0x10000 names of 32
        ' characters and 0x10000 codes of 4 characters. That is 0x250000 characters, an average of
        ' 0x100 per block.
        For z = &H100 To &H25FF


            ' The percentage uses the bar value before this block's increment, so the first block
            ' shows 0 %.
            Label4.Text = z & " / " & Format(Barra2.Value * 100 / Barra2.Maximum, "0") & " %"
            DoEvents()
            Barra2.Value = Barra2.Value + 1

            DatoBIN = ""
            Leer_Bloque(ip, Puerto, z, Trim(TextBox6.Text), Trim(TextBox7.Text), DatoBIN, "")

            If Trim(DatoBIN) = "ERROR" Or Mid(DatoBIN, 1, 2) = "@E" Then GoTo FIN_PROCESO

            DatoS1 = DatoS1 & DatoBIN

        Next


        MensajeEr = "BK-04"

        ' The group number of user n is the character code at position n, one character per user.
        For ARCHIVO = 1 To &H10000
            Inicio = ARCHIVO

            Grupos(ARCHIVO) = Asc(Mid(DatoS1, Inicio, 1))
        Next

        MensajeEr = "BK-05"

        ' Drops the 0x10000 one-byte values already copied into Grupos, so the names start at
        ' position 1.
        DatoS1 = Mid(DatoS1, &H10001, Len(DatoS1))

        MensajeEr = "BK-06"

        ' Each name takes 0x20 = 32 characters, so user 3 starts at 1 + 32*2 = 65. A trimmed name
        ' made only of character 0xFF, or only of spaces, is stored as "".
        For ARCHIVO = 1 To &H10000
            Inicio = 1 + &H20 * (ARCHIVO - 1)

            Nombres(ARCHIVO) = Trim(Mid(DatoS1, Inicio, &H20))

            Vacio = True


            For j = 1 To Len(Nombres(ARCHIVO))
                If Hex(Asc(Mid(Nombres(ARCHIVO), j, 1))) <> "FF" Then Vacio = False : Exit For
            Next j

            If Vacio = True Then Nombres(ARCHIVO) = ""

        Next

        MensajeEr = "BK-07"

        ' Skips the 0x10000 * 0x20 = 0x200000 name characters, leaving the 4-character codes at
        ' position 1.
        DatoS1 = Mid(DatoS1, &H200001, Len(DatoS1)) ' del 2097153 al


        MensajeEr = "BK-08"

        For ARCHIVO = 1 To &H10000

            Inicio = 1 + 4 * (ARCHIVO - 1)

            Datos = Mid(DatoS1, Inicio, 4)
            ' The four converted bytes are joined. A slot whose result is "FFFFFFFF" counts as
            ' unused in the mode V pass and in the users file.
            Codigos(ARCHIVO) = Pasar_A_Hex(Pasar_Ascii_a_8_Bits(Asc(Mid(Datos, 1, 1)))) & Pasar_A_Hex(Pasar_Ascii_a_8_Bits(Asc(Mid(Datos, 2, 1)))) & Pasar_A_Hex(Pasar_Ascii_a_8_Bits(Asc(Mid(Datos, 3, 1)))) & Pasar_A_Hex(Pasar_Ascii_a_8_Bits(Asc(Mid(Datos, 4, 1))))

        Next
        MensajeEr = "BK-09"

        ' Only slots 1 to 65000 get a mode V read. The users file walks the same range, so slots
        ' above 65000 appear in neither.
        For ARCHIVO = 1 To 65000

            If Codigos(ARCHIVO) <> "FFFFFFFF" Then

                DB10F(ARCHIVO) = ""
                DB11F(ARCHIVO) = ""
                DB12F(ARCHIVO) = ""
                DB13F(ARCHIVO) = ""
                DB14F(ARCHIVO) = ""
                DB15F(ARCHIVO) = ""

                Label4.Text = ARCHIVO & " / " & Format(Barra2.Value * 100 / Barra2.Maximum, "0") & " %"
                DoEvents()


                Dato = ""
                ' Mode V receives the user slot number rather than a block number.
                Leer_Bloque(ip, Puerto, ARCHIVO, Trim(TextBox6.Text), Trim(TextBox7.Text), Dato, "V")

                If Trim(Dato) = "ERROR" Or Mid(Dato, 1, 2) = "@E" Then GoTo FIN_PROCESO

                ' The reply has a fixed layout. Characters 1-6 and 11-16 are two ddmmyy dates,
                ' 7-10 and 17-20 are two hhmm times, 21-24 form a 4-character field and 25-27 a
                ' 3-character field. For example, "150324" becomes "15/03/2024", and "000000"
                ' becomes "00/00/2000" because of the fixed "20".
                DB10F(ARCHIVO) = Mid(Dato, 1, 2) & "/" & _
                                Mid(Dato, 3, 2) & "/20" & _
                                Mid(Dato, 5, 2)

                DB11F(ARCHIVO) = Mid(Dato, 7, 2) & ":" & _
                                 Mid(Dato, 9, 2)

                DB12F(ARCHIVO) = Mid(Dato, 11, 2) & "/" & _
                Mid(Dato, 13, 2) & "/20" & _
                Mid(Dato, 15, 2)

                DB13F(ARCHIVO) = Mid(Dato, 17, 2) & ":" & _
                                 Mid(Dato, 19, 2)


                DB14F(ARCHIVO) = Mid(Dato, 21, 4)

                DB15F(ARCHIVO) = Mid(Dato, 25, 3)


                'OK - todos lo archivos deben estan en blanco si corresponde!!!!
                If DB10F(ARCHIVO) = "00/00/2000" Then DB10F(ARCHIVO) = ""
                If DB11F(ARCHIVO) = "00:00" Then DB11F(ARCHIVO) = ""
                If DB12F(ARCHIVO) = "00/00/2000" Then DB12F(ARCHIVO) = ""
                If DB13F(ARCHIVO) = "00:00" Then DB13F(ARCHIVO) = ""
                If DB14F(ARCHIVO) = "FFFF" Then DB14F(ARCHIVO) = ""
                ' A value of "251" blanks the field; "250" is kept.
                If Valor(DB15F(ARCHIVO)) > 250 Then DB15F(ARCHIVO) = ""
                ' For slots above 16000, the last two fields are always written blank, whatever
                ' the reply held.
                If ARCHIVO > 16000 Then DB14F(ARCHIVO) = "" : DB15F(ARCHIVO) = ""


            End If
        Next

        MensajeEr = "BK-10"


        '€€€€€€€€€€€€€€²€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€
        'Descriptores
        '€€€€€€€€€€€€€€²€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€

        If Trim(TextBox9.Text) <> "" Then

            ' z ends this loop at 101, and that is the number the following mode S call receives.
            For z = 0 To 100
                Valor_Desc(z) = ""

            Next

            Descriptores = ""
            Dato = ""

            Leer_Bloque(ip, Puerto, z, Trim(TextBox6.Text), Trim(TextBox7.Text), Dato, "S")

            If Trim(Dato) = "ERROR" Or Mid(Dato, 1, 2) = "@E" Then GoTo FIN_PROCESO

            ' Only the text before the first line feed is kept. With no line feed, the whole reply
            ' is used.
            For i = 1 To Len(Dato)
                If Mid(Dato, i, 1) = vbLf Then Exit For
                Descriptores = Descriptores & Mid(Dato, i, 1)
            Next


            ' Fields go to Valor_Desc by position. For x<TAB>A<TAB>B, slot 0 gets x, slot 1 A and
            ' slot 2 B. Two tabs in a row leave an empty slot.
            z = 0

            For i = 1 To Len(Descriptores)
                If Mid(Descriptores, i, 1) = vbTab Then
                    z = z + 1
                Else
                    Valor_Desc(z) = Valor_Desc(z) & Mid(Descriptores, i, 1)
                End If
            Next

            For z = 0 To 100

                Valor_Desc(z) = Trim(Valor_Desc(z))

                Vacio = True

                For j = 1 To Len(Valor_Desc(z))
                    If Hex(Asc(Mid(Valor_Desc(z), j, 1))) <> "FF" Then Vacio = False : Exit For
                Next j

                If Vacio = True Then Valor_Desc(z) = ""
            Next


            ' Slot 0 holds whatever came before the first tab and is cleared, so the usable
            ' entries start at 1.
            Valor_Desc(0) = ""

            DatoBIN = ""

            ' The 4096 blocks are appended into DatoBIN. Decoding below takes 0x20000 records of 8
            ' characters, 0x100000 characters, an average of 0x100 per block.
            For z = &H3000 To &H4000 - 1

                Label4.Text = z & " / " & Format(Barra2.Value * 100 / Barra2.Maximum, "0") & " %"
                DoEvents()

                Barra2.Value = Barra2.Value + 1

                Dato = ""
                Leer_Bloque(ip, Puerto, z, Trim(TextBox6.Text), Trim(TextBox7.Text), Dato, "")

                If Trim(Dato) = "ERROR" Or Mid(Dato, 1, 2) = "@E" Then GoTo FIN_PROCESO

                DatoBIN = DatoBIN & Dato
            Next

            MensajeEr = "BK-80"

            ' From here on, ARCHIVO is a file number from FreeFile rather than a loop counter.
            ARCHIVO = FreeFile()
            FileOpen(ARCHIVO, TextBox9.Text, OpenMode.Output)

            For z = 1 To &H20000

                Usuario = ""
                Nombre = ""
                Fecha_Evento = ""
                Hora_Evento = ""
                Nivel = ""
                Evento = ""

                ' Record z starts at 1 + 8*(z-1), so record 2 begins at character 9. A record
                ' whose first character is 0xFF writes no line.
                Dato = Mid(DatoBIN, 1 + 8 * (z - 1), 8)

                If Hex(Asc(Mid(Dato, 1, 1))) = "FF" Then

                Else

                    DatoS1 = Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 1, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 2, 1)))

                    ' The first two bytes are split into fields of 7, 4 and 5 bits, printed below
                    ' in reverse order as Dia/Mes/Anio.
                    Anio = Pasar_Bits_A_Numero(Mid(DatoS1, 1, 7))
                    Mes = Pasar_Bits_A_Numero(Mid(DatoS1, 8, 4))
                    Dia = Pasar_Bits_A_Numero(Mid(DatoS1, 12, 5))

                    DatoS1 = Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 8, 1)))

                    ' Characters 5-8 of the bit string for byte 8 decide the branch. All ones
                    ' writes XXXXX as user and NID as event; any other value decodes a user record
                    ' whose event comes from all of byte 8.
                    If Mid(DatoS1, 5, 4) = "1111" Then

                        Usuario = "XXXXX"


                        ' Hours take 5 bits and minutes 6 bits of bytes 3-4, as in the other
                        ' branch. Seconds are written as 00, and bit 12 chooses Valor_Desc(2) when
                        ' 0 or Valor_Desc(1) when 1.
                        DatoS1 = Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 3, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 4, 1)))


                        Horas = Pasar_Bits_A_Numero(Mid(DatoS1, 1, 5))
                        Minutos = Pasar_Bits_A_Numero(Mid(DatoS1, 6, 6))

                        Segundos = 0

                        If Valor(Mid(DatoS1, 12, 1)) = 0 Then Nivel = Valor_Desc(2)
                        If Valor(Mid(DatoS1, 12, 1)) = 1 Then Nivel = Valor_Desc(1)

                        Evento = "NID"


                        ' Bytes 4-8 make a 40-character string. Characters 33-36, the first half
                        ' of byte 8, come first in Codigo, followed by characters 5-32, from the
                        ' second half of byte 4 through byte 7.
                        DatoS1 = Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 4, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 5, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 6, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 7, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 8, 1)))

                        Codigo = ""

                        Codigo = Pasar_A_Hex(Mid(DatoS1, 33, 4)) & Pasar_A_Hex(Mid(DatoS1, 5, 28))

                        Nombre = "UNKNOWN CODE: " & Codigo

                    Else

                        DatoS1 = Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 3, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 4, 1)))

                        Horas = Pasar_Bits_A_Numero(Mid(DatoS1, 1, 5))
                        Minutos = Pasar_Bits_A_Numero(Mid(DatoS1, 6, 6))

                        ' The 5-bit field is doubled, so a field value of 23 prints as 46 seconds.
                        Segundos = Pasar_Bits_A_Numero(Mid(DatoS1, 12, 5)) * 2

                        ' Bytes 5-6 form a 16-bit user number, at most 65535, which stays inside
                        ' Nombres. Number 0 always gives an empty name because Nombres(0) is never
                        ' filled.
                        Usuario = Valor(Pasar_Bits_A_Numero(Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 5, 1))) & Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 6, 1)))))

                        Nombre = Nombres(Usuario)

                        ' Byte 7 picks a Valor_Desc entry by number. A number above 100 is outside
                        ' the array and ends the run through messagebox.
                        Nivel = Valor_Desc(Pasar_Bits_A_Numero(Pasar_Ascii_a_8_Bits(Asc(Mid(Dato, 7, 1)))))

                        ' Hex gives no leading zero, so values 0 to 15 match one-digit strings. A
                        ' value matched by none of these leaves Evento blank, and the line is
                        ' still written.
                        If Hex(Asc(Mid(Dato, 8, 1))) = "0" Then Evento = "AUT"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "1" Then Evento = "RZT"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "2" Then Evento = "RAS"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "3" Then Evento = "RAN"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "4" Then Evento = "RFE"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "5" Then Evento = "RVI"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "6" Then Evento = "RCN"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "7" Then Evento = "RCA"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "8" Then Evento = "FCN"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "9" Then Evento = "RPH"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "A" Then Evento = "RLI"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "B" Then Evento = "AUN"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "C" Then Evento = "RTT"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "D" Then Evento = "RSA"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "1D" Then Evento = "RSA"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "E" Then Evento = "RIN"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "F" Then Evento = "DES"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "10" Then Evento = "AUS"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "11" Then Evento = "RNE"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "12" Then Evento = "RAT"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "13" Then Evento = "ANC"
                        If Hex(Asc(Mid(Dato, 8, 1))) = "14" Then Evento = "RCD"
                    End If

                    ' The event date keeps a two-digit year, such as 15/03/24, while the users
                    ' file adds "20".
                    Fecha_Evento = Format(Dia, "00") & "/" & _
                            Format(Mes, "00") & "/" & _
                            Format(Anio, "00")


                    Hora_Evento = Format(Horas, "00") & ":" & _
                                Format(Minutos, "00") & ":" & _
                                Format(Segundos, "00")

                    ' Each record becomes six quoted fields joined by semicolons, for example
                    ' "12";"NAME";"15/03/24";"08:30:46";"X";"AUT".
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, Usuario)
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, Nombre)
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, Fecha_Evento)
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, Hora_Evento)
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, Nivel)
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, ControlChars.Quote)
                    Print(ARCHIVO, Evento)
                    PrintLine(ARCHIVO, ControlChars.Quote)


                End If
            Next

            MensajeEr = "BK-85"

            FileClose(ARCHIVO)

        End If


        '€€€€€€€€€€€€€€²€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€
        'Usuarios
        '€€€€€€€€€€€€€€²€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€€
        If Trim(TextBox8.Text) <> "" Then
            MensajeEr = "BK-90"

            ARCHIVO = FreeFile()
            FileOpen(ARCHIVO, TextBox8.Text, OpenMode.Output)

            ' One line per used slot: slot number, name, code, group and the six mode V fields.
            ' Unlike the events file, these fields are not quoted.
            For z = 1 To 65000

                If Codigos(z) <> "FFFFFFFF" Then

                    Print(ARCHIVO, Trim(CStr(z)))

                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(Nombres(z)))
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(Codigos(z)))
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(CStr(Grupos(z))))
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(DB10F(z)))
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(DB11F(z)))
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(DB12F(z)))
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(DB13F(z)))
                    Print(ARCHIVO, ";")
                    Print(ARCHIVO, Trim(DB14F(z)))
                    Print(ARCHIVO, ";")
                    PrintLine(ARCHIVO, Trim(DB15F(z)))


                End If
            Next


            MensajeEr = "BK-91"

            FileClose(ARCHIVO)

        End If

        If tcpClient01.Connected Then
            tcpClient01.Close()
            tcpClient01 = Nothing
        End If

        Label4.Text = ""
        Barra2.Visible = False
        Habilitar_Botones()

        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Proceso finalizado satisfatoriamente."
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Opération réussie"
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Operation successfull"

        ' After this message, execution falls through into FIN_PROCESO, so a successful run also
        ' closes the form.
        MsgBox(Mensaje, MsgBoxStyle.Information, Me.Name)

' Reached after success and after any error reply. No message is shown for an error reply, and
' Me.Close triggers FormClosing, which saves the fields.
FIN_PROCESO:

        Habilitar_Botones()

        ' Errors from here on are ignored, so a failure while closing cannot jump back into the
        ' messagebox handler.
        On Error Resume Next

        MensajeEr = "BK-99"
        Call Me.Close()
        Exit Sub

' Runtime errors land here. The title shows the error number and the last z, and the text names
' the stage. FileClose() with no argument closes every file opened with FileOpen, and the form
' stays open with its controls enabled.
messagebox:

        Habilitar_Botones()
        MsgBox(Err.Description & " Process: " & MensajeEr, MsgBoxStyle.Information, Err.Number & " " & z)
        FileClose()

    End Sub
   
    ''' <summary>
    ''' Enter moves focus through the fields in the same order that cmdConvertir_Click checks them,
    ''' ending on the start button.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox2.Focus()
    End Sub

    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox3.Focus()
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox4.Focus()
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox5.Focus()
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox6.Focus()
    End Sub

    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox6.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox7.Focus()
    End Sub

    Private Sub TextBox7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox7.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox8.Focus()
    End Sub

    Private Sub TextBox8_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox8.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        TextBox9.Focus()
    End Sub

    Private Sub TextBox9_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox9.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        cmdConvertir.Focus()
    End Sub

    ''' <summary>
    ''' Cancel leaves the users path unchanged. Whether the file exists is checked only when the run
    ''' starts.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        SaveFileDialog1.Filter = " Csv file | *.Csv"


        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBox8.Text = SaveFileDialog1.FileName
        End If

        Exit Sub
    End Sub

    ''' <summary>
    ''' Also removes the title-bar control box, so the form cannot be closed from there while
    ''' DoEvents runs inside the transfer loops.
    ''' </summary>
    Private Sub Deshabilitar_Botones()
        TextBox1.Enabled = False
        TextBox2.Enabled = False
        TextBox3.Enabled = False
        TextBox4.Enabled = False
        TextBox5.Enabled = False
        TextBox6.Enabled = False
        TextBox7.Enabled = False
        TextBox8.Enabled = False
        TextBox9.Enabled = False

        Button1.Enabled = False
        cmdConvertir.Enabled = False
        Me.ControlBox = False
        Call Reloj(Me)
    End Sub

    ''' <summary>
    ''' Reverses Deshabilitar_Botones. On a successful run it is called twice, once before the final
    ''' message and again at FIN_PROCESO.
    ''' </summary>
    Private Sub Habilitar_Botones()

        TextBox1.Enabled = True
        TextBox2.Enabled = True
        TextBox3.Enabled = True
        TextBox4.Enabled = True
        TextBox5.Enabled = True
        TextBox6.Enabled = True
        TextBox7.Enabled = True
        TextBox8.Enabled = True
        TextBox9.Enabled = True
        Button1.Enabled = True
        cmdConvertir.Enabled = True
        Me.ControlBox = True
        Call Flecha(Me)
    End Sub

    ''' <summary>
    ''' Captions change only for ES, EN or FR. Any other CLAVE_IDIOMA keeps the designer text.
    ''' </summary>
    Private Sub Traducir_Formulario()

        If CLAVE_IDIOMA = "ES" Then
            Me.Text = "Importación de usuarios y eventos a base de datos"
            Label3.Text = "IP:"
            Label5.Text = "Puerto:"
            Label1.Text = "Código de seguridad:"
            Label2.Text = "Código de comunicación:"
            Label6.Text = "Nombre del archivo de usuarios:"
            Label7.Text = "Nombre del archivo de eventos:"

            ToolTip1.SetToolTip(cmdConvertir, "Iniciar proceso")

        End If

        If CLAVE_IDIOMA = "EN" Then
            Me.Text = "Import of users and events to database"
            Label3.Text = "IP:"
            Label5.Text = "Port:"
            Label1.Text = "Security code:"
            Label2.Text = "Communication code:"
            Label6.Text = "Name of file of users:"
            Label7.Text = "Name of file of events:"

            ToolTip1.SetToolTip(cmdConvertir, "Start process")

        End If


        If CLAVE_IDIOMA = "FR" Then
            Me.Text = "Importation des utilisateurs et des événements vers la base de données"
            Label3.Text = "IP:"
            Label5.Text = "Port:"
            Label1.Text = "Code sécurité:"
            Label2.Text = "Code de communication:"
            Label6.Text = "Nom de fichier de utilisateurs:"
            Label7.Text = "Nom de fichier de événements:"


            ToolTip1.SetToolTip(cmdConvertir, "Démarrer le processus")

        End If

    End Sub

    ''' <summary>
    ''' Cancel leaves the events path unchanged. A blank events path makes Leer_Datos_Central skip
    ''' the whole events pass.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        SaveFileDialog1.Filter = " Csv file | *.Csv"


        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            TextBox9.Text = SaveFileDialog1.FileName
        End If

        Exit Sub
    End Sub
End Class
