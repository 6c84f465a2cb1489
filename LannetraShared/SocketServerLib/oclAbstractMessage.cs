using System;

namespace SocketServerLib.Message
{
    /// <summary>
    /// Base of every frame sent over the link. A message turns itself into the payload bytes of
    /// one frame, and fills itself back from them on the receiving side.
    /// </summary>
    public abstract class oclAbstractMessage
    {
        public abstract byte[] MToBytes();

        /// <summary>Throws when the payload is not a valid message; the connection is then dropped.</summary>
        public abstract void MFromBytes(byte[] payload);
    }
}
