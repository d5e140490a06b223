/*
 * Assigns a ticket its number once, built from a template in the settings, and stores it with the
 * ticket row. The sync and async methods do the same steps. They read the row and return an
 * existing number as it is; otherwise they fill the template placeholders from database counters
 * and the current date and write the number back, adding a GUID when the row lacks one. PadZeros
 * and DirectlyPadZeros give the counter its width.
 */
using System;
using System.Data.Common;
using System.Threading.Tasks;
using TelviMex.Basic.Daten;
using MySqlConnector;
using static TelviMex.Basic.Daten.db;

namespace TelviMex.Basic.Logic.Ticket;

public class TicketNumberManager
{

	/// <summary>
	/// Erstellt eine Ticketnummer anhand der Einstellungen
	/// </summary>
	/// <param name="TicketID">Ticket</param>
	/// <returns></returns>
	public string CreateTicketNumber(int TicketID)
	{
		string neueTicketNummer = TicketID.ToString();
		// A missing ticket returns "0", and a ticket that already has a TicketNR returns it
		// unchanged, so repeat calls do not change the number.
		System.Data.DataTable dtTicket = db.Ticket.Select($"Select TicketNR,GUID from Ticket where ID={TicketID}");

		// Ticket im System gefunden
		if (dtTicket.Rows.Count == 0)
		{
			return "0";
		}

		// Ticket hat bereits eine Nummer
		if (dtTicket.Rows[0]["TicketNR"] != System.DBNull.Value)
		{
			return dtTicket.Rows[0]["TicketNR"].ToString();
		}

		// Re-define Ticketnummer: Einstellungen gesetzt?
		string TicketNr;
		// A null or empty setting falls back to the plain global counter.
		if (PublicSettings.Instance.Allgemein.TicketNr is {Length: > 0})
		{
			TicketNr = PublicSettings.Instance.Allgemein.TicketNr;
		}
		else
		{
			TicketNr = "{Nummer}";
		}

		// TicketNr nur setzen, wenn wir wirklich eine Ticket Num anlegen sollen
		if (TicketNr.Contains("{Nummer}") || TicketNr.Contains("{JNummer}"))
		{
			// Without {Nummer} or {JNummer} the template is ignored and the ticket ID string
			// becomes the number.
			if (TicketNr.Contains("{Nummer}"))
			{
				string nextID = GetNextTicketNumber();
				nextID = PadZeros(ref TicketNr, nextID);
				// TicketNr is updated too, so a template with both placeholders gets {JNummer}
				// replaced in the already filled text. Example: template "{Jahr}-{Nummer}x5" with
				// counter 42 gives "{Jahr}-00042", and then the year is inserted.
				neueTicketNummer = TicketNr = TicketNr.Replace("{Nummer}", nextID);
			}
			if (TicketNr.Contains("{JNummer}"))
			{
				string nextID = GetNextTicketNumber(DateTime.Now.Year);
				nextID = PadZeros(ref TicketNr, nextID);
				neueTicketNummer = TicketNr.Replace("{JNummer}", nextID);
			}
			// Padding to 2 turns month 3 into "03" and leaves a four-digit year as it is.
			neueTicketNummer = neueTicketNummer.Replace("{Monat}", DirectlyPadZeros(DateTime.Now.Month.ToString(), 2));
			neueTicketNummer = neueTicketNummer.Replace("{Jahr}", DirectlyPadZeros(DateTime.Now.Year.ToString(), 2));
		}

		//TicketNR setzen
		if (dtTicket.Rows[0]["GUID"] == System.DBNull.Value)
		{
			// Format N gives 32 hex digits without hyphens.
			var GUID = Guid.NewGuid().ToString("N");
			DbParameter[] parameter =
			[
				db.Ticket.CreateParameter("@TicketNr", System.Data.DbType.String, neueTicketNummer),
				db.Ticket.CreateParameter("@GUID", System.Data.DbType.String, GUID)
			];
			db.Ticket.Update($"Update Ticket Set TicketNr=@TicketNr, GUID=@GUID where ID={TicketID}", parameter);
		}
		else
		{
			DbParameter[] parameter = 
				[
				db.Ticket.CreateParameter("@TicketNr", System.Data.DbType.String, neueTicketNummer)
			];
			db.Ticket.Update($"Update Ticket Set TicketNr=@TicketNr where ID={TicketID}", parameter);
		}

		return neueTicketNummer;
	}

	public async Task<string> CreateTicketNumberAsync(int TicketID)
	{
		string neueTicketNummer = TicketID.ToString();
		System.Data.DataTable dtTicket = await db.Ticket.SelectAsync($"Select TicketNR,GUID from Ticket where ID={TicketID}");

		// Ticket im System gefunden
		if (dtTicket.Rows.Count == 0)
		{
			return "0";
		}

		// Ticket hat bereits eine Nummer
		if (dtTicket.Rows[0]["TicketNR"] != System.DBNull.Value)
		{
			return dtTicket.Rows[0]["TicketNR"].ToString();
		}

		// Re-define Ticketnummer: Einstellungen gesetzt?
		string TicketNr = PublicSettings.Instance.Allgemein.TicketNr;

		// Same fallback as the length check in the sync version.
		if (string.IsNullOrEmpty(TicketNr))
		{
			TicketNr = "{Nummer}";
		}

		// TicketNr nur setzen, wenn wir wirklich eine Ticket Num anlegen sollen
		if (TicketNr.Contains("{Nummer}") || TicketNr.Contains("{JNummer}"))
		{
			if (TicketNr.Contains("{Nummer}"))
			{
				string nextID = await GetNextTicketNumberAsync(0);
				nextID = PadZeros(ref TicketNr, nextID);
				neueTicketNummer = TicketNr = TicketNr.Replace("{Nummer}", nextID);
			}
			if (TicketNr.Contains("{JNummer}"))
			{
				string nextID = await GetNextTicketNumberAsync(DateTime.Now.Year);
				nextID = PadZeros(ref TicketNr, nextID);
				neueTicketNummer = TicketNr.Replace("{JNummer}", nextID);
			}
			neueTicketNummer = neueTicketNummer.Replace("{Monat}", DirectlyPadZeros(DateTime.Now.Month.ToString(), 2));
			neueTicketNummer = neueTicketNummer.Replace("{Jahr}", DirectlyPadZeros(DateTime.Now.Year.ToString(), 2));
		}

		//TicketNR setzen
		if (dtTicket.Rows[0]["GUID"] == System.DBNull.Value)
		{
			var GUID = Guid.NewGuid().ToString("N");
			DbParameter[] param =
			{
				db.Ticket.CreateParameter("@TicketNr", System.Data.DbType.String, neueTicketNummer),
				db.Ticket.CreateParameter("@GUID", System.Data.DbType.String, GUID)
			};
			await db.Ticket.UpdateAsync($"Update Ticket Set TicketNr=@TicketNr, GUID=@GUID where ID={TicketID}", param);
		}
		else
		{
			DbParameter[] param =
			{
				db.Ticket.CreateParameter("@TicketNr", System.Data.DbType.String, neueTicketNummer)
			};
			await db.Ticket.UpdateAsync($"Update Ticket Set TicketNr=@TicketNr where ID={TicketID}", param);
		}

		return neueTicketNummer;
	}

	async Task<string> GetNextTicketNumberAsync(int Jahr = 0)
	{
		// Year 0, used for {Nummer}, is sent as SQL Null; {JNummer} passes the current year.
		string sJahr = Jahr == 0 ? "Null" : Jahr.ToString();
		
		// MySQL calls the procedure with CALL; any other connection type uses EXECUTE syntax.
		if (db.Ticket.ConnectionType == Database.ConnectionTypes.MySQL)
		{
			var dtNr = await db.Ticket.SelectAsync($"Call SYRINEX_GetNextNumber({sJahr})");
			if (dtNr.Rows.Count > 0)
			{
				return dtNr.Rows[0][0].ToString();
			}
		}
		else
		{
			var dtNr = await db.Ticket.SelectAsync($"execute	[SYRINEX_GetNextNumber] {sJahr}");
			if (dtNr.Rows.Count > 0)
			{
				return dtNr.Rows[0][0].ToString();
			}
		}

		// No result row yields "0", which is then padded like a real number.
		return "0";
	}

	string GetNextTicketNumber(int Jahr = 0)
	{
		string sJahr = Jahr == 0 ? "Null" : Jahr.ToString();
		// Same query choice as the async version, returning the first column of the first row.
		var dtNr = db.Ticket.ConnectionType == Database.ConnectionTypes.MySQL ? db.Ticket.Select($"Call SYRINEX_GetNextNumber({sJahr})") : db.Ticket.Select($"execute	[SYRINEX_GetNextNumber] {sJahr}");
		if (dtNr.Rows.Count > 0)
		{
			return dtNr.Rows[0][0].ToString();
		}

		return "0";
	}

	/// <summary>
	/// Füllt das nextID um xx stellen mit 0 auf
	/// </summary>
	/// <param name="template">Template: {Jahr}SYRINEX-1000 {x4}</param>
	/// <param name="nextID">Nächste Ticket Num: z.B. 12</param>
	/// <returns></returns>
	static string PadZeros(ref string template, string nextID)
	{

		// Only the first "}x" counts, and only one digit after it, so widths run from 0 to 9 and
		// "}x12" pads to 1. Example: "{Nummer}x4" with "12" gives "0012" and leaves the template
		// as "{Nummer}". The template comes back through ref, so the marker is not printed.
		if (template.Contains("}x"))
		{
			int x = template.IndexOf("}x");
			if (x + 2 < template.Length)
			{
				// Nach x muss eine zahl stehen, sonst ignorieren!
				int ziffernanzahl = 0;
				char zahl = template[x+2];

				if (int.TryParse(zahl.ToString(), out ziffernanzahl))
				{
					template = template.Replace($"x{zahl}", "");
					nextID = DirectlyPadZeros(nextID, ziffernanzahl);
				}
			}
		}

		return nextID;
	}

	static string DirectlyPadZeros(string nextID, int numberOfZeros)
	{
		// numberOfZeros is the target length, not a count of zeros: ("7", 2) gives "07", and
		// longer input is never cut.
		while (nextID.Length < numberOfZeros)
		{
			nextID = "0" + nextID;
		}

		return nextID;
	}

}
