''' <summary>
''' Stand-in for the outside Aes128E library that the controller protocol uses: AES-128 in ECB mode
''' over 16-byte blocks through the framework's Aes class. Encryption pads the input with zeros to a
''' whole number of blocks; decryption keeps that padding. The key is this stand-in's own.
''' </summary>
Public Class Aes128E
    Private Shared ReadOnly Clave As Byte() = System.Text.Encoding.ASCII.GetBytes("DordeVan-AES-128")

    Public Function Encriptar(ByVal Datos As Byte()) As Byte()
        Return Transformar(Datos, True)
    End Function

    Public Function Desencriptar(ByVal Datos As Byte()) As Byte()
        Return Transformar(Datos, False)
    End Function

    ''' <summary>Encrypts or decrypts the data, zero-padded to a multiple of 16 bytes.</summary>
    Private Shared Function Transformar(ByVal Datos As Byte(), ByVal Cifrar As Boolean) As Byte()
        Dim Entrada As Byte() = New Byte(((Datos.Length + 15) \ 16) * 16 - 1) {}
        Array.Copy(Datos, Entrada, Datos.Length)
        Using Cifrado As Aes = Aes.Create()
            Cifrado.Mode = CipherMode.ECB
            Cifrado.Padding = PaddingMode.None
            Cifrado.Key = Clave
            Dim Transformacion As ICryptoTransform = If(Cifrar, Cifrado.CreateEncryptor(), Cifrado.CreateDecryptor())
            Return Transformacion.TransformFinalBlock(Entrada, 0, Entrada.Length)
        End Using
    End Function
End Class
