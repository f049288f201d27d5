using System; using System.Reflection; using System.ComponentModel;
using System.Text;
using System.Collections.Generic;

namespace Recording
{
    internal class BufferEntry
    {

        internal System.Text.StringBuilder Text;
        internal long Cursor;
        internal long Limit;
        internal System.Collections.Generic.List<long> Offsets;


        /// <summary>
        /// Text and Offsets start empty rather than null; Cursor and Limit keep the default zero.
        /// </summary>
        public BufferEntry()
        {
            this.Text = new System.Text.StringBuilder();
            this.Offsets = new System.Collections.Generic.List<long>();
        }
    }
}
