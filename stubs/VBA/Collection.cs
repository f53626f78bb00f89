// Stand-in for the Collection of the VBA run-time (a COM library not to be had here): only what
// this project calls, For Each over it and Add, handed on to a framework list.
using System.Collections;

namespace VBA
{
    public class Collection : IEnumerable
    {
        private readonly ArrayList items = new ArrayList();

        public void Add(object Item)
        {
            items.Add(Item);
        }

        public IEnumerator GetEnumerator()
        {
            return items.GetEnumerator();
        }
    }
}
