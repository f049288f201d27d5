/*
 * Performs the server side of the key-based WebSocket handshake. Validate parses the request once
 * more than 8 bytes are pending and checks Origin and Host against the configured requirements.
 * BuildResponse and SendResponse then write the reply. The reply body is the MD5 hash of the two
 * decoded keys followed by the last 8 bytes received. A malformed key makes Validate return false
 * instead of throwing.
 */
namespace WebSocketHandshake
{
	using System.Net.Sockets;
	using System.Text;
	using System;
	using System.Runtime.CompilerServices;
	using System.Security.Cryptography;

	/// <summary>
	/// HandShake of client and server
	/// </summary>
	class HandshakeHandler : Handlers.ProtocolHandler
	{
		/// <summary>
		/// Read a client data
		/// Check the origin of the request
		/// Check the host of the request
		/// Create and put response into stream <see cref="Sessions.ClientConnection.Context" />
		/// </summary>
		/// <param name="conn">Connection with client</param>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		protected override bool Validate(Sessions.ClientConnection conn)
		{
			// The last 8 buffered bytes are passed as the challenge, so at least 9 bytes must be
			// pending before parsing.
			if (conn.PendingFrames > 8)
			{
				Handshake.HandshakeRequest2 hs = new Handshake.HandshakeRequest2(new ArraySegment<byte>(conn.Buffer, conn.PendingFrames - 8, 8), conn.Request);
				if (hs.IsComplete())
				{
					// When a required host is set, one fixed value accepts origins with a fixed
					// prefix or one exact value. Any other value requires Origin to equal a fixed
					// prefix plus that host.
					if (!String.IsNullOrEmpty(Handlers.ProtocolHandler.GetRequiredHost()))
					{
						if (Handlers.ProtocolHandler.GetRequiredHost() == bh.StringTable.agj(24086))
						{
							if (!(hs.Origin.StartsWith(bh.StringTable.agj(24108)) || hs.Origin == bh.StringTable.agj(24146)))
							{
								IxriLin.Comet.CometWorker.AddLog(bh.StringTable.agj(24182));
								return false;
							}
						}
						else if (hs.Origin != bh.StringTable.agj(24320) + Handlers.ProtocolHandler.GetRequiredHost())
						{
							return false;
						}
					}

					// Host must equal the required app name, a fixed separator and the listening
					// port.
					if (Handlers.ProtocolHandler.GetRequiredApp() != string.Empty)
					{
						if (hs.Host != (Handlers.ProtocolHandler.GetRequiredApp() + bh.StringTable.agj(24338) + conn.Server.Port.ToString()))
						{
							return false;
						}
					}

					HandshakeReplies.HandshakeResponse2 hand;
					try
					{
						hand = BuildResponse(hs);
					}
					catch (Exception e) when (e is FormatException || e is ArithmeticException)
					{
						// FormatException comes from a key with no digits. ArithmeticException
						// covers a key with no spaces (division by zero) or digits too large for
						// long. Either way a bad key rejects the handshake.
						return false;
					}
					SendResponse(hand, conn);

					return true;
				}
			}
			return false;
		}

		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		static HandshakeReplies.HandshakeResponse2 BuildResponse(Handshake.HandshakeRequest2 header)
		{
			HandshakeReplies.HandshakeResponse2 handshake = new HandshakeReplies.HandshakeResponse2();

			handshake.Location = bh.StringTable.agj(24344) + header.Host + header.Path;
			handshake.Origin = header.Origin;

			handshake.Protocol = header.QueryString;
			handshake.Body = ComputeChallengeResponse(header.Key1, header.Key2, header.ChallengeBytes);

			return handshake;

		}

		/// <summary>
		/// The last 16 bytes of the encoded response are overwritten with the MD5 body, which
		/// relies on the text ending with 16 single-byte characters reserved for it.
		/// </summary>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		static void SendResponse(HandshakeReplies.HandshakeResponse2 hand, Sessions.ClientConnection conn)
		{
			byte[] buffer = Encoding.UTF8.GetBytes(hand.ToString());
			Array.Copy(hand.Body, 0, buffer, buffer.Length - 16, 16);
			conn.Context.SendBytes(buffer, true, false);
		}

		/// <summary>
		/// Keeps only the key's digits and divides that number by the space count. For example,
		/// digits 12345678 with 2 spaces give 6172839, which is returned as 4 bytes in big-endian
		/// order.
		/// </summary>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		static byte[] DecodeKey(string secKey)
		{
			int numSpaces = CountChar(ref secKey, ' ');
			string digits = "";
			for (int i = 0; i < secKey.Length; i++)
			{
				if (Char.IsDigit(secKey, i))
				{
					digits += secKey[i];
				}
			}
			int num = (int)(long.Parse(digits) / numSpaces);
			byte[] numBytes = BitConverter.GetBytes(num);

			if (BitConverter.IsLittleEndian)
			{
				Array.Reverse(numBytes);
			}

			return numBytes;
		}

		/// <summary>
		/// Lays out 16 bytes as the key1 number, the key2 number and then the 8 challenge bytes,
		/// and hashes them with MD5.
		/// </summary>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		static byte[] ComputeChallengeResponse(string key1, string key2, ArraySegment<byte> challenge)
		{
			byte[] all = new byte[16];
			Array.Copy(DecodeKey(key1), 0, all, 0, 4);
			Array.Copy(DecodeKey(key2), 0, all, 4, 4);
			Array.Copy(challenge.Array, challenge.Offset, all, 8, 8);
			var md5 = MD5.Create();
			return md5.ComputeHash(all);
		}

		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		internal static int CountChar(ref string text, char character)
		{
			int count = 0;
			foreach (char current in text)
			{
				if (current == character) count++;
			}
			return count;
		}

		/// <summary>
		/// Reverses in place: for 4 bytes it swaps 0 with 3 and 1 with 2, for 5 bytes the middle
		/// byte stays put, and an empty array is left unchanged.
		/// </summary>
		[MethodImplAttribute(MethodImplOptions.NoInlining)]
		internal static void ReverseBytes(ref byte[] bytes)
		{
			int last = bytes.Length - 1;
			int limit = (last % 2 == 0) ? last : last + 1;
			for (int i = 0; i < limit / 2; i++)
			{
				byte swap = bytes[last - i];
				bytes[last - i] = bytes[i];
				bytes[i] = swap;
			}
		}
	}
}
