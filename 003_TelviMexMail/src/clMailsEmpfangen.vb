' Fetches new mail for one mailbox, stores it in the Emails table and hands each stored mail to
' ticket processing. LoadNewMails picks a starting point: a caller date, the UID of the newest
' stored inbox mail, or the last day. It asks the receiver behind clPostfachManager for UIDs,
' drops those already stored and passes the rest to ImportMails in batches. ImportMails downloads
' the messages, sorts each into spam, a filter folder or the inbox, archives it as .eml and
' inserts a row. Unless a mail went to spam, it then runs clMailzuTicket.PrüfeMail; progress goes
' out through WorkEvents.
Imports TelviMex.Core.db
Imports TelviMex.Core

Public Class clMailsEmpfangen

	''' <summary>
	''' pm is set up again through SetInterface on each LoadNewMails call, so it serves whichever
	''' mailbox was passed last.
	''' </summary>
	Private pm As New clPostfachManager
	Public Event WorkEvents(Info As String)
	''' <summary>
	''' A new clMailzuTicket is created for each imported mail that did not go to spam.
	''' </summary>
	Private MtT As clMailzuTicket

	''' <summary>
	''' Any exception is logged and ends the run; nothing is thrown to the caller. SchnellBeenden is
	''' checked before fetching and before each batch.
	''' </summary>
	Public Sub LoadNewMails(Anmeldung As cl_Mail_Postfach, Optional Startdatum As Date = Nothing, Optional ManuelleAuswahl As Boolean = False)
		Try
			pm.SetInterface(Anmeldung)
			Dim UID As Integer = 0
			If SchnellBeenden Then
				Exit Sub
			End If

			' A given Startdatum whose year is greater than the current year minus three (in year
			' N, years N-2 to N) is used with UID 0. An unset date (zero Ticks) or an older one
			' falls back to the newest stored inbox UID.
			If Startdatum.Ticks > 0 And Startdatum.Year > (Date.Now.Year - 3) Then
				UID = 0
			Else
				' "Newest" is by Empfangen, not by highest UID. A stored UID of 0 or NULL is
				' logged as an error and ends the run.
				Dim index As DataTable = Ticket.SQLausführen("Select top 1 [UID] from Emails " &
									  String.Format("where Postfach={0} and Ordner = {1} order by Empfangen desc", Anmeldung.ID, Anmeldung.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Posteingang)), False)
				If index.Rows.Count > 0 Then
					If index.Rows(0).Item(0) IsNot DBNull.Value Then
						UID = CInt(index.Rows(0).Item(0))
						If UID = 0 Then
							SYRINEXLog.Write("FEHLER Select top 1 [UID] from Emails!", Me, True)
							Exit Sub
						End If
					Else
						SYRINEXLog.Write("FEHLER Select top 1 [UID] from Emails!", Me, True)
						Exit Sub
					End If
				Else
					' When the inbox has no stored mail, only mail from the last day is requested.
					UID = 0
					Startdatum = Date.Now.AddDays(-1)
				End If
			End If

			Dim uids As List(Of String)


			uids = pm.SYRINEXMailReceiver.GetUIDS(Anmeldung, UID.ToString, Startdatum).ToList
			If uids IsNot Nothing Then
				' Single quotes in UIDs are doubled before they go into the IN list, e.g. "5" and
				' "o'k" give IN ('5','o''k'). Each UID returned by the query is then removed from
				' the list.
				Dim dtVorhandene = Ticket.SQLausführen(String.Format("Select UID from emails where Postfach={0} and UID in ('{1}')", Anmeldung.ID, String.Join("','", uids.Select(Function(u) Replace(u, "'", "''")).ToArray)), False)
				For i = 0 To dtVorhandene.Rows.Count - 1
					uids.Remove(dtVorhandene.Rows(i).Item(0).ToString)
				Next
				RaiseEvent WorkEvents(Anmeldung.Bezeichnung & " - Neue E-Mails:" & uids.Count.ToString)
				Dim ImportList As New List(Of iSYRINEXMailReceiver.MailimportList)
				' Each UID is checked again with a parameter before it is queued. A batch is sent
				' once the list exceeds ten, so calls carry eleven UIDs; the rest go in the call
				' after the loop.
				For Each Mail As String In uids
					dtVorhandene = Ticket.SQLausführen(String.Format("Select UID from emails where Postfach={0} and UID =@UID", Anmeldung.ID), New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "UID", .Value = If(Mail, "")}})
					If dtVorhandene.Rows.Count = 0 Then
						ImportList.Add(New iSYRINEXMailReceiver.MailimportList With {.UID = Mail})
						If ImportList.Count > 10 Then
						If SchnellBeenden Then
							Exit Sub
						End If


                                ImportMails(Anmeldung, ImportList.ToArray)
							ImportList.Clear()
						End If
					End If
				Next
				If ImportList.Count > 0 Then
                        If SchnellBeenden Then
                            Exit Sub
                        End If
                        ImportMails(Anmeldung, ImportList.ToArray)
						ImportList.Clear()
					End If
			Else
				SYRINEXLog.Write("FEHLER keine UIDS erhalten, Probleme mit Mailserver", Me, True)
			End If
		Catch ex As Exception
			SYRINEXLog.Write(ex, Me)
		End Try
	End Sub

	''' <summary>
	''' dbg records the steps reached. It is written to the log, joined with "-", only when the
	''' outer Try catches an error, e.g. "Start-Start GetMails-Mails empfangen-Import:17".
	''' </summary>
	Private Sub ImportMails(anmeldung As cl_Mail_Postfach, ImportList() As iSYRINEXMailReceiver.MailimportList)
		Dim dbg As New List(Of String)
		dbg.Add("Start")
		Try

			Dim Neuladen As New List(Of String)
			For Each iml In ImportList
				Neuladen.Add(iml.UID)
			Next

			dbg.Add("Start GetMails")
			' All UIDs of the batch are fetched in one call. A Nothing result is logged and ends
			' this batch.
			Dim Liste() As cl_SYRINEXMail_Inhalt = pm.SYRINEXMailReceiver.GetMails(anmeldung, Neuladen.ToArray)
			If Liste Is Nothing Then
				SYRINEXLog.Write("FEHLER konnte keine E-Mails abrufen.", Me, True)
				Exit Sub
			End If

			dbg.Add("Mails empfangen")
			Dim Zähler As Integer = 0

			For Each Item In Liste
				dbg.Add("Import:" & Item.UID)
				If SchnellBeenden Then
					Exit For
				End If

                    Dim strMessageID As String = Item.GesamteEmail.MessageID

                    Zähler += 1
                    RaiseEvent WorkEvents(Zähler.ToString & "/" & Liste.Length.ToString)

                    ' The inner Try keeps a failure to the current mail: it is logged and the loop
                    ' goes on with the next one.
                    Try


                        Dim dta As DataTable

                        Dim Ziel As Integer = anmeldung.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Posteingang)
                        Dim dt = Ticket.SQLausführen("Select count(*) from Blacklist where Absender =@Absender or Absender =@Domain",
                                        New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "Absender", .Value = Item.absender},
                                                                      New SqlClient.SqlParameter With {.ParameterName = "Domain", .Value = Item.absender.Split("@")(1)}})
                        If CInt(dt.Rows(0).Item(0)) > 0 Then
                            Ziel = anmeldung.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Spam)
                        Else
                            Dim betreff = Ticket.ClearText(Item.Bezeichnung)
                            Dim strFilter As String = "Select eo.ID from Emailordner_Filter eof " &
                                                      "JOIN Emailordner eo on eof.EmailordnerID = eo.ID " &
                                                      "where Absender =@Absender or " &
                                                      "Absender =@Domain or " &     'Domäne kann mal verallgemeinert vorkommen!!!
                                                      "Betreff=@Betreff "
                            dta = Ticket.SQLausführen(strFilter, New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "Betreff", .Value = betreff},
                                                                                              New SqlClient.SqlParameter With {.ParameterName = "Absender", .Value = Item.absender},
                                                                                              New SqlClient.SqlParameter With {.ParameterName = "Domain", .Value = Item.absender.Split("@")(1)}})
                            If dta.Rows.Count > 0 Then
                                ' When several filter rows match, the first row returned decides
                                ' the folder.
                                Ziel = GetSafe.ToInt(dta.Rows(0).Item(0))
                            End If

                        End If
                        Dim strexistsql As String = ""

                        ' In ExchangeMode a row with the same MessageID also counts as existing,
                        ' so one message under a new UID is not stored twice.
                        If Not anmeldung.Regel(cl_Mail_Postfach.RegelNamen.ExchangeMode) Then
                            strexistsql = String.Format("Select UID from emails where Postfach={0} and UID =@UID", anmeldung.ID)
                        Else
                            strexistsql = String.Format("Select UID from emails where Postfach={0} and (UID =@UID or MessageID=@MessageID)", anmeldung.ID)
                        End If
                        ' The lambda builds new parameter objects for each query, because an
                        ' SqlParameter can belong to only one command's parameter collection at a
                        ' time.
                        Dim existParams = Function() New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "UID", .Value = If(Item.UID, "")},
                                                                                   New SqlClient.SqlParameter With {.ParameterName = "MessageID", .Value = If(Item.MessageID, "")}}
                        Dim dtVorhandene = Ticket.SQLausführen(strexistsql, existParams.Invoke())
                        If dtVorhandene.Rows.Count = 0 Then

                            Dim strSql As String = "Insert Into Emails (UID,Ordner,Postfach,Betreff,Von,An,Inhalt,HatAnhang,Empfangen,ArchivPfad,MessageID) VALUES (@UID,@Ordner,@Postfach,@Betreff,@Von,@An,@Inhalt,@HatAnhang,@Empfangen,@ArchivPfad,@MessageID)"

                            ' The subject is cut to 250 characters; this also changes the
                            ' Item.Bezeichnung that PrüfeMail sees later.
                            If Item.Bezeichnung.Length > 250 Then Item.Bezeichnung = Item.Bezeichnung.Substring(0, 250)
                            Dim lstParam As New List(Of SqlClient.SqlParameter)
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "UID", .Value = Item.UID})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "Ordner", .Value = Ziel})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "Postfach", .Value = anmeldung.ID})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "Betreff", .Value = Item.Bezeichnung})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "Von", .Value = Item.absender})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "An", .Value = Item.Empfaenger})
                            ' The stored body is flattened to one line: Environment.NewLine
                            ' becomes a space, runs of spaces collapse to one, and a leading space
                            ' is dropped. For example, "\r\n Hallo\r\nWelt" becomes "  Hallo
                            ' Welt", then " Hallo Welt", then "Hallo Welt".
                            Dim atxt As String = Item.GesamteEmail.GetBodyAsText(False)
                            atxt = atxt.Replace(Environment.NewLine, " ")
                            atxt = System.Text.RegularExpressions.Regex.Replace(atxt, " {2,}", " ")
                            If atxt.StartsWith(" ") And atxt.Length > 3 Then
                                atxt = atxt.Remove(0, 1)
                            End If

                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "Inhalt", .Value = atxt})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "HatAnhang", .Value = Item.HatAnhaenge})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "Empfangen", .Value = Item.EmpfangenAm})
                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "MessageID", .Value = Item.MessageID})
                            Dim pfad As String = ""
                            ' When MailArchiv is set, the mail is saved as <MailArchiv>\<folder
                            ' caption>\<UID>.eml, and the folder is created first. An existing
                            ' file is kept, not written again. Without MailArchiv, ArchivPfad is
                            ' stored as "".
                            If anmeldung.MailArchiv <> "" Then
                                pfad = IO.Path.Combine(anmeldung.MailArchiv, anmeldung.GetFolderCaption(Ziel))

                                If pfad <> "" Then
                                    If Not IO.Directory.Exists(pfad) Then
                                        IO.Directory.CreateDirectory(pfad)
                                    End If
                                    pfad = IO.Path.Combine(pfad, Item.UID & ".eml")
                                    If Not IO.File.Exists(pfad) Then
                                        Item.GesamteEmail.Save(pfad)
                                    End If
                                End If
                            End If

                            Item.Speicherpfad = pfad

                            lstParam.Add(New SqlClient.SqlParameter With {.ParameterName = "ArchivPfad", .Value = pfad})

                            ' Existence is checked again after archiving, right before the insert,
                            ' so a row stored in the meantime is not added twice.
                            dtVorhandene = Ticket.SQLausführen(strexistsql, existParams.Invoke())
                            If dtVorhandene.Rows.Count = 0 Then
                                Ticket.SQLausführen(strSql, lstParam.ToArray)
                                ' The new row's ID is read back by UID into Item.DBID. Spam mails
                                ' get no DBID and skip the ticket check.
                                dtVorhandene = Ticket.SQLausführen(String.Format("Select ID from emails where Postfach={0} and UID =@UID", anmeldung.ID), New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "UID", .Value = If(Item.UID, "")}})

                                If dtVorhandene.Rows.Count > 0 And Not Ziel = anmeldung.GetSpecialFolderID(cl_Mail_Postfach.SpecialFolders.Spam) Then
                                    Item.DBID = CInt(dtVorhandene.Rows(0).Item(0))
                                    MtT = New clMailzuTicket
                                    MtT.PrüfeMail(anmeldung, Item)
                                End If

                            End If
                        End If
                    Catch ex As Exception
                        SYRINEXLog.Write(ex, Me)
                    End Try

                    dbg.Add("Import fertig")
                Next
				dbg.Add("ImportMails fertig")
			Catch ex As Exception
				SYRINEXLog.Write(ex, Me)
				SYRINEXLog.Write("ImportMails:" & String.Join("-", dbg.ToArray), Me, True)
			End Try
	End Sub
End Class
