// SQL Server stand-in (not SQL Server): builds what SELECT ... FOR XML RAW, AUTO, PATH or
// EXPLICIT gives, from the rows PostgreSQL returned for the query without its FOR XML clause.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace SqlServerStandIn
{
    static class ForXml
    {
        /// <summary>The XML text of all rows (wrapped in ROOT when asked), or null when there are no rows.</summary>
        public static string Build(XmlSpec x, Rows r, IList<string> names, IList<string> autoElems)
        {
            if (r.Data.Count == 0) return null;
            var top = new List<XNode>();
            switch (x.Mode)
            {
                case "RAW": Raw(x, r, names, top); break;
                case "AUTO": Auto(x, r, names, autoElems, top); break;
                case "PATH": PathMode(x, r, names, top); break;
                case "EXPLICIT": Explicit(r, names, top); break;
            }
            if (x.Root != null) top = new List<XNode> { new XElement(N(x.Root), top) };
            return string.Concat(top.Select(n => n.ToString(SaveOptions.DisableFormatting)));
        }

        static XName N(string name) => XmlConvert.EncodeLocalName(name);

        public static string Text(object v) => v switch
        {
            bool b => b ? "1" : "0",
            DateTime d => d.ToString(d.Millisecond == 0 ? "yyyy-MM-dd'T'HH:mm:ss" : "yyyy-MM-dd'T'HH:mm:ss.fff", CultureInfo.InvariantCulture),
            DateOnly d => d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
            byte[] bytes => Convert.ToBase64String(bytes),
            Guid g => g.ToString().ToUpperInvariant(),
            IFormattable f => f.ToString(null, CultureInfo.InvariantCulture),
            _ => v.ToString()
        };

        static IEnumerable<XNode> Fragment(string xml) =>
            XElement.Parse("<x>" + xml + "</x>", LoadOptions.PreserveWhitespace).Nodes().ToList();

        static bool IsNull(object v) => v == null || v is DBNull;

        /// <summary>Adds one column's value to an element: attribute, child element, or inlined XML.</summary>
        static void Put(XElement e, string name, object v, bool xml, bool elements)
        {
            if (xml) { var nodes = Fragment((string)v); if (name == "") e.Add(nodes); else e.Add(new XElement(N(name), nodes)); }
            else if (name == "") e.Add(new XText(Text(v)));
            else if (elements) e.Add(new XElement(N(name), Text(v)));
            else e.SetAttributeValue(N(name), Text(v));
        }

        static void Raw(XmlSpec x, Rows r, IList<string> names, List<XNode> top)
        {
            foreach (var row in r.Data)
            {
                var e = new XElement(N(x.ElementName ?? "row"));
                for (int i = 0; i < row.Length; i++)
                    if (!IsNull(row[i])) Put(e, names[i], row[i], r.PgTypes[i] == "xml", x.Elements);
                top.Add(e);
            }
        }

        static void Auto(XmlSpec x, Rows r, IList<string> names, IList<string> elems, List<XNode> top)
        {
            var levels = elems.Distinct().ToList();
            var cols = levels.Select(l => Enumerable.Range(0, elems.Count).Where(i => elems[i] == l).ToArray()).ToList();
            var current = new XElement[levels.Count];
            object[] prev = null;
            foreach (var row in r.Data)
            {
                int from = 0;
                if (prev != null)
                {
                    while (from < levels.Count && cols[from].All(i => Equals(row[i], prev[i]))) from++;
                    from = Math.Min(from, levels.Count - 1);
                }
                for (int l = from; l < levels.Count; l++)
                {
                    current[l] = null;
                    if (l > 0 && (current[l - 1] == null || cols[l].All(i => IsNull(row[i])))) continue;
                    var e = new XElement(N(levels[l]));
                    foreach (var i in cols[l])
                        if (!IsNull(row[i])) Put(e, names[i], row[i], r.PgTypes[i] == "xml", x.Elements);
                    if (l == 0) top.Add(e); else current[l - 1].Add(e);
                    current[l] = e;
                }
                prev = row;
            }
        }

        static void PathMode(XmlSpec x, Rows r, IList<string> names, List<XNode> top)
        {
            foreach (var row in r.Data)
            {
                var e = new XElement(N(x.ElementName));
                for (int i = 0; i < row.Length; i++)
                {
                    if (IsNull(row[i])) continue;
                    if (names[i].StartsWith("@")) e.SetAttributeValue(N(names[i].Substring(1)), Text(row[i]));
                    else Put(e, names[i], row[i], r.PgTypes[i] == "xml", true);
                }
                top.Add(e);
            }
        }

        static void Explicit(Rows r, IList<string> names, List<XNode> top)
        {
            var specs = names.Select(n => n.Split('!')).ToList();
            var lastByTag = new Dictionary<int, XElement>();
            foreach (var row in r.Data)
            {
                int tag = Convert.ToInt32(row[0]);
                int parent = IsNull(row[1]) ? 0 : Convert.ToInt32(row[1]);
                XElement e = null;
                for (int i = 2; i < row.Length; i++)
                {
                    var s = specs[i];
                    if (s.Length < 2 || int.Parse(s[1]) != tag) continue;
                    e ??= new XElement(N(s[0]));
                    if (IsNull(row[i])) continue;
                    Put(e, s.Length > 2 ? s[2] : "", row[i], r.PgTypes[i] == "xml", false);
                }
                if (e == null) throw new SqlError(6812, $"XML tag ID {tag} that was provided in the TAG field is not in the column names.");
                if (parent == 0) top.Add(e);
                else if (lastByTag.TryGetValue(parent, out var p)) p.Add(e);
                else throw new SqlError(6833, $"Parent tag ID {parent} is not among the open tags.");
                lastByTag[tag] = e;
            }
        }
    }
}
