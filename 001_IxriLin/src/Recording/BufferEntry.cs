using System; using System.Reflection; using System.ComponentModel;
using System.Text;
using System.Collections.Generic;

namespace Recording
{
    internal class BufferEntry
    {

        internal System.Text.StringBuilder Output;
        internal long QueuedCount;
        internal long DeliveredLength;
        internal System.Collections.Generic.List<long> QueuedLengths;


        /// <summary>
        /// Output and QueuedLengths start empty rather than null; QueuedCount and DeliveredLength keep the default zero.
        /// </summary>
        public BufferEntry()
        {
            this.Output = new System.Text.StringBuilder();
            this.QueuedLengths = new System.Collections.Generic.List<long>();
        }
    }
}
