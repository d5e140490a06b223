' Lazily builds and caches two shared datenbank connections from the PublicSettings singleton:
' Ticket from the SQL section and Fremd from the SQLAnbindung section. Ticket throws when the
' settings are missing, while Fremd answers Nothing, so callers must check it. Reset drops both
' caches so the next access rebuilds them from the current settings.
Imports TelviMex.Basic
Imports TelviMex.Basic.DTO.Settings

Public Class db
    Private Shared _ticket As datenbank
    Private Shared _fremd As datenbank
    Public Shared ReadOnly Property Ticket As datenbank
        Get
            ' Built on the first read only; later reads share this instance until Reset is called.
            If _ticket Is Nothing Then
                _ticket = GetDB()
            End If
            Return _ticket
        End Get
    End Property

    Public Shared ReadOnly Property Fremd As datenbank
        Get
            ' A Nothing result is not cached, so every read retries the build while no secondary
            ' connection is configured.
            If _fremd Is Nothing Then
                _fremd = GetDB_Fremd()
            End If
            Return _fremd
        End Get
    End Property

    Public Shared Sub Reset()
        _fremd = Nothing
        _ticket = Nothing
    End Sub

    Private Shared Function GetDB() As datenbank
        If PublicSettings.Instance IsNot Nothing Then
            If PublicSettings.Instance.SQL IsNot Nothing Then
                If PublicSettings.Instance.SQL.DB_art IsNot Nothing Then
                    Dim my_art As String = PublicSettings.Instance.SQL.DB_art
                    Dim my_connstr As String = PublicSettings.Instance.SQL.DB_connstr
                    Return New datenbank(my_art, my_connstr)
                End If
            End If
        End If
        ' Reached when the instance, the SQL section or DB_art is Nothing, so Ticket never yields
        ' Nothing.
        Throw New Exception("SQL-Einstellungen fehlen!")

    End Function
    Private Shared Function GetDB_Fremd() As datenbank
        If PublicSettings.Instance IsNot Nothing Then
            If PublicSettings.Instance.SQL IsNot Nothing Then
                If PublicSettings.Instance.SQL.DB_art IsNot Nothing Then
                    Dim my_art As String = PublicSettings.Instance.SQLAnbindung.DB_art
                    Dim my_connstr As String = PublicSettings.Instance.SQLAnbindung.DB_connstr
                    ' VB string comparison treats Nothing as equal to "", so an empty or absent
                    ' connection string both mean no secondary database.
                    If my_connstr = "" Then Return Nothing
                    Return New datenbank(my_art, my_connstr)
                End If
            End If
        End If
        Return Nothing
    End Function
    Public Shared Function GetDB_Custom(my_art As String, my_connstr As String) As datenbank
        Return New datenbank(my_art, my_connstr)
    End Function

End Class
