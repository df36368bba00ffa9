Imports System.Reflection

''' <summary>
''' What a test of the module or the dialogs runs in: a folder of its own as the current folder
''' (the dialogs keep their INI files there), the controller stand-in on a free port of 127.0.0.1
''' with its image in that folder, and a timer that answers each message box with Yes or OK and
''' keeps its text, and answers each file dialog with the name in Archivo and keeps its kind.
''' The timer ticks every millisecond: under Mono, each DoEvents of the dialogs can wait for the
''' next tick.
''' </summary>
Friend Class Banco
    Implements IDisposable

    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "dordevan-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Puerto As Integer
    Public ReadOnly Imagen As String = Path.Combine(Carpeta, "controller.img")
    Public ReadOnly Mensajes As New List(Of String)
    Public ReadOnly Dialogos As New List(Of String)
    Public Archivo As String
    Private ReadOnly Anterior As String = Environment.CurrentDirectory
    Private Controlador As Process
    Private WithEvents Reloj As New Timer() With {.Interval = 1}

    Public Sub New()
        Directory.CreateDirectory(Carpeta)
        Environment.CurrentDirectory = Carpeta
        ' Mono's file dialogs open on the desktop folder and refuse a name while it is missing.
        Environment.SetEnvironmentVariable("XDG_DESKTOP_DIR", Carpeta)
        Dim Libre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Libre.Start()
        Puerto = CType(Libre.LocalEndpoint, Net.IPEndPoint).Port
        Libre.Stop()
        Reloj.Start()
    End Sub

    ''' <summary>Starts the stand-in, which makes its image when there is none.</summary>
    Public Sub Arrancar(Optional ByVal Seguridad As String = "00000000")
        Dim Programa As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Controller.exe")
        Controlador = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}"" {3}", Programa, Puerto, Imagen, Seguridad)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Controlador.StandardOutput.ReadLine()
    End Sub

    Public Sub Parar()
        If Controlador Is Nothing OrElse Controlador.HasExited Then Return
        Controlador.Kill()
        Controlador.WaitForExit()
    End Sub

    ''' <summary>The 256 bytes of a block of the stand-in's memory, from its image.</summary>
    Public Function Bloque(ByVal Numero As Integer) As Byte()
        Dim Datos(255) As Byte
        Array.Copy(File.ReadAllBytes(Imagen), Numero * 256, Datos, 0, 256)
        Return Datos
    End Function

    ''' <summary>Writes bytes into the stand-in's image while it is stopped.</summary>
    Public Sub Escribir(ByVal Posicion As Integer, ByVal Datos As Byte())
        Using Archivo As New FileStream(Imagen, FileMode.Open)
            Archivo.Seek(Posicion, SeekOrigin.Begin)
            Archivo.Write(Datos, 0, Datos.Length)
        End Using
    End Sub

    ''' <summary>Writes INI lines into a file of the current folder.</summary>
    Public Sub Ini(ByVal Archivo As String, ParamArray Lineas As String())
        File.WriteAllText(Archivo, String.Join(vbCrLf, Lineas) & vbCrLf)
    End Sub

    Public Shared Function Campo(ByVal Formulario As Form, ByVal Nombre As String) As Control
        Return Formulario.Controls(Nombre)
    End Function

    Private Sub Reloj_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Reloj.Tick
        For Each Caja As Form In Application.OpenForms.OfType(Of Form)().Where(Function(F) F.GetType().Name = "MessageBoxForm").ToList()
            Mensajes.Add(CStr(Caja.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Caja)))
            Caja.DialogResult = DialogResult.Yes
        Next
        For Each Caja As Form In Application.OpenForms.OfType(Of Form)().Where(Function(F) F.GetType().Name = "DialogForm" AndAlso F.Visible).ToList()
            Dim Dialogo As FileDialog = CType(Caja.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Caja), FileDialog)
            Dialogos.Add(Dialogo.GetType().Name)
            CType(GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Dialogo), ComboBox).Text = Archivo
            CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Dialogo), Button).PerformClick()
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Reloj.Stop()
        Parar()
        If tcpClient01 IsNot Nothing Then tcpClient01.Close()
        tcpClient01 = New Net.Sockets.TcpClient()
        Environment.CurrentDirectory = Anterior
        Directory.Delete(Carpeta, True)
    End Sub
End Class
