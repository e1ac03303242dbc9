// Part of the SQL Server stand-in: writes the TDS tokens of one reply. Integers go as INTN, float
// and numeric as FLTN 8, timestamp and date as DATETIMN, boolean as BITN, everything else as
// NVARCHAR(MAX); NULL as the null value of the column's type.
using System.Data.Common;
using System.Text;

namespace SqlServerStandIn;

class Tokens
{
    public static readonly byte[] Collation = [0x09, 0x04, 0xD0, 0x00, 0x34]; // Latin1_General, code page 1252
    public readonly BinaryWriter W = new(new MemoryStream(), Encoding.Unicode);
    byte[] types = [];

    public byte[] ToArray() => ((MemoryStream)W.BaseStream).ToArray();

    public void Reset() => W.BaseStream.SetLength(0);

    public static byte[] BVarchar(string text) => [(byte)text.Length, .. Encoding.Unicode.GetBytes(text)];

    static byte[] UsVarchar(string text) => [.. BitConverter.GetBytes((ushort)text.Length), .. Encoding.Unicode.GetBytes(text)];

    public void Token(byte type, byte[] data, bool withLength = true)
    {
        W.Write(type);
        if (withLength) W.Write((ushort)data.Length);
        W.Write(data);
    }

    public void Done(byte type, ushort status, long count)
    {
        W.Write(type);
        W.Write(status);
        // Every DONE names the SELECT command (0xC1), whatever statement ran, while SQL Server
        // names the actual one.
        W.Write((ushort)0xC1);
        W.Write(count);
    }

    public void EnvChange(byte type, byte[] newValue, byte[] oldValue) => Token(0xE3, [type, .. newValue, .. oldValue]);

    /// <summary>
    /// The server name is fixed, the procedure name empty and the line number always 1, whereas SQL
    /// Server gives the real ones.
    /// </summary>
    public void Error(int number, byte severity, string message) =>
        Token(0xAA, [.. BitConverter.GetBytes(number), 1, severity, .. UsVarchar(message), .. BVarchar("STANDIN"), .. BVarchar(""), .. BitConverter.GetBytes(1)]);

    // A column's TDS type; for INTN, its length (4 or 8) stands in its place.
    static byte TypeOf(Type t) =>
        t == typeof(long) ? (byte)8
        : t == typeof(int) || t == typeof(short) ? (byte)4
        : t == typeof(double) || t == typeof(float) || t == typeof(decimal) ? (byte)0x6D
        : t == typeof(DateTime) || t == typeof(DateOnly) ? (byte)0x6F
        : t == typeof(bool) ? (byte)0x68
        : (byte)0xE7;

    public void ColumnMetadata(DbDataReader reader)
    {
        types = new byte[reader.FieldCount];
        W.Write((byte)0x81);
        W.Write((ushort)reader.FieldCount);
        for (int i = 0; i < reader.FieldCount; i++)
        {
            types[i] = TypeOf(reader.GetFieldType(i));
            W.Write(0);
            // Every column is flagged nullable, whatever PostgreSQL reports, unlike SQL Server,
            // which sends each column's real nullability.
            W.Write((ushort)0x0001);
            switch (types[i])
            {
                case 4: case 8: W.Write((byte)0x26); W.Write(types[i]); break;
                case 0x6D: case 0x6F: W.Write(types[i]); W.Write((byte)8); break;
                case 0x68: W.Write(types[i]); W.Write((byte)1); break;
                default: W.Write(types[i]); W.Write((ushort)0xFFFF); W.Write(Collation); break;
            }
            W.Write(BVarchar(reader.GetName(i)));
        }
    }

    public void Row(DbDataReader reader)
    {
        W.Write((byte)0xD1);
        for (int i = 0; i < types.Length; i++)
        {
            object v = reader.GetValue(i);
            bool isNull = v is DBNull;
            switch (types[i])
            {
                case 4: case 8:
                    W.Write(isNull ? (byte)0 : types[i]);
                    if (!isNull) { if (types[i] == 8) W.Write(Convert.ToInt64(v)); else W.Write(Convert.ToInt32(v)); }
                    break;
                case 0x6D:
                    W.Write(isNull ? (byte)0 : (byte)8);
                    if (!isNull) W.Write(Convert.ToDouble(v));
                    break;
                case 0x68:
                    W.Write(isNull ? (byte)0 : (byte)1);
                    if (!isNull) W.Write((bool)v ? (byte)1 : (byte)0);
                    break;
                case 0x6F:
                    W.Write(isNull ? (byte)0 : (byte)8);
                    if (isNull) break;
                    DateTime t = v is DateOnly d ? d.ToDateTime(TimeOnly.MinValue) : (DateTime)v;
                    W.Write((t.Date - new DateTime(1900, 1, 1)).Days);
                    W.Write((uint)Math.Min(Math.Round(t.TimeOfDay.TotalMilliseconds * 0.3), 25919999));
                    break;
                default:
                    if (isNull) { W.Write(ulong.MaxValue); break; }
                    byte[] text = Encoding.Unicode.GetBytes(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture));
                    W.Write((ulong)text.Length);
                    if (text.Length > 0) { W.Write(text.Length); W.Write(text); }
                    W.Write(0);
                    break;
            }
        }
    }
}
