Imports System.Security.Cryptography
Imports System.Text

Namespace MD5lib

    ''' <summary>
    ''' Makes message IDs: 12 characters from A-Z and 0-9 taken from an MD5 hash of the callsign,
    ''' the time and random bytes.
    ''' </summary>
    Public Class MD5

        Private Const strMidCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"

        Public Function GetNewRandomMid(strCallsign As String) As String

            Dim bytRandom(15) As Byte
            Using objRandom As New RNGCryptoServiceProvider
                objRandom.GetBytes(bytRandom)
            End Using

            Dim bytHash() As Byte
            Using objMD5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                bytHash = objMD5.ComputeHash(Encoding.UTF8.GetBytes(strCallsign & Date.UtcNow.Ticks.ToString & Convert.ToBase64String(bytRandom)))
            End Using

            Dim sbMid As New StringBuilder
            For intIndex As Integer = 0 To 11
                sbMid.Append(strMidCharacters(bytHash(intIndex) Mod strMidCharacters.Length))
            Next intIndex
            Return sbMid.ToString

        End Function

    End Class

    ''' <summary>
    ''' Encrypts strings stored in the INI file with AES-256 (CBC, random IV). The key is the SHA-256
    ''' of a per-installation seed. Stored values carry the "WLENC1:" marker followed by the Base64
    ''' of IV and cipher text, less its "=" padding (the INI file drops a line with a second "=");
    ''' a value without the marker is cleartext and is returned unchanged.
    ''' </summary>
    Public Class Encryption

        Private Const strMarker As String = "WLENC1:"

        ''' <summary>
        ''' The seed is a new GUID. Where no GUID can be made, the seed is built from the time and
        ''' the machine name, and blnGuidGenerationUnavailable is set.
        ''' </summary>
        Public Function GeneratePasswordEncryptionSeed(strPurpose As String, ByRef blnGuidGenerationUnavailable As Boolean) As String

            blnGuidGenerationUnavailable = False
            Try
                Return strPurpose.Replace(" ", "") & "-" & Guid.NewGuid().ToString("N")
            Catch
                blnGuidGenerationUnavailable = True
                Return strPurpose.Replace(" ", "") & "-" & Environment.MachineName & Date.UtcNow.Ticks.ToString
            End Try

        End Function

        Public Function PasswordSeedToEncryptionKey(strSeed As String) As Byte()

            If strSeed Is Nothing OrElse strSeed.Trim = "" Then Throw New ArgumentException("The seed is empty.")
            Using objSHA As SHA256 = SHA256.Create()
                Return objSHA.ComputeHash(Encoding.UTF8.GetBytes(strSeed.Trim))
            End Using

        End Function

        Public Function EncryptStoredString(strPlainText As String, strSeed As String) As String

            Using objAes As Aes = Aes.Create()
                objAes.Key = PasswordSeedToEncryptionKey(strSeed)
                objAes.GenerateIV()
                Dim bytPlain() As Byte = Encoding.UTF8.GetBytes(strPlainText)
                Dim bytCipher() As Byte
                Using objEncryptor As ICryptoTransform = objAes.CreateEncryptor()
                    bytCipher = objEncryptor.TransformFinalBlock(bytPlain, 0, bytPlain.Length)
                End Using
                Dim bytStored(objAes.IV.Length + bytCipher.Length - 1) As Byte
                objAes.IV.CopyTo(bytStored, 0)
                bytCipher.CopyTo(bytStored, objAes.IV.Length)
                Return strMarker & Convert.ToBase64String(bytStored).TrimEnd("="c)
            End Using

        End Function

        Public Function DecryptStoredString(strStoredValue As String, strSeed As String) As String

            If Not strStoredValue.StartsWith(strMarker, StringComparison.Ordinal) Then Return strStoredValue

            Dim strBase64 As String = strStoredValue.Substring(strMarker.Length)
            Dim bytStored() As Byte = Convert.FromBase64String(strBase64.PadRight(((strBase64.Length + 3) \ 4) * 4, "="c))
            Using objAes As Aes = Aes.Create()
                objAes.Key = PasswordSeedToEncryptionKey(strSeed)
                Dim bytIV(15) As Byte
                Array.Copy(bytStored, bytIV, 16)
                objAes.IV = bytIV
                Using objDecryptor As ICryptoTransform = objAes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(objDecryptor.TransformFinalBlock(bytStored, 16, bytStored.Length - 16))
                End Using
            End Using

        End Function

    End Class

End Namespace
