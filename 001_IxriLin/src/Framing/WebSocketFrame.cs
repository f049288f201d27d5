using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using WebSocketFraming;

namespace Framing {

    /// <summary>
    /// This is an implementation of the DataFrame defined on RFC 6455
    /// OpCodes : Standard OpCodes
    /// </summary>
    internal class WebSocketFrame {
        internal const byte FinBit = 0x80;

        internal bool IsFinal;
        internal bool IsMasked;
        internal int MaskKey;
        internal FrameCodec.FrameOpcode Opcode;
        
        internal ulong DeclaredLength;
        internal ulong PayloadLength;
       /// <summary>
       /// Reads a big endian number from the buffer; returns ulong for ushort and ulong types
       /// and 0 for any other type
       /// </summary>
       /// <param name="aReceiveBuffer">byte array</param>
       /// <param name="aiIndex">current index in the byte array</param>
       /// <param name="aiLength">amount of bytes to process</param>
       /// <returns></returns>
        internal ulong ReadBigEndian<T>(ref byte[] aReceiveBuffer, int aiIndex, int aiLength) {
            byte[] l_x94ReversalArray = new byte[aiLength];
            int l_i0Top = aiIndex + aiLength - 1;
            if(BitConverter.IsLittleEndian) 
            {
                for(int l_i1LittleIndexer = l_i0Top; l_i1LittleIndexer >= aiIndex; l_i1LittleIndexer--) 
                    l_x94ReversalArray[l_i0Top - l_i1LittleIndexer] = aReceiveBuffer[l_i1LittleIndexer];
            } else {
                for(int l_i1LittleIndexer = aiIndex; l_i1LittleIndexer <= l_i0Top; l_i1LittleIndexer++) 
                    l_x94ReversalArray[l_i1LittleIndexer - aiIndex] = aReceiveBuffer[l_i1LittleIndexer];
            }
            
            if(typeof(T) == typeof(UInt16))
                return BitConverter.ToUInt16(l_x94ReversalArray, 0);
            else if(typeof(T) == typeof(UInt64))
                return BitConverter.ToUInt64(l_x94ReversalArray, 0);

            else 
                return 0;
        }
        /// <summary>
        /// Parses the header at the start of a buffer into the WebSocketFrame components
        /// </summary>
        /// <param name="aReceiveBuffer"></param>
        /// <returns>Index of the first byte after the header</returns>
        internal int ReadHeader(ref byte[] aReceiveBuffer) {

            int l_iIndex = 2;

            byte l_ui4Opcode = (byte)(aReceiveBuffer[0] & 0xF);
            byte l_ui4RSV = (byte)(aReceiveBuffer[0] & 0xF0);

            this.IsFinal = (l_ui4RSV & FinBit) == FinBit;

            //the next call is to convert and evaluate the payload length vs the stream of bytes
            this.PayloadLength = (byte)((aReceiveBuffer[1] & 0x7F));
            if(this.PayloadLength == 126) 
            {
                this.PayloadLength = (ulong)this.ReadBigEndian<ushort>(
                    ref aReceiveBuffer, l_iIndex, 2);
                l_iIndex += 2;
            }
            else if(this.PayloadLength == 127) 
            {
                this.PayloadLength = this.ReadBigEndian<ulong>(
                    ref aReceiveBuffer, l_iIndex, 8);
                l_iIndex += 8;

            }
            this.DeclaredLength = PayloadLength;   
            this.IsMasked = Convert.ToBoolean((aReceiveBuffer[1] & 0x80) == 0x80);

            this.MaskKey = 0;
            if(this.IsMasked) 
            {
                this.MaskKey = BitConverter.ToInt32(aReceiveBuffer, l_iIndex);
                l_iIndex += 4;
            }
            this.Opcode = (FrameCodec.FrameOpcode) l_ui4Opcode;
            return l_iIndex;
        }
        /// <summary>
        /// Executes all the endienness reversal and store the array, later to be converted
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="aui8PayloadLength"></param>
        /// <returns></returns>
        internal static byte[] ToBigEndianBytes<T>(ulong aui8PayloadLength) {
            byte[] l_x4ReturnArray;
            
            Type l_tGenericTypeContainer = typeof(T);

            if(l_tGenericTypeContainer == typeof(ushort)) 
                l_x4ReturnArray  = BitConverter.GetBytes((ushort) aui8PayloadLength);
            else if(l_tGenericTypeContainer == typeof(ulong))
                l_x4ReturnArray  = BitConverter.GetBytes((ulong)  aui8PayloadLength);
            else if(l_tGenericTypeContainer == typeof(int))
                l_x4ReturnArray  = BitConverter.GetBytes((int)    aui8PayloadLength);
            else
                throw new InvalidCastException("Unknown type");

            if(BitConverter.IsLittleEndian)
                Array.Reverse (l_x4ReturnArray); //Convert to big endian
            return l_x4ReturnArray;
        }
        /// <summary>
        /// Builds the header of a final text frame for the current payload length
        /// </summary>
        /// <returns></returns>
        internal byte[] BuildHeader() {
            List<byte[]> l_llReturnBuffer = new List<byte[]>();
            
            byte[] l_xTmpBuffer = new byte[1];
            
            l_xTmpBuffer[0] = 0x81; //10000001
            
            l_llReturnBuffer.Add(l_xTmpBuffer);
            
            if(this.PayloadLength <= 125) {
                l_xTmpBuffer    = new byte[1];
                l_xTmpBuffer[0] = (byte)this.PayloadLength;
                l_llReturnBuffer.Add(l_xTmpBuffer);
            }

            else if(this.PayloadLength < 65535)  {
                l_xTmpBuffer    = new byte[1];
                l_xTmpBuffer[0] = 0x7e;
                l_llReturnBuffer.Add(l_xTmpBuffer);
                l_xTmpBuffer    = WebSocketFrame.ToBigEndianBytes<ushort>
                        (this.PayloadLength);
                l_llReturnBuffer.Add(l_xTmpBuffer);
            }

            else {
                l_xTmpBuffer    = new byte[1];
                l_xTmpBuffer[0] = 0x7f;
                l_llReturnBuffer.Add(l_xTmpBuffer);
                
                l_xTmpBuffer    = WebSocketFrame.ToBigEndianBytes<ulong>
                        (this.PayloadLength);
                l_llReturnBuffer.Add(l_xTmpBuffer);    
            }
            Random l_oMaskMachine = new Random();
            this.MaskKey          = l_oMaskMachine.Next(Int32.MaxValue);

            System.Collections.Generic.List<byte> l_pLengthCalc = new System.Collections.Generic.List<byte>();
            foreach(byte[] l_x3Iterator in l_llReturnBuffer)
                l_pLengthCalc.AddRange(l_x3Iterator);

            return l_pLengthCalc.ToArray();
        }

        public WebSocketFrame() {
            this.IsFinal = true;
            this.Opcode  = FrameCodec.FrameOpcode.Close;
        }
    }
}
