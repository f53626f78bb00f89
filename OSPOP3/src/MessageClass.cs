/*
 * Builds a COM-visible message from the raw text of one message. The text is turned back into
 * bytes and parsed by MimeKit, and its parts are copied into strings and into VBA collections of
 * EmailClass, HeaderClass and AttachmentClass objects. All keeps the raw text unchanged for Save
 * and for callers. Headers are read a second time straight from the same bytes, so that repeated
 * fields can be grouped by name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using MimeKit;

namespace OSPOP3
{
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("0A5316F9-83AB-4B2B-B03D-52DD2714E7CD")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class MessageClass : _Message, Message
    {
        /// <summary>
        /// Parses the raw text of a message as the server sent it; each char holds one byte.
        /// </summary>
        internal MessageClass(string all, string uidl)
        {
            All = all;
            UIDL = uidl;
            // Turns each char back into one byte, so MimeKit parses the bytes the server sent.
            byte[] raw = SessionClass.Latin1.GetBytes(all);
            MimeMessage message = MimeMessage.Load(new MemoryStream(raw));
            // Only the first From mailbox is kept, and a message without one passes null to
            // EmailClass.
            MailboxAddress from = message.From.Mailboxes.FirstOrDefault();
            Sender = new EmailClass(from);
            Recipients = Emails(message.To);
            RecipientsCC = Emails(message.Cc);
            Subject = message.Subject ?? "";
            // The Date header is kept as raw text, not parsed; it is "" when absent.
            DateSent = (message.Headers[HeaderId.Date] ?? "").Trim();
            // For a multipart message this is the top-level multipart type, not the type of the
            // text part.
            ContentType = message.Body.ContentType.MimeType;
            Charset = message.Body.ContentType.Charset ?? "";
            ContentTransferEncoding = (message.Body.Headers[HeaderId.ContentTransferEncoding] ?? "").Trim();
            Headers = new VBA.Collection();
            // Case-insensitive names merge "Received" and "RECEIVED" into one HeaderClass. Headers
            // lists names in order of first appearance.
            var byName = new Dictionary<string, HeaderClass>(StringComparer.OrdinalIgnoreCase);
            // A fresh stream is needed because MimeMessage.Load has already consumed the first
            // one.
            foreach (MimeKit.Header field in HeaderList.Load(new MemoryStream(raw)))
            {
                HeaderClass header;
                if (!byName.TryGetValue(field.Field, out header))
                {
                    header = byName[field.Field] = new HeaderClass(field.Field);
                    Headers.Add(header);
                }
                // Each occurrence is appended, so three Received lines give one header with three
                // Values in their order.
                header.Values.Add(field.Value);
            }
            // MimeKit returns null when no such part exists, and that is stored as "".
            Body = message.TextBody ?? "";
            HTMLBody = message.HtmlBody ?? "";
            Attachments = new VBA.Collection();
            // Attachments that are not MimePart, such as attached messages, are left out.
            foreach (MimePart part in message.Attachments.OfType<MimePart>())
                Attachments.Add(new AttachmentClass(part));
        }

        /// <summary>
        /// An address list with no mailboxes yields an empty collection.
        /// </summary>
        private static VBA.Collection Emails(InternetAddressList addresses)
        {
            var emails = new VBA.Collection();
            foreach (MailboxAddress mailbox in addresses.Mailboxes)
                emails.Add(new EmailClass(mailbox));
            return emails;
        }

        public virtual VBA.Collection Headers { get; set; }
        public virtual VBA.Collection Recipients { get; set; }
        public virtual VBA.Collection Attachments { get; set; }
        public virtual string All { get; set; }
        public virtual string Body { get; set; }
        public virtual string HTMLBody { get; set; }
        public virtual string Subject { get; set; }
        public virtual string DateSent { get; set; }
        public virtual Email Sender { get; set; }
        public virtual string ContentType { get; set; }
        public virtual string Charset { get; set; }
        public virtual string UIDL { get; set; }
        public virtual VBA.Collection RecipientsCC { get; set; }
        public virtual string ContentTransferEncoding { get; set; }

        public void _VtblGap8()
        {
        }

        public void _VtblGap11()
        {
        }

        public void _VtblGap14()
        {
        }

        public void _VtblGap36()
        {
        }

        /// <summary>
        /// Same DispId as Save on the message interface, so both reach one component method.
        /// </summary>
        [DispId(1610809375)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual object Save([In][MarshalAs(UnmanagedType.BStr)] string FILE_Name)
        {
            // Writing with the same encoding reproduces the original bytes. Any existing file is
            // overwritten.
            File.WriteAllText(FILE_Name, All, SessionClass.Latin1);
            return true;
        }
    }
}
