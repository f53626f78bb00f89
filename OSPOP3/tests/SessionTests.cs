/*
 * xUnit tests that drive SessionClass through its Session interface against a live local POP3
 * server. Each test gets a fresh instance whose constructor records every StatusChanged,
 * ErrorPOP3, Connected and Closed event in log, and many assertions check the order or last entry
 * of that log. Dispose sends RSET after each test so deletion marks are cleared. The tests cover
 * the state sequence, listing, fetching and parsing, deletion, error reporting, status filtering,
 * event removal, timeouts, decoding and saving.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using OSPOP3;
using Xunit;

// Runs against the test Dovecot that scripts/dovecot.sh starts (login "test", password "secret",
// the three messages of tests/mailbox). No test sends QUIT after a delete, so the mailbox stays.
public class SessionTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new class instance for each test, so every test starts with its own
    /// unconnected session and empty log.
    /// </summary>
    private readonly Session session = new SessionClass();
    private readonly List<string> log = new List<string>();

    public SessionTests()
    {
        // Entries read "type text", e.g. "stPOP3Request USER test", which is the form the
        // assertions search for.
        session.StatusChanged += (status, type) => log.Add(type + " " + status);
        session.ErrorPOP3 += (short number, ref string description) => log.Add("error " + number + " " + description);
        session.Connected += () => log.Add("connected");
        session.Closed += () => log.Add("closed");
    }

    public void Dispose()
    {
        // On a session that was never opened, RSET just reports a number 2 error through the
        // events instead of throwing.
        session.ResetSession();
    }

    private void Open()
    {
        Assert.True(session.OpenPOP3("127.0.0.1", 110, "test", "secret"));
    }

    /// <summary>
    /// The collection enumerates plain objects, so each item is cast to the interface under test.
    /// </summary>
    private static T[] Items<T>(VBA.Collection collection)
    {
        return collection.Cast<T>().ToArray();
    }

    [Fact]
    public void OpenPOP3StepsThroughTheStatesAndRaisesConnected()
    {
        var states = new List<StateConstants>();
        session.StateChanged += (ref StateConstants state) => states.Add(state);
        Open();
        Assert.Equal(StateConstants.popAuthenticated, session.State);
        // The exact order SetState is called in OpenPOP3, from resolving to authenticated.
        Assert.Equal("popResolvingHost popHostResolved popConnecting popConnected popAuthenticating popAuthenticated",
            string.Join(" ", states));
        Assert.Contains("stPOP3Request USER test", log);
        // Connected fires after the last state change, so it is the final log entry.
        Assert.Equal("connected", log.Last());
    }

    [Fact]
    public void StatAndListDescribeTheMailbox()
    {
        Open();
        Assert.Equal(3, session.GetMessageCount());
        int size = session.GetMailboxSize();
        VBA.Collection listed = session.GetMessageList();
        Assert.Same(listed, session.MessageList);
        MessageListEntry[] list = Items<MessageListEntry>(listed);
        Assert.Equal(new[] { 1, 2, 3 }, list.Select(entry => entry.ID));
        // The sizes from LIST must add up to the octet total from STAT, which GetMailboxSize also
        // stores in MailboxSize.
        Assert.Equal(size, list.Sum(entry => entry.Size));
        Assert.Equal(size, session.MailboxSize);
        // Every listed message must have a UIDL, with no two the same.
        Assert.Equal(3, list.Select(entry => entry.UIDL).Where(uidl => uidl != "").Distinct().Count());
    }

    [Fact]
    public void GetMessageParsesTheMultipartMessage()
    {
        Open();
        Message message = session.GetMessage(2);
        Assert.Same(message, session.SelectedMessage);
        // Index 1 of the zero-based array is message 2, so the UIDL fetched with RETR must match
        // the one from the listing.
        Assert.Equal(Items<MessageListEntry>(session.GetMessageList())[1].UIDL, message.UIDL);
        Assert.StartsWith("From: Carol <carol@example.com>\r\n", message.All);
        Assert.Equal("Carol", message.Sender.Name);
        Assert.Equal("carol@example.com", message.Sender.Address);
        Assert.Equal("bob@example.com", Items<Email>(message.Recipients).Single().Address);
        Assert.Equal("Report with attachment", message.Subject);
        Assert.Equal("Mon, 14 Dec 2026 11:00:00 +0000", message.DateSent);
        Assert.Equal("multipart/mixed", message.ContentType);
        Assert.Equal("See the report.", message.Body.Trim());
        Assert.Equal("<p>See the <b>report</b>.</p>", message.HTMLBody.Trim());
        Attachment attachment = Items<Attachment>(message.Attachments).Single();
        Assert.Equal(new[] { "report.txt", "attachment", "base64", "text/plain", "report.txt", "UmVwb3J0OiBhbGwgZ29vZC4K" },
            new[] { attachment.AttachmentName, attachment.ContentDisposition, attachment.ContentTransferEncoding,
                attachment.ContentType, attachment.Filename, attachment.Body.Trim() });
    }

    [Fact]
    public void GetMessageReadsCcRepeatedHeadersAndDotStuffedLines()
    {
        Open();
        Message message = session.GetMessage(3);
        Assert.Equal(new[] { "Bob", "Erin" }, Items<Email>(message.Recipients).Select(email => email.Name));
        Assert.Equal("frank@example.com", Items<Email>(message.RecipientsCC).Single().Address);
        Assert.Equal("Café meeting", message.Subject);
        Assert.Equal("utf-8", message.Charset);
        Assert.Equal("quoted-printable", message.ContentTransferEncoding);
        Assert.Equal("Meet at the café.", message.Body.Trim());
        Header[] headers = Items<Header>(message.Headers);
        Assert.Equal(new[] { "first", "second" }, Items<string>(headers.Single(header => header.Name == "X-Tag").Values));
        Assert.Equal("From To Cc Subject Date Message-ID X-Tag MIME-Version Content-Type Content-Transfer-Encoding",
            string.Join(" ", headers.Select(header => header.Name)));
        // The POP3 server dot-stuffs a body line that starts with a dot; Command strips one dot,
        // so the text comes back unchanged.
        Assert.Contains("\r\n.and a line that starts with a dot.\r\n", session.GetMessage(1).All);
    }

    [Fact]
    public void GetMessageHeadersLeavesTheBodyOut()
    {
        Open();
        Message message = session.GetMessageHeaders(1);
        Assert.Equal("Plain hello", message.Subject);
        // TOP 1 0 returns headers only, so the parsed body is empty.
        Assert.Equal("", message.Body);
        Assert.Same(message, session.SelectedMessage);
        // With one line requested, TOP returns the first body line.
        Assert.Equal("Hello Bob,", session.GetMessageHeaders(1, 1).Body.Trim());
        Assert.Contains("stPOP3Request TOP 1 1", log);
    }

    [Fact]
    public void DeleteResetAndRemoveFromServer()
    {
        Open();
        Assert.True(session.DeleteMessage(1));
        Assert.NotNull(session.GetMessage(3, true));
        // Messages 1 and 3 are marked deleted, and LIST leaves marked messages out.
        Assert.Equal(new[] { 2 }, Items<MessageListEntry>(session.GetMessageList()).Select(entry => entry.ID));
        Assert.True(session.ResetSession());
        // RSET clears both marks, so all three messages come back.
        Assert.Equal(3, Items<MessageListEntry>(session.GetMessageList()).Length);
    }

    [Fact]
    public void ClosePOP3QuitsAndRaisesClosed()
    {
        Open();
        log.Clear();
        session.ClosePOP3();
        Assert.Equal(StateConstants.popClosed, session.State);
        // The popClosing status comes before the QUIT request because ClosePOP3 sets the state
        // first.
        Assert.Equal(new[] { "stState popClosing", "stPOP3Request QUIT" }, log.Take(2));
        Assert.Equal("closed", log.Last());
    }

    [Fact]
    public void AFailedOpenClosesBeforeRaisingErrorPOP3()
    {
        var statesAtError = new List<StateConstants>();
        // Records the state at the moment of each error, which shows that Try disconnected before
        // firing.
        session.ErrorPOP3 += (short number, ref string description) => statesAtError.Add(session.State);
        // The wrong password gets a -ERR on PASS; since OpenPOP3 closes on any error, the session
        // still ends popClosed.
        Assert.False(session.OpenPOP3("127.0.0.1", 110, "test", "wrong"));
        // Nothing listens on port 1, so the connect fails with a socket error.
        Assert.False(session.OpenPOP3("127.0.0.1", 1, "test", "secret"));
        Assert.Equal("popClosed popClosed", string.Join(" ", statesAtError));
        Assert.Equal(StatusTypeConstants.stError, session.StatusType);
        Assert.DoesNotContain("connected", log);
        Assert.Equal("127.0.0.1", session.ServerName);
        // The arguments are stored even though both opens failed.
        Assert.Equal(1, session.PortNumber);
        Assert.False(session.GetMailboxSize() > 0);
        // With no connection, STAT fails on the null reader with the number 2 error, and the
        // mailbox size stays 0.
        Assert.StartsWith("error 2 Not connected", log.Last(entry => entry.StartsWith("error")));
    }

    [Fact]
    public void OpenPOP3FallsBackToTheProperties()
    {
        session.ServerName = "127.0.0.1";
        session.PortNumber = 110;
        session.Login = "test";
        session.Password = "secret";
        Assert.True(session.OpenPOP3());
    }

    [Fact]
    public void AnErrReplyKeepsTheSessionAndRaisesErrorPOP3()
    {
        Open();
        // RETR 99 gets -ERR, so GetMessage returns null; number 1 errors do not close the session,
        // so the state stays authenticated.
        Assert.Null(session.GetMessage(99));
        Assert.False(session.DeleteMessage(99));
        Assert.Equal(StateConstants.popAuthenticated, session.State);
        // Only the two failed commands are logged as number 1 errors.
        Assert.Equal(2, log.Count(entry => entry.StartsWith("error 1 -ERR")));
        Assert.Equal(StatusTypeConstants.stError, session.StatusType);
        Assert.StartsWith("-ERR", session.Status);
    }

    [Fact]
    public void RaiseErrorThrowsAfterTheEvent()
    {
        Open();
        session.RaiseError = true;
        // The COMException comes after ErrorPOP3 has fired, as the log check below shows.
        Assert.Throws<COMException>(() => session.GetMessage(99));
        Assert.Contains(log, entry => entry.StartsWith("error 1 -ERR"));
        // Reset so that the ResetSession call in Dispose reports any failure through events
        // instead of throwing.
        session.RaiseError = false;
    }

    [Fact]
    public void StatusOptionFiltersStatusChanged()
    {
        session.StatusOption = StatusOptionConstants.soPOP3Requests | StatusOptionConstants.soErrors;
        Open();
        session.GetMessage(99);
        // Only requests and errors pass the filter: the greeting, replies and state changes are
        // left out.
        Assert.Equal(new[] { "stPOP3Request USER test", "stPOP3Request PASS secret", "stPOP3Request RETR 99", "stError -ERR There's no message 99." },
            log.Where(entry => entry.StartsWith("st")));
        Assert.Equal(StatusTypeConstants.stError, session.StatusType);
    }

    [Fact]
    public void RemovedHandlersGetNoMoreEvents()
    {
        int calls = 0;
        __Session_ClosedEventHandler handler = () => calls++;
        session.Closed += handler;
        session.Closed += handler;
        session.ClosePOP3();
        session.Closed -= handler;
        session.ClosePOP3();
        session.Closed -= handler;
        session.ClosePOP3();
        // Added twice, the handler runs twice on the first close, once after one removal and not
        // at all after the second, for 3 calls in total.
        Assert.Equal(3, calls);
    }

    [Fact]
    public void RemovingAHandlerWhenNoneIsAttachedDoesNothing()
    {
        Session fresh = new SessionClass();
        // Removing a handler that was never added, or removing one twice, must not throw.
        fresh.StateChanged -= (ref StateConstants state) => { };
        fresh.StatusChanged -= (status, type) => { };
        fresh.ErrorPOP3 -= (short number, ref string description) => { };
        fresh.Closed -= () => { };
        __Session_ConnectedEventHandler handler = () => { };
        fresh.Connected += handler;
        fresh.Connected -= handler;
        fresh.Connected -= handler;
    }

    [Fact]
    public void TimeoutBoundsEachRead()
    {
        // Port 0 lets the system choose a free port. The listener takes the connection but never
        // sends a greeting, so the greeting read must time out.
        var silent = new TcpListener(IPAddress.Loopback, 0);
        silent.Start();
        session.Timeout = 1;
        DateTime start = DateTime.Now;
        Assert.False(session.OpenPOP3("127.0.0.1", ((IPEndPoint)silent.LocalEndpoint).Port, "test", "secret"));
        // The window allows for the one-second timeout plus scheduling delay, and fails if the
        // read blocks indefinitely.
        Assert.InRange((DateTime.Now - start).TotalSeconds, 0.5, 10);
        silent.Stop();
    }

    [Fact]
    public void DecodersReturnText()
    {
        // The soft line break "=\r\n" is removed, and C3 A9 decodes as UTF-8 to "é".
        Assert.Equal("Café au lait", session.QuotedPrintableDecode("Caf=C3=A9 au=\r\n lait"));
        // The CRLF in the middle of the Base64 input is skipped by the decoder.
        Assert.Equal("Report: all good.\n", session.Base64Decode("UmVwb3J0OiBh\r\nbGwgZ29vZC4K"));
    }

    [Fact]
    public void SaveWritesTheMessageAndTheDecodedAttachment()
    {
        Open();
        Message message = session.GetMessage(2);
        string file = Path.GetTempFileName();
        // Save is compared with true in case it returns a boxed or variant value rather than a
        // plain bool.
        Assert.Equal(true, message.Save(file));
        Assert.Equal(message.All, File.ReadAllText(file));
        Assert.Equal(true, Items<Attachment>(message.Attachments).Single().Save(file));
        // The attachment is saved over the same file, and it holds the decoded text rather than
        // the Base64 body.
        Assert.Equal("Report: all good.\n", File.ReadAllText(file));
        File.Delete(file);
    }
}
