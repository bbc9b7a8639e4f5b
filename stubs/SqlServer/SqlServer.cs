// Stands in for Microsoft SQL Server: answers on 127.0.0.1 the TDS that Mono's System.Data.SqlClient
// sends (PRELOGIN, LOGIN7, SQL batch, the sp_executesql RPC) and runs each statement, with its
// parameters, in an SQLite database built from a .sql file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Mono.Data.Sqlite;

public class SqlServer
{
    readonly SqliteConnection db = new SqliteConnection("Data Source=:memory:");

    // Builds the database from seedFile and serves on port until the process ends.
    public SqlServer(int port, string seedFile)
    {
        db.Open();
        using (var seed = new SqliteCommand(File.ReadAllText(seedFile), db))
            seed.ExecuteNonQuery();
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        new Thread(() => {
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }) { IsBackground = true }.Start();
    }

    // SqlServer.exe PORT SEED.sql
    public static void Main(string[] args)
    {
        new SqlServer(int.Parse(args[0]), args[1]);
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," + args[0]);
        Thread.Sleep(Timeout.Infinite);
    }

    void Serve(TcpClient client)
    {
        using (client)
        {
            var stream = client.GetStream();
            byte type;
            byte[] message;
            while ((message = Read(stream, out type)) != null)
            {
                var reply = new MemoryStream();
                var w = new BinaryWriter(reply, Encoding.Unicode);
                try
                {
                    if (type == 0x12) // PRELOGIN: version 11.0, encryption not supported
                        w.Write(new byte[] { 0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 0xFF, 11, 0, 0, 0, 0, 0, 2 });
                    else if (type == 0x10)
                        Login(w);
                    else if (type == 0x01) // SQL batch: ALL_HEADERS, then the text
                    {
                        int headers = BitConverter.ToInt32(message, 0);
                        Query(w, Encoding.Unicode.GetString(message, headers, message.Length - headers), new Dictionary<string, object>());
                    }
                    else if (type == 0x03)
                        Rpc(w, new BinaryReader(new MemoryStream(message), Encoding.Unicode));
                    else
                        throw new NotSupportedException("TDS message type " + type);
                }
                catch (Exception e)
                {
                    reply.SetLength(0);
                    Error(w, e.Message);
                }
                Send(stream, reply.ToArray());
            }
        }
    }

    // A message is one or more packets: an 8-byte header, whose status bit 1 ends the message.
    static byte[] Read(Stream stream, out byte type)
    {
        var message = new MemoryStream();
        var header = new byte[8];
        do
        {
            if (!Fill(stream, header)) { type = 0; return null; }
            var body = new byte[(header[2] << 8 | header[3]) - 8];
            if (!Fill(stream, body)) { type = 0; return null; }
            message.Write(body, 0, body.Length);
        } while ((header[1] & 1) == 0);
        type = header[0];
        return message.ToArray();
    }

    static bool Fill(Stream stream, byte[] buffer)
    {
        try
        {
            for (int done = 0, n; done < buffer.Length; done += n)
                if ((n = stream.Read(buffer, done, buffer.Length - done)) == 0) return false;
            return true;
        }
        catch (IOException) { return false; }
    }

    // Replies go as tabular result packets of at most 4096 bytes, the size a client starts with.
    static void Send(Stream stream, byte[] reply)
    {
        int at = 0, id = 1;
        do
        {
            int n = Math.Min(4088, reply.Length - at);
            var packet = new byte[n + 8];
            packet[0] = 4;
            packet[1] = (byte) (at + n == reply.Length ? 1 : 0);
            packet[2] = (byte) ((n + 8) >> 8);
            packet[3] = (byte) (n + 8);
            packet[6] = (byte) id++;
            Array.Copy(reply, at, packet, 8, n);
            stream.Write(packet, 0, packet.Length);
            at += n;
        } while (at < reply.Length);
    }

    // The default collation, which clients use for VARCHAR: Latin1 (LCID 0x409), sort 52 (code page 1252).
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };

    static void Login(BinaryWriter w)
    {
        Token(w, 0xE3, t => { t.Write((byte) 7); t.Write((byte) 5); t.Write(Collation); t.Write((byte) 0); });
        Token(w, 0xAD, t => {
            t.Write((byte) 1);
            t.Write(new byte[] { 0x74, 0, 0, 4 }); // TDS 7.4
            BVarChar(t, "SQL Server stand-in");
            t.Write(new byte[] { 11, 0, 0, 0 });
        });
        Done(w, 0, 0);
    }

    // RPC: ALL_HEADERS, procedure 10 (sp_executesql), then @stmt, @params and the values.
    void Rpc(BinaryWriter w, BinaryReader r)
    {
        r.ReadBytes(r.ReadInt32() - 4);
        if (r.ReadUInt16() != 0xFFFF || r.ReadUInt16() != 10)
            throw new NotSupportedException("Only sp_executesql is served");
        r.ReadUInt16();
        var values = new List<KeyValuePair<string, object>>();
        while (r.BaseStream.Position < r.BaseStream.Length)
        {
            string name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
            r.ReadByte();
            values.Add(new KeyValuePair<string, object>(name, Value(r)));
        }
        var parameters = new Dictionary<string, object>();
        for (int i = 2; i < values.Count; i++)
            parameters[values[i].Key] = values[i].Value;
        Query(w, (string) values[0].Value, parameters);
    }

    // NVARCHAR and VARCHAR values: maximum length, collation, then the length and bytes.
    static object Value(BinaryReader r)
    {
        byte type = r.ReadByte();
        if (type != 0xE7 && type != 0xA7)
            throw new NotSupportedException("Parameter type " + type);
        r.ReadBytes(7);
        int length = r.ReadUInt16();
        if (length == 0xFFFF) return null;
        byte[] bytes = r.ReadBytes(length);
        return (type == 0xE7 ? Encoding.Unicode : Encoding.GetEncoding(1252)).GetString(bytes);
    }

    void Query(BinaryWriter w, string sql, Dictionary<string, object> parameters)
    {
        // Every connection shares one in-memory SQLite database and runs one statement at a time,
        // unlike SQL Server, which gives each connection its own session. T-SQL that SQLite does
        // not understand fails here and comes back as an error.
        lock (db)
        using (var command = new SqliteCommand(sql, db))
        {
            foreach (var p in parameters)
                command.Parameters.AddWithValue(p.Key, p.Value);
            using (var reader = command.ExecuteReader())
            {
                long count = 0;
                if (reader.FieldCount > 0)
                {
                    var types = new byte[reader.FieldCount];
                    w.Write((byte) 0x81);
                    w.Write((ushort) reader.FieldCount);
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        w.Write(0);
                        w.Write((ushort) 1); // nullable
                        var type = reader.GetFieldType(i);
                        // Integers and doubles are sent as 8-byte values and everything else as
                        // Unicode text, whereas SQL Server describes each column with its declared
                        // type.
                        types[i] = type == typeof(long) || type == typeof(int) ? (byte) 0x26 : type == typeof(double) ? (byte) 0x6D : (byte) 0xE7;
                        w.Write(types[i]);
                        if (types[i] == 0xE7) { w.Write((ushort) 8000); w.Write(Collation); }
                        else w.Write((byte) 8);
                        BVarChar(w, reader.GetName(i));
                    }
                    for (; reader.Read(); count++)
                    {
                        w.Write((byte) 0xD1);
                        for (int i = 0; i < types.Length; i++)
                        {
                            object value = reader.GetValue(i);
                            if (types[i] == 0xE7)
                            {
                                byte[] text = value is DBNull ? null : Encoding.Unicode.GetBytes(Convert.ToString(value));
                                w.Write(text == null ? (ushort) 0xFFFF : (ushort) text.Length);
                                if (text != null) w.Write(text);
                            }
                            else if (value is DBNull) w.Write((byte) 0);
                            else
                            {
                                w.Write((byte) 8);
                                if (types[i] == 0x26) w.Write(Convert.ToInt64(value));
                                else w.Write(Convert.ToDouble(value));
                            }
                        }
                    }
                }
                else count = reader.RecordsAffected;
                Done(w, 0x10, count);
            }
        }
    }

    static void Error(BinaryWriter w, string message)
    {
        Token(w, 0xAA, t => {
            // Each failure is sent as error 50000 with severity 16, unlike SQL Server, which sends
            // the number and severity of the actual error.
            t.Write(50000);
            t.Write((byte) 1);
            t.Write((byte) 16);
            t.Write((ushort) message.Length);
            t.Write(Encoding.Unicode.GetBytes(message));
            BVarChar(t, "SqlServer");
            BVarChar(t, "");
            t.Write(0);
        });
        Done(w, 2, 0);
    }

    static void Done(BinaryWriter w, ushort status, long count)
    {
        w.Write((byte) 0xFD);
        w.Write(status);
        w.Write((ushort) 0);
        w.Write(count);
    }

    static void Token(BinaryWriter w, byte token, Action<BinaryWriter> body)
    {
        var data = new MemoryStream();
        body(new BinaryWriter(data, Encoding.Unicode));
        w.Write(token);
        w.Write((ushort) data.Length);
        w.Write(data.ToArray());
    }

    static void BVarChar(BinaryWriter w, string text)
    {
        w.Write((byte) text.Length);
        w.Write(Encoding.Unicode.GetBytes(text));
    }
}
