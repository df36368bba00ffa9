Imports System.Text

Public Class DordeVan03Tests
    ''' <summary>Settings for the backup from the stand-in of the Banco, in English as DordeVan02
    ''' leaves the language.</summary>
    Private Sub Preparar(ByVal Banco As Banco)
        CLAVE_IDIOMA = "EN"
        ' The address, port and codes come from ZalvinorBK.INI, and the two output file names from
        ' Dordevan.INI.
        Banco.Ini("ZalvinorBK.INI", "[LOAD]", "IP1=127", "IP2=0", "IP3=0", "IP4=1", "PORT=" & Banco.Puerto, "CS=00000000", "CC=0000")
        Banco.Ini("Dordevan.INI", "[LOAD]", "FILE=users.csv", "FILEE=events.csv")
    End Sub

    ''' <summary>Shows the dialog, lets the test change its fields, and presses the blue button.</summary>
    Private Sub Copiar(ByVal Banco As Banco, Optional ByVal Cambiar As Action(Of Form) = Nothing)
        Using Formulario As New DordeVan03()
            Formulario.Show()
            ' Cambiar runs after Show, so its values replace the ones loaded from the INI files.
            If Cambiar IsNot Nothing Then Cambiar(Formulario)
            ' cmdConvertir starts the backup, and Banco's timer answers its confirmation box.
            CType(Banco.Campo(Formulario, "cmdConvertir"), Button).PerformClick()
        End Using
    End Sub

    Private Function Bytes(ByVal Texto As String) As Byte()
        Return Encoding.Default.GetBytes(Texto)
    End Function

    <Fact>
    Public Sub Opens_with_its_settings_and_saves_them_on_close()
        Using Banco As New Banco()
            Preparar(Banco)
            Using Formulario As New DordeVan03()
                Formulario.Show()
                ' TextBox1 to TextBox9 hold the four address parts, the port, the security code,
                ' the communication code, the users file and the events file.
                Assert.Equal({"127", "0", "0", "1", CStr(Banco.Puerto), "00000000", "0000", "users.csv", "events.csv"}, Enumerable.Range(1, 9).Select(Function(N) Banco.Campo(Formulario, "TextBox" & N).Text))
                Assert.Equal("Import of users and events to database", Formulario.Text)
                Assert.Equal("Security code:", Banco.Campo(Formulario, "Label1").Text)
                ' One field from each INI file is changed, which shows that Close writes both
                ' files.
                Banco.Campo(Formulario, "TextBox4").Text = "2"
                Banco.Campo(Formulario, "TextBox9").Text = "log.csv"
                Formulario.Close()
            End Using
            Assert.Contains("IP4=2", File.ReadAllLines("ZalvinorBK.INI"))
            Assert.Contains("FILEE=log.csv", File.ReadAllLines("Dordevan.INI"))
        End Using
    End Sub

    <Fact>
    Public Sub Takes_both_file_names_from_save_dialogs()
        Using Banco As New Banco()
            Preparar(Banco)
            Using Formulario As New DordeVan03()
                Formulario.Show()
                ' Each pair is a browse button and the field it fills. Archivo is set before each
                ' click so the timer enters that name.
                For Each Boton_Campo In {({"Button1", "TextBox8"}), ({"Button2", "TextBox9"})}
                    Banco.Archivo = Path.Combine(Banco.Carpeta, Boton_Campo(1) & ".csv")
                    CType(Banco.Campo(Formulario, Boton_Campo(0)), Button).PerformClick()
                    Assert.Equal(Banco.Archivo, Banco.Campo(Formulario, Boton_Campo(1)).Text)
                Next
            End Using
            ' Both buttons open save dialogs, since the backup writes to these files.
            Assert.Equal({"SaveFileDialog", "SaveFileDialog"}, Banco.Dialogos)
        End Using
    End Sub

    <Fact>
    Public Sub Backs_up_users_and_events_into_two_files()
        Using Banco As New Banco()
            Preparar(Banco)
            Banco.Arrancar()
            ' This first start only creates a fresh image. The bytes below are written into it,
            ' and the second start loads the result.
            Banco.Parar()
            ' Users 1 and 300: group bytes from block 256, names from block 512, codes from block
            ' 8704; user 1's time window; two level descriptors; three events from block 0x3000.
            Banco.Escribir(256 * 256, {3})
            ' User 300 takes slot 299, which is byte 43 of the second group block.
            Banco.Escribir(257 * 256 + 43, {32})
            Banco.Escribir(512 * 256, Bytes("ANA PEREZ".PadRight(32)))
            Banco.Escribir(549 * 256 + 96, Bytes("CARL".PadRight(32)))
            ' These bytes come back in users.csv as 000012AB.
            Banco.Escribir(8704 * 256, {0, 0, &H12, &HAB})
            ' User 300's code has F in its last two bytes and is written out as 1234FFFF.
            Banco.Escribir(8708 * 256 + 172, {&H12, &H34, &HFF, &HFF})
            ' User 1's window starts 27 bytes into the window area, right after user 0's.
            Banco.Escribir(&H400100 + 27, Bytes("010224083031122518000012007"))
            ' Descriptor 1 is MAIN DOOR and descriptor 2 is GARAGE; events.csv shows these names.
            Banco.Escribir(&H400000, Bytes(vbTab & "MAIN DOOR" & vbTab & "GARAGE" & vbLf))
            ' 15/03/24 08:30:20, user 1, descriptor 1, code 0 (AUT); the same day, a code with no
            ' user (byte 8 ends in 1111) read as 8 1 234567, bit 12 choosing descriptor 2; user 300,
            ' descriptor 2, code 13 (ANC).
            Banco.Escribir(&H3000 * 256, {&H30, &H6F, &H43, &HCA, 0, 1, 1, 0, &H30, &H6F, &H43, &HC1, &H23, &H45, &H67, &H8F, &H30, &H6F, &H43, &HCA, 1, 44, 2, &H13})
            Banco.Arrancar()
            Copiar(Banco)
            Assert.Equal({"Are you sure to do the import?", "Operation successfull"}, Banco.Mensajes)
            ' Only users 1 and 300 get rows, so slots left at 0xFF are skipped. User 1's window
            ' comes back as dates, times and the two padded fields. User 300's untouched window
            ' becomes six empty fields, and each line ends in CRLF.
            Assert.Equal("1;ANA PEREZ;000012AB;3;01/02/2024;08:30;31/12/2025;18:00;0012;007" & vbCrLf & "300;CARL;1234FFFF;32;;;;;;" & vbCrLf, File.ReadAllText("users.csv"))
            ' Every field is quoted. The event with no user shows XXXXX and its raw code, and
            ' descriptors are shown by name.
            Assert.Equal("""1"";""ANA PEREZ"";""15/03/24"";""08:30:20"";""MAIN DOOR"";""AUT""" & vbCrLf &
                         """XXXXX"";""UNKNOWN CODE: 81234567"";""15/03/24"";""08:30:00"";""GARAGE"";""NID""" & vbCrLf &
                         """300"";""CARL"";""15/03/24"";""08:30:20"";""GARAGE"";""ANC""" & vbCrLf, File.ReadAllText("events.csv"))
        End Using
    End Sub

    <Fact>
    Public Sub Reports_an_error_in_the_backup_and_gives_the_dialog_back()
        Using Banco As New Banco()
            Preparar(Banco)
            Banco.Arrancar()
            Using Formulario As New DordeVan03()
                Formulario.Show()
                ' The users file is placed in a folder that does not exist, so writing it fails at
                ' step BK-90.
                Banco.Campo(Formulario, "TextBox8").Text = Path.Combine("missing", "users.csv")
                ' An empty events name alone does not stop the backup; the backup stops only when
                ' both names are empty.
                Banco.Campo(Formulario, "TextBox9").Text = ""
                CType(Banco.Campo(Formulario, "cmdConvertir"), Button).PerformClick()
                Assert.True(Banco.Campo(Formulario, "cmdConvertir").Enabled)
                Assert.True(Formulario.ControlBox)
            End Using
            Assert.Equal(2, Banco.Mensajes.Count)
            Assert.EndsWith(" Process: BK-90", Banco.Mensajes(1))
        End Using
    End Sub

    <Fact>
    Public Sub Asks_for_an_empty_address_field_without_contacting_the_controller()
        Using Banco As New Banco()
            Preparar(Banco)
            Dim Escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Banco.Puerto)
            Escucha.Start()
            ' A blank address part counts as empty, and the check happens before the confirmation
            ' and before any connection.
            Copiar(Banco, Sub(F) Banco.Campo(F, "TextBox3").Text = " ")
            Assert.Equal({"Must indicate a value"}, Banco.Mensajes)
            Assert.False(Escucha.Pending())
            Escucha.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub Asks_for_a_file_name_when_both_are_empty()
        Using Banco As New Banco()
            Preparar(Banco)
            Copiar(Banco, Sub(F)
                              Banco.Campo(F, "TextBox8").Text = ""
                              Banco.Campo(F, "TextBox9").Text = ""
                          End Sub)
            ' This box is the only one: the check comes before any confirmation.
            Assert.Equal({"Enter file name"}, Banco.Mensajes)
        End Using
    End Sub

    <Fact>
    Public Sub Reports_a_controller_that_does_not_answer_and_writes_no_file()
        Using Banco As New Banco()
            Preparar(Banco)
            ' Nothing is listening on the port, because the controller was never started.
            Copiar(Banco)
            Assert.Equal({"Are you sure to do the import?", "Could not connect with the ZALVINOR"}, Banco.Mensajes)
            ' Without a connection, neither output file is created.
            Assert.False(File.Exists("users.csv"))
            Assert.False(File.Exists("events.csv"))
        End Using
    End Sub
End Class
