// Result sets read from PostgreSQL and their TDS encoding (COLMETADATA / TABNAME / COLINFO / ROW).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace TdsServer
{
    enum Kind { Int, Bit, Float, Decimal, DateTime, NVarChar, VarBinary }

    class Col
    {
        public string Name;
        public uint TypeOid, TableOid; public int AttNum;
        public int DeclSize = -1, DeclPrec = -1, DeclScale = -1;
        public Kind Kind; public int Size; public bool Plp; public byte Prec, Scale;
        public bool Nullable = true, IsKey, IsIdentity, Computed = true;
        public string BaseTable, BaseColumn;
    }

    class ResultSet
    {
        public List<Col> Cols = new List<Col>();
        public List<object[]> Rows = new List<object[]>();
    }

    static class Encoder
    {
        /// <summary>
        /// Every NVARCHAR column and the login reply carry this one fixed collation, whatever the
        /// database holds, whereas SQL Server sends each column's own collation.
        /// </summary>
        public static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // SQL_Latin1_General_CP1_CI_AS

        /// <summary>Decide the TDS type of each column from its PostgreSQL type and the values read.</summary>
        public static void Type(ResultSet rs)
        {
            for (int c = 0; c < rs.Cols.Count; c++)
            {
                var col = rs.Cols[c];
                switch (col.TypeOid)
                {
                    case 21: col.Kind = Kind.Int; col.Size = 2; break;
                    case 23: col.Kind = Kind.Int; col.Size = 4; break;
                    case 20:
                        col.Kind = Kind.Int; col.Size = 8;
                        // count(*) and friends: SQL Server would say int; keep bigint for real columns
                        if (col.TableOid == 0 && rs.Rows.Count > 0 && rs.Rows.All(r => r[c] == null || (long)r[c] >= int.MinValue && (long)r[c] <= int.MaxValue))
                        { col.Size = 4; foreach (var r in rs.Rows) if (r[c] != null) r[c] = (int)(long)r[c]; }
                        break;
                    case 700: col.Kind = Kind.Float; col.Size = 4; break;
                    case 701: col.Kind = Kind.Float; col.Size = 8; break;
                    case 16: col.Kind = Kind.Bit; col.Size = 1; break;
                    case 1700:
                        {
                            col.Kind = Kind.Decimal;
                            int scale = col.DeclScale >= 0 && col.DeclPrec > 0 ? col.DeclScale : rs.Rows.Select(r => r[c] is decimal d ? d.Scale : 0).DefaultIfEmpty(0).Max();
                            int prec = col.DeclPrec > 0 ? col.DeclPrec : 38;
                            col.Scale = (byte)Math.Min(scale, 28); col.Prec = (byte)Math.Max(prec, col.Scale);
                            col.Size = col.Prec <= 9 ? 5 : col.Prec <= 19 ? 9 : col.Prec <= 28 ? 13 : 17;
                            break;
                        }
                    case 1114: case 1184: case 1082: col.Kind = Kind.DateTime; col.Size = 8; break;
                    case 17:
                        col.Kind = Kind.VarBinary;
                        col.Plp = col.TableOid != 0 || rs.Rows.Any(r => r[c] is byte[] b && b.Length > 8000);
                        col.Size = col.Plp ? 0xFFFF : 8000;
                        break;
                    default:
                        {
                            col.Kind = Kind.NVarChar;
                            for (int r = 0; r < rs.Rows.Count; r++)
                                if (rs.Rows[r][c] != null && !(rs.Rows[r][c] is string)) rs.Rows[r][c] = ToText(rs.Rows[r][c]);
                            int maxLen = rs.Rows.Select(r => (r[c] as string)?.Length ?? 0).DefaultIfEmpty(0).Max();
                            // varchar(n) -> nvarchar(n); unbounded table columns (text, varchar) -> nvarchar(max);
                            // expressions -> nvarchar(4000) unless a value is longer.
                            if (col.DeclSize > 0 && col.DeclSize <= 4000 && maxLen <= col.DeclSize) col.Size = col.DeclSize * 2;
                            else if (maxLen <= 4000 && col.TableOid == 0) col.Size = 8000;
                            else { col.Plp = true; col.Size = 0xFFFF; }
                            break;
                        }
                }
            }
        }

        static string ToText(object v)
        {
            switch (v)
            {
                case DateTime dt: return dt.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture);
                case TimeSpan ts: return ts.ToString("c", CultureInfo.InvariantCulture);
                case IFormattable f: return f.ToString(null, CultureInfo.InvariantCulture);
                case Array a: return "{" + string.Join(",", a.Cast<object>().Select(x => x == null ? "NULL" : ToText(x))) + "}";
                default: return v.ToString();
            }
        }

        public static void ColMetadata(TokenWriter w, ResultSet rs)
        {
            w.U8(Tok.ColMetadata);
            w.U16(rs.Cols.Count);
            foreach (var col in rs.Cols)
            {
                w.U32(0);
                int flags = (col.Nullable ? 0x01 : 0) | (col.Computed ? 0 : 0x08 /* updatability: unknown (2); the client reads 0x04 as read-only */) | (col.IsIdentity ? 0x10 : 0)
                          | (col.Computed && col.BaseTable == null ? 0x20 : 0) | (col.IsKey ? 0x4000 : 0);
                w.U16(flags);
                switch (col.Kind)
                {
                    case Kind.Int: w.U8(0x26); w.U8((byte)col.Size); break;
                    case Kind.Bit: w.U8(0x68); w.U8(1); break;
                    case Kind.Float: w.U8(0x6D); w.U8((byte)col.Size); break;
                    case Kind.Decimal: w.U8(0x6A); w.U8((byte)col.Size); w.U8(col.Prec); w.U8(col.Scale); break;
                    case Kind.DateTime: w.U8(0x6F); w.U8(8); break;
                    case Kind.NVarChar: w.U8(0xE7); w.U16(col.Size); w.Bytes(Collation); break;
                    case Kind.VarBinary: w.U8(0xA5); w.U16(col.Size); break;
                }
                w.BVarChar(col.Name ?? "");
            }
        }

        /// <summary>TABNAME + COLINFO, used by CommandBehavior.KeyInfo (SET NO_BROWSETABLE ON).</summary>
        public static void BrowseInfo(TokenWriter w, ResultSet rs)
        {
            var tables = rs.Cols.Where(c => c.BaseTable != null).Select(c => c.BaseTable).Distinct().ToList();
            w.LenToken(Tok.TabName, x =>
            {
                foreach (var t in tables) { x.U8(1); x.UsVarChar(t); }
            });
            w.LenToken(Tok.ColInfo, x =>
            {
                for (int i = 0; i < rs.Cols.Count; i++)
                {
                    var c = rs.Cols[i];
                    x.U8((byte)(i + 1));
                    if (c.BaseTable == null) { x.U8(0); x.U8(0x04); continue; }
                    x.U8((byte)(tables.IndexOf(c.BaseTable) + 1));
                    bool diff = !string.Equals(c.BaseColumn, c.Name, StringComparison.OrdinalIgnoreCase);
                    x.U8((byte)((c.IsKey ? 0x08 : 0) | (diff ? 0x20 : 0)));
                    if (diff) x.BVarChar(c.BaseColumn);
                }
            });
        }

        public static void Row(TokenWriter w, ResultSet rs, object[] row)
        {
            w.U8(Tok.Row);
            for (int i = 0; i < rs.Cols.Count; i++) Value(w, rs.Cols[i], row[i]);
        }

        static readonly DateTime Epoch1900 = new DateTime(1900, 1, 1);

        public static void Value(TokenWriter w, Col c, object v)
        {
            if (v == null || v is DBNull)
            {
                if (c.Plp) w.I64(-1);
                else if (c.Kind == Kind.NVarChar || c.Kind == Kind.VarBinary) w.U16(0xFFFF);
                else w.U8(0);
                return;
            }
            switch (c.Kind)
            {
                case Kind.Int:
                    {
                        long l = Convert.ToInt64(v, CultureInfo.InvariantCulture);
                        w.U8((byte)c.Size);
                        if (c.Size == 1) w.U8((byte)l); else if (c.Size == 2) w.U16((int)(short)l); else if (c.Size == 4) w.I32((int)l); else w.I64(l);
                        break;
                    }
                case Kind.Bit: w.U8(1); w.U8((byte)(Convert.ToBoolean(v) ? 1 : 0)); break;
                case Kind.Float:
                    if (c.Size == 4) { w.U8(4); w.Bytes(BitConverter.GetBytes(Convert.ToSingle(v, CultureInfo.InvariantCulture))); }
                    else { w.U8(8); w.Bytes(BitConverter.GetBytes(Convert.ToDouble(v, CultureInfo.InvariantCulture))); }
                    break;
                case Kind.Decimal:
                    {
                        decimal d = Convert.ToDecimal(v, CultureInfo.InvariantCulture);
                        d = Math.Round(d, c.Scale, MidpointRounding.AwayFromZero);
                        d += new decimal(0, 0, 0, false, c.Scale); // force the column's scale
                        int[] bits = decimal.GetBits(d);
                        w.U8((byte)c.Size);
                        w.U8((byte)(d < 0 ? 0 : 1));
                        var mag = new byte[c.Size - 1];
                        var lo = BitConverter.GetBytes(bits[0]); var mid = BitConverter.GetBytes(bits[1]); var hi = BitConverter.GetBytes(bits[2]);
                        var all = lo.Concat(mid).Concat(hi).Concat(new byte[4]).ToArray();
                        Array.Copy(all, mag, mag.Length);
                        w.Bytes(mag);
                        break;
                    }
                case Kind.DateTime:
                    {
                        DateTime dt = v is DateTime x ? x : v is DateOnly dOnly ? dOnly.ToDateTime(TimeOnly.MinValue) : Convert.ToDateTime(v, CultureInfo.InvariantCulture);
                        if (dt.Kind == DateTimeKind.Utc) dt = dt.ToLocalTime();
                        // Dates before 1753-01-01 are clamped to that day rather than rejected,
                        // because date, timestamp and timestamptz all go out as the legacy
                        // datetime type; SQL Server would send a date or datetime2 column without
                        // this loss.
                        if (dt < new DateTime(1753, 1, 1)) dt = new DateTime(1753, 1, 1);
                        int days = (dt.Date - Epoch1900).Days;
                        long ticks = (long)Math.Round(dt.TimeOfDay.Ticks * 300.0 / TimeSpan.TicksPerSecond);
                        if (ticks >= 300L * 86400) { days++; ticks = 0; }
                        w.U8(8); w.I32(days); w.U32((uint)ticks);
                        break;
                    }
                case Kind.NVarChar:
                    {
                        var b = Encoding.Unicode.GetBytes((string)v);
                        if (c.Plp) Plp(w, b); else { w.U16(b.Length); w.Bytes(b); }
                        break;
                    }
                case Kind.VarBinary:
                    {
                        var b = (byte[])v;
                        if (c.Plp) Plp(w, b); else { w.U16(b.Length); w.Bytes(b); }
                        break;
                    }
            }
        }

        static void Plp(TokenWriter w, byte[] b)
        {
            w.I64(b.Length);
            if (b.Length > 0) { w.I32(b.Length); w.Bytes(b); }
            w.I32(0);
        }
    }
}
