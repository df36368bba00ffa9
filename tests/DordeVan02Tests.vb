Imports System.Text

Public Class DordeVan02Tests
    Private Const Vacio As String = "00000000000000000000FFFF255"

    ''' <summary>Settings for the export against the stand-in of the Banco, in English.</summary>
    Private Sub Preparar(ByVal Banco As Banco, ByVal Modo As String, ByVal ParamArray Filas As String())
        Banco.Ini("AdipBK.INI", "[SETUP]", "LANG=EN", "[LOAD]", "IP1=127", "IP2=0", "IP3=0", "IP4=1", "PORT=" & Banco.Puerto, "CS=00000000", "CC=0000", "FILEUSR=users.csv", "TAGCODE=" & Modo)
        ' Rows are separated and ended by CR alone, in the default encoding; the rewritten file
        ' keeps this format.
        File.WriteAllText("users.csv", String.Join(vbCr, Filas) & vbCr, Encoding.Default)
    End Sub

    Private Sub Exportar(ByVal Banco As Banco)
        Using Formulario As New DordeVan02()
            Formulario.Show()
            ' The assertions that follow assume the export has finished by the time PerformClick
            ' returns.
            CType(Banco.Campo(Formulario, "cmdExportar"), Button).PerformClick()
        End Using
    End Sub

    Private Function Texto(ByVal Bytes As IEnumerable(Of Byte)) As String
        Return Encoding.Default.GetString(Bytes.ToArray())
    End Function

    <Fact>
    Public Sub Opens_with_its_settings_and_language_and_saves_them_on_close()
        Using Banco As New Banco()
            Banco.Ini("AdipBK.INI", "[SETUP]", "LANG=EN", "[LOAD]", "IP1=10", "IP2=20", "IP3=30", "IP4=40", "PORT=2000", "CS=12345678", "CC=4321", "FILEUSR=users.csv", "TAGCODE=P")
            Using Formulario As New DordeVan02()
                Formulario.Show()
                ' TextBox1 to TextBox8 hold the four address parts, the port, the security code,
                ' the communication code and the users file, in INI order.
                Assert.Equal({"10", "20", "30", "40", "2000", "12345678", "4321", "users.csv"}, Enumerable.Range(1, 8).Select(Function(N) Banco.Campo(Formulario, "TextBox" & N).Text))
                Assert.True(CType(Banco.Campo(Formulario, "rbPINCODE"), RadioButton).Checked)
                Assert.Equal("Export users from database", Formulario.Text)
                Assert.Equal("Security code:", Banco.Campo(Formulario, "Label8").Text)
                ' Only the port is changed, so finding PORT=2001 after Close shows that closing
                ' saves the settings.
                Banco.Campo(Formulario, "TextBox5").Text = "2001"
                Formulario.Close()
            End Using
            Dim Lineas As String() = File.ReadAllLines("AdipBK.INI")
            Assert.Contains("PORT=2001", Lineas)
            Assert.Contains("TAGCODE=P", Lineas)
            ' The file has a single [LOAD] header: saving replaces the section instead of adding a
            ' second one.
            Assert.Single(Lineas, "[LOAD]")
        End Using
    End Sub

    <Fact>
    Public Sub Takes_the_file_name_from_an_open_dialog()
        Using Banco As New Banco()
            Banco.Archivo = Path.Combine(Banco.Carpeta, "chosen.csv")
            File.WriteAllText(Banco.Archivo, "")
            Using Formulario As New DordeVan02()
                Formulario.Show()
                ' Button1 opens the dialog that Banco's timer fills with Archivo and confirms; the
                ' full path must then appear in TextBox8.
                CType(Banco.Campo(Formulario, "Button1"), Button).PerformClick()
                Assert.Equal(Banco.Archivo, Banco.Campo(Formulario, "TextBox8").Text)
            End Using
            Assert.Equal({"OpenFileDialog"}, Banco.Dialogos)
        End Using
    End Sub

    <Fact>
    Public Sub Exports_users_into_the_controller_and_rewrites_the_file_with_cleaned_codes()
        Using Banco As New Banco()
            ' Bob's code q1q2 is not hex and Bob has no window. User 300 needs slots past the
            ' first block of each table.
            Preparar(Banco, "T", "1;Ana Pérez;12ab;3;01/02/2024;08:30;31/12/2025;18:00;12;7", "2;Bob;q1q2;5;", "300;Carl;1234;32;")
            Banco.Arrancar()
            Exportar(Banco)
            ' Exactly two boxes appear, the confirmation and the success message, so no row was
            ' rejected.
            Assert.Equal({"Are you sure to do the export?", "Operation successfull"}, Banco.Mensajes)

            ' The windows, read back through @VR: user 2 sent none.
            Dim Ventana As String = ""
            Leer_Bloque("127.0.0.1", Banco.Puerto, 1, "00000000", "0000", Ventana, "V")
            ' The dates 01/02/2024 08:30 and 31/12/2025 18:00 become 0102240830 and 3112251800,
            ' followed by 0012 and 007. The controller pads those two fields with spaces, so their
            ' leading zeros come from the export.
            Assert.StartsWith("010224083031122518000012007", Ventana)
            Leer_Bloque("127.0.0.1", Banco.Puerto, 2, "00000000", "0000", Ventana, "V")
            Assert.StartsWith(Vacio, Ventana)
            Banco.Parar()

            ' Groups: one byte a user from block 256; names: 32 bytes from block 512; codes: 4 bytes
            ' from block 8704. User 300 is byte 43 of block 257, name 96 of block 549, code 172 of
            ' block 8708.
            Assert.Equal({3, 5, &HFF}, Banco.Bloque(256).Take(3).Select(Function(B) CInt(B)))
            ' User N takes slot N - 1: user 300 is slot 299 = 256 + 43, which is byte 43 of block
            ' 257.
            Assert.Equal(32, Banco.Bloque(257)(43))
            ' Names are uppercased and padded with spaces to 32 bytes.
            Assert.Equal("ANA PÉREZ".PadRight(32) & "BOB".PadRight(32), Texto(Banco.Bloque(512).Take(64)))
            Assert.Equal("CARL".PadRight(32), Texto(Banco.Bloque(549).Skip(96).Take(32)))
            ' Mode T turns a code into 8 hex digits padded with zeros on the left, so 12ab becomes
            ' 00 00 12 AB. Bob's q1q2 is stored as A1A2. The ninth byte belongs to user 3, who is
            ' not in the file, and keeps its 0xFF.
            Assert.Equal({0, 0, &H12, &HAB, 0, 0, &HA1, &HA2, &HFF}, Banco.Bloque(8704).Take(9).Select(Function(B) CInt(B)))
            ' User 300's code starts at slot 299 * 4 = 1196 = 4 * 256 + 172.
            Assert.Equal({0, 0, &H12, &H34}, Banco.Bloque(8708).Skip(172).Take(4).Select(Function(B) CInt(B)))

            ' The file is rewritten with the codes uppercased or replaced (12AB, A1A2) but not
            ' zero-padded, with empty fields added and the CR line ends kept.
            Assert.Equal("1;Ana Pérez;12AB;3;01/02/2024;08:30;31/12/2025;18:00;12;7;;;;;;" & vbCr & "2;Bob;A1A2;5;;;;;;;" & vbCr & "300;Carl;1234;32;;;;;;;" & vbCr, File.ReadAllText("users.csv", Encoding.Default))
        End Using
    End Sub

    <Fact>
    Public Sub Pads_a_pin_code_with_F_on_the_right()
        Using Banco As New Banco()
            Preparar(Banco, "P", "5;Dan;12;1;")
            Banco.Arrancar()
            Exportar(Banco)
            Banco.Parar()
            ' User 5's code starts at (5 - 1) * 4 = 16. In mode P the digits come first and F
            ' fills the rest, so 12 is stored as 12 FF FF FF.
            Assert.Equal({&H12, &HFF, &HFF, &HFF}, Banco.Bloque(8704).Skip(16).Take(4).Select(Function(B) CInt(B)))
        End Using
    End Sub

    <Fact>
    Public Sub Lists_a_row_with_a_wrong_group_and_leaves_the_controller_alone()
        Using Banco As New Banco()
            ' Group 40 is outside the range 1 to 32. No controller runs here; a bare listener only
            ' records whether anyone connects.
            Preparar(Banco, "T", "1;Ana;1234;3;", "2;Bob;5678;40;")
            Dim Escucha As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Banco.Puerto)
            Escucha.Start()
            Using Formulario As New DordeVan02()
                Formulario.Show()
                CType(Banco.Campo(Formulario, "cmdExportar"), Button).PerformClick()
                Dim Lista As ListView = CType(Banco.Campo(Formulario, "lvwClientes"), ListView)
                Assert.True(Lista.Visible)
                ' An error row shows the user, the field name, the bad value and the rule it
                ' broke.
                Assert.Equal({"2", "Group", "40", "Field Group wrong.(>=1 and <= 32)"}, Lista.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(S) S.Text))
                Assert.Equal(" ", Lista.Items(1).Text)
            End Using
            Assert.Equal({"Are you sure to do the export?", "Errors were found in the file"}, Banco.Mensajes)
            ' No connection was attempted, because the rows are checked before the controller is
            ' contacted.
            Assert.False(Escucha.Pending())
            Escucha.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub Reports_an_error_in_the_export_and_gives_the_dialog_back()
        Using Banco As New Banco()
            Preparar(Banco, "T", "1;Ana;1234;3;")
            Using Formulario As New DordeVan02()
                Formulario.Show()
                ' The size check trims the name; the read takes it as typed, and finds no file.
                Banco.Campo(Formulario, "TextBox8").Text = "users.csv "
                CType(Banco.Campo(Formulario, "cmdExportar"), Button).PerformClick()
                ' After the failure, the button and the close box are enabled again.
                Assert.True(Banco.Campo(Formulario, "cmdExportar").Enabled)
                Assert.True(Formulario.ControlBox)
            End Using
            Assert.Equal(2, Banco.Mensajes.Count)
            Assert.EndsWith(" Process: BK-01", Banco.Mensajes(1))
        End Using
    End Sub

    <Fact>
    Public Sub Stops_at_a_wrong_security_code_without_writing_a_block()
        Using Banco As New Banco()
            Preparar(Banco, "T", "1;Ana;1234;3;")
            ' The controller expects 11111111 while the INI sends 00000000, so every request gets
            ' the @E2 reply.
            Banco.Arrancar("11111111")
            Dim Antes As Byte() = File.ReadAllBytes(Banco.Imagen)
            Exportar(Banco)
            Banco.Parar()
            Assert.Equal({"Are you sure to do the export?", "Error on security code"}, Banco.Mensajes)
            ' The image is compared byte for byte, so nothing was written before the failed check.
            Assert.Equal(Antes, File.ReadAllBytes(Banco.Imagen))
        End Using
    End Sub
End Class
