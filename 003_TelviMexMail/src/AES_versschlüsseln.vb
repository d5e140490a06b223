Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

Public Class AES_versschlüsseln

    Public Function Verschlüsseln(text As String, passwort As String) As String
        Dim verschlüsselungsAlgorithmus As New RijndaelManaged()
        Dim md5 As New MD5CryptoServiceProvider()
        Dim hashwert As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(passwort))
        md5.Clear()
        ' Übergabe des Hashwerts des Passworts als Key an das Verschlüsselungsobjekt
        'Der Hashwert des Passwortes dient als Key
        verschlüsselungsAlgorithmus.Key = hashwert
        ' Erzeugung eines Initalisierungsvektors
        'Vektor dient zur Verschlüsselung von einem Block nach dem anderen
        verschlüsselungsAlgorithmus.GenerateIV()
        Dim IV_init_vektor As Byte() = verschlüsselungsAlgorithmus.IV
        ' IV = Initialisierungsvektor
        ' Daten werden im Speicher verschlüsselt, Kontrolle durch Kryptostream
        Dim verschlüsselung As New MemoryStream()
        ' Ausgabe des Initialisierungsvektors
        verschlüsselung.Write(IV_init_vektor, 0, IV_init_vektor.Length)

        ' CryptoStream Object übernimmt 3 Parameter  und verändert den Input
        ' Link zum Quellstream, die Art der Transformation und ihre Richtung
        Dim kryptostream As New CryptoStream(verschlüsselung, verschlüsselungsAlgorithmus.CreateEncryptor(), CryptoStreamMode.Write)
        ' Konvertieren der Eingabe in eine byte-array
        Dim arrayInput As Byte() = Encoding.UTF8.GetBytes(text)
        ' Eingabe durch den Kryptostream schreiben
        kryptostream.Write(arrayInput, 0, arrayInput.Length)
        kryptostream.FlushFinalBlock()
        ' Jetzt ist das Temporäres Memory verschlüsselt
        ' Konvertieren zu array der Bytes
        Dim array_Output As Byte() = verschlüsselung.ToArray()
        ' Konvertieren die array zu String
        Verschlüsseln = Convert.ToBase64String(array_Output)
        kryptostream.Close()
        verschlüsselungsAlgorithmus.Clear()
    End Function
    Public Function Entschlüsseln(text As String, passwort As String) As String
        Try

            Dim verschlüsselungsAlgorithmus As New RijndaelManaged()
            ' Mit dem IV wird der erste Block von Daten verschlüsselt
            Dim größeDerInitialisierungsvektorin_Byte As Integer = 16

            Dim md5 As New MD5CryptoServiceProvider()
            Dim hashwert As Byte() = md5.ComputeHash(Encoding.UTF8.GetBytes(passwort))
            md5.Clear()
            Dim verschlüsselt As Byte() = Convert.FromBase64String(text)

            ' ...in den Speicher geladen (nachfolgender CryptoStream bereitet kein Kopfzerbrechen)
            Dim verschlüsselung As New MemoryStream(verschlüsselt)
            Dim initialisierungsvektor As Byte() = New Byte(15) {}
            'liest initial_Vector aus dem Eingabestorom
            verschlüsselung.Read(initialisierungsvektor, 0, größeDerInitialisierungsvektorin_Byte)
            'setzt Initialisierungsvektor
            verschlüsselungsAlgorithmus.IV = initialisierungsvektor
            verschlüsselungsAlgorithmus.Key = hashwert
            Dim kryptostream As New CryptoStream(verschlüsselung, verschlüsselungsAlgorithmus.CreateDecryptor(), CryptoStreamMode.Read)
            Dim entschlüsselt As Byte() = New Byte(CInt(verschlüsselung.Length - größeDerInitialisierungsvektorin_Byte)) {}
            Dim gelesen As Integer = kryptostream.Read(entschlüsselt, 0, entschlüsselt.Length)

            ' Konvertiert die verschlüsselte Message in einen String
            Entschlüsseln = Encoding.UTF8.GetString(entschlüsselt, 0, gelesen)

            kryptostream.Close()
            verschlüsselungsAlgorithmus.Clear()
        Catch ex As Exception
            Return ""
        End Try
    End Function


    Function datei_lesen(pfad As String) As String
        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(pfad)) Then
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pfad))
        End If
        If (System.IO.File.Exists(pfad)) Then
            Dim dateistream As New IO.FileStream(pfad, IO.FileMode.Open)
            Dim reader As New IO.StreamReader(dateistream)


            Dim inh As String = Entschlüsseln(reader.ReadToEnd(), "ENCRYPTION_PASSWORD_PLACEHOLDER")
            reader.Close()


            Return inh
        End If
        Return ""

    End Function

    Sub datei_schreiben(pfad As String, inhalt As String)
        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(pfad)) Then
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pfad))
        End If
        If (System.IO.File.Exists(pfad)) Then
            Try
                IO.File.Delete(pfad)
            Catch ex As Exception

            End Try

        End If

        Dim dateistream As New IO.FileStream(pfad, IO.FileMode.Create)
        Dim writer As New IO.StreamWriter(dateistream)

        writer.Write(Verschlüsseln(inhalt, "ENCRYPTION_PASSWORD_PLACEHOLDER"))
        writer.Close()


    End Sub


End Class
