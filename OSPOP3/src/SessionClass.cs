/*
 * A POP3 client session exposed to COM. OpenPOP3 resolves the host, connects, reads the greeting
 * and logs in; after that, each public method sends one or two commands through Command, which
 * writes a CRLF-terminated line and reads the reply through a Latin-1 reader over the same socket
 * stream. Every exchange runs inside Try, which turns I/O, socket and -ERR failures into a false
 * or null result, fires the ErrorPOP3 and StatusChanged events, and throws a COMException as well
 * when RaiseError is set. State and status changes go through SetState and SetStatus to the sinks
 * registered by Advise, while managed handlers go through the event provider. Methods called
 * before a successful OpenPOP3, or after a disconnect, find no reader and report failure.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using MimeKit.Encodings;

namespace OSPOP3
{
    /// <summary>
    /// ComSourceInterfaces names __Session as the event source that the provider's sinks implement.
    /// The name list ends with a double null as the attribute expects.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("B9A75AF1-2AA7-4650-A0DB-787A2D00435D")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComSourceInterfaces("OSPOP3.__Session\0\0")]
    public class SessionClass : _Session, Session, __Session_Event, UCOMIConnectionPointContainer, UCOMIConnectionPoint
    {
        /// <summary>
        /// Code page 28591 maps each byte to exactly one char and back, so commands, replies and
        /// message text pass through byte for byte with no multi-byte decoding.
        /// </summary>
        internal static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        private readonly __Session_Event events;
        /// <summary>
        /// COM sinks keyed by the cookie Advise hands out; the sorted keys make Fire call them in
        /// the order they subscribed.
        /// </summary>
        private readonly SortedList<int, __Session> sinks = new SortedList<int, __Session>();
        /// <summary>
        /// Incremented before use, so the first Advise returns cookie 1.
        /// </summary>
        private int lastCookie;

        private TcpClient client;
        /// <summary>
        /// Wraps the client's stream; Command writes through reader.BaseStream, so both directions
        /// share one stream. Null means not connected, which Command checks first.
        /// </summary>
        private StreamReader reader;
        private string serverName = "", login = "", password = "", status = "";
        /// <summary>
        /// The timeout is in seconds; 110 is the standard POP3 port.
        /// </summary>
        private int portNumber = 110, mailboxSize, messageCount, timeout = 60;
        private bool raiseError;
        private StateConstants state = StateConstants.popClosed;
        private StatusOptionConstants statusOption = StatusOptionConstants.soAll;
        private StatusTypeConstants statusType;
        private VBA.Collection messageList = new VBA.Collection();
        private Message selectedMessage;

        public SessionClass()
        {
            events = new __Session_EventProvider(this);
        }

        /// <summary>
        /// Managed handlers added or removed here are forwarded to the provider created in the
        /// constructor; COM sinks use Advise instead.
        /// </summary>
        public event __Session_ConnectedEventHandler Connected { add { events.Connected += value; } remove { events.Connected -= value; } }
        public event __Session_ClosedEventHandler Closed { add { events.Closed += value; } remove { events.Closed -= value; } }
        public event __Session_ErrorPOP3EventHandler ErrorPOP3 { add { events.ErrorPOP3 += value; } remove { events.ErrorPOP3 -= value; } }
        public event __Session_StatusChangedEventHandler StatusChanged { add { events.StatusChanged += value; } remove { events.StatusChanged -= value; } }
        public event __Session_StateChangedEventHandler StateChanged { add { events.StateChanged += value; } remove { events.StateChanged -= value; } }

        /// <summary>
        /// The setter replaces the collection, but the next GetMessageList call overwrites it
        /// again.
        /// </summary>
        public virtual VBA.Collection MessageList { get { return messageList; } set { messageList = value; } }
        public virtual string Login { get { return login; } set { login = value; } }
        public virtual int MailboxSize { get { return mailboxSize; } }
        public virtual int MessageCount { get { return messageCount; } }
        /// <summary>
        /// Write-only; the value is read only when building the PASS command.
        /// </summary>
        public virtual string Password { set { password = value; } }
        public virtual int PortNumber { get { return portNumber; } set { portNumber = value; } }
        public virtual bool RaiseError { get { return raiseError; } set { raiseError = value; } }
        public virtual Message SelectedMessage { get { return selectedMessage; } }
        public virtual string ServerName { get { return serverName; } set { serverName = value; } }
        public virtual StateConstants State { get { return state; } }
        public virtual string Status { get { return status; } set { status = value; } }
        public virtual StatusOptionConstants StatusOption { get { return statusOption; } set { statusOption = value; } }
        public virtual StatusTypeConstants StatusType { get { return statusType; } }

        public virtual int Timeout
        {
            get { return timeout; }
            set
            {
                // Converted to milliseconds for both directions, e.g. 60 becomes 60000. Only a
                // live client is updated, which is why OpenPOP3 reassigns the value to each new
                // client.
                timeout = value;
                if (client != null)
                    client.ReceiveTimeout = client.SendTimeout = value * 1000;
            }
        }

        public void _VtblGap8()
        {
        }

        /// <summary>
        /// Callers may leave out any of the four arguments.
        /// </summary>
        [DispId(1610809562)]
        public virtual bool OpenPOP3([In][Optional][MarshalAs(UnmanagedType.BStr)] string ServerName, [In][Optional] int PortNumber, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Login, [In][Optional][MarshalAs(UnmanagedType.BStr)] string Password)
        {
            // A null string or a port of 0 means the caller left the argument out, so the stored
            // value is kept; the given values are stored even when the open then fails.
            serverName = ServerName ?? serverName;
            portNumber = PortNumber != 0 ? PortNumber : portNumber;
            login = Login ?? login;
            password = Password ?? password;
            // closeOnError is true here, so even a -ERR to USER or PASS drops the connection and
            // leaves the session popClosed.
            bool opened = Try(true, delegate
            {
                SetState(StateConstants.popResolvingHost);
                IPAddress[] addresses = Dns.GetHostAddresses(serverName);
                SetState(StateConstants.popHostResolved);
                SetState(StateConstants.popConnecting);
                client = new TcpClient();
                // Routes through the setter so the new client gets its send and receive timeouts
                // before Connect.
                Timeout = timeout;
                client.Connect(addresses, portNumber);
                reader = new StreamReader(client.GetStream(), Latin1);
                // A null command only reads the greeting; a greeting that is not +OK throws like
                // any other reply.
                Command(null);
                SetState(StateConstants.popConnected);
                SetState(StateConstants.popAuthenticating);
                Command("USER " + login);
                Command("PASS " + password);
                SetState(StateConstants.popAuthenticated);
            });
            // Connected is raised only after popAuthenticated has been set and every step has
            // succeeded.
            if (opened)
                Fire(delegate (__Session sink) { sink.Connected(); });
            return opened;
        }

        [DispId(1610809563)]
        public virtual int GetMessageCount()
        {
            // If STAT fails, the counts keep their previous values, which are 0 if never read.
            Stat();
            return messageCount;
        }

        [DispId(1610809564)]
        public virtual int GetMailboxSize()
        {
            Stat();
            return mailboxSize;
        }

        [DispId(1610809565)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual VBA.Collection GetMessageList()
        {
            VBA.Collection list = new VBA.Collection();
            Try(false, delegate
            {
                // LIST lines look like "id size" and UIDL lines like "id uidl"; the two lists are
                // joined on the message id.
                string[] sizes = Lines(Command("LIST", true));
                var uidls = new Dictionary<string, string>();
                foreach (string line in Lines(Command("UIDL", true)))
                    uidls[Field(line, 0)] = Field(line, 1);
                foreach (string line in sizes)
                {
                    string uidl;
                    // An id missing from the UIDL reply leaves uidl null, which becomes "" below.
                    uidls.TryGetValue(Field(line, 0), out uidl);
                    list.Add(new MessageListEntryClass(int.Parse(Field(line, 0)), int.Parse(Field(line, 1)), uidl ?? ""));
                }
            });
            // On failure the empty list still replaces MessageList.
            return messageList = list;
        }

        /// <summary>
        /// RemoveFromServer defaults to false, so a plain fetch leaves the message on the server.
        /// </summary>
        [DispId(1610809566)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual Message GetMessage([In] int MessageId, [In] bool RemoveFromServer = false)
        {
            Message message = Fetch(MessageId, "RETR " + MessageId);
            // Deletion is attempted only when the fetch returned a message; under POP3, DELE only
            // marks the message, and the server removes it on QUIT.
            if (message != null && RemoveFromServer)
                DeleteMessage(MessageId);
            return message;
        }

        [DispId(1610809567)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual Message GetMessageHeaders([In] int MessageId, [In] int NumberOfLines = 0)
        {
            // TOP returns the headers plus the first NumberOfLines body lines; the default of 0
            // gives headers only.
            return Fetch(MessageId, "TOP " + MessageId + " " + NumberOfLines);
        }

        [DispId(1610809568)]
        public virtual bool DeleteMessage([In] int MessageId)
        {
            return Try(false, delegate { Command("DELE " + MessageId); });
        }

        [DispId(1610809569)]
        public virtual bool ResetSession()
        {
            // RSET clears every deletion mark set since login.
            return Try(false, delegate { Command("RSET"); });
        }

        [DispId(1610809570)]
        public virtual void ClosePOP3()
        {
            // QUIT is sent only while a client exists, but Disconnect and Closed run on every
            // call, so Closed fires even for a session that was never opened.
            if (client != null)
            {
                SetState(StateConstants.popClosing);
                Try(false, delegate { Command("QUIT"); });
            }
            Disconnect();
            Fire(delegate (__Session sink) { sink.Closed(); });
        }

        /// <summary>
        /// Both decoders take and return plain strings passed as BSTRs.
        /// </summary>
        [DispId(1610809580)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual string QuotedPrintableDecode([In][MarshalAs(UnmanagedType.BStr)] string s)
        {
            return Decode(new QuotedPrintableDecoder(), s);
        }

        [DispId(1610809581)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual string Base64Decode([In][MarshalAs(UnmanagedType.BStr)] string s)
        {
            return Decode(new Base64Decoder(), s);
        }

        private static string Decode(IMimeDecoder decoder, string s)
        {
            // Example: "Caf=C3=A9" gives the bytes C3 and A9 after "Caf", which UTF-8 reads as
            // "é". The buffer is sized by the decoder's estimate, and Decode returns the count
            // actually written.
            byte[] input = Latin1.GetBytes(s);
            byte[] output = new byte[decoder.EstimateOutputLength(input.Length)];
            return Encoding.UTF8.GetString(output, 0, decoder.Decode(input, 0, input.Length, output));
        }

        private void Stat()
        {
            Try(false, delegate
            {
                // The STAT reply is "+OK count size", so fields 1 and 2 hold the numbers.
                string reply = Command("STAT");
                messageCount = int.Parse(Field(reply, 1));
                mailboxSize = int.Parse(Field(reply, 2));
            });
        }

        private Message Fetch(int messageId, string command)
        {
            Message message = null;
            Try(false, delegate
            {
                string all = Command(command, true);
                // The reply to "UIDL id" is "+OK id uidl", hence field 2. It is sent after the
                // message arrives; if it fails, message stays null.
                message = new MessageClass(all, Field(Command("UIDL " + messageId), 2));
            });
            // SelectedMessage is replaced even when the fetch failed and message is null.
            return selectedMessage = message;
        }

        /// <summary>
        /// Sends a command (none for the greeting) and reads the reply line; with multiline, returns
        /// the lines that follow it up to the closing dot, unstuffed. A -ERR reply throws.
        /// </summary>
        private string Command(string command, bool multiline = false)
        {
            // Reached before OpenPOP3 or after Disconnect; Try reports this IOException with
            // number 2.
            if (reader == null)
                throw new IOException("Not connected");
            if (command != null)
            {
                SetStatus(command, StatusTypeConstants.stPOP3Request);
                // The request is echoed to the status first, and that includes the PASS line.
                byte[] bytes = Latin1.GetBytes(command + "\r\n");
                reader.BaseStream.Write(bytes, 0, bytes.Length);
            }
            string reply = ReadLine();
            SetStatus(reply, StatusTypeConstants.stPOP3Response);
            // Any reply not starting with +OK throws with the reply text as the message, which Try
            // then uses as the error description.
            if (!reply.StartsWith("+OK"))
                throw new ProtocolViolationException(reply);
            if (!multiline)
                return reply;
            var data = new StringBuilder();
            // A line holding only "." ends the data. Any other line starting with a dot loses one
            // dot, so "..x" becomes ".x". Each line gets its CRLF back.
            for (string line = ReadLine(); line != "."; line = ReadLine())
                data.Append(line.StartsWith(".") ? line.Substring(1) : line).Append("\r\n");
            return data.ToString();
        }

        private string ReadLine()
        {
            string line = reader.ReadLine();
            // A null from ReadLine means the stream ended.
            if (line == null)
                throw new IOException("Connection closed by the server");
            return line;
        }

        private static string[] Lines(string data)
        {
            // Empty entries are dropped, so a trailing CRLF or blank line yields no element.
            return data.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
        }

        private static string Field(string line, int index)
        {
            string[] fields = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            // A missing field gives "", e.g. Field("+OK", 1) returns "".
            return index < fields.Length ? fields[index] : "";
        }

        /// <summary>
        /// Runs one exchange with the server. A -ERR reply or a socket error is reported through
        /// ErrorPOP3 and StatusChanged, after closing the connection where the session can't go
        /// on; with RaiseError it is thrown as well.
        /// </summary>
        private bool Try(bool closeOnError, Action work)
        {
            try
            {
                work();
                return true;
            }
            catch (Exception e) when (e is IOException || e is SocketException || e is ProtocolViolationException)
            {
                // A socket error can arrive directly or wrapped as the inner exception of an
                // IOException, as with a read that timed out.
                SocketException socketError = (e as SocketException) ?? (e.InnerException as SocketException);
                // A -ERR reply leaves the connection up unless the caller asked for closing; I/O
                // and socket errors always disconnect. Disconnecting comes before the events, so
                // handlers already see popClosed.
                if (closeOnError || !(e is ProtocolViolationException))
                    Disconnect();
                string description = e.Message;
                // The error number is the socket error code, or else 1 for a -ERR reply and 2 for
                // other I/O errors, such as "Not connected".
                short number = (short)(socketError != null ? socketError.ErrorCode : e is ProtocolViolationException ? 1 : 2);
                // The description is passed by ref, so a sink can rewrite it, and the rewritten
                // text then goes to the status and to the COMException.
                Fire(delegate (__Session sink) { sink.ErrorPOP3(number, ref description); });
                SetStatus(description, StatusTypeConstants.stError);
                // Thrown only after the events and status update, so handlers have run either way.
                if (raiseError)
                    throw new COMException(description, number);
                return false;
            }
        }

        private void Disconnect()
        {
            if (client != null)
                client.Close();
            client = null;
            reader = null;
            // The guard avoids a second popClosed StateChanged when the session is already closed.
            if (state != StateConstants.popClosed)
                SetState(StateConstants.popClosed);
        }

        private void SetState(StateConstants value)
        {
            state = value;
            // The state field itself is passed by ref, so a value a sink writes becomes the
            // session state, and the status text below reports it.
            Fire(delegate (__Session sink) { sink.StateChanged(ref state); });
            SetStatus(state.ToString(), StatusTypeConstants.stState);
        }

        private void SetStatus(string text, StatusTypeConstants type)
        {
            // The status type is used as a bit and tested against the option flags; a filtered-out
            // status also leaves Status and StatusType unchanged.
            if ((statusOption & (StatusOptionConstants)type) == 0)
                return;
            status = text;
            statusType = type;
            Fire(delegate (__Session sink) { sink.StatusChanged(text, type); });
        }

        private void Fire(Action<__Session> call)
        {
            // Iterates over a copy, so a sink may call Advise or Unadvise during its callback
            // without breaking the loop.
            foreach (__Session sink in new List<__Session>(sinks.Values))
                call(sink);
        }

        public void EnumConnectionPoints(out UCOMIEnumConnectionPoints ppEnum)
        {
            throw new NotImplementedException();
        }

        public void FindConnectionPoint(ref Guid riid, out UCOMIConnectionPoint ppCP)
        {
            // The only connection point offered is this object, for the __Session interface; any
            // other interface ID gets null.
            ppCP = riid == typeof(__Session).GUID ? this : null;
        }

        public void GetConnectionInterface(out Guid pIID)
        {
            pIID = typeof(__Session).GUID;
        }

        public void GetConnectionPointContainer(out UCOMIConnectionPointContainer ppCPC)
        {
            ppCPC = this;
        }

        public void Advise(object pUnkSink, out int pdwCookie)
        {
            pdwCookie = ++lastCookie;
            // The cookie is incremented before the cast, so a sink that does not implement
            // __Session still uses up a number and is not added.
            sinks.Add(pdwCookie, (__Session)pUnkSink);
        }

        public void Unadvise(int dwCookie)
        {
            // Removing an unknown cookie is ignored.
            sinks.Remove(dwCookie);
        }

        public void EnumConnections(out UCOMIEnumConnections ppEnum)
        {
            throw new NotImplementedException();
        }
    }
}
