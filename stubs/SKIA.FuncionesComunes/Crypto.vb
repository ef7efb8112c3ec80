' Stand-in for Crypto of the maker's private library SKIA.FuncionesComunes (v14): the reversible text
' cipher the Web API builds its API tokens with. AES with this stand-in's own key; the cipher text is Base64.
Imports System.Security.Cryptography
Imports System.Text

Public NotInheritable Class Crypto

    Private Shared ReadOnly Llave As Byte()
    Private Shared ReadOnly Vector As Byte()

    Shared Sub New()
        ' Key and IV are fixed, so the same text always gives the same cipher text.
        Using derivar As New Rfc2898DeriveBytes("AlraTecPoS stand-in cipher", Encoding.UTF8.GetBytes("SKIA.v14"), 1000)
            Llave = derivar.GetBytes(32)
            Vector = derivar.GetBytes(16)
        End Using
    End Sub

    Public Shared Function Encrypt(texto As String) As String
        Using aes As Aes = Aes.Create(), cifrador As ICryptoTransform = aes.CreateEncryptor(Llave, Vector)
            Dim datos As Byte() = Encoding.UTF8.GetBytes(texto)
            Return Convert.ToBase64String(cifrador.TransformFinalBlock(datos, 0, datos.Length))
        End Using
    End Function

    ''' <summary>
    ''' Text that is not a cipher text of Encrypt gives "": ValidateToken reads it as an invalid token.
    ''' </summary>
    Public Shared Function Decrypt(texto As String) As String
        Try
            Using aes As Aes = Aes.Create(), descifrador As ICryptoTransform = aes.CreateDecryptor(Llave, Vector)
                Dim datos As Byte() = Convert.FromBase64String(texto)
                Return Encoding.UTF8.GetString(descifrador.TransformFinalBlock(datos, 0, datos.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
