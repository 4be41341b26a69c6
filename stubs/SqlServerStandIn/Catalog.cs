// SQL Server stand-in (not SQL Server): what PostgreSQL's catalog says of the tables, columns and
// functions in schema public. SQL Server compares names without case and keeps the declared case;
// the schema in db/ declares names quoted, and the stand-in writes every name the way it was declared.
using System;
using System.Collections.Generic;
using System.Linq;
using Npgsql;

namespace SqlServerStandIn
{
    class ProcInfo
    {
        public string Name, RetType;
        public bool IsProc, RetSet;
        public List<(string Name, char Mode, string Type)> Args = new();
    }

    class Catalog
    {
        readonly Dictionary<string, string> names = new(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, ProcInfo> procs = new(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<uint, string> tables = new();
        // Each column name's spelling in each table that declares it (tables may spell it in other cases).
        readonly Dictionary<string, Dictionary<string, string>> spellings = new(StringComparer.OrdinalIgnoreCase);

        public string Declared(string n) => names.TryGetValue(n, out var d) ? d : null;
        /// <summary>The spelling of a column in the first of the statement's tables that declares it.</summary>
        public string Declared(string n, IEnumerable<string> inTables)
        {
            if (spellings.TryGetValue(n, out var byTable))
                foreach (var t in inTables) if (byTable.TryGetValue(t, out var d)) return d;
            return Declared(n);
        }
        public string Function(string n) => procs.TryGetValue(n, out var p) ? p.Name : null;
        public ProcInfo Proc(string n) => procs.TryGetValue(n, out var p) ? p : null;
        public string Table(uint oid) => tables.TryGetValue(oid, out var t) ? t : null;

        public static Catalog Load(string connString)
        {
            var c = new Catalog();
            using var conn = new NpgsqlConnection(connString);
            conn.Open();
            using (var cmd = new NpgsqlCommand(
                "select c.oid, c.relname from pg_class c join pg_namespace n on n.oid = c.relnamespace " +
                "where n.nspname = 'public' and c.relkind in ('r','v','m','p','f')", conn))
            using (var r = cmd.ExecuteReader())
                while (r.Read()) { c.tables[r.GetFieldValue<uint>(0)] = r.GetString(1); c.names.TryAdd(r.GetString(1), r.GetString(1)); }
            using (var cmd = new NpgsqlCommand(
                "select a.attname, c.relname from pg_attribute a join pg_class c on c.oid = a.attrelid join pg_namespace n on n.oid = c.relnamespace " +
                "where n.nspname = 'public' and c.relkind in ('r','v','m','p','f') and a.attnum > 0 and not a.attisdropped", conn))
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    string col = r.GetString(0);
                    c.names.TryAdd(col, col);
                    if (!c.spellings.TryGetValue(col, out var byTable)) c.spellings[col] = byTable = new(StringComparer.OrdinalIgnoreCase);
                    byTable[r.GetString(1)] = col;
                }
            using (var cmd = new NpgsqlCommand(
                "select p.proname, p.prokind = 'p', p.proretset, format_type(p.prorettype, null), coalesce(p.proargnames, '{}'), " +
                "coalesce(p.proargmodes::text[], '{}'), array(select format_type(t, null) from unnest(coalesce(p.proallargtypes, p.proargtypes::oid[])) t) " +
                "from pg_proc p join pg_namespace n on n.oid = p.pronamespace where n.nspname = 'public'", conn))
            using (var r = cmd.ExecuteReader())
                while (r.Read())
                {
                    var p = new ProcInfo { Name = r.GetString(0), IsProc = r.GetBoolean(1), RetSet = r.GetBoolean(2), RetType = r.GetString(3) };
                    var argNames = r.GetFieldValue<string[]>(4);
                    var modes = r.GetFieldValue<string[]>(5);
                    var types = r.GetFieldValue<string[]>(6);
                    for (int i = 0; i < types.Length; i++)
                        p.Args.Add((i < argNames.Length ? argNames[i] : "", modes.Length > i ? modes[i][0] : 'i', types[i]));
                    c.procs[p.Name] = p;
                }
            return c;
        }
    }
}
