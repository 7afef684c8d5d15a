/*
 * Runs one SSH channel on top of an SshConnection: it requests a shell, exec or subsystem session,
 * then moves data both ways under window-based flow control. Messages for the channel wait in
 * receivepacketbuffer. The receive helpers ask the connection to route packets and take them
 * first-in first-out. They consume window adjusts, data, extended data and EOF themselves and hand
 * anything else back to the caller. serverwindow counts the bytes this side may still send and
 * grows with the peer's window adjusts; clientwindow counts the bytes the peer may still send and
 * is refilled from Read and ReadExtData. A negative serverchannelid is treated as closed by the
 * methods that check it.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Valrador.Net.Ssh
{
    public class SshChannel : IDisposable
    {
        private SshConnection con;
        private string channeltype;
        private string channelsubtype;
        /// <summary>
        /// This is the window size given at construction; SendWindowAdjust tops clientwindow back
        /// up to this value.
        /// </summary>
        private uint maxclientwindow;
        internal long clientchannelid;
        /// <summary>
        /// This is the peer's channel number, written into every outgoing channel message. A
        /// negative value makes the checking methods throw ObjectDisposedException.
        /// </summary>
        internal long serverchannelid;

        /// <summary>
        /// Each received data or extended data payload lowers this count, and bytes beyond it are
        /// cut off.
        /// </summary>
        internal uint clientwindow;
        /// <summary>
        /// Write and WriteExtData wait while this is zero and subtract each chunk they send; window
        /// adjusts from the peer add to it.
        /// </summary>
        internal uint serverwindow;

        /// <summary>
        /// This value serves only as the refill threshold: a read sends a window adjust once
        /// clientwindow is at or below twice this value.
        /// </summary>
        internal uint clientmaxpacketsize;
        /// <summary>
        /// This is the upper bound on each outgoing data chunk.
        /// </summary>
        internal uint servermaxpacketsize;

        /// <summary>
        /// WriteEof sets this flag; after that, Write and WriteExtData throw
        /// InvalidOperationException.
        /// </summary>
        internal bool clienteof;
        /// <summary>
        /// This is set when the peer's EOF arrives. After that, incoming data and window adjusts
        /// are ignored, and reads return 0 once the buffers are empty.
        /// </summary>
        internal bool servereof;

        internal List<byte[]> receivepacketbuffer;
        /// <summary>
        /// Received data payloads are kept in arrival order; Read may replace the head with its
        /// unread tail.
        /// </summary>
        private List<byte[]> receivedatabuffer;
        /// <summary>
        /// Extended data payloads are kept in one queue per type code.
        /// </summary>
        private Dictionary<uint, List<byte[]>> receiveextdatabuffer;

        internal SshChannel(
            SshConnection con,
            string channeltype,uint initialwindow,uint maxpacketsize)
        {
            this.con = con;
            this.channeltype = channeltype;
            // An empty string means no session kind has been chosen yet; each Set...Session method
            // requires it.
            this.channelsubtype = "";
            this.maxclientwindow = initialwindow;
            this.clienteof = false;
            this.servereof = false;
            this.receivepacketbuffer = new List<byte[]>();
            this.receivedatabuffer = new List<byte[]>();
            this.receiveextdatabuffer = new Dictionary<uint, List<byte[]>>();

            this.clientwindow = initialwindow;
            this.clientmaxpacketsize = maxpacketsize;
        }//SshChannel

        public string ChannelType
        {
            get
            {
                return this.channeltype;
            }
        }//ChannelType

        public string ChannelSubType
        {
            get
            {
                return this.channelsubtype;
            }
        }//ChannelSubType

        public void SetSubSystemSession(string subsystemname)
        {
            if (this.serverchannelid < 0)
                throw new ObjectDisposedException(GetType().FullName);
            // Only one session request is allowed per channel; a second call throws
            // InvalidOperationException.
            if (this.channelsubtype != "")
                throw new InvalidOperationException();

            // The subtype is set before the request is sent, so it stays set even if the peer
            // refuses.
            this.channelsubtype = "subsystem";

            List<byte> packet = new List<byte>();
            // The name is pre-encoded as an SSH string because SendChannelRequest appends extra
            // data unencoded.
            BufferUtil.WriteString(packet, subsystemname);
            
            SendChannelRequest(this.channelsubtype, true, packet.ToArray());

            // The call blocks until the peer answers; a refusal closes the channel and throws.
            ReceiveChannelRequestReply();
        }//SetSubSystemSession

        public void SetShellSession()
        {
            if (this.serverchannelid < 0)
                throw new ObjectDisposedException(GetType().FullName);
            if (this.channelsubtype != "")
                throw new InvalidOperationException();

            this.channelsubtype = "shell";

            // A shell request carries no data after the want-reply flag.
            SendChannelRequest(this.channelsubtype, true, null);

            ReceiveChannelRequestReply();
        }//SetShellSession

        public void SetExecSession(string command)
        {
            if (this.serverchannelid < 0)
                throw new ObjectDisposedException(GetType().FullName);
            if (this.channelsubtype != "")
                throw new InvalidOperationException();

            this.channelsubtype = "exec";

            List<byte> packet = new List<byte>();
            // The command is encoded as one length-prefixed UTF-8 string.
            BufferUtil.WriteString(packet, command);

            SendChannelRequest(this.channelsubtype, true, packet.ToArray());

            ReceiveChannelRequestReply();
        }//SetExecSession

        internal void ReceiveChannelRequestReply()
        {
            // The loop waits for SUCCESS or FAILURE. An empty array means a window adjust, data or
            // EOF message was already consumed, so waiting continues; any other message gets
            // SendUnimplemented.
            while (true)
            {
                byte[] packet = InternalReceiveChannelPacket();
                // Null means no packet could be routed to this channel, so no reply can arrive.
                if (packet == null)
                    throw new Exception();
                if (packet.Length == 0)
                    continue;
                if (packet[0] == SshConnection.SSH_MSG_CHANNEL_SUCCESS)
                    break;
                else if (packet[0] == SshConnection.SSH_MSG_CHANNEL_FAILURE)
                {
                    Close();
                    throw new Exception();
                }
                this.con.SendUnimplemented();
            }
        }//ReceiveChannelRequestReply

        public bool DataAvailable
        {
            get
            {
                // Buffered data answers at once. Otherwise packets are pulled only if
                // IsChannelPacketAvailable reports one waiting.
                if (this.receivedatabuffer.Count > 0)
                    return true;
                if (this.IsChannelPacketAvailable())
                    this.InternalReceiveAvailableChannelPacket();
                return (this.receivedatabuffer.Count > 0);
            }
        }//DataAvailable

        public bool IsExtDataAvailable(uint type)
        {
            // This is the same check as DataAvailable, limited to one extended data type; a type
            // never seen reports false.
            if (this.receiveextdatabuffer.ContainsKey(type) && this.receiveextdatabuffer[type].Count > 0)
                return true;
            if (this.IsChannelPacketAvailable())
                this.InternalReceiveAvailableChannelPacket();
            if (this.receiveextdatabuffer.ContainsKey(type) && this.receiveextdatabuffer[type].Count > 0)
                return true;
            return false;
        }//IsExtDataAvailable

        public void Write(byte[] buf, int offset, int length)
        {
            if (this.clienteof)
                throw new InvalidOperationException();
            while (length > 0)
            {
                // While the peer allows no bytes, incoming packets are processed until a window
                // adjust raises serverwindow; if nothing can be received, Write throws.
                while (this.serverwindow == 0)
                {
                    if (this.InternalReceiveAvailableChannelPacket() == 0)
                        throw new Exception();
                }//while
                // The chunk is the smallest of the remaining length, serverwindow and
                // servermaxpacketsize. For example, 50000 bytes with a window of 32768 and a max
                // packet of 16384 go out as 16384 and 16384, then wait for an adjust before the
                // remaining 17232.
                int size = length;
                if ((uint)size > this.serverwindow)
                    size = (int)this.serverwindow;
                if ((uint)size > this.servermaxpacketsize)
                    size = (int)this.servermaxpacketsize;
                this.SendChannelData(buf, offset, size);
                offset += size;
                length -= size;
                this.serverwindow -= (uint)size;
            }//while
        }//Write

        public void WriteExtData(uint type,byte[] buf, int offset, int length)
        {
            if (this.clienteof)
                throw new InvalidOperationException();
            while (length > 0)
            {
                // Extended data draws on the same serverwindow as ordinary data.
                while (this.serverwindow == 0)
                {
                    if (this.InternalReceiveAvailableChannelPacket() == 0)
                        throw new Exception();
                }//while
                int size = length;
                if ((uint)size > this.serverwindow)
                    size = (int)this.serverwindow;
                if ((uint)size > this.servermaxpacketsize)
                    size = (int)this.servermaxpacketsize;
                this.SendChannelExtData(type,buf, offset, size);
                offset += size;
                length -= size;
                this.serverwindow -= (uint)size;
            }//while
        }//WriteExtData

        public void WriteEof()
        {
            if (this.serverchannelid < 0)
                throw new ObjectDisposedException(GetType().FullName);

            // The flag is set before sending, so later writes are refused even if SendPacket
            // throws.
            this.clienteof = true;

            List<byte> buf = new List<byte>();

            BufferUtil.WriteByte(buf, SshConnection.SSH_MSG_CHANNEL_EOF);
            BufferUtil.WriteUint32(buf, (uint)this.serverchannelid);

            this.con.SendPacket(buf.ToArray());
        }//WriteEof

        public int Read(byte[] buf, int offset, int length)
        {
            // Each call returns data from at most one buffered payload, so a caller that needs a
            // fixed count must loop.
            while(true)
            {
                if (this.receivedatabuffer.Count > 0)
                {
                    var packet = this.receivedatabuffer[0];

                    if (length >= packet.Length)
                    {
                        Array.Copy(packet, 0, buf, offset, packet.Length);
                        this.receivedatabuffer.RemoveAt(0);
                        return packet.Length;
                    }
                    else
                    {
                        Array.Copy(packet, 0, buf, offset, length);

                        // If the payload is larger than length, the first length bytes are
                        // returned and the rest replaces the head. A 10-byte payload read with
                        // length 4 returns 4 and leaves 6 queued.
                        var backup = new byte[packet.Length - length];

                        Array.Copy(packet, length, backup, 0, backup.Length);

                        this.receivedatabuffer[0] = backup;

                        return length;
                    }
                }//if

                // EOF is checked after the buffer, so data that arrived before EOF is still
                // delivered.
                if (this.servereof)
                    return 0;


                // The window is refilled before waiting for more data. With an initial window of
                // 65536 and a max packet of 16384, an adjust is sent whenever the buffer is empty
                // and clientwindow is 32768 or below.
                if (this.clientwindow <= this.clientmaxpacketsize * 2)
                {
                    this.SendWindowAdjust();
                }//if

                // If no packet is received, the read ends with 0, the same result as EOF.
                if (this.InternalReceiveAvailableChannelPacket() == 0)
                    return 0;
            }//while
        }//Read

        public int ReadExtData(uint type,byte[] buf, int offset, int length)
        {
            while (true)
            {
                // A type not yet seen gets an empty queue, so the lookup below cannot fail.
                if (!this.receiveextdatabuffer.ContainsKey(type))
                    this.receiveextdatabuffer.Add(type, new List<byte[]>());

                List<byte[]> exbuf = this.receiveextdatabuffer[type];

                if (exbuf.Count > 0)
                {
                    var packet = exbuf[0];

                    if (length >= packet.Length)
                    {
                        Array.Copy(packet, 0, buf, offset, packet.Length);
                        exbuf.RemoveAt(0);
                        return packet.Length;
                    }
                    else
                    {
                        Array.Copy(packet, 0, buf, offset, length);

                        var backup = new byte[packet.Length - length];

                        Array.Copy(packet, length, backup, 0, backup.Length);

                        exbuf[0] = backup;

                        return length;
                    }
                }//if

                if (this.servereof)
                    return 0;

                if (this.clientwindow <= this.clientmaxpacketsize * 2)
                {
                    this.SendWindowAdjust();
                }//if

                if (this.InternalReceiveAvailableChannelPacket() == 0)
                    return 0;
            }//while
        }//ReadExtData

        public void Close()
        {
            // The connection carries out the close for this channel.
            this.con.CloseChannel(this);
        }//Close

        private int InternalReceiveAvailableChannelPacket()
        {
            int count = 0;
            // At least one message is received, and reading continues while more are already
            // waiting. Messages the channel does not handle get SendUnimplemented. The count
            // includes consumed messages, so 0 only means the first receive got nothing.
            do
            {
                var exchange = this.InternalReceiveChannelPacket();
                if (exchange == null)
                    break;
                if (exchange.Length != 0)
                    this.con.SendUnimplemented();
                ++count;
            } while (this.IsChannelPacketAvailable());
            return count;
        }//InternalReceiveAvailableChannelPacket

        private byte[] InternalReceiveChannelPacket()
        {
            // The result is null when nothing arrives, an empty array when the message was
            // consumed here, or the raw message for the caller to handle.
            byte[] packet = this.ReceiveChannelPacket();

            if (packet == null)
                return null;

            if (packet.Length == 0)
                return packet;

            if (packet[0] == SshConnection.SSH_MSG_CHANNEL_WINDOW_ADJUST)
            {
                // Window adjusts, data and extended data that arrive after the peer's EOF are
                // dropped without effect.
                if (!this.servereof)
                    this.ReceiveWindowAdjust(packet);
                return new byte[0];
            }//if
            else if (packet[0] == SshConnection.SSH_MSG_CHANNEL_DATA)
            {
                if (!this.servereof)
                    this.ReceiveChannelData(packet);
                return new byte[0];
            }//if
            else if (packet[0] == SshConnection.SSH_MSG_CHANNEL_EXTENDED_DATA)
            {
                if (!this.servereof)
                    this.ReceiveChannelExtData(packet);
                return new byte[0];
            }
            else if (packet[0] == SshConnection.SSH_MSG_CHANNEL_EOF)
            {
                this.servereof = true;
                return new byte[0];
            }

            return packet;
        }//InternalReceiveChannelPacket

        private bool IsChannelPacketAvailable()
        {
            if (this.receivepacketbuffer.Count > 0)
                return true;
            // The connection is asked to route a packet only when it reports one pending; this
            // channel's queue is then checked again.
            if (this.con.PacketAvailable)
                this.con.RouteAvailablePacket();
            return this.receivepacketbuffer.Count > 0;

        }//IsChannelPacketAvailable

        private byte[] ReceiveChannelPacket()
        {
            while (true)
            {
                // A message is taken from the front of the queue. Otherwise one more packet is
                // routed and the check repeats, giving up when routing returns zero or less.
                if (this.receivepacketbuffer.Count > 0)
                {
                    var packet = this.receivepacketbuffer[0];
                    this.receivepacketbuffer.RemoveAt(0);
                    return packet;
                }

                if (this.con.RouteAvailablePacket() <= 0)
                    break;
            }//while
            return null;
        }//ReceiveChannelPacket

        private void SendChannelData(byte[] buf, int offset, int length)
        {
            if (this.serverchannelid < 0)
                throw new ObjectDisposedException(GetType().FullName);

            // The message layout is the type byte, the peer's channel number as a uint32, then the
            // data slice as a length-prefixed string.
            List<byte> packet = new List<byte>();
            BufferUtil.WriteByte(packet, SshConnection.SSH_MSG_CHANNEL_DATA);
            BufferUtil.WriteUint32(packet, (uint)this.serverchannelid);
            // The slice is copied out because WriteBytes takes a whole array.
            var data = new byte[length];
            Array.Copy(buf, offset, data, 0, length);
            BufferUtil.WriteBytes(packet, data);

            this.con.SendPacket(packet.ToArray());
        }//SendChannelData

        private void SendChannelExtData(uint type,byte[] buf, int offset, int length)
        {
            if (this.serverchannelid < 0)
                throw new ObjectDisposedException(GetType().FullName);

            List<byte> packet = new List<byte>();
            BufferUtil.WriteByte(packet, SshConnection.SSH_MSG_CHANNEL_EXTENDED_DATA);
            BufferUtil.WriteUint32(packet, (uint)this.serverchannelid);
            // Extended data puts the type code between the channel number and the data.
            BufferUtil.WriteUint32(packet, type);
            var data = new byte[length];
            Array.Copy(buf, offset, data, 0, length);
            BufferUtil.WriteBytes(packet, data);

            this.con.SendPacket(packet.ToArray());
        }//SendChannelExtData

        private void SendWindowAdjust()
        {
            // A closed channel sends no adjust and returns quietly.
            if (this.serverchannelid < 0)
                return;

            List<byte> packet = new List<byte>();

            // The adjust restores the full window: with a maximum of 65536 and 30000 left, 35536
            // is granted and clientwindow returns to 65536.
            var bytestoadd = this.maxclientwindow - this.clientwindow;

            BufferUtil.WriteByte(packet, SshConnection.SSH_MSG_CHANNEL_WINDOW_ADJUST);
            BufferUtil.WriteUint32(packet, (uint)this.serverchannelid);
            BufferUtil.WriteUint32(packet, bytestoadd);

            this.con.SendPacket(packet.ToArray());

            this.clientwindow += bytestoadd;
        }//SendWindowAdjust

        private void ReceiveChannelData(byte[] packet)
        {
            // Offset 1 skips the message type byte; the recipient channel number is read and
            // discarded.
            int offset = 1;
            BufferUtil.ReadUint32(packet, ref offset);
            var data = BufferUtil.ReadBytes(packet, ref offset);

            // Once the window is exhausted, incoming data is discarded; empty payloads are
            // ignored.
            if (this.clientwindow != 0)
            {
                if (data.Length == 0)
                    return;
                // Data larger than the window is cut to fit: with 100 bytes left and 150 received,
                // the first 100 are kept and the window drops to 0.
                if (this.clientwindow < data.Length)
                {
                    var fitting = new byte[this.clientwindow];
                    Array.Copy(data, 0, fitting, 0, this.clientwindow);
                    this.receivedatabuffer.Add(fitting);
                    this.clientwindow = 0;
                }
                else
                {
                    this.receivedatabuffer.Add(data);
                    this.clientwindow -= (uint)data.Length;
                }//else
            }//if 
        }//ReceiveChannelData

        private void ReceiveChannelExtData(byte[] packet)
        {
            int offset = 1;
            // After the channel number comes the extended data type code, which selects the queue.
            BufferUtil.ReadUint32(packet, ref offset);
            uint type = BufferUtil.ReadUint32(packet, ref offset);
            var data = BufferUtil.ReadBytes(packet, ref offset);

            if (this.clientwindow != 0)
            {
                if (data.Length == 0)
                    return;
                if (this.clientwindow < data.Length)
                {
                    var fitting = new byte[this.clientwindow];
                    Array.Copy(data, 0, fitting, 0, this.clientwindow);

                    if (!this.receiveextdatabuffer.ContainsKey(type))
                        this.receiveextdatabuffer.Add(type, new List<byte[]>());

                    this.receiveextdatabuffer[type].Add(fitting);
                    this.clientwindow = 0;
                }
                else
                {
                    if (!this.receiveextdatabuffer.ContainsKey(type))
                        this.receiveextdatabuffer.Add(type, new List<byte[]>());

                    this.receiveextdatabuffer[type].Add(data);
                    this.clientwindow -= (uint)data.Length;
                }//else
            }//if 
        }//ReceiveChannelExtData

        private void ReceiveWindowAdjust(byte[] packet)
        {
            int offset = 1;
            // The channel number is skipped, and the granted byte count is added to serverwindow.
            BufferUtil.ReadUint32(packet, ref offset);
            uint windowadjust=BufferUtil.ReadUint32(packet, ref offset);

            this.serverwindow += windowadjust;
        }//ReceiveWindowAdjust

        private void SendChannelRequest(string type,bool wantreply,byte[] data)
        {
            List<byte> packet = new List<byte>();
            BufferUtil.WriteByte(packet, SshConnection.SSH_MSG_CHANNEL_REQUEST);
            BufferUtil.WriteUint32(packet, (uint)this.serverchannelid);
            BufferUtil.WriteString(packet, type);
            BufferUtil.WriteBoolean(packet, wantreply);
            // Extra data goes after the want-reply flag exactly as given, so callers must supply
            // fields that are already encoded.
            if (data!=null)
                packet.AddRange(data);

            this.con.SendPacket(packet.ToArray());
        }//SendChannelRequest

        /// <summary>
        /// This is an explicit implementation, so Dispose is reached only through IDisposable, for
        /// example in a using block; it closes the channel.
        /// </summary>
        void IDisposable.Dispose()
        {
            this.Close();
        }//Dispose
    }//SshChannel
}
