// Stand-in for SQL Server's request handling: login, batches, RPC, sp_executesql and transactions, run on MariaDB.
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using MySqlConnector;

namespace SqlServerStandIn
{
    sealed class Session : IDisposable
    {
        sealed class Param { public string Name; public bool Out; public TdsType Type; public object Value; }
        readonly string maria;
        MySqlConnection db;
        string user, password;
        bool inTx;
        long txId;
        public int PacketSize = 4096;

        public Session(string maria) { this.maria = maria; }
        public void Dispose() => db?.Dispose();

        public byte[] Handle(byte type, byte[] msg, bool reset)
        {
            var w = new Wr();
            if (type == 0x12) return PreLogin(msg);
            if (type == 0x10) { Login(msg, w); return w.ToArray(); }
            var r = new Rd(msg);
            try
            {
                if (reset)
                {
                    w.Write((byte)0xE3); w.Write((ushort)3); w.Write((byte)18); w.Write((ushort)0);
                    if (inTx) Exec("ROLLBACK");
                    inTx = false;
                }
                if (type == 0x01) { r.SkipAllHeaders(); Batch(Encoding.Unicode.GetString(msg, r.Pos, msg.Length - r.Pos), new List<Param>(), w); Done(w, 0xFD, 0, 0, 0); }
                else if (type == 0x03) { r.SkipAllHeaders(); Rpc(r, w); }
                else if (type == 0x0E) { r.SkipAllHeaders(); Transaction(r, w); }
                else if (type == 0x06) Done(w, 0xFD, 0x20, 0, 0);
            }
            catch (Exception e)
            {
                Error(w, e);
                Done(w, type == 0x03 ? (byte)0xFE : (byte)0xFD, 0x02, 0, 0);
            }
            return w.ToArray();
        }

        byte[] PreLogin(byte[] msg)
        {
            byte mars = 0;
            for (int i = 0; msg[i] != 0xFF; i += 5)
                if (msg[i] == 4) mars = msg[(msg[i + 1] << 8) | msg[i + 2]];
            // VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS
            byte[][] values = { new byte[] { 15, 0, 0, 0, 0, 0 }, new byte[] { 2 }, new byte[] { 0 }, new byte[4], new byte[] { mars } };
            var w = new Wr();
            int at = values.Length * 5 + 1;
            for (int i = 0; i < values.Length; i++) { w.Write((byte)i); w.Write((byte)(at >> 8)); w.Write((byte)at); w.Write((byte)0); w.Write((byte)values[i].Length); at += values[i].Length; }
            w.Write((byte)0xFF);
            foreach (var v in values) w.Write(v);
            return w.ToArray();
        }

        void Login(byte[] m, Wr w)
        {
            string Str(int at) => Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, at), BitConverter.ToUInt16(m, at + 2) * 2);
            PacketSize = Math.Max(512, BitConverter.ToInt32(m, 8));
            user = Str(40);
            var pw = new byte[BitConverter.ToUInt16(m, 46) * 2];
            for (int i = 0; i < pw.Length; i++) { int b = m[BitConverter.ToUInt16(m, 44) + i] ^ 0xA5; pw[i] = (byte)((b << 4 | b >> 4) & 0xFF); }
            password = Encoding.Unicode.GetString(pw);
            string database = Str(68);
            try
            {
                db = new MySqlConnection(Cs(database));
                db.Open();
            }
            catch (Exception e)
            {
                Error(w, e, 18456, $"Login failed for user '{user}'. ");
                Done(w, 0xFD, 0x02, 0, 0);
                return;
            }
            EnvChange(w, 1, database, "master");
            w.Write((byte)0xE3); w.Write((ushort)8); w.Write((byte)7); w.Write((byte)5); w.Write(TdsType.Collation); w.Write((byte)0);
            EnvChange(w, 4, PacketSize.ToString(), "4096");
            const string prog = "Microsoft SQL Server";
            w.Write((byte)0xAD); w.Write((ushort)(10 + prog.Length * 2)); w.Write((byte)1);
            w.Write(new byte[] { 0x74, 0, 0, 4 }); w.BVar(prog); w.Write(new byte[] { 15, 0, 0, 0 });
            Done(w, 0xFD, 0, 0, 0);
        }

        string Cs(string database) => new MySqlConnectionStringBuilder(maria)
        {
            UserID = user, Password = password, Database = database, AllowUserVariables = true, ConvertZeroDateTime = true, Pooling = false
        }.ConnectionString;

        void Rpc(Rd r, Wr w)
        {
            while (r.More)
            {
                ushort nl = r.U16();
                string name = nl == 0xFFFF ? (r.U16() == 10 ? "sp_executesql" : "?") : r.Ucs(nl);
                r.U16();
                var ps = new List<Param>();
                while (r.More && r.B[r.Pos] != 0x80 && r.B[r.Pos] != 0xFF && r.B[r.Pos] != 0xFE)
                {
                    var p = new Param { Name = r.BVar().TrimStart('@').TrimEnd() };
                    p.Out = (r.U8() & 0x01) != 0;
                    p.Type = TdsType.Read(r);
                    p.Value = p.Type.ReadValue(r);
                    ps.Add(p);
                }
                if (r.More) r.Pos++;
                name = name.Split('.').Last().Trim('[', ']');
                if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    Batch((string)ps[0].Value, ps.Skip(2).ToList(), w);
                    Done(w, 0xFE, 0, 0, 0);
                }
                else Procedure(name, ps, w);
            }
        }

        void Procedure(string name, List<Param> ps, Wr w)
        {
            using var cmd = new MySqlCommand(name.Contains(' ') ? "`" + name + "`" : name, db) { CommandType = CommandType.StoredProcedure };
            MySqlCommandBuilder.DeriveParameters(cmd);
            MySqlParameter Find(string n) => cmd.Parameters.Cast<MySqlParameter>().FirstOrDefault(x => x.ParameterName.TrimStart('@').Equals(n, StringComparison.OrdinalIgnoreCase));
            foreach (var p in ps)
                (Find(p.Name) ?? throw new SqlError(8145, $"@{p.Name} is not a parameter for procedure {name}.")).Value = p.Value ?? DBNull.Value;
            foreach (MySqlParameter p in cmd.Parameters) if (p.Value == null) p.Value = DBNull.Value;
            long count = Results(cmd, w, 0xFF);
            var status = Find("ReturnValue");
            w.Write((byte)0x79); w.Write(status?.Value is null or DBNull ? 0 : Convert.ToInt32(status.Value));
            for (int i = 0; i < ps.Count; i++)
            {
                if (!ps[i].Out) continue;
                var p = Find(ps[i].Name);
                var t = ps[i].Type.ForOutput();
                w.Write((byte)0xAC); w.Write((ushort)i); w.BVar("@" + ps[i].Name); w.Write((byte)1); w.Write(0); w.Write((ushort)1);
                t.WriteInfo(w);
                t.WriteValue(w, p.Direction == ParameterDirection.Input ? ps[i].Value : p.Value);
            }
            Done(w, 0xFE, count >= 0 ? 0x10 : 0, 0xE0, Math.Max(count, 0));
        }

        // Writes every result set of the command; returns the rows affected (-1 if none).
        long Results(MySqlCommand cmd, Wr w, byte done)
        {
            using var rd = cmd.ExecuteReader();
            do
            {
                if (rd.FieldCount == 0) continue;
                var cols = rd.GetColumnSchema();
                var rows = new List<object[]>();
                while (rd.Read()) { var v = new object[rd.FieldCount]; rd.GetValues(v); rows.Add(v); }
                var types = cols.Select((c, i) => TdsType.For(c, rows.Select(x => x[i]))).ToArray();
                w.Write((byte)0x81); w.Write((ushort)cols.Count);
                for (int i = 0; i < cols.Count; i++) { w.Write(0); w.Write((ushort)1); types[i].WriteInfo(w); w.BVar(cols[i].ColumnName); }
                foreach (var row in rows) { w.Write((byte)0xD1); for (int i = 0; i < row.Length; i++) types[i].WriteValue(w, row[i]); }
                Done(w, done, 0x11, 0xC1, rows.Count);
            } while (rd.NextResult());
            rd.Close();
            return rd.RecordsAffected;
        }

        static readonly Regex NoOp = new Regex(@"^\s*(SET\s+\w+\s+(ON|OFF)|USE\s+\[?master\]?|ALTER\s+DATABASE\b.*?)\s*;?\s*$", RegexOptions.IgnoreCase | RegexOptions.Multiline);
        static readonly Regex Backup = new Regex(@"^(BACKUP|RESTORE)\s+DATABASE\s+\[((?:[^\]]|\]\])+)\]\s+(TO|FROM)\s+DISK\s*=\s*N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase);

        void Batch(string sql, List<Param> ps, Wr w)
        {
            // GO is a client-side separator, not T-SQL, so a batch holding it fails as on SQL Server.
            var part = NoOp.Replace(sql, "").Trim();
            if (part.Length == 0) return;
            var b = Backup.Match(part);
            if (b.Success) { Dump(b.Groups[1].Value.ToUpperInvariant() == "BACKUP", b.Groups[2].Value.Replace("]]", "]"), b.Groups[4].Value.Replace("''", "'").Replace('\\', '/')); return; }
            using var cmd = new MySqlCommand(Translate(part), db);
            foreach (var p in ps) cmd.Parameters.AddWithValue("@" + p.Name, p.Value ?? DBNull.Value);
            long n = Results(cmd, w, 0xFD);
            if (n >= 0) Done(w, 0xFD, 0x11, 0, n);
        }

        // T-SQL to MariaDB: [name] and "dbo." outside literals and comments; N'..' literals lose the N, their backslashes are doubled.
        static string Translate(string s)
        {
            var o = new StringBuilder();
            for (int i = 0; i < s.Length;)
            {
                char c = s[i];
                int start = i;
                if (c == '\'' || ((c == 'N' || c == 'n') && i + 1 < s.Length && s[i + 1] == '\'' && (i == 0 || !char.IsLetterOrDigit(s[i - 1]))))
                {
                    if (c != '\'') i++;
                    for (i++; i < s.Length; i++) if (s[i] == '\'') { if (i + 1 < s.Length && s[i + 1] == '\'') i++; else break; }
                    int from = c == '\'' ? start : start + 1;
                    o.Append(s.Substring(from, Math.Min(i + 1, s.Length) - from).Replace("\\", "\\\\")); i++;
                }
                else if (c == '-' && i + 1 < s.Length && s[i + 1] == '-') { i = s.IndexOf('\n', i); if (i < 0) i = s.Length; o.Append(s, start, i - start); }
                else if (c == '[' || char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    string word;
                    if (c == '[') { i = s.IndexOf(']', i); word = s.Substring(start + 1, i - start - 1); i++; }
                    else { while (i < s.Length && (char.IsLetterOrDigit(s[i]) || s[i] is '_' or '@' or '#' or '$')) i++; word = s.Substring(start, i - start); }
                    if (word.Equals("dbo", StringComparison.OrdinalIgnoreCase) && i < s.Length && s[i] == '.') i++;
                    else o.Append(c == '[' ? "`" + word.Replace("`", "``") + "`" : word);
                }
                else { o.Append(c); i++; }
            }
            return o.ToString();
        }

        // BACKUP DATABASE writes a mariadb-dump file to the path (backslashes as folder separators); RESTORE DATABASE drops the database's tables and routines and loads the file.
        void Dump(bool backup, string database, string path)
        {
            var csb = new MySqlConnectionStringBuilder(maria);
            var psi = new ProcessStartInfo(backup ? "mariadb-dump" : "mariadb") { RedirectStandardOutput = backup, RedirectStandardInput = !backup, RedirectStandardError = true };
            psi.Environment["MYSQL_PWD"] = password;
            foreach (var a in csb.ConnectionProtocol == MySqlConnectionProtocol.Unix ? new[] { "--socket=" + csb.Server } : new[] { "--host=" + csb.Server, "--port=" + csb.Port })
                psi.ArgumentList.Add(a);
            psi.ArgumentList.Add("--user=" + user);
            if (backup) { psi.ArgumentList.Add("--routines"); psi.ArgumentList.Add("--single-transaction"); }
            psi.ArgumentList.Add(database);
            var drop = new StringBuilder("SET FOREIGN_KEY_CHECKS=0;\n");
            if (!backup)
            {
                using var c = new MySqlCommand("SELECT CONCAT('DROP ', IF(TABLE_TYPE = 'VIEW', 'VIEW', 'TABLE'), ' `', TABLE_NAME, '`;') FROM information_schema.TABLES WHERE TABLE_SCHEMA = @d " +
                    "UNION ALL SELECT CONCAT('DROP ', ROUTINE_TYPE, ' `', ROUTINE_NAME, '`;') FROM information_schema.ROUTINES WHERE ROUTINE_SCHEMA = @d", db);
                c.Parameters.AddWithValue("@d", database);
                using var rd = c.ExecuteReader();
                while (rd.Read()) drop.AppendLine(rd.GetString(0));
            }
            using var p = Process.Start(psi);
            if (backup) { using var f = File.Create(path); p.StandardOutput.BaseStream.CopyTo(f); }
            else
            {
                p.StandardInput.Write(drop.ToString()); p.StandardInput.Flush();
                using (var f = File.OpenRead(path)) f.CopyTo(p.StandardInput.BaseStream);
                p.StandardInput.Close();
            }
            string err = p.StandardError.ReadToEnd();
            p.WaitForExit();
            if (p.ExitCode != 0) throw new SqlError(3013, $"{(backup ? "BACKUP" : "RESTORE")} DATABASE is terminating abnormally. {err}");
        }

        void Transaction(Rd r, Wr w)
        {
            ushort req = r.U16();
            if (req == 5)
            {
                string level = r.U8() switch { 1 => "READ UNCOMMITTED", 3 => "REPEATABLE READ", 4 => "SERIALIZABLE", 5 => "REPEATABLE READ", _ => "READ COMMITTED" };
                Exec($"SET TRANSACTION ISOLATION LEVEL {level}");
                Exec("START TRANSACTION");
                inTx = true;
                w.Write((byte)0xE3); w.Write((ushort)11); w.Write((byte)8); w.Write((byte)8); w.Write(++txId); w.Write((byte)0);
            }
            else if (req == 7 || req == 8)
            {
                Exec(req == 7 ? "COMMIT" : "ROLLBACK");
                inTx = false;
                w.Write((byte)0xE3); w.Write((ushort)11); w.Write((byte)(req == 7 ? 9 : 10)); w.Write((byte)0); w.Write((byte)8); w.Write(txId);
            }
            else throw new SqlError(50000, $"Transaction request {req} is not supported.");
            Done(w, 0xFD, 0, 0, 0);
        }

        void Exec(string sql) { using var c = new MySqlCommand(sql, db); c.ExecuteNonQuery(); }

        static void EnvChange(Wr w, byte type, string now, string old)
        {
            w.Write((byte)0xE3); w.Write((ushort)(3 + 2 * (now.Length + old.Length))); w.Write(type); w.BVar(now); w.BVar(old);
        }

        static void Done(Wr w, byte token, int status, int cmd, long rows)
        {
            w.Write(token); w.Write((ushort)status); w.Write((ushort)cmd); w.Write(rows);
        }

        static void Error(Wr w, Exception e, int number = 0, string prefix = "")
        {
            if (number == 0) number = e is SqlError s ? s.Number : e is MySqlException m && m.Number is not (0 or 1644) ? m.Number : 50000;
            string msg = prefix + e.Message, server = "127.0.0.1";
            w.Write((byte)0xAA); w.Write((ushort)(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + server.Length * 2 + 1 + 4));
            w.Write(number); w.Write((byte)1); w.Write((byte)(number == 18456 ? 14 : 16)); w.UsVar(msg); w.BVar(server); w.BVar(""); w.Write(1);
        }
    }

    sealed class SqlError : Exception
    {
        public readonly int Number;
        public SqlError(int number, string message) : base(message) { Number = number; }
    }
}
