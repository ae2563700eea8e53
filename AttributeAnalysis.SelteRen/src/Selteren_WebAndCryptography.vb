Imports System.Security.Cryptography
Imports System.Text

Public Class Selteren_WebAndCryptography

    ''' <summary>
    ''' The same text on every call and every run on one computer, another on another computer:
    ''' a hash of what .NET tells about the machine.
    ''' </summary>
    Public Shared Function GetComputerUniqueID() As String
        Dim MachineDescription As String = String.Join("|", Environment.MachineName, Environment.ProcessorCount, Environment.Is64BitOperatingSystem, Environment.OSVersion.Platform)
        Using Hash As SHA256 = SHA256.Create()
            Return BitConverter.ToString(Hash.ComputeHash(Encoding.UTF8.GetBytes(MachineDescription))).Replace("-", "")
        End Using
    End Function

    ''' <summary>
    ''' Triple DES with its key and IV derived from a key text; the encrypted text is Base64.
    ''' </summary>
    Public Class TripleEncryption
        Private ReadOnly TripleDes As New TripleDESCryptoServiceProvider

        Public Sub New(Key As String)
            Using Hash As SHA256 = SHA256.Create()
                Dim KeyHash() As Byte = Hash.ComputeHash(Encoding.UTF8.GetBytes(Key))
                TripleDes.Key = KeyHash.Take(24).ToArray()
                TripleDes.IV = KeyHash.Skip(24).ToArray()
            End Using
        End Sub

        Public Function EncryptData(PlainText As String) As String
            Dim PlainBytes() As Byte = Encoding.UTF8.GetBytes(PlainText)
            Using Encryptor As ICryptoTransform = TripleDes.CreateEncryptor()
                Return Convert.ToBase64String(Encryptor.TransformFinalBlock(PlainBytes, 0, PlainBytes.Length))
            End Using
        End Function

        ''' <summary>
        ''' Raises a CryptographicException for all that it cannot decrypt: nothing, text that isn't
        ''' Base64, text encrypted with another key.
        ''' </summary>
        Public Function DecryptData(EncryptedText As String) As String
            Try
                Dim EncryptedBytes() As Byte = Convert.FromBase64String(EncryptedText)
                If EncryptedBytes.Length = 0 Then Throw New CryptographicException("There is nothing to decrypt.")
                Using Decryptor As ICryptoTransform = TripleDes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(Decryptor.TransformFinalBlock(EncryptedBytes, 0, EncryptedBytes.Length))
                End Using
            Catch ex As Exception When Not TypeOf ex Is CryptographicException
                Throw New CryptographicException(ex.Message, ex)
            End Try
        End Function
    End Class

End Class
