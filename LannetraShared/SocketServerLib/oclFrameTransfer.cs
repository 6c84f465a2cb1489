using System;
using System.IO;

namespace SocketServerLib.TransferMode
{
    /// <summary>
    /// Length-prefixed framing: [int32 little-endian payload length][payload]. A frame is always
    /// read or written whole, so messages never split or merge.
    /// </summary>
    public static class oclFrameTransfer
    {
        public const int MAX_PAYLOAD_BYTES = 1024 * 1024;

        public static byte[] MFrame(byte[] payload)
        {
            if (payload.Length > MAX_PAYLOAD_BYTES)
                throw new ArgumentException("Message too large.");
            byte[] frame = new byte[4 + payload.Length];
            for (int i = 0; i < 4; i++)
                frame[i] = (byte)(payload.Length >> (8 * i));
            Buffer.BlockCopy(payload, 0, frame, 4, payload.Length);
            return frame;
        }

        /// <summary>Returns null when the peer closed between frames; throws on a bad length or a cut frame.</summary>
        public static byte[] MReadFrame(Stream stream)
        {
            byte[] header = new byte[4];
            if (!ReadAll(stream, header, true))
                return null;
            int length = header[0] | (header[1] << 8) | (header[2] << 16) | (header[3] << 24);
            if (length < 0 || length > MAX_PAYLOAD_BYTES)
                throw new InvalidDataException("Bad frame length " + length);
            byte[] payload = new byte[length];
            ReadAll(stream, payload, false);
            return payload;
        }

        private static bool ReadAll(Stream stream, byte[] buffer, bool fEofAllowed)
        {
            int done = 0;
            while (done < buffer.Length)
            {
                int n = stream.Read(buffer, done, buffer.Length - done);
                if (n <= 0)
                {
                    if (fEofAllowed && done == 0)
                        return false;
                    throw new EndOfStreamException();
                }
                done += n;
            }
            return true;
        }
    }
}
