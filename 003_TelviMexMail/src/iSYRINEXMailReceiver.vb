Imports TelviMex.Core.Models.EmailtemplateModels

''' <summary>
''' Contract for a mail receiving back end. It tests a connection, lists UIDs newer than a last
''' known UID, fetches messages by UID and fetches a single body.
''' </summary>
Public Interface iSYRINEXMailReceiver


    Function VerbindungTesten(Anmeldung As cl_Mail_Postfach) As Boolean

    Function GetUIDS(anmeldung As cl_Mail_Postfach, LastUID As String, Optional Startdatum As Date = Nothing) As String()

    Function GetMails(anmeldung As cl_Mail_Postfach, ByVal UIDS() As String) As cl_SYRINEXMail_Inhalt()

    Function GetMailBody(anmeldung As cl_Mail_Postfach, ByVal UID As Long) As String

    ''' <summary>
    ''' Pairs a server UID with its database ID.
    ''' </summary>
    Structure MailimportList
        Public UID As String
        Public DBID As Integer
    End Structure

End Interface
