Imports System.Security.Cryptography
Imports System.IO

Public Class AES_versschlüsseln

    ''' <summary>
    ''' Derives the AES key as the 16-byte MD5 hash of the UTF-8 password, so RijndaelManaged runs
    ''' with a 128-bit key and its default 128-bit block. The result is Base64 of the 16-byte IV
    ''' followed by the ciphertext.
    ''' </summary>
    Public Function Verschlüsseln(ByVal text As String, ByVal passwort As String) As String
        Using aes As New RijndaelManaged()

            Using md5 As New MD5CryptoServiceProvider()
                Dim aesKey() As Byte = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(passwort))
                aes.Key = aesKey

                ' A fresh random IV on each call makes the same text and password encrypt to a
                ' different string every time, so callers cannot compare ciphertexts to test for
                ' equal content.
                aes.GenerateIV()

                Using ms As New MemoryStream()
                    ' The IV goes into the stream before the CryptoStream is attached, so it stays
                    ' as an unencrypted 16-byte prefix; Entschlüsseln reads it back from exactly
                    ' this position.
                    ms.Write(aes.IV, 0, aes.IV.Length)

                    Using cs As New System.Security.Cryptography.CryptoStream(ms, aes.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)

                        Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(text)
                        cs.Write(bytes, 0, bytes.Length)

                        ' FlushFinalBlock writes the padded last block, and ToArray must come
                        ' after it. Example: a 5-byte text becomes 16 IV bytes plus one 16-byte
                        ' block, so 32 bytes, which is 44 Base64 characters.
                        cs.FlushFinalBlock()

                        Return Convert.ToBase64String(ms.ToArray())

                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reverses Verschlüsseln with the same MD5-derived key. Text that is not valid Base64 throws
    ''' FormatException in Convert.FromBase64String.
    ''' </summary>
    Public Function Entschlüsseln(ByVal text As String, ByVal passwort As String) As String
        Using aes As New RijndaelManaged()

            Using md5 As New MD5CryptoServiceProvider()
                Dim aesKey() As Byte = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(passwort))
                Dim bin As Byte() = Convert.FromBase64String(text)

                Using ms As New MemoryStream(bin)
                    ' Zuerst die ersten 128 Bit (= 16 Bytes) aus dem Stream lesen,
                    ' das es der IV ist, der zum Entschluesseln benoetigt wird 
                    Dim iv(15) As Byte
                    ' After these 16 bytes the stream is at the start of the ciphertext, so the
                    ' CryptoStream below reads only ciphertext.
                    ms.Read(iv, 0, 16)

                    aes.IV = iv
                    ' IV and Key must both be set before CreateDecryptor, which builds the
                    ' decryptor from the current values.
                    aes.Key = aesKey

                    Using cs As New System.Security.Cryptography.CryptoStream(ms, aes.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Read)

                        Using sr As New StreamReader(cs, System.Text.Encoding.UTF8)
                            Return sr.ReadToEnd()
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates the parent folder if it is missing, even when only reading. Returns "" when the file
    ''' does not exist, and otherwise the decrypted file content.
    ''' </summary>
    Public Function datei_lesen(ByVal pfad As String) As String

        'prüfen ob es das verzeichnis gibt und ob es die datei schon gibt.
        Dim dateiverzeichnis As String = Path.GetDirectoryName(pfad)
        If Not Directory.Exists(dateiverzeichnis) Then
            Directory.CreateDirectory(dateiverzeichnis)
        End If

        If File.Exists(pfad) Then
            Dim objfs As New FileStream(pfad, FileMode.Open)
            Dim sr As New StreamReader(objfs)
            ' This password must match the one in datei_schreiben, or content written there cannot
            ' be read back.
            Dim s As String = Entschlüsseln(sr.ReadToEnd(), "<ENCRYPTION_PASSWORD>")
            sr.Close()
            Return s
        Else

            Return ""

        End If

    End Function


    ''' <summary>
    ''' Stores inhalt encrypted, replacing any earlier file at pfad, and creates the parent folder
    ''' first.
    ''' </summary>
    Public Sub datei_schreiben(ByVal pfad As String, ByVal inhalt As String)

        Dim dateiverzeichnis As String = Path.GetDirectoryName(pfad)
        If Not Directory.Exists(dateiverzeichnis) Then
            Directory.CreateDirectory(dateiverzeichnis)
        End If

        If File.Exists(pfad) Then
            Try

                File.Delete(pfad)
            Catch ex As Exception
                ' A failed delete is only logged, and the method goes on to write the file.
                SYRINEXLog.Write(ex, Me)
            End Try

        End If

        ' FileMode.Create truncates an existing file, so the new content still replaces the old
        ' when the delete above failed.
        Dim objfs As New FileStream(pfad, FileMode.Create)
        Dim sw As New StreamWriter(objfs)
        ' The written text is Base64, so the StreamWriter's encoding does not change the bytes
        ' that datei_lesen decodes.
        sw.Write(Verschlüsseln(inhalt, "<ENCRYPTION_PASSWORD>"))
        sw.Close()
    End Sub

End Class
