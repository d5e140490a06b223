/*
 * Counts inbox messages whose subject contains the text, polling until more than atLeast match or
 * the wait runs out.
 */
using MailKit.Net.Imap;
using MailKit.Search;

/// <summary>The inbox of the local user "ticket" (tools/mail.sh) over IMAP.</summary>
public static class Mailbox
{
    public static async Task<int> Count(string subject, TimeSpan wait, int atLeast = 0)
    {
        // Always polls at least once, waiting 500 ms before each poll and opening a new IMAP
        // connection every time. With TimeSpan.Zero it polls once, and with atLeast 0 it waits for
        // the first match.
        DateTime until = DateTime.Now + wait;
        int count;
        do
        {
            await Task.Delay(500);
            using var imap = new ImapClient();
            await imap.ConnectAsync("localhost", 143, MailKit.Security.SecureSocketOptions.None);
            await imap.AuthenticateAsync("ticket", "ticket");
            await imap.Inbox.OpenAsync(MailKit.FolderAccess.ReadOnly);
            count = (await imap.Inbox.SearchAsync(SearchQuery.SubjectContains(subject))).Count;
        } while (count <= atLeast && DateTime.Now < until);
        return count;
    }
}
