namespace OSPOP3
{
    /// <summary>
    /// A header name with every value it has in the message, in the order met.
    /// </summary>
    public class HeaderClass : Header
    {
        internal HeaderClass(string name)
        {
            Name = name;
            Values = new VBA.Collection();
        }

        public virtual string Name { get; private set; }
        public virtual VBA.Collection Values { get; private set; }

        public void _VtblGap8()
        {
        }
    }
}
