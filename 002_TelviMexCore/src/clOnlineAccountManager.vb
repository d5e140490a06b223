Imports System.Data.SqlClient

''' <summary>
''' Reads and writes rows of the OnlineAccounts table. Passwords are stored as clMD5.GetMd5Hash of
''' the plain text, so a login compares hashes, and the same hash function must be used on both the
''' writing side and the checking side.
''' </summary>
Public Class clOnlineAccountManager
    Public Shared WebsiteFreigeschaltet As Boolean?
    ''' <param name="passwort">Unverschlüsseltes Passwort</param>
    Public Function LoginAdresse(ByVal Username As String, ByVal passwort As String) As clOnlineAnmeldungResult
        ' Hashes the plain password and looks for an active account with that name and hash. With
        ' no match, only Erfolgreich is set, to False, and every other field keeps its default.
        ' With matches, the first row is used.
        Dim myret As New clOnlineAnmeldungResult
        Dim md5passwort = clMD5.GetMd5Hash(passwort)

        Dim dt = db.Ticket.SQLausführen("Select * from OnlineAccounts where Anmeldename=@Anmeldename and Passwort=@Passwort and Aktiv=1",
                                        {New SqlParameter With {.ParameterName = "Anmeldename", .Value = Username},
                                         New SqlParameter With {.ParameterName = "Passwort", .Value = md5passwort}})
        If dt.Rows.Count = 0 Then
            'denn ist nicht vorhanden.
            myret.Erfolgreich = False
        Else
            myret.Erfolgreich = True
            myret.PasswortNeu = GetSafe.ToBool(dt.Rows(0).Item("NeuEingeben"))
            myret.AdressID = GetSafe.ToInt(dt.Rows(0).Item("AdresseID"))
            myret.ID = GetSafe.ToInt(dt.Rows(0).Item("ID"))
            myret.Anmeldename = Username
            myret.Aktiv = True
        End If
        Return myret

    End Function

    ''' <summary>
    ''' Returns the first account row for the address, including the stored hash in Passwort. With
    ''' no row, ID stays 0, which callers can test. Erfolgreich is never set here.
    ''' </summary>
    Public Function GetLoginFromAdress(ByVal AdresseID As Integer) As clOnlineAnmeldungResult
        Dim myRet As New clOnlineAnmeldungResult
        Dim Dt = db.Ticket.SQLausführen("Select * from OnlineAccounts where AdresseID=" & AdresseID.ToString, False)
        If Dt.Rows.Count > 0 Then
            Dim R = Dt.Rows(0)
            myRet.ID = GetSafe.ToInt(R("ID"))
            myRet.Aktiv = GetSafe.ToBool(R("Aktiv"))
            myRet.AdressID = GetSafe.ToInt(R("AdresseID"))
            myRet.Anmeldename = GetSafe.ToStr(R("Anmeldename"))
            myRet.Passwort = GetSafe.ToStr(R("Passwort"))
        End If
        Return myRet
    End Function
    ''' <summary>
    ''' An ID of 0 inserts a new account; any other ID updates that row. The name is checked before
    ''' anything is written. On a conflict the method logs and returns 0 without saving. Zero
    ''' address or contact IDs are stored as NULL, and the name is stored trimmed. The password
    ''' column is not written by either statement.
    ''' </summary>
    Public Function UserSpeichern(ByVal AdressID As Integer, ByVal APID As Integer, ByVal ID As Integer, ByVal Aktiv As Boolean, ByVal UserName As String, ByVal NeuFragen As Boolean) As Integer
        Dim CMD = ""
        If ID = 0 Then
            CMD = "Insert Into OnlineAccounts (AdresseID,AnsprechpartnerID,Anmeldename,NeuEingeben,Aktiv) " _
                & "VALUES(@AdresseID,@AnsprechpartnerID,@Anmeldename,@NeuEingeben,@Aktiv)"
        Else
            CMD = "Update OnlineAccounts set AdresseID=@AdresseID,AnsprechpartnerID=@AnsprechpartnerID,Anmeldename=@Anmeldename,NeuEingeben=@NeuEingeben, " &
                  "Aktiv=@Aktiv where ID=@ID"
        End If


        If Not UserNameOk(UserName, ID) Then
            SYRINEXLog.Write("Username bereits vorhanden!", Me)
            Return 0
        End If

        Dim parameterListe As New List(Of SqlParameter)
        parameterListe.Add(New SqlParameter With {.ParameterName = "AdresseID", .Value = NullToDBNull(AdressID)})
        parameterListe.Add(New SqlParameter With {.ParameterName = "AnsprechpartnerID", .Value = NullToDBNull(APID)}) ' da kann Null gespeichert werden
        parameterListe.Add(New SqlParameter With {.ParameterName = "Aktiv", .Value = Aktiv})
        parameterListe.Add(New SqlParameter With {.ParameterName = "Anmeldename", .Value = UserName.Trim})
        parameterListe.Add(New SqlParameter With {.ParameterName = "NeuEingeben", .Value = NeuFragen})
        ' Only the update statement uses @ID, so the parameter is added only in that case.
        If ID <> 0 Then
            parameterListe.Add(New SqlParameter With {.ParameterName = "ID", .Value = ID})
        End If

        Dim dt = db.Ticket.SQLausführen(CMD, parameterListe.ToArray)

        ' After an insert, the returned ID is the first cell of the first returned row, or 0 when
        ' no row comes back. After an update it is the ID that was passed in.
        If ID = 0 Then
            If dt.Rows.Count > 0 Then
                ID = dt(0)(0)
            End If
        End If
        Return ID
    End Function
    ''' <summary>
    ''' Rejects a trimmed name that already exists in mitarbeiter, or in any OnlineAccounts row
    ''' other than OrgID. For example, saving account 5 under its current name passes, because
    ''' ID&lt;&gt;5 leaves that row out.
    ''' </summary>
    Private Function UserNameOk(ByVal UserName As String, ByVal OrgID As Integer) As Boolean
        Dim dt = db.Ticket.SQLausführen("Select * from mitarbeiter where Anmeldename=@Anmeldename", {New SqlParameter With {.ParameterName = "Anmeldename", .Value = UserName.Trim}})
        If dt.Rows.Count > 0 Then
            Return False
        End If
        dt = db.Ticket.SQLausführen("Select * from OnlineAccounts where Anmeldename=@Anmeldename and ID<>@OrgID",
                                    {New SqlParameter With {.ParameterName = "Anmeldename", .Value = UserName.Trim},
                                     New SqlParameter With {.ParameterName = "OrgID", .Value = OrgID}})
        If dt.Rows.Count > 0 Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Overwrites the stored hash and sets NeuEingeben in the same statement. The ID is not
    ''' checked; if no row has it, nothing changes.
    ''' </summary>
    Public Sub ChangePasswort(ByVal ID As Integer, ByVal Passwort As String, ByVal PasswortNeu As Boolean)
        Dim Pass = clMD5.GetMd5Hash(Passwort)
        db.Ticket.SQLausführen("Update OnlineAccounts Set Passwort=@Passwort,NeuEingeben=@NeuEingeben Where ID=@ID",
                               {New SqlParameter With {.ParameterName = "Passwort", .Value = Pass},
                                New SqlParameter With {.ParameterName = "NeuEingeben", .Value = PasswortNeu},
                                New SqlParameter With {.ParameterName = "ID", .Value = ID}})

    End Sub
    ''' <summary>
    ''' Treats 0 as "no value" and stores it as DBNull. Every other value is passed through
    ''' unchanged.
    ''' </summary>
    Private Function NullToDBNull(ByVal Value As Integer) As Object
        If Value = 0 Then Return System.DBNull.Value
        Return Value
    End Function
End Class
''' <summary>
''' Fields that a method doesn't fill keep their defaults of 0, False or Nothing. Passwort holds the
''' stored hash, never the plain text.
''' </summary>
Public Class clOnlineAnmeldungResult
    Public ID As Integer
    Public Erfolgreich As Boolean
    Public PasswortNeu As Boolean
    Public AdressID As Integer
    Public Aktiv As Boolean
    Public Anmeldename As String
    Public Passwort As String
End Class
