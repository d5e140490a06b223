Imports System.IO
Imports System.Runtime.CompilerServices
Public Class SYRINEXLog


    ''' <summary>
    ''' The event is Shared, so every subscriber gets the errors written from anywhere in the
    ''' process. It is raised only after the entry has been written to the file.
    ''' </summary>
    Public Shared Event FehlerAufgetreten(ByVal FehlerText As String, ByVal Fehlerort As String)


    ''' <summary>
    ''' Sends the message plus the stack trace, or the fixed text "Unbekannter Fehler" when ex is
    ''' Nothing. It always marks the entry as an error, so the event is raised.
    ''' </summary>
    Public Shared Sub Write(ByVal ex As Exception, ByVal Herkunft As Object)
        If Not ex Is Nothing Then
            Call Write(ex.Message & Environment.NewLine & ex.StackTrace, Herkunft, True)
        Else
            Call Write("Unbekannter Fehler", Herkunft, True)
        End If
    End Sub
    ''' <summary>
    ''' The compiler fills memberName with the calling member's name. Since this is a string, the
    ''' core Write uses it directly as the origin.
    ''' </summary>
    Public Shared Sub Write(ex As Exception, <CallerMemberName> Optional memberName As String = Nothing)
        If Not ex Is Nothing Then
            Call Write(ex.Message & Environment.NewLine & ex.StackTrace, memberName, True)
        Else
            Call Write("Unbekannter Fehler", memberName, True)
        End If
    End Sub
    ''' <summary>
    ''' Appends one entry to a per-user, per-day file in the Log folder under the application base
    ''' directory. The entry holds a timestamp, the origin and the text, each on its own line. A
    ''' string origin is used as is; any other object is logged by its type name. Every exception is
    ''' swallowed, including the one raised when Herkunft is Nothing. In that case nothing is
    ''' written and no event is raised.
    ''' </summary>
    Public Shared Sub Write(ByVal txt As String, ByVal Herkunft As Object, Optional Fehler As Boolean = True)
        Try
            'gibt es die datei nicht wird sie vorher angelegt
            Dim dateiName As String = $"{Environment.UserName}_{Date.Now.ToString("dd.MM.yyyy").Replace(".", "_")}_Ticket.log"
            Dim pfad = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, $"Log")
            If Not Directory.Exists(pfad) Then
                Directory.CreateDirectory(pfad)
            End If
            pfad = Path.Combine(pfad, dateiName)
            Dim fs As FileStream
            If File.Exists(pfad) Then
                fs = New FileStream(pfad, FileMode.Append)
            Else
                fs = New FileStream(pfad, FileMode.Create)
            End If
            Dim sw As New StreamWriter(fs)
            Dim herkunftName As String = If(TypeOf Herkunft Is String, CStr(Herkunft), Herkunft.GetType.Name)
            sw.Write($"{DateTime.Now}{Environment.NewLine}{herkunftName}{Environment.NewLine}{txt}{Environment.NewLine}")
            sw.Close()
            fs.Close()
            If Fehler = True Then
                RaiseEvent FehlerAufgetreten(txt, herkunftName)
            End If
        Catch ex As Exception
        End Try

    End Sub

End Class
