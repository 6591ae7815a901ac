// TDS packet framing and token writing (MS-TDS, TDS 7.4).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace TdsServer
{
    static class PacketType
    {
        public const byte SqlBatch = 0x01, Rpc = 0x03, Reply = 0x04, Attention = 0x06,
            TransMgr = 0x0E, Login7 = 0x10, PreLogin = 0x12;
    }

    static class Tok
    {
        public const byte ColMetadata = 0x81, TabName = 0xA4, ColInfo = 0xA5, Error = 0xAA, Info = 0xAB,
            LoginAck = 0xAD, Row = 0xD1, EnvChange = 0xE3, Done = 0xFD, DoneProc = 0xFE, DoneInProc = 0xFF,
            ReturnStatus = 0x79;
    }

    /// <summary>Reads whole TDS messages (packets up to the EOM bit) from the client stream.</summary>
    class PacketReader
    {
        readonly Stream s;
        public PacketReader(Stream s) { this.s = s; }

        bool ReadExact(byte[] buf, int off, int n)
        {
            while (n > 0)
            {
                int r = s.Read(buf, off, n);
                if (r <= 0) return false;
                off += r; n -= r;
            }
            return true;
        }

        /// <summary>RESETCONNECTION / RESETCONNECTIONSKIPTRAN was set on the last message (pooled connection reuse).</summary>
        public bool Reset;

        public byte[] ReadMessage(out byte type)
        {
            type = 0; Reset = false;
            var ms = new MemoryStream();
            var hdr = new byte[8];
            while (true)
            {
                if (!ReadExact(hdr, 0, 8)) return null;
                type = hdr[0];
                if ((hdr[1] & 0x18) != 0) Reset = true;
                int len = (hdr[2] << 8) | hdr[3];
                var body = new byte[Math.Max(0, len - 8)];
                if (!ReadExact(body, 0, body.Length)) return null;
                ms.Write(body, 0, body.Length);
                if ((hdr[1] & 0x01) != 0) return ms.ToArray();
            }
        }
    }

    /// <summary>Little-endian reader over a message payload.</summary>
    class BufReader
    {
        public readonly byte[] B; public int Pos;
        public BufReader(byte[] b, int pos = 0) { B = b; Pos = pos; }
        public bool More => Pos < B.Length;
        public byte U8() => B[Pos++];
        public ushort U16() { var v = BitConverter.ToUInt16(B, Pos); Pos += 2; return v; }
        public int I32() { var v = BitConverter.ToInt32(B, Pos); Pos += 4; return v; }
        public uint U32() { var v = BitConverter.ToUInt32(B, Pos); Pos += 4; return v; }
        public long I64() { var v = BitConverter.ToInt64(B, Pos); Pos += 8; return v; }
        public ulong U64() { var v = BitConverter.ToUInt64(B, Pos); Pos += 8; return v; }
        public byte[] Bytes(int n) { var r = new byte[n]; Array.Copy(B, Pos, r, 0, n); Pos += n; return r; }
        public string UStr(int chars) { var v = Encoding.Unicode.GetString(B, Pos, chars * 2); Pos += chars * 2; return v; }
        public string BVarChar() => UStr(U8());
        public string UsVarChar() => UStr(U16());
    }

    /// <summary>Accumulates a token stream and sends it as one or more Reply packets.</summary>
    class TokenWriter
    {
        public MemoryStream Ms = new MemoryStream();
        int lastDoneStatusPos = -1;

        public void U8(byte v) => Ms.WriteByte(v);
        public void U16(int v) { Ms.WriteByte((byte)v); Ms.WriteByte((byte)(v >> 8)); }
        public void I32(int v) => Ms.Write(BitConverter.GetBytes(v), 0, 4);
        public void U32(uint v) => Ms.Write(BitConverter.GetBytes(v), 0, 4);
        public void I64(long v) => Ms.Write(BitConverter.GetBytes(v), 0, 8);
        public void Bytes(byte[] b) => Ms.Write(b, 0, b.Length);
        public void UStrRaw(string s) => Bytes(Encoding.Unicode.GetBytes(s));
        public void BVarChar(string s) { if (s.Length > 255) s = s.Substring(0, 255); U8((byte)s.Length); UStrRaw(s); }
        public void UsVarChar(string s) { if (s.Length > 65535) s = s.Substring(0, 65535); U16(s.Length); UStrRaw(s); }

        // A token with a USHORT length prefix, body written by the callback.
        public void LenToken(byte token, Action<TokenWriter> body)
        {
            var inner = new TokenWriter();
            body(inner);
            U8(token);
            U16((int)inner.Ms.Length);
            inner.Ms.WriteTo(Ms);
        }

        public const int DoneMore = 0x01, DoneError = 0x02, DoneCount = 0x10, DoneAttn = 0x20;

        public void Done(byte token, int status, int curCmd, long rows)
        {
            U8(token);
            lastDoneStatusPos = (int)Ms.Position;
            U16(status | DoneMore);
            U16(curCmd);
            I64(rows);
        }

        /// <summary>Clears DONE_MORE on the last DONE-family token (adding a DONE if there is none).</summary>
        public void Finish(byte finalToken = Tok.Done)
        {
            if (lastDoneStatusPos < 0) Done(finalToken, 0, 0, 0);
            var buf = Ms.GetBuffer();
            buf[lastDoneStatusPos] &= unchecked((byte)~DoneMore);
        }

        public void EnvChange(byte type, byte[] newVal, byte[] oldVal)
        {
            LenToken(Tok.EnvChange, w => { w.U8(type); w.U8((byte)newVal.Length); w.Bytes(newVal); w.U8((byte)oldVal.Length); w.Bytes(oldVal); });
        }

        public void EnvChangeStr(byte type, string newVal, string oldVal)
        {
            LenToken(Tok.EnvChange, w => { w.U8(type); w.BVarChar(newVal); w.BVarChar(oldVal); });
        }

        public void Error(int number, byte cls, string msg, int line = 1, byte token = Tok.Error)
        {
            LenToken(token, w =>
            {
                w.I32(number); w.U8(1); w.U8(cls);
                w.UsVarChar(msg); w.BVarChar("ESFA-PG"); w.BVarChar(""); w.I32(line);
            });
        }

        public static void Send(Stream s, byte type, byte[] payload, int packetSize, int spid)
        {
            int max = Math.Max(512, packetSize) - 8;
            int off = 0; byte id = 1;
            do
            {
                int n = Math.Min(max, payload.Length - off);
                bool last = off + n >= payload.Length;
                var pkt = new byte[n + 8];
                pkt[0] = type; pkt[1] = (byte)(last ? 1 : 0);
                pkt[2] = (byte)((n + 8) >> 8); pkt[3] = (byte)(n + 8);
                pkt[4] = (byte)(spid >> 8); pkt[5] = (byte)spid; pkt[6] = id++; pkt[7] = 0;
                Array.Copy(payload, off, pkt, 8, n);
                s.Write(pkt, 0, pkt.Length);
                off += n;
            } while (off < payload.Length);
            s.Flush();
        }
    }
}
