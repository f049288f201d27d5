/*
 * Converts WebSocket message data between a list of byte segments and framed form. AppendData
 * builds the list from incoming bytes. On the first chunk it parses the header into the
 * WebSocketFrame instance, adds a placeholder segment, copies at most the declared payload length
 * and sets kind from the opcode. Unframe drops the first segment and XORs the rest with the mask
 * key. Frame sets the header's length and opcode and puts a newly built header at the front. State
 * keeps Frame and Unframe from running twice in a row.
 */
using System;
using System.Runtime.CompilerServices;
using System.Text;

using System.Collections.Generic;

namespace WebSocketFraming
{
    partial class FrameCodec : Framing2.DataFrame
    {
        /// <summary>
        /// One header object per codec, used both to parse incoming frames and to build outgoing
        /// ones; AppendData reduces DeclaredLength as payload is consumed.
        /// </summary>
        readonly Framing.WebSocketFrame header;

        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal override Framing2.DataFrame CreateInstance()
        {
            return new FrameCodec();
        }


        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal override List<ArraySegment<byte>> Frame()
        {
            // Only Pong changes the opcode here; other kinds keep whatever opcode the header
            // already holds.
            if (State == FrameState.Unframed)
            {
                header.PayloadLength = Length;
                FrameKind messageType = Kind;

                if (messageType == FrameKind.Pong) header.Opcode = FrameOpcode.Pong;

                var packet = header.BuildHeader();
                // Inserting at index 0 makes the header the first segment, and Unframe relies on
                // that position when it removes it.
                segments.Insert(0, new ArraySegment<byte>(packet));

                State = FrameState.Framed;
            }
            return segments;
        }

        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal override List<ArraySegment<byte>> Unframe()
        {
            if (State == FrameState.Framed)
            {
                segments.RemoveAt(0);
                ApplyMask();
                State = FrameState.Unframed;
            }
            return segments;
        }

        /// <summary>
        /// The four mask bytes repeat across all segments with one running counter; a 3-byte
        /// segment followed by a 2-byte segment uses mask bytes 0, 1, 2 and then 3, 0. The mask
        /// bytes come from BitConverter in the machine's byte order.
        /// </summary>
        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        void ApplyMask()
        {
            byte[] data = BitConverter.GetBytes(header.MaskKey);
            int count = segments.Count;
            ulong counter = 0;
            for (int i = 0; i < count; i++)
            {
                byte[] payload = segments[i].Array;
                for (int j = 0; j < payload.Length; j++)
                {
                    payload[j] = (byte)(payload[j] ^ data[counter % 4]);
                    counter++;
                }
            }
        }


        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        internal override void AppendData(byte[] data, bool messageStart = false)
        {
            byte[] content;

            if (messageStart)
            {
                ulong payload;
                // A kind of None means no header has been read yet, so this chunk begins with a
                // header; later chunks flagged as a message start are treated as pure payload.
                if (kind == FrameKind.None)
                {
                    int headerLength = header.ReadHeader(ref data);

                    segments.Add(default(ArraySegment<byte>));
                    // start is clamped to the chunk length, so a header longer than the chunk
                    // gives an empty payload. A 10-byte chunk with a 6-byte header and a
                    // DeclaredLength of 100 copies 4 bytes.
                    int start = Math.Max(0, Math.Min(headerLength, data.Length));
                    payload = Math.Min(header.DeclaredLength, Convert.ToUInt64(data.Length - start));
                    content = new byte[payload];
                    Array.Copy(data, start, content, 0, Convert.ToInt32(payload));

                    State = FrameState.Framed;
                }
                else
                {

                    payload = Math.Min(Convert.ToUInt64(data.Length), header.DeclaredLength);
                    content = new byte[payload];
                    Array.Copy(data, 0, content, 0, Convert.ToInt32(payload));
                }
                // DeclaredLength counts down the payload still to be read.
                header.DeclaredLength -= payload;

                switch (header.Opcode)
                {
                    case FrameOpcode.Text:
                        kind = FrameKind.Text;
                        break;
                    case FrameOpcode.Binary:
                        kind = FrameKind.Binary;
                        break;
                    case FrameOpcode.Pong:
                        kind = FrameKind.Pong;
                        break;
                    default:
                        // For any other opcode, zero remaining length marks a Close; otherwise the
                        // data is treated as a Fragment.
                        kind = header.DeclaredLength == 0 ? FrameKind.Close : FrameKind.Fragment;
                        break;
                }
            }
            else
            {
                // Chunks not marked as a message start are copied whole, with no length limit.
                content = new byte[data.Length];
                Array.Copy(data, 0, content, 0, Convert.ToInt32(data.Length));

                State = FrameState.Unframed;
            }
            segments.Add(new ArraySegment<byte>(content));
        }

        [MethodImplAttribute(MethodImplOptions.NoInlining)]
        public FrameCodec()
        {
            header = new Framing.WebSocketFrame();
        }
    }
}
