Imports TelviMex.Core

''' <summary>The folders of a mailbox in Emailordner; the special folders are created when missing.</summary>
Public Class clOrdnerVerwaltung

    ''' <summary>
    ''' Each SpecialFolders value without a folder gets a row named after the enum member, with the
    ''' member's numeric value as Sort.
    ''' </summary>
    Public Function GetFolders(Postfach As cl_Mail_Postfach) As cl_Mail_Postfach_Ordner()
        For Each Ordner As cl_Mail_Postfach.SpecialFolders In [Enum].GetValues(GetType(cl_Mail_Postfach.SpecialFolders))
            If Postfach.GetSpecialFolderID(Ordner) = 0 Then
                db.Ticket.SQLausführen("Insert into Emailordner (PostfachID, Bezeichnung, Sort) VALUES (@PostfachID, @Bezeichnung, @Sort)",
                                       {New SqlClient.SqlParameter("@PostfachID", Postfach.ID), New SqlClient.SqlParameter("@Bezeichnung", Ordner.ToString), New SqlClient.SqlParameter("@Sort", CInt(Ordner))})
            End If
        Next
        ' Reloading the mailbox brings in the new rows with their IDs; for an unknown mailbox ID
        ' the folders become Nothing.
        Postfach.Ordner = New clPostfachManager().GetPostfach(Postfach.ID)?.Ordner
        Return Postfach.Ordner
    End Function
End Class
