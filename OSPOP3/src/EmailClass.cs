/*
 * Holds a display name and address copied from a MimeKit mailbox; a null mailbox or null parts
 * become empty strings.
 */
using MimeKit;

namespace OSPOP3
{
    public class EmailClass : Email
    {
        internal EmailClass(MailboxAddress mailbox)
        {
            Name = mailbox != null ? mailbox.Name ?? "" : "";
            Address = mailbox != null ? mailbox.Address ?? "" : "";
        }

        public virtual string Name { get; private set; }
        public virtual string Address { get; private set; }
    }
}
