''' <summary>
''' Loads device connection settings and a user file path from AdipBK.ini, checks that
''' semicolon-separated user file line by line, and reports bad fields in the list view. If no line
''' fails, it rewrites the file with normalised codes and reads device blocks 256 to 9727 through
''' Leer_Bloque. It then patches each user's group, name and code bytes into those blocks, sends an
''' optional access record per user, and writes every block back through Grabar_Bloque. The global
''' CLAVE_IDIOMA picks the text of every caption and message, and Error_Grabar_Datos is checked
''' after each write. Load restores the settings and closing saves them, so the form's state carries
''' over between runs.
''' </summary>
Public Class DordeVan02
    ''' <summary>
    ''' Shared by every method that shows a message; it is reset to "" before each language choice,
    ''' so a language key other than ES, FR or EN leaves it empty.
    ''' </summary>
    Dim Mensaje As String

    ''' <summary>
    ''' Saves the eight trimmed text boxes and the code mode (T for tag code, P for PIN) under
    ''' section LOAD of AdipBK.INI in the current directory, which is the same file Load reads back.
    ''' </summary>
    Private Sub DordeVan02_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        GrabaINI(".\AdipBK.INI", "LOAD", "IP1", Trim(TextBox1.Text))
        GrabaINI(".\AdipBK.INI", "LOAD", "IP2", Trim(TextBox2.Text))
        GrabaINI(".\AdipBK.INI", "LOAD", "IP3", Trim(TextBox3.Text))
        GrabaINI(".\AdipBK.INI", "LOAD", "IP4", Trim(TextBox4.Text))
        GrabaINI(".\AdipBK.INI", "LOAD", "PORT", Trim(TextBox5.Text))
        GrabaINI(".\AdipBK.INI", "LOAD", "CS", Trim(TextBox6.Text))
        GrabaINI(".\AdipBK.INI", "LOAD", "CC", Trim(TextBox7.Text))
        GrabaINI(".\AdipBK.INI", "LOAD", "FILEUSR", Trim(TextBox8.Text))
        If rbTAGCODE.Checked = True Then
            GrabaINI(".\AdipBK.INI", "LOAD", "TAGCODE", "T")
        Else
            GrabaINI(".\AdipBK.INI", "LOAD", "TAGCODE", "P")
        End If
    End Sub

    ''' <summary>
    ''' With errors resumed, a failing INI read or control update is skipped and the rest of the
    ''' setup still runs.
    ''' </summary>
    Private Sub DordeVan02_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error Resume Next
        Ruta_App = CurDir()
        ' LANG in section SETUP defaults to FR, and an empty stored value also falls back to FR.
        CLAVE_IDIOMA = LeeINI("AdipBK.ini", "SETUP", "LANG", "FR")
        If Trim(CLAVE_IDIOMA) = "" Then
            CLAVE_IDIOMA = "FR"
        End If
        Barra2.Visible = False
        Label9.Text = ""
        TextBox1.Text = LeeINI(".\AdipBK.ini", "LOAD", "IP1", "192")
        TextBox2.Text = LeeINI(".\AdipBK.ini", "LOAD", "IP2", "168")
        TextBox3.Text = LeeINI(".\AdipBK.ini", "LOAD", "IP3", "1")
        TextBox4.Text = LeeINI(".\AdipBK.ini", "LOAD", "IP4", "123")
        TextBox5.Text = LeeINI(".\AdipBK.ini", "LOAD", "PORT", "19123")
        TextBox6.Text = LeeINI(".\AdipBK.ini", "LOAD", "CS", "00000000")
        TextBox7.Text = LeeINI(".\AdipBK.ini", "LOAD", "CC", "0000")
        TextBox8.Text = LeeINI(".\AdipBK.ini", "LOAD", "FILEUSR", "C:\dordevan.bk")
        ' Any stored TAGCODE other than exactly "T" selects PIN code mode.
        If LeeINI(".\AdipBK.ini", "LOAD", "TAGCODE", "T") = "T" Then
            rbTAGCODE.Checked = True
        Else
            rbPINCODE.Checked = True
        End If
        Traducir_Formulario()
        Iniciar_List_Clientes()
    End Sub

    ''' <summary>
    ''' Clear drops both the items and the columns, so the four columns (row, field, value,
    ''' description) are rebuilt each time and any listed errors are lost.
    ''' </summary>
    Private Sub Iniciar_List_Clientes()
        Dim Texto As String
        lvwClientes.Clear()
        lvwClientes.Sorting = System.Windows.Forms.SortOrder.None
        lvwClientes.FullRowSelect = True                ' Permite Seleccionar Toda la Línea
        lvwClientes.View = System.Windows.Forms.View.Details
        lvwClientes.GridLines = False
        lvwClientes.CheckBoxes = False
        Texto = ""
        If CLAVE_IDIOMA = "ES" Then Texto = "Línea"
        If CLAVE_IDIOMA = "FR" Then Texto = "Ligne"
        If CLAVE_IDIOMA = "EN" Then Texto = "Row"
        lvwClientes.Columns.Add(Texto, 50, System.Windows.Forms.HorizontalAlignment.Center)
        Texto = ""
        If CLAVE_IDIOMA = "ES" Then Texto = "Campo"
        If CLAVE_IDIOMA = "FR" Then Texto = "Champ"
        If CLAVE_IDIOMA = "EN" Then Texto = "Field"
        lvwClientes.Columns.Add(Texto, 50, System.Windows.Forms.HorizontalAlignment.Center)
        Texto = ""
        If CLAVE_IDIOMA = "ES" Then Texto = "Valor"
        If CLAVE_IDIOMA = "FR" Then Texto = "Valeur"
        If CLAVE_IDIOMA = "EN" Then Texto = "Value"
        lvwClientes.Columns.Add(Texto, 50, System.Windows.Forms.HorizontalAlignment.Center)
        Texto = ""
        If CLAVE_IDIOMA = "ES" Then Texto = "Descripción"
        If CLAVE_IDIOMA = "FR" Then Texto = "Description"
        If CLAVE_IDIOMA = "EN" Then Texto = "Description"
        lvwClientes.Columns.Add(Texto, 200, System.Windows.Forms.HorizontalAlignment.Left)
        ' These widths replace the ones given to Columns.Add, so the final widths are 50, 100, 100
        ' and 260.
        lvwClientes.Columns.Item(0).Width = 50
        lvwClientes.Columns.Item(1).Width = 100
        lvwClientes.Columns.Item(2).Width = 100
        lvwClientes.Columns.Item(3).Width = 260
    End Sub

    Private Sub Command1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub Grabar_Datos_Central()
        Dim Aviso As String
        ' One string per device block address; only indexes 256 to 9727 are filled and written.
        Dim Bloque(10000) As String
        Dim D As String
        Dim Vector() As String
        Dim Usu As String
        Dim Cod As String
        Dim Gru As Double
        Dim direccion As Integer
        Dim Usuario As Double
        Dim Cad As String
        Dim lisItem As ListViewItem
        Dim i As Integer
        Dim AccPer As String
        Dim DireccionNumber As Double
        Dim Posicion As Double
        Dim Vector2() As String
        Dim fichero As System.IO.StreamReader
        Dim fichero2 As System.IO.StreamWriter
        Dim ToDo As String
        Dim ENC As Boolean
        Dim TAG As String

        ' Any runtime error jumps to Salir2, which shows TAG and the current direccion, so TAG
        ' marks the phase: BK-01 checking and rewriting, BK-31 reading blocks, BK-51 writing
        ' blocks.
        On Error GoTo Salir2
        TAG = "BK-01"

        Deshabilitar_Botones()

        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Verificando estructura del fichero ..."
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Vérifier la structure de fichier ..."
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Testing the structure file ..."
        Label9.Text = Mensaje
        DoEvents()

        ToDo = ""

        ' The whole file is read with the system default encoding and then split on CR only.
        fichero = New System.IO.StreamReader(TextBox8.Text, System.Text.Encoding.Default)
        ToDo = fichero.ReadToEnd
        fichero.Close()

        Cod = ""
        ENC = False
        Vector2 = Split(ToDo, vbCr)
        For direccion = 0 To UBound(Vector2)
            ' A blank line or a line with no semicolon ends the scan, so nothing after it is
            ' checked, rewritten or sent.
            If Trim(Vector2(direccion)) = "" Then Exit For
            Vector = Split(Vector2(direccion), ";")
            If UBound(Vector) = 0 Then Exit For
            ' A line needs at least five fields (UBound 4); for example "12;Ana;A1B;3" has UBound
            ' 3 and is reported.
            If UBound(Vector) < 4 Then
                Mensaje = ""
                If CLAVE_IDIOMA = "ES" Then Mensaje = "Número de campos en la línea incorrecto.(>=4)"
                If CLAVE_IDIOMA = "FR" Then Mensaje = "Numéro de champs dans la ligne incorrect.(>=4)"
                If CLAVE_IDIOMA = "EN" Then Mensaje = "The number of fields in the row is wrong.(>=4)"
                If CLAVE_IDIOMA = "ES" Then Aviso = "Número"
                If CLAVE_IDIOMA = "FR" Then Aviso = "Numéro"
                If CLAVE_IDIOMA = "EN" Then Aviso = "Number"
                lisItem = New ListViewItem(CStr(direccion + 1))
                lisItem.SubItems.Add(Aviso)
                lisItem.SubItems.Add(CStr(UBound(Vector)))
                lisItem.SubItems.Add(Mensaje)
                lvwClientes.Items.Add(lisItem)
                ENC = True
            Else
                ' The six extra semicolons are kept in Vector2, so the indexes up to 9 used later
                ' exist even for a five-field line, and the rewritten file also carries these
                ' empty fields.
                For i = 1 To 6
                    Vector2(direccion) = Vector2(direccion) & ";"
                Next i
                Vector = Split(Vector2(direccion), ";")
                ' The checks form an ElseIf chain, so only the first failing field of a line is
                ' reported: user number 1 to 65000, then code length, then group 1 to 32.
                If ((Valor(Vector(0)) < 1) Or (Valor(Vector(0)) > 65000)) Then
                    Mensaje = ""
                    If CLAVE_IDIOMA = "ES" Then Mensaje = "Campo Usuario incorrecto.(>= 1 y <= 65000)"
                    If CLAVE_IDIOMA = "FR" Then Mensaje = "Champ Utilisateur incorrect.(>= 1 et <= 65000)"
                    If CLAVE_IDIOMA = "EN" Then Mensaje = "Field User wrong.(>= 1 and <= 65000)"
                    If CLAVE_IDIOMA = "ES" Then Aviso = "Usuario"
                    If CLAVE_IDIOMA = "FR" Then Aviso = "Utilisateur"
                    If CLAVE_IDIOMA = "EN" Then Aviso = "User"
                    lisItem = New ListViewItem(CStr(direccion + 1))
                    lisItem.SubItems.Add(Aviso)
                    lisItem.SubItems.Add(Vector(0))
                    lisItem.SubItems.Add(Mensaje)
                    lvwClientes.Items.Add(lisItem)
                    ENC = True
                ElseIf Len(Vector(2)) > 8 Then
                    Mensaje = ""
                    If CLAVE_IDIOMA = "ES" Then Mensaje = "Campo Código incorrecto.(Long <=8)"
                    If CLAVE_IDIOMA = "FR" Then Mensaje = "Champ Code incorrect.(Long <=8)"
                    If CLAVE_IDIOMA = "EN" Then Mensaje = "Field Code wrong.(Length <=8)"
                    Cod = Cod & vbLf & Mensaje
                    If CLAVE_IDIOMA = "ES" Then Aviso = "Código"
                    If CLAVE_IDIOMA = "FR" Then Aviso = "Code"
                    If CLAVE_IDIOMA = "EN" Then Aviso = "Code"
                    lisItem = New ListViewItem(CStr(direccion + 1))
                    lisItem.SubItems.Add(Aviso)
                    lisItem.SubItems.Add(Vector(2))
                    lisItem.SubItems.Add(Mensaje)
                    lvwClientes.Items.Add(lisItem)
                    ENC = True
                ElseIf ((Valor(Vector(3)) < 1) Or (Valor(Vector(3)) > 32)) Then
                    Mensaje = ""
                    If CLAVE_IDIOMA = "ES" Then Mensaje = "Campo Grupo incorrecto.(>=1 y <= 32)"
                    If CLAVE_IDIOMA = "FR" Then Mensaje = "Champ Groupe incorrect.(>=1 et <= 32)"
                    If CLAVE_IDIOMA = "EN" Then Mensaje = "Field Group wrong.(>=1 and <= 32)"
                    Cod = Cod & vbLf & Mensaje
                    If CLAVE_IDIOMA = "ES" Then Aviso = "Grupo"
                    If CLAVE_IDIOMA = "FR" Then Aviso = "Groupe"
                    If CLAVE_IDIOMA = "EN" Then Aviso = "Group"
                    lisItem = New ListViewItem(CStr(direccion + 1))
                    lisItem.SubItems.Add(Aviso)
                    lisItem.SubItems.Add(Vector(3))
                    lisItem.SubItems.Add(Mensaje)
                    lvwClientes.Items.Add(lisItem)
                    ENC = True
                End If
            End If
        Next direccion

        ' When any line failed, 20 blank rows are added and the form grows to show the list, and
        ' the method returns before the file or the device is touched.
        If ENC = True Then
            For direccion = 1 To 20
                lisItem = New ListViewItem(" ")
                lvwClientes.Items.Add(lisItem)
            Next direccion
            Me.Height = 570
            lvwClientes.Visible = True
            Label9.Text = ""
            Habilitar_Botones()
            Mensaje = ""
            If CLAVE_IDIOMA = "ES" Then Mensaje = "Se han encontrado errores en el fichero"
            If CLAVE_IDIOMA = "FR" Then Mensaje = "Ils ont trouvés erreurs dans le fichier"
            If CLAVE_IDIOMA = "EN" Then Mensaje = "Errors were found in the file"
            MsgBox(Mensaje, vbInformation, Me.Name)
            Exit Sub
        Else
            Me.Height = 324
            lvwClientes.Visible = False
        End If

        ' Renombrar archivo con datos corregidos
        Usu = TextBox8.Text & "-old"
        ' Deleting an old backup first lets the rename succeed; the renamed original is the copy
        ' Salir2 restores if the rewrite fails.
        If Dir(Usu) <> "" Then Kill(Usu)
        Rename(TextBox8.Text, Usu)
        fichero2 = New System.IO.StreamWriter(TextBox8.Text, False, System.Text.Encoding.Default)
        For direccion = 0 To UBound(Vector2)
            D = ""
            DoEvents()
            If Trim(Vector2(direccion)) = "" Then Exit For
            Vector = Split(Vector2(direccion), ";")
            If UBound(Vector) = 0 Then Exit For
            ' The rewritten code field is trimmed and upper-cased with Q replaced by A, so "q1b"
            ' is stored as "A1B"; each rewritten line ends with CR only.
            Vector(2) = Replace(UCase(Trim(Vector(2))), "Q", "A")
            For i = 0 To UBound(Vector)
                D = D & Vector(i)
                If i < UBound(Vector) Then
                    D = D & ";"
                End If
            Next i
            D = D & vbCr
            fichero2.Write(D)
        Next direccion
        fichero2.Close()

        ' The backup is removed once the new file has been closed, so later failures no longer
        ' restore it.
        If Dir(Usu) <> "" Then Kill(Usu)

        Dim ip As String
        Dim Puerto As Double

        ip = Trim(TextBox1.Text) & "." & Trim(TextBox2.Text) & "." & Trim(TextBox3.Text) & "." & Trim(TextBox4.Text) ' DIRECCION IP
        Puerto = Valor(TextBox5.Text)

        Barra2.Minimum = 0
        ' Blocks 256 to 9727 are 9472 addresses, counted once for reading and once for writing,
        ' plus one step per line in Vector2.
        Barra2.Maximum = 9472 * 2 ' Datos de Configuracion + Clave Programacion
        Barra2.Maximum = Barra2.Maximum + UBound(Vector2) + 1
        Barra2.Value = 0
        Barra2.Visible = True

        TAG = "BK-31"

        Cad = ""
        ' Every block is read before any change, because the later patches splice single bytes
        ' into the existing block text and write whole blocks back.
        For direccion = 256 To 9727        ' CONFIGURACION + CLAVE PROGRAMACION + USUARIOS
            Bloque(direccion) = ""
            Label9.Text = direccion & " / " & Format(Barra2.Value * 100 / Barra2.Maximum, "0") & " %"
            DoEvents()
            Barra2.Value = Barra2.Value + 1 ' Valor ProgressBar
            D = ""
            ' The block text comes back in D; a reply of "ERROR" or one starting with "@E" goes to
            ' Salir, which closes the form without writing anything.
            Leer_Bloque(ip, Puerto, direccion, Trim(TextBox6.Text), Trim(TextBox7.Text), D, "")
            If Trim(D) = "ERROR" Or Mid(D, 1, 2) = "@E" Then
                GoTo Salir
            Else
                Bloque(direccion) = D
            End If
        Next direccion

        ' GRABACION DE USUARIOS
        For direccion = 0 To UBound(Vector2)
            Label9.Text = "R" & " " & direccion & " / " & Format(Barra2.Value * 100 / Barra2.Maximum, "0") & " %"
            DoEvents()
            Barra2.Value = Barra2.Value + 1 ' Valor ProgressBar
            If Trim(Vector2(direccion)) = "" Then Exit For
            Vector = Split(Vector2(direccion), ";")
            If UBound(Vector) = 0 Then Exit For
            Usuario = Valor(Vector(0))
            ' The name is padded or cut to exactly 32 characters.
            Usu = Mid(Trim(Vector(1) & Space(32)), 1, 32)
            Cod = UCase(Trim(Vector(2)))
            Cod = Replace(Cod, "Q", "A")
            Gru = Valor(Vector(3))
            ' Tag mode left-pads with zeros and keeps the rightmost 8 characters, and PIN mode
            ' right-pads with F and keeps the leftmost 8; for example "A1B" becomes "00000A1B" or
            ' "A1BFFFFF".
            If rbTAGCODE.Checked = True Then
                Cod = "00000000" & Cod
                Cod = Mid(Cod, Len(Cod) - 7, 8)
            Else
                Cod = Cod & "FFFFFFFF"
                Cod = Mid(Cod, 1, 8)
            End If
            ' Group area: one byte per user, 256 users per block from block 256; user 300 goes to
            ' block 256 + 299\256 = 257 at byte 300 Mod 256 = 44, and user 256 maps to byte 256 of
            ' block 256 through the zero case.
            Cad = Chr(Gru)
            Posicion = 256 + ((Usuario - 1) \ 256)      ' BLOQUE
            DireccionNumber = Usuario Mod 256
            If DireccionNumber = 0 Then DireccionNumber = 256

            ' Replaces exactly one character at the 1-based position and keeps the rest of the
            ' block text.
            Bloque(Posicion) = Mid(Bloque(Posicion), 1, DireccionNumber - 1) & Cad & Mid(Bloque(Posicion), DireccionNumber + 1, Len(Bloque(Posicion)))

            ' Name area: 32 bytes per user, 8 users per block from block 512; user 10 goes to
            ' block 512 + 9\8 = 513, bytes (9*32+1) Mod 256 = 33 to 64.
            Cad = Mid(UCase(Usu) & Space(32), 1, 32)
            Posicion = 512 + ((Usuario - 1) \ 8)      ' BLOQUE
            DireccionNumber = ((((Usuario - 1) * 32) + 1) Mod 256)
            If DireccionNumber = 0 Then DireccionNumber = 256

            Bloque(Posicion) = Mid(Bloque(Posicion), 1, DireccionNumber - 1) & Cad & Mid(Bloque(Posicion), DireccionNumber + 32, Len(Bloque(Posicion)))

            ' The code is converted by Pasar_A_Binario, and its first 32 characters are taken in
            ' four slices of 8, each turned into one character, giving the 4 code bytes.
            Cod = Pasar_A_Binario(Cod)
            Cad = Chr(Pasar_Bits_A_Numero(Mid(Cod, 1, 8))) & Chr(Pasar_Bits_A_Numero(Mid(Cod, 9, 8))) & Chr(Pasar_Bits_A_Numero(Mid(Cod, 17, 8))) & Chr(Pasar_Bits_A_Numero(Mid(Cod, 25, 8)))

            ' Code area: 4 bytes per user, 64 users per block from block 8704; user 70 goes to
            ' block 8705, bytes 21 to 24. User 65000 lands in blocks 509, 8636 and 9719, all
            ' inside the range read earlier.
            Posicion = 8704 + ((Usuario - 1) \ 64)      ' BLOQUE
            DireccionNumber = ((((Usuario - 1) * 4) + 1) Mod 256)
            If DireccionNumber = 0 Then DireccionNumber = 256

            Bloque(Posicion) = Mid(Bloque(Posicion), 1, DireccionNumber - 1) & Cad & Mid(Bloque(Posicion), DireccionNumber + 4, Len(Bloque(Posicion)))

            ' An access record is sent only when both fields 4 and 6 parse as dates, or when field
            ' 8 or field 9 is not empty.
            If (IsDate(Vector(4)) = True And IsDate(Vector(6)) = True) Or Vector(8) <> "" Or Vector(9) <> "" Then
                ' A date that does not parse is sent as "000000"; times in fields 5 and 7 lose
                ' their colons and are sent as 4 digits, so "08:30" becomes "0830".
                If IsDate(Vector(4)) = True Then Vector(4) = Format(CDate(Vector(4)), "ddMMyy") Else Vector(4) = "000000"
                If IsDate(Vector(6)) = True Then Vector(6) = Format(CDate(Vector(6)), "ddMMyy") Else Vector(6) = "000000"

                If Trim(Vector(8)) = "" Then Vector(8) = "FFFF"
                ' A field 8 starting with F, including the "FFFF" default, is kept as written; any
                ' other value is made numeric with 4 digits, so "12" becomes "0012".
                If Trim(Vector(8)) <> "" And Mid(Vector(8), 1, 1) <> "F" Then Vector(8) = Format(Valor(Vector(8)), "0000")
                If Trim(Vector(9)) = "" Then Vector(9) = "255"
                ' Field 9 becomes 3 digits ("7" becomes "007"), and any value above 250 is sent as
                ' 255.
                If Trim(Vector(9)) <> "" Then Vector(9) = Format(Valor(Vector(9)), "000")
                If Valor(Vector(9)) > 250 Then Vector(9) = "255"
                ' Users above 16000 always get FFFF and 255, whatever fields 8 and 9 held.
                If Valor(Vector(0)) > 16000 Then
                    Vector(8) = "FFFF"
                    Vector(9) = "255"
                End If

                AccPer = "@VW" & Vector(4) & Format(Valor(Replace(Vector(5), ":", "")), "0000") & Vector(6) & Format(Valor(Replace(Vector(7), ":", "")), "0000") & "/" & Vector(8) & "/" & Vector(9)
                ' The user number is passed where block addresses go in the other calls, with the
                ' "@VW" record as the data; the first failure stops the run.
                Grabar_Bloque(ip, Puerto, Vector(0), Trim(TextBox6.Text), Trim(TextBox7.Text), AccPer)
                If Error_Grabar_Datos = True Then
                    Mensaje = ""
                    If CLAVE_IDIOMA = "ES" Then Mensaje = "Ha surgido un problema al actualizar el dispositivo ADIP"
                    If CLAVE_IDIOMA = "FR" Then Mensaje = "Erreur lors de la mise à jour de l'ADIP"
                    If CLAVE_IDIOMA = "EN" Then Mensaje = "Error during the update ADIP"
                    MsgBox(Mensaje, vbInformation, Me.Name)
                    GoTo Salir
                End If
            End If
        Next direccion

        TAG = "BK-51"
        ' BLOQUES USUARIO Y ACCESOS
        For direccion = 256 To 9727        ' CONFIGURACION + CLAVE PROGRAMACION + USUARIOS
            Label9.Text = direccion & " / " & Format(Barra2.Value * 100 / Barra2.Maximum, "0") & " %"
            DoEvents()
            Barra2.Value = Barra2.Value + 1 ' Valor ProgressBar
            Cad = Bloque(direccion)
            Grabar_Bloque(ip, Puerto, direccion, Trim(TextBox6.Text), Trim(TextBox7.Text), Cad)
            If Error_Grabar_Datos = True Then
                Mensaje = ""
                If CLAVE_IDIOMA = "ES" Then Mensaje = "Ha surgido un problema al actualizar el dispositivo ADIP"
                If CLAVE_IDIOMA = "FR" Then Mensaje = "Erreur lors de la mise à jour de l'ADIP"
                If CLAVE_IDIOMA = "EN" Then Mensaje = "Error during the update ADIP"
                MsgBox(Mensaje, vbInformation, Me.Name)
                GoTo Salir
            End If
        Next direccion

        If tcpClient01.Connected Then
            tcpClient01.Close()
            tcpClient01 = Nothing
        End If
        Label9.Text = ""
        Barra2.Visible = False
        Habilitar_Botones()
        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Proceso finalizado satisfatoriamente."
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Opération réussie"
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Operation successfull"
        MsgBox(Mensaje, vbInformation, Me.Name)
' Success also ends here, and Me.Close raises FormClosing, which saves the current settings to the
' INI file.
Salir:
        Habilitar_Botones()
        On Error Resume Next
        TAG = "BK-99"
        Me.Close()
        Exit Sub

Salir2:
        Habilitar_Botones()
        ' The message title holds the error number and the current value of direccion, the block
        ' address or line index where the failure happened.
        MsgBox(Err.Description & " Process: " & TAG, vbInformation, Err.Number & " " & direccion)
        ' An error while the file is rewritten puts the original back from its "-old" copy.
        If Dir(TextBox8.Text & "-old") <> "" And (Dir(TextBox8.Text) = "" Or Not fichero2 Is Nothing) Then
            If Not fichero2 Is Nothing Then fichero2.Close()
            If Dir(TextBox8.Text) <> "" Then Kill(TextBox8.Text)
            Rename(TextBox8.Text & "-old", TextBox8.Text)
        End If

    End Sub

    ''' <summary>
    ''' Enter moves focus through the eight boxes in order and then to the export button.
    ''' </summary>
    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown
        If e.KeyCode = Keys.Enter Then
            TextBox2.Focus()
        End If
    End Sub

    Private Sub TextBox2_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyDown
        If e.KeyCode = Keys.Enter Then
            TextBox3.Focus()
        End If
    End Sub

    Private Sub TextBox3_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyDown
        If e.KeyCode = Keys.Enter Then
            TextBox4.Focus()
        End If
    End Sub

    Private Sub TextBox4_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox4.KeyDown
        If e.KeyCode = Keys.Enter Then
            TextBox5.Focus()
        End If
    End Sub

    Private Sub TextBox5_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox5.KeyDown
        If e.KeyCode = Keys.Enter Then
            TextBox6.Focus()
        End If
    End Sub

    Private Sub TextBox6_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox6.KeyDown
        If e.KeyCode = Keys.Enter Then
            TextBox7.Focus()
        End If
    End Sub

    Private Sub TextBox7_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox7.KeyDown
        If e.KeyCode = Keys.Enter Then
            TextBox8.Focus()
        End If
    End Sub

    Private Sub TextBox8_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox8.KeyDown
        If e.KeyCode = Keys.Enter Then
            cmdExportar.Focus()
        End If
    End Sub

    ''' <summary>
    ''' A cancelled dialog leaves the current path unchanged.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            TextBox8.Text = OpenFileDialog1.FileName
        End If

    End Sub

    ''' <summary>
    ''' Locks every input, the export button and the window's control box, so neither the settings
    ''' nor the form can change while blocks are transferred.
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
        Button1.Enabled = False
        cmdExportar.Enabled = False
        ControlBox = False
        Reloj(Me)
    End Sub

    ''' <summary>
    ''' Undoes Deshabilitar_Botones; the finishing paths in Grabar_Datos_Central call it before
    ''' showing their final message.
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
        Button1.Enabled = True
        cmdExportar.Enabled = True
        ControlBox = True
        Flecha(Me)
    End Sub

    ''' <summary>
    ''' Sets the form caption, labels and tooltip for ES, EN or FR; any other key leaves them
    ''' unchanged. The list rebuild at the end also clears any rows already shown.
    ''' </summary>
    Private Sub Traducir_Formulario()

        If CLAVE_IDIOMA = "ES" Then
            Me.Text = "Exportación de usuarios desde base de datos"
            Label4.Text = "IP:"
            Label5.Text = "Puerto:"
            Label8.Text = "Código de seguridad:"
            Label7.Text = "Código de comunicación:"
            Label6.Text = "Nombre del archivo:"
            ' Tootips
            ToolTip1.SetToolTip(cmdExportar, "Iniciar proceso")
        End If

        If CLAVE_IDIOMA = "EN" Then
            Me.Text = "Export users from database"
            Label4.Text = "IP:"
            Label5.Text = "Port:"
            Label8.Text = "Security code:"
            Label7.Text = "Communication code:"
            Label6.Text = "Name of file:"
            ' Tootips
            ToolTip1.SetToolTip(cmdExportar, "Start process")
        End If

        If CLAVE_IDIOMA = "FR" Then
            Me.Text = "Exportation d'utilisateurs à partir de la base de données"
            Label4.Text = "IP:"
            Label5.Text = "Port:"
            Label8.Text = "Code sécurité:"
            Label7.Text = "Code communication:"
            Label6.Text = "Nom de fichier:"
            ' Tootips
            ToolTip1.SetToolTip(cmdExportar, "Démarrer le processus")
        End If

        Iniciar_List_Clientes()

    End Sub

    ''' <summary>
    ''' Saves the chosen language under SETUP, which Load reads at the next start, and retranslates
    ''' the form at once.
    ''' </summary>
    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CLAVE_IDIOMA = "FR"
        GrabaINI("AdipBK.ini", "SETUP", "LANG", CLAVE_IDIOMA)
        Traducir_Formulario()

    End Sub

    Private Sub Label2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CLAVE_IDIOMA = "ES"
        GrabaINI("AdipBK.ini", "SETUP", "LANG", CLAVE_IDIOMA)
        Traducir_Formulario()
    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        CLAVE_IDIOMA = "EN"
        GrabaINI("AdipBK.ini", "SETUP", "LANG", CLAVE_IDIOMA)
        Traducir_Formulario()
    End Sub

    ''' <summary>
    ''' Checks in order: a file name is given, the user confirms (No is the default button), and the
    ''' file has a nonzero length; only then does the transfer start.
    ''' </summary>
    Private Sub cmdExportar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExportar.Click
        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Debe indicar un nombre de archivo"
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Indiquer nom de fichier"
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Enter file name"
        If Trim(TextBox8.Text) = "" Then
            MsgBox(Mensaje, vbInformation, Me.Name)
            Exit Sub
        End If
        Mensaje = ""
        If CLAVE_IDIOMA = "ES" Then Mensaje = "Está seguro de efectuar la exportación?"
        If CLAVE_IDIOMA = "FR" Then Mensaje = "Vous êtes sûr de faire l'exportation?"
        If CLAVE_IDIOMA = "EN" Then Mensaje = "Are you sure to do the export?"
        If MsgBox(Mensaje, vbQuestion + vbDefaultButton2 + vbYesNo, Me.Name) = vbNo Then
            Exit Sub
        End If
        Dim largo As Double
        largo = 0
        ' A missing file leaves largo at 0 because the error is skipped, so it gets the same
        ' message as an empty file.
        On Error Resume Next
        largo = FileLen(Trim(TextBox8.Text))
        If largo = 0 Then
            Mensaje = ""
            If CLAVE_IDIOMA = "ES" Then Mensaje = "No existe el archivo indicado."
            If CLAVE_IDIOMA = "FR" Then Mensaje = "N'existe pas le fichier espécifié"
            If CLAVE_IDIOMA = "EN" Then Mensaje = "No file especified"
            MsgBox(Mensaje, vbInformation, Me.Name)
            Exit Sub
        End If
        Grabar_Datos_Central()
    End Sub
End Class
