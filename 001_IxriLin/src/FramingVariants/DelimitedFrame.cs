/*
 * Frames data between a single 0x00 start byte and a single 0xFF end byte. Each marker is kept as
 * its own one-byte segment, so Frame and Unframe can add or remove it without copying the data.
 * AppendData either copies outgoing bytes as they are or, when final is set, parses a received
 * buffer into marker and data segments.
 */
namespace FramingVariants
{
    using bi;
    using Framing2;
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;

    internal class DelimitedFrame : DataFrame
    {
        internal const byte StartByte = 0;
        internal const byte EndByte = 255;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public DelimitedFrame()
        {
            Bootstrap.aiq();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override DataFrame CreateInstance()
        {
            return new DelimitedFrame();
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override List<ArraySegment<byte>> Frame()
        {
            // Only unframed content is wrapped, so repeated calls add no extra markers; the list
            // returned is the frame's own, not a copy.
            if (base.State == FrameState.Unframed)
            {
                byte[] buffer = new byte[] { 0 };
                byte[] buffer2 = new byte[] { 0xff };
                base.segments.Insert(0, new ArraySegment<byte>(buffer));
                base.segments.Add(new ArraySegment<byte>(buffer2));
                base.State = FrameState.Framed;
            }
            return base.segments;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override List<ArraySegment<byte>> Unframe()
        {
            if (base.State == FrameState.Framed)
            {
                // Only the marker segments go: data off the wire may lack either one.
                if (base.segments.Count > 0 && IsMarker(base.segments[0], StartByte))
                    base.segments.RemoveAt(0);
                if (base.segments.Count > 0 && IsMarker(base.segments[base.segments.Count - 1], EndByte))
                    base.segments.RemoveAt(base.segments.Count - 1);
                base.State = FrameState.Unframed;
            }
            return base.segments;
        }

        private static bool IsMarker(ArraySegment<byte> segment, byte marker)
        {
            // A segment counts as a marker only when it is exactly one byte holding that value.
            return segment.Count == 1 && segment.Array[segment.Offset] == marker;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        internal override void AppendData(byte[] data, bool final = false)
        {
            if (final)
            {
                base.State = FrameState.Framed;
                // An empty final buffer leaves State set to Framed with nothing appended.
                if (data.Length > 0)
                {
                    // For a received buffer, the data ends before the first 0xFF, which also marks
                    // the frame Complete. With no 0xFF the whole buffer is data and the frame is a
                    // Fragment.
                    int length = Array.IndexOf<byte>(data, 0xff);
                    if (length != -1)
                    {
                        base.kind = FrameKind.Complete;
                    }
                    else
                    {
                        length = data.Length;
                        base.kind = FrameKind.Fragment;
                    }
                    // A 0x00 found before that end is taken as the start byte and skipped. For the
                    // bytes 00 68 69 FF the end is index 3, data starts at 1, and the segments
                    // become [00], [68 69], [FF].
                    int sourceIndex = Array.IndexOf<byte>(data, 0);
                    if ((sourceIndex != -1) && (sourceIndex < length))
                    {
                        base.segments.Add(new ArraySegment<byte>(new byte[] { 0 }));
                        sourceIndex++;
                    }
                    else
                    {
                        sourceIndex = 0;
                    }
                    byte[] destinationArray = new byte[length - sourceIndex];
                    Array.Copy(data, sourceIndex, destinationArray, 0, length - sourceIndex);
                    base.segments.Add(new ArraySegment<byte>(destinationArray));
                    if (base.Kind == FrameKind.Complete)
                    {
                        base.segments.Add(new ArraySegment<byte>(new byte[] { 0xff }));
                    }
                }
            }
            else
            {
                // Outgoing data is copied, so later changes to the caller's array do not reach the
                // frame.
                base.State = FrameState.Unframed;
                byte[] copy = new byte[data.Length];
                Array.Copy(data, 0, copy, 0, data.Length);
                base.segments.Add(new ArraySegment<byte>(copy));
            }
        }
    }
}
