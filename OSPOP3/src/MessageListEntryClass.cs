/*
 * One row of a mailbox listing: the message number and size from LIST, and the unique id from UIDL
 * or an empty string.
 */
namespace OSPOP3
{
    public class MessageListEntryClass : MessageListEntry
    {
        internal MessageListEntryClass(int id, int size, string uidl)
        {
            ID = id;
            Size = size;
            UIDL = uidl;
        }

        public virtual int ID { get; private set; }
        public virtual int Size { get; private set; }
        public virtual string UIDL { get; private set; }
    }
}
