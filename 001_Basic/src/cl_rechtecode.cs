/*
 * Builds, loads, saves and checks per-employee permission lists. DefaultRechte gives the full list
 * of known permission names. GetRechteFromMitarbeiter decrypts the stored XML from the Mitarbeiter
 * row and overlays its values onto those defaults by name, while SaveRechteFromMitarbeiter
 * serializes a list, encrypts it with the same fixed password and stores it. RechtFür then looks a
 * permission up in such a list.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;
using static TelviMex.Basic.Daten.db;

public class cl_RechteCode
{
    public cl_Rechte[] DefaultRechte(bool AllesErlaubt)
    {
        var _Rechte = new List<cl_Rechte>()
        {
            new cl_Rechte() { Name = "Zugriff auf Einstellungen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Tickets löschen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "CRM öffnen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Telefonlog öffnen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "E-Mails öffnen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Notizen öffnen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Arbeitszeit öffnen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Nur eigene Arbeitszeit sehen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Auswertungscenter öffnen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Tickets berechnen öffnen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "SmartInfos (Adressinformationen aus Wawi) sehen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "E-Mails löschen", Erlaubt = AllesErlaubt },
            new cl_Rechte() { Name = "Stichworte bearbeiten", Erlaubt = AllesErlaubt },
        };

        // The five entries added after this get the opposite value, since they restrict access.
        // DefaultRechte(true) yields 18 entries, 13 true and 5 false.
        AllesErlaubt = !AllesErlaubt;

        _Rechte.Add(new cl_Rechte() { Name = "Nur eigene Tickets sehen/öffnen", Erlaubt = AllesErlaubt });
        _Rechte.Add(new cl_Rechte() { Name = "Nur eigene Tickets sehen/öffnen/anlegen", Erlaubt = AllesErlaubt });
        _Rechte.Add(new cl_Rechte() { Name = "Nur zugewiesene Adressen sehen", Erlaubt = AllesErlaubt });

        _Rechte.Add(new cl_Rechte() { Name = "Ticketlayout bearbeiten (für alle)", Erlaubt = AllesErlaubt });
        _Rechte.Add(new cl_Rechte()
            { Name = "Button 'Alle Tickets abschließen' sichtbar", Erlaubt = AllesErlaubt });

        return _Rechte.ToArray();
    }

    public async Task<cl_Rechte[]> GetRechteFromMitarbeiter(int mbID)
    {
        var aes = new AES_versschlüsseln();
        var dt = await Ticket.SelectAsync($"Select * from Mitarbeiter where ID={mbID}");

        // A row must exist for this ID; a NULL Rechte column means there is no stored list, so the
        // permissive defaults apply.
        if (dt.Rows[0]["Rechte"] is System.DBNull)
        {
            return DefaultRechte(true);
        }
        else
        {
            var rechteencodet = dt.Rows[0]["Rechte"].ToString();
            // A wrong password makes Entschlüsseln return an empty string, and deserializing that
            // throws to the caller.
            rechteencodet = CleanInvalidXmlChars(aes.Entschlüsseln(rechteencodet, "PLACEHOLDER_RIGHTS_PASSWORD"));
            var rechte = DeserializeRechte(rechteencodet);
            var defaultRechte = DefaultRechte(true);
            // Stored names not among the defaults are dropped, and defaults with no stored entry
            // keep their default value.
            foreach (var csv in rechte)
            {
                foreach (var def in defaultRechte)
                {
                    if (csv.Name == def.Name)
                    {
                        def.Erlaubt = csv.Erlaubt;
                        break;
                    }
                }
            }

            return defaultRechte;
        }
    }

    private string CleanInvalidXmlChars(string text)
    {
        // Removes runs of characters outside the listed ranges. That includes control characters
        // such as NUL, tab and newline, and also U+FEFF. SerializeRechte takes ms.GetBuffer, whose
        // unused tail decodes to NUL characters that the XML parser would reject.
        string re = @"[^\x20-\uD7FF\uE000-\uFEFE\uFF00-\uFFFD]+";
        return System.Text.RegularExpressions.Regex.Replace(text, re, "");
    }


    public async Task<bool> SaveRechteFromMitarbeiter(int mbid, cl_Rechte[] rechte)
    {
        try
        {
            var aes = new AES_versschlüsseln();
            var rechteserialize = SerializeRechte(rechte);
            rechteserialize = aes.Verschlüsseln(rechteserialize, "PLACEHOLDER_RIGHTS_PASSWORD");

            var sql = $"Update Mitarbeiter set Rechte=@Rechte where ID={mbid}";
            var param = new List<DbParameter>()
            {
                new SqlParameter("@Rechte", rechteserialize)
            };

            await Ticket.UpdateAsync(sql, param.ToArray());
            return true;
        }
        catch (Exception e)
        {
        }

        // Any failure in serializing, encrypting or updating is swallowed and reported only as
        // false.
        return false;
    }


    string SerializeRechte(cl_Rechte[] rechte)
    {
        var ms = new MemoryStream();
        var xr = new XmlSerializer(rechte.GetType());
        xr.Serialize(ms, rechte);
        var xmledit = System.Text.Encoding.UTF8.GetString(ms.GetBuffer());
        ms.Close();
        return xmledit;
    }

    cl_Rechte[] DeserializeRechte(string xml)
    {
        // Expects the XML array form that SerializeRechte writes for cl_Rechte[].
        var xr = new XmlSerializer(new cl_Rechte[] { }.GetType());
        var ms = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(xml));
        var rechte = (cl_Rechte[])xr.Deserialize(ms);
        ms.Close();
        return rechte;
    }

    public static bool RechtFür(string Name, cl_Rechte[] Rechte)
    {
        foreach (cl_Rechte r in Rechte)
        {
            if (r.Name == Name)
            {
                return r.Erlaubt;
            }
        }

        // A name not in the list counts as allowed; for example, RechtFür("CRM öffnen", []) is
        // true. If a name occurs twice, the first match wins.
        return true;
    }
}
