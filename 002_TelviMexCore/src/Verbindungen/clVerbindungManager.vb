' Reads and writes the VerbindungenNeu rows of one address as mVerbindungenListe items through
' db.Ticket.SQLausführen. GetList returns the rows ordered by Sort, then ID, and creates a first
' row named after the address when there are none. Folders (Art 0) and connections (Art 1) are
' inserted by separate methods. SaveChanges writes back only items whose Changes list is not
' empty.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports TelviMex.Core.Verbindungen.Model

Namespace Verbindungen
Public Class clVerbindungManager

    Public Function GetList(AdressID As Integer) As List(Of mVerbindungenListe)

        Dim tab As DataTable = db.Ticket.SQLausführen($"Select * from VerbindungenNeu where AdresseID={AdressID} Order By Sort,ID", False)

        ' An address with no rows gets one row named after its Suchbegriff, or after Firma1 when
        ' that is null. AdressID must match an existing address, since Rows(0) is read without a
        ' check.
        If tab.Rows.Count = 0 Then
            'Kein Eintrag-> Neuen Anlegen
            Dim tabAdresse = db.Ticket.SQLausführen($"Select COALESCE(Suchbegriff, Firma1) as Bezeichnung from adressen where ID={AdressID}", False)
            Dim bez = GetSafe.ToStr(tabAdresse.Rows(0)(0))

            db.Ticket.SQLausführen($"Insert Into verbindungenNeu (AdresseID,Bezeichnung) VALUES ({AdressID},@Bezeichnung)",
                                   New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "@Bezeichnung", .Value = bez}})
            tab = db.Ticket.SQLausführen($"Select * from VerbindungenNeu where AdresseID={AdressID}", False)
        End If

        Dim Liste As New List(Of mVerbindungenListe)
        For Each r As DataRow In tab.Rows
            Dim Item As New mVerbindungenListe
            Item.ID = GetSafe.ToInt(r("ID"))
            Item.Art = GetSafe.ToInt(r("Art"))
            Item.AdresseID = GetSafe.ToInt(r("AdresseID"))
            Item.Bezeichnung = GetSafe.ToStr(r("Bezeichnung"))
            Item.Inhalt = GetSafe.ToStr(r("Inhalt"))
            If Not r("Sort") Is DBNull.Value Then
                Item.Sort = GetSafe.ToInt(r("Sort"))
            End If
            If Not r("ParentID") Is DBNull.Value Then
                Item.Parent = GetSafe.ToInt(r("ParentID"))
            End If

            ' Clearing Changes after the properties are filled leaves the item with no recorded
            ' edits. SaveChanges then skips it until it is modified after loading.
            Item.Changes.Clear()
            Liste.Add(Item)

        Next

        Return Liste

    End Function

    ''' <summary>
    ''' Counts only Art 1 rows, the kind CreateConnection inserts; folders created with Art 0 are
    ''' not included.
    ''' </summary>
    Public Function GetCountVerbindungen(AdressID As Integer) As Integer
        Dim tab As DataTable = db.Ticket.SQLausführen("Select Count(*) from VerbindungenNeu v " &
                                                      $"Where v.AdresseID={AdressID} and v.Art=1", False)
        Return GetSafe.ToInt(tab.Rows(0)(0))
    End Function

    ''' <summary>
    ''' Returns the first cell of the first row SQLausführen gives back for the insert, or 0 when it
    ''' returns no rows.
    ''' </summary>
    Public Function CreateConnection(AdresseID As Integer, ParentID As Integer) As Integer

        Dim tab = db.Ticket.SQLausführen("Insert Into VerbindungenNeu (AdresseID,Art,ParentID,Bezeichnung) VALUES " &
                                         $"({AdresseID},1,{ParentID},'Neue Verbindung')", False)
        If tab.Rows.Count > 0 Then
            Return tab.Rows(0)(0)
        Else : Return 0
        End If

    End Function

    Public Function CreateFolder(AdresseID As Integer, ParentID As Integer, Bezeichnung As String) As Integer

        Dim tab = db.Ticket.SQLausführen($"Insert Into VerbindungenNeu (AdresseID,Bezeichnung,ParentID,Art) VALUES ({AdresseID},@Bezeichnung,{ParentID},0)",
                                         New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "@Bezeichnung", .Value = Bezeichnung}})
        If tab.Rows.Count > 0 Then
            Return tab.Rows(0)(0)
        Else : Return 0
        End If

    End Function

    ''' <summary>
    ''' Deletes only the row with this ID; rows whose ParentID refers to it are left as they are.
    ''' </summary>
    Public Sub Loeschen(ID As Integer)
        db.Ticket.SQLausführen($"Delete from VerbindungenNeu where ID={ID}", False)
    End Sub

    Public Sub SaveChanges(Liste As mVerbindungenListe())

        For Each item In Liste
            If item.Changes.Count > 0 Then

                Dim pParent As SqlClient.SqlParameter = New SqlClient.SqlParameter With {.ParameterName = "@ParentID"}
                ' A Nothing Parent is sent as DBNull, so ParentID becomes SQL NULL, the same as
                ' the first row GetList creates.
                If item.Parent Is Nothing Then
                    pParent.Value = DBNull.Value
                Else
                    pParent.Value = item.Parent
                End If

                db.Ticket.SQLausführen("Update VerbindungenNeu Set ParentID=@ParentID, Bezeichnung=@Bezeichnung," &
                                       $"Inhalt=@Inhalt,Sort=@Sort Where ID={item.ID}",
                                       New SqlClient.SqlParameter() {
                                           pParent,
                                           New SqlClient.SqlParameter With {.ParameterName = "@Bezeichnung", .Value = item.Bezeichnung},
                                       New SqlClient.SqlParameter With {.ParameterName = "@Inhalt", .Value = item.Inhalt},
                                       New SqlClient.SqlParameter With {.ParameterName = "@Sort", .Value = item.Sort}
                                       })

                ' Clearing Changes after the update keeps a later SaveChanges on the same list
                ' from rewriting the row unless it changed again.
                item.Changes.Clear()
            End If
        Next
    End Sub

End Class
End Namespace
