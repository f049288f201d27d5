/*
 * Base for message frames kept as a list of byte segments. State tells whether the list currently
 * includes the framing bytes, and Kind records what sort of frame it is. Subclasses add and strip
 * the framing in Frame and Unframe, and copy or parse incoming bytes in AppendData; Reset empties
 * an instance so it can be reused.
 */
namespace Framing2
{
    using bi;
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Text;

    abstract class DataFrame
    {
        internal enum FrameState
        {
            None = -1,
            Unframed = 0,
            Framed = 1
        }

        internal enum FrameKind
        {
            None = -1,
            Fragment = 0,
            Complete = 1,
            /// <summary>
            /// Text shares the value 1 with Complete, so Binary through Pong take the values 2 to
            /// 5.
            /// </summary>
            Text = Complete,
            Binary,
            Close,
            Ping,
            Pong
        }

        protected List<ArraySegment<byte>> segments;
        internal FrameState State;
        protected FrameKind kind;

        [MethodImpl(MethodImplOptions.NoInlining)]
        protected DataFrame()
        {
            Bootstrap.aiq();
            this.State = FrameState.None;
            this.kind = FrameKind.None;
            this.segments = new List<ArraySegment<byte>>();
        }

        internal ulong Length
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                // Sums every segment, so a framed list counts its marker bytes: one-byte markers
                // around five data bytes give 7.
                ulong total = 0L;
                foreach (ArraySegment<byte> segment in this.segments)
                {
                    total += (ulong)segment.Count;
                }
                return total;
            }
        }

        internal FrameKind Kind
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get
            {
                return this.kind;
            }
            [MethodImpl(MethodImplOptions.NoInlining)]
            set
            {
                this.kind = value;
            }
        }

        internal abstract DataFrame CreateInstance();
        internal abstract List<ArraySegment<byte>> Frame();
        internal abstract List<ArraySegment<byte>> Unframe();
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void Reset()
        {
            this.segments.Clear();
            this.State = FrameState.None;
            this.kind = FrameKind.None;
        }

        internal abstract void AppendData(byte[] data, bool final = false);
        [MethodImpl(MethodImplOptions.NoInlining)]
        internal void AppendText(string text)
        {
            // Text is encoded with CometSettings.serializationEncoding and added as outgoing,
            // non-final data.
            this.AppendData(IxriLin.Comet.CometSettings.serializationEncoding.GetBytes(text), false);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public override string ToString()
        {
            StringBuilder builder = new StringBuilder();
            // Unframe changes the frame's State, so calling ToString on a framed frame leaves it
            // unframed. Each segment's whole backing array is decoded, not only its Offset and
            // Count range.
            List<ArraySegment<byte>> list = this.Unframe();
            foreach (ArraySegment<byte> segment in list)
            {
                if (segment.Array != null)
                {
                    builder.Append(IxriLin.Comet.CometSettings.serializationEncoding.GetString(segment.Array));
                }
            }
            return builder.ToString();
        }
    }
}
