/*
 * Wraps one MimeKit MIME part as a COM-visible attachment. The constructor copies the names,
 * disposition, transfer encoding and type out of the part's headers, and keeps the part so Save
 * can decode it later. Body holds the content still in its transfer encoding, while Save writes
 * the decoded bytes.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using MimeKit;

namespace OSPOP3
{
    /// <summary>
    /// One attachment of a MessageClass, read from its MIME part.
    /// </summary>
    [ClassInterface(ClassInterfaceType.None)]
    [Guid("B45B1665-7B42-4D3B-B9FB-B0C5C8BA7F40")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class AttachmentClass : _Attachment, Attachment
    {
        private readonly MimePart part;

        internal AttachmentClass(MimePart part)
        {
            this.part = part;
            // The Content-Type name parameter wins, then the Content-Disposition filename, else
            // the empty string.
            AttachmentName = part.ContentType.Name ?? part.FileName ?? "";
            ContentDisposition = part.ContentDisposition != null ? part.ContentDisposition.Disposition : "";
            // A missing header gives "", and a present one keeps its raw text, trimmed.
            ContentTransferEncoding = (part.Headers[HeaderId.ContentTransferEncoding] ?? "").Trim();
            ContentType = part.ContentType.MimeType;
            Filename = part.FileName ?? "";
            var encoded = new MemoryStream();
            // Rewinds so the copy starts from the first byte even if the stream was read before.
            part.Content.Stream.Position = 0;
            part.Content.Stream.CopyTo(encoded);
            // No decoding happens here, so a base64 attachment yields its base64 text.
            Body = SessionClass.Latin1.GetString(encoded.ToArray());
        }

        public virtual string AttachmentName { get; private set; }
        public virtual string ContentDisposition { get; private set; }
        public virtual string ContentTransferEncoding { get; private set; }
        public virtual string ContentType { get; private set; }
        public virtual string Filename { get; private set; }
        public virtual string Body { get; private set; }

        /// <summary>
        /// The result comes back as a VARIANT, surfaced as object.
        /// </summary>
        [DispId(1610809378)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual object Save([In][MarshalAs(UnmanagedType.BStr)] string FILE_Name)
        {
            // File.Create overwrites an existing file, and DecodeTo undoes the transfer encoding.
            // Failures throw, so the returned true only means the write completed.
            using (FileStream file = File.Create(FILE_Name))
                part.Content.DecodeTo(file);
            return true;
        }
    }
}
