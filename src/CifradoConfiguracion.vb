Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Cifrado/descifrado de la configuracion de conexion (par.txt) mediante AES-256
''' derivado con Rfc2898DeriveBytes (PBKDF2, iteraciones fuertes).
''' La clave derivada es fija en el programa, por lo que no se pide contraseña
''' y el cifrado/descifrado es automatico.
''' </summary>
Public Module CifradoConfiguracion
    ' Prefijo de texto plano usado para reconocer un archivo cifrado.
    Public Const MarcadorCifrado As String = "WISPCFG1:"

    ' Phrase y salt fijos usados para derivar la clave (embebidos en el programa).
    Private ReadOnly Passphrase As String = "CAMBIAR_FRASE_CONFIGURACION"
    Private ReadOnly Salt As Byte() = Encoding.UTF8.GetBytes("CAMBIAR-SAL-CFG!")

    Private Function ObtenerLlave() As Byte()
        Using kdf As New Rfc2898DeriveBytes(Passphrase, Salt, 100000, HashAlgorithmName.SHA256)
            Return kdf.GetBytes(32)
        End Using
    End Function

    Public Function EsContenidoCifrado(contenido As String) As Boolean
        Return contenido IsNot Nothing AndAlso contenido.StartsWith(MarcadorCifrado)
    End Function

    Public Function Cifrar(textoPlano As String) As String
        Using algoritmo As Aes = Aes.Create()
            algoritmo.Key = ObtenerLlave()
            algoritmo.GenerateIV()

            Using enc As ICryptoTransform = algoritmo.CreateEncryptor()
                Dim plano As Byte() = Encoding.UTF8.GetBytes(textoPlano)
                Dim cifrado As Byte() = enc.TransformFinalBlock(plano, 0, plano.Length)

                ' Guardar IV + bloque cifrado.
                Dim resultado(algoritmo.IV.Length + cifrado.Length - 1) As Byte
                Buffer.BlockCopy(algoritmo.IV, 0, resultado, 0, algoritmo.IV.Length)
                Buffer.BlockCopy(cifrado, 0, resultado, algoritmo.IV.Length, cifrado.Length)

                Return MarcadorCifrado & Convert.ToBase64String(resultado)
            End Using
        End Using
    End Function

    Public Function Descifrar(contenidoCifrado As String) As String
        Dim datos As Byte() = Convert.FromBase64String(contenidoCifrado.Substring(MarcadorCifrado.Length))

        Using algoritmo As Aes = Aes.Create()
            algoritmo.Key = ObtenerLlave()

            ' Extraer el IV y el bloque cifrado.
            Dim iv(algoritmo.IV.Length - 1) As Byte
            Buffer.BlockCopy(datos, 0, iv, 0, iv.Length)
            algoritmo.IV = iv

            Dim cifrado(datos.Length - iv.Length - 1) As Byte
            Buffer.BlockCopy(datos, iv.Length, cifrado, 0, cifrado.Length)

            Using dec As ICryptoTransform = algoritmo.CreateDecryptor()
                Dim plano As Byte() = dec.TransformFinalBlock(cifrado, 0, cifrado.Length)
                Return Encoding.UTF8.GetString(plano)
            End Using
        End Using
    End Function

    Public Function ArmarConfiguracion(host As String, puerto As String, usuario As String, clave As String, baseDatos As String) As String
        Return String.Join(vbLf, {
            $"server={host}",
            $"port={puerto}",
            $"user={usuario}",
            $"password={clave}",
            $"database={baseDatos}"
        })
    End Function
End Module
