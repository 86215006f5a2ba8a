// The stand-in's tables and the db* requests: filters, fields, sorts, options and monitors.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace UCServer
{
    /// <summary>An error reply: FAILURE with this ErrorCode and ErrorText.</summary>
    class UCException : Exception
    {
        public readonly string Code;
        public UCException(string code, string text) : base(text) { Code = code; }
    }

    class Monitor
    {
        public string Id, Table;
        public XElement Filter;
        public List<string> Events;
        public List<(string Path, string Expr)> Fields;
    }

    /// <summary>XML helpers: names are XmlConvert-encoded and match without regard to case.</summary>
    static class X
    {
        public static string N(XElement e) => XmlConvert.DecodeName(e.Name.LocalName);
        public static bool Eq(string a, string b) => string.Equals(a ?? "", b ?? "", StringComparison.OrdinalIgnoreCase);
        public static XName Enc(string name) => XmlConvert.EncodeLocalName(name);
        public static string[] Segs(string path) => (path ?? "").Split(new[] { '\\', '.' }, StringSplitOptions.RemoveEmptyEntries);
        public static XElement Child(XElement e, string name) => e?.Elements().FirstOrDefault(c => Eq(N(c), name));

        /// <summary>The element at a "\"-path of nested children (no relations), or null.</summary>
        public static XElement At(XElement e, string path)
        {
            foreach (var s in path.Split('\\')) e = Child(e, s);
            return e;
        }

        public static string Str(XElement e, string path) => At(e, path)?.Value ?? "";

        /// <summary>Sets the value at a "\"-path, creating the elements on the way.</summary>
        public static void Set(XElement e, string path, object value)
        {
            foreach (var s in path.Split('\\'))
            {
                var c = Child(e, s);
                if (c == null) e.Add(c = new XElement(Enc(s)));
                e = c;
            }
            e.Value = Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
        }

        /// <summary>The leaves under an element's children as (path, element).</summary>
        public static IEnumerable<(string Path, XElement El)> Leaves(XElement parent, string prefix = "")
        {
            if (parent == null) yield break;
            foreach (var c in parent.Elements())
            {
                if (!c.HasElements) yield return (prefix + N(c), c);
                else foreach (var l in Leaves(c, prefix + N(c) + "\\")) yield return l;
            }
        }

        /// <summary>Merges src into target by name: values replace, sub-elements merge in depth.</summary>
        public static void MergeInto(XElement target, XElement src)
        {
            var mine = Child(target, N(src));
            if (mine == null) target.Add(new XElement(src));
            else if (src.HasElements && mine.HasElements) foreach (var c in src.Elements().ToList()) MergeInto(mine, c);
            else mine.ReplaceNodes(src.Nodes());
        }

        /// <summary>"True"/"Yes" are "1"; "False"/"No"/"0" are empty.</summary>
        public static string Canon(string s)
        {
            s = (s ?? "").Trim();
            switch (s.ToLowerInvariant())
            {
                case "true": case "yes": return "1";
                case "false": case "no": case "0": return "";
                default: return s;
            }
        }

        public static bool IsTrue(string s) => Canon(s) != "";

        /// <summary>An option: present and empty (a flag) or a true value.</summary>
        public static bool On(XElement options, string path)
        {
            var e = At(options, path);
            return e != null && (e.Value.Trim() == "" || IsTrue(e.Value));
        }

        public static string Digits(string s) => new string((s ?? "").Where(char.IsDigit).ToArray());
        public static string NewId() => Guid.NewGuid().ToString("D").ToUpperInvariant();
        public static string Now() => DateTime.Now.ToString("s", CultureInfo.InvariantCulture);
    }

    partial class Store
    {
        static readonly string[] Named = { "DEVICE", "USER", "Equipment", "CONNECTION", "CONNECTIONHISTORY", "MESSAGE",
                                           "CONTACT", "COMPANY", "USERPROFILE", "EXTRADATA", "FOLDER" };
        static readonly string[] IgnoredKeys = { "All", "MaxRows", "PeerType" };

        readonly object sync = new object();
        readonly Dictionary<string, List<XElement>> tables = new Dictionary<string, List<XElement>>(StringComparer.OrdinalIgnoreCase);
        readonly List<Connection> connections = new List<Connection>();
        // Monitor messages of the request being handled; sent after its response.
        readonly List<(Connection To, XElement Packet)> outbox = new List<(Connection, XElement)>();
        // Devices whose calls changed during the request; their State is recomputed afterwards.
        readonly HashSet<string> touchedDevices = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public void Load(string file)
        {
            foreach (var t in Named) tables[t] = new List<XElement>();
            foreach (var t in XDocument.Load(file).Root.Elements())
            {
                var rows = Table(X.N(t));
                foreach (var r in t.Elements())
                {
                    var row = new XElement("Row", r.Nodes());
                    if (X.Str(row, "Id") == "") row.AddFirst(new XElement("Id", X.NewId()));
                    rows.Add(row);
                }
            }
            Console.WriteLine(string.Join(", ", tables.Where(t => t.Value.Count > 0).Select(t => t.Key + " " + t.Value.Count)));
        }

        List<XElement> Table(string name)
        {
            if (!tables.TryGetValue(name ?? "", out var t)) tables[name] = t = new List<XElement>();
            return t;
        }

        XElement Find(string table, string id) =>
            id == "" ? null : Table(table).FirstOrDefault(r => X.Eq(X.Str(r, "Id"), id));

        XElement FindBy(string table, string field, string value) =>
            value == "" ? null : Table(table).FirstOrDefault(r => X.Eq(X.Str(r, field), value));

        /// <summary>The table a relation segment names: itself, or the longest table name it ends with
        /// (CreateUser → USER).</summary>
        string TableFor(string segment)
        {
            if (tables.ContainsKey(segment)) return segment;
            return tables.Keys.Where(k => segment.EndsWith(k, StringComparison.OrdinalIgnoreCase))
                              .OrderByDescending(k => k.Length).FirstOrDefault();
        }

        /// <summary>The element at a path of "\" or "." segments: a nested child, or through a
        /// relation when the row has the field segment+"Id" (Device.ShortName → DeviceId → DEVICE).</summary>
        XElement Resolve(XElement row, string path)
        {
            var cur = row;
            foreach (var s in X.Segs(path))
            {
                var next = X.Child(cur, s);
                if (next == null)
                {
                    string id = X.Str(cur, s + "Id"), table = TableFor(s);
                    if (id == "" || table == null) return null;
                    // An Id is a GUID, so a row of another table (a device as CreateUser) still resolves.
                    next = Find(table, id) ?? tables.Values.SelectMany(t => t).FirstOrDefault(r => X.Eq(X.Str(r, "Id"), id));
                }
                if (next == null) return null;
                cur = next;
            }
            return cur;
        }

        XElement Insert(string table, XElement row)
        {
            if (X.Str(row, "Id") == "") row.AddFirst(new XElement("Id", X.NewId()));
            Table(table).Add(row);
            Notify(table, null, row);
            return row;
        }

        void Update(string table, XElement row, Action<XElement> change)
        {
            var before = new XElement(row);
            change(row);
            Notify(table, before, row);
        }

        void Update(string table, XElement row, params (string Path, object Value)[] values) =>
            Update(table, row, r => { foreach (var v in values) X.Set(r, v.Path, v.Value); });

        void Delete(string table, XElement row)
        {
            if (Table(table).Remove(row)) Notify(table, row, null);
        }

        /// <summary>Queues ADD / UPDATE / REMOVE for every monitor whose filter the change concerns.</summary>
        void Notify(string table, XElement before, XElement after)
        {
            if (X.Eq(table, "CONNECTION"))
                foreach (var r in new[] { before, after }) if (r != null) touchedDevices.Add(X.Str(r, "DeviceId"));
            foreach (var c in connections)
                foreach (var m in c.Monitors.Values.Where(m => X.Eq(m.Table, table)))
                {
                    bool was = before != null && Matches(before, m.Filter), now = after != null && Matches(after, m.Filter);
                    string ev = !was && now ? "ADD" : was && !now ? "REMOVE" : was && Changed(before, after, m.Events) ? "UPDATE" : null;
                    if (ev != null) outbox.Add((c, MonitorPacket(m, ev, now ? after : before)));
                }
        }

        bool Changed(XElement before, XElement after, List<string> events)
        {
            if (events.Count == 0) return !XNode.DeepEquals(before, after);
            return events.Any(p => (Resolve(before, p)?.ToString() ?? "") != (Resolve(after, p)?.ToString() ?? ""));
        }

        XElement MonitorPacket(Monitor m, string ev, XElement row) =>
            new XElement("Packet", new XElement("Type", "Monitor"), new XElement("MonitorId", m.Id), new XElement("Entity", m.Table),
                new XElement("Event", ev), new XElement("Id", X.Str(row, "Id")), Project(row, m.Fields, "Values"));

        public void Connect(Connection c) { lock (sync) connections.Add(c); }

        public void Disconnect(Connection c)
        {
            lock (sync) { connections.Remove(c); c.Monitors.Clear(); }
        }

        public void Handle(Connection c, XElement p)
        {
            string cmd = X.Str(p, "Command"), entity = X.Str(p, "Entity"), rid = X.Str(p, "RequestId");
            lock (sync)
            {
                XElement reply;
                try
                {
                    var items = Dispatch(c, cmd, entity, p);
                    RecomputeDeviceStates();
                    reply = Response(rid, "SUCCESS", "", "", items);
                }
                catch (UCException ex) { reply = Response(rid, "FAILURE", ex.Code, ex.Message, null); }
                catch (Exception ex) { reply = Response(rid, "FAILURE", "ERROR", ex.GetType().Name + ": " + ex.Message, null); }
                finally { touchedDevices.Clear(); }
                string code = X.Str(reply, "ErrorCode");
                Program.Log("#" + c.No + " " + string.Join(" ", new[] { cmd, entity, X.Str(p, "CommandName") }.Where(s => s != ""))
                    + " -> " + X.Str(reply, "Result") + (code == "" ? "" : " " + code + ": " + X.Str(reply, "ErrorText")));
                if (rid != "" && !X.Eq(rid, "IGNORE")) c.Send(reply);
                foreach (var (to, packet) in outbox) to.Send(packet);
                outbox.Clear();
            }
        }

        static XElement Response(string rid, string result, string code, string text, object[] items) =>
            new XElement("Packet", new XElement("Type", "Response"), new XElement("RequestId", rid), new XElement("Result", result),
                new XElement("ErrorCode", code), new XElement("ErrorText", text), items);

        static UCException Fail(string code, string text) => new UCException(code, text);

        object[] Dispatch(Connection c, string cmd, string table, XElement p)
        {
            switch (cmd.ToUpperInvariant())
            {
                case "LOGIN": return Login(c, p);
                case "DBGET": return DbGet(table, p);
                case "DBSET": return DbSet(table, p);
                case "DBCREATE": return DbCreate(table, X.Child(p, "Values"));
                case "DBDELETE": return DbDelete(table, X.Child(p, "Filter"));
                case "DBMONITOR": return DbMonitor(c, table, p);
                case "DBMONITOREND": // SUCCESS even for an unknown id (devUC ends UC-RING that it never started)
                    return new object[] { new XElement("RowsAffected", c.Monitors.Remove(X.Str(p, "MonitorId")) ? 1 : 0) };
                case "DBCOMMAND":
                    return Command(c, X.Str(p, "CommandName"), table, X.Child(p, "Packet") ?? new XElement("Packet"));
                case "": throw Fail("MISSINGPARAMETER", "No Command");
                default: return Command(c, cmd, table, p);
            }
        }

        object[] Login(Connection c, XElement p)
        {
            string user = X.Str(p, "User"), password = X.Str(p, "Password");
            c.Application = X.Str(p, "Application") + "/" + X.Str(p, "Mode");
            var row = user == "" ? null : Table("USER").FirstOrDefault(r => X.Eq(X.Str(r, "LoginName"), user) || X.Eq(X.Str(r, "ShortName"), user));
            if (row != null && password != "" && password != X.Str(row, "Password"))
                throw Fail("LOGINFAILED", "Wrong password for " + user);
            c.UserId = row == null ? "" : X.Str(row, "Id");
            var policies = X.Str(row, "Policies").Split(',').Select(s => s.Trim()).Where(s => s != "");
            return new object[] { row == null ? null : Project(row, null, "User"),
                                  new XElement("Policies", policies.Select(s => new XElement(X.Enc(s), "1"))) };
        }

        object[] DbGet(string table, XElement p)
        {
            XElement filter = X.Child(p, "Filter"), options = X.Child(p, "Options");
            var rows = Sort(Table(table).Where(r => Matches(r, filter)).ToList(), X.Child(p, "Sorts"));
            foreach (var (path, el) in X.Leaves(X.Child(options, "Unique")))
                if (el.Value.Trim() == "" || X.IsTrue(el.Value))
                {
                    var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                    rows = rows.Where(r => { var k = Resolve(r, path)?.Value ?? ""; return k == "" || seen.Add(k); }).ToList();
                }
            int.TryParse(X.Str(options, "MaxRows") != "" ? X.Str(options, "MaxRows") : X.Str(filter, "MaxRows"), out int max);
            int.TryParse(X.Str(options, "PageNo"), out int page);
            max = Math.Abs(max);
            if (max > 0) rows = rows.Skip((Math.Max(page, 1) - 1) * max).Take(max).ToList();
            var fields = FieldList(X.Child(p, "Fields"));
            return new object[] { new XElement("Entities", rows.Select(r => Project(r, fields, "Entity"))),
                                  new XElement("RowsAffected", rows.Count) };
        }

        object[] DbSet(string table, XElement p)
        {
            XElement filter = X.Child(p, "Filter"), values = X.Child(p, "Values") ?? new XElement("Values");
            var rows = Table(table).Where(r => Matches(r, filter)).ToList();
            foreach (var r in rows)
                Update(table, r, x => { foreach (var v in values.Elements().ToList()) X.MergeInto(x, v); });
            if (rows.Count > 0 || !X.On(X.Child(p, "Options"), "CanCreate"))
                return new object[] { new XElement("RowsAffected", rows.Count) };
            // CanCreate: a new row from the filter's plain field=value pairs and the values.
            var row = new XElement("Row");
            foreach (var e in filter?.Elements() ?? Enumerable.Empty<XElement>())
                foreach (var (path, el) in e.HasElements ? X.Leaves(e, X.N(e) + "\\") : new[] { (X.N(e), e) })
                    if (!IsSpecialKey(X.N(e)) && !path.Contains(".") && el.Value.IndexOfAny(new[] { '*', '%' }) < 0 && X.At(row, path) == null)
                        X.Set(row, path, el.Value);
            foreach (var v in values.Elements().ToList()) X.MergeInto(row, v);
            Insert(table, row);
            return new object[] { new XElement("Id", X.Str(row, "Id")), new XElement("RowsAffected", 1) };
        }

        object[] DbCreate(string table, XElement values)
        {
            var row = new XElement("Row", values?.Nodes());
            if (Find(table, X.Str(row, "Id")) != null) throw Fail("DUPLICATE", table + " " + X.Str(row, "Id") + " exists");
            Insert(table, row);
            return new object[] { new XElement("Id", X.Str(row, "Id")), new XElement("RowsAffected", 1) };
        }

        object[] DbDelete(string table, XElement filter)
        {
            if (filter == null || !filter.HasElements) throw Fail("MISSINGPARAMETER", "dbDelete needs a Filter");
            var rows = Table(table).Where(r => Matches(r, filter)).ToList();
            foreach (var r in rows) Delete(table, r);
            return new object[] { new XElement("RowsAffected", rows.Count) };
        }

        object[] DbMonitor(Connection c, string table, XElement p)
        {
            var m = new Monitor
            {
                Id = X.Str(p, "MonitorId"), Table = table,
                Filter = X.Child(p, "Filter") == null ? null : new XElement(X.Child(p, "Filter")),
                Events = X.Leaves(X.Child(p, "Events")).Select(l => l.Path).Where(s => !X.Eq(s, "All")).ToList(),
                Fields = FieldList(X.Child(p, "Fields")),
            };
            if (m.Id == "") throw Fail("MISSINGPARAMETER", "No MonitorId");
            Table(table);
            c.Monitors[m.Id] = m;
            if (X.On(X.Child(p, "Options"), "InitialValues"))
                foreach (var r in Table(table).Where(r => Matches(r, m.Filter)))
                    outbox.Add((c, MonitorPacket(m, "INITIAL", r)));
            return null;
        }

        static bool IsSpecialKey(string n) => IgnoredKeys.Any(k => X.Eq(k, n)) || X.Eq(n, "Condition.Or") || X.Eq(n, "CompanyWord");

        /// <summary>Children are field=value conditions, ANDed; repeated names are ORed; a
        /// Condition.Or child needs one of its conditions; CompanyWord is a word search.</summary>
        bool Matches(XElement row, XElement filter)
        {
            if (filter == null) return true;
            var groups = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
            foreach (var e in filter.Elements())
            {
                string n = X.N(e);
                if (X.Eq(n, "Condition.Or"))
                {
                    if (e.HasElements && !X.Leaves(e).Any(l => FieldMatches(row, l.Path, l.El.Value))) return false;
                }
                else if (X.Eq(n, "CompanyWord"))
                {
                    if (!e.Elements().All(w => WordsMatch(row, w.Value))) return false;
                }
                else if (!IsSpecialKey(n))
                    foreach (var (path, el) in e.HasElements ? X.Leaves(e, n + "\\") : new[] { (n, e) })
                    {
                        if (!groups.TryGetValue(path, out var list)) groups[path] = list = new List<string>();
                        list.Add(el.Value);
                    }
            }
            return groups.All(g => g.Value.Any(v => FieldMatches(row, g.Key, v)));
        }

        bool FieldMatches(XElement row, string path, string wanted)
        {
            string value = Resolve(row, path)?.Value ?? "";
            if (wanted.IndexOfAny(new[] { '*', '%' }) >= 0)
            {
                var pattern = "^" + Regex.Escape(wanted.Trim()).Replace("\\*", ".*").Replace("%", ".*") + "$";
                return Regex.IsMatch(value.Trim(), pattern, RegexOptions.IgnoreCase | RegexOptions.Singleline);
            }
            return X.Eq(X.Canon(wanted), X.Canon(value));
        }

        /// <summary>Every word occurs in some field of the row; a telephone number (digits and
        /// punctuation only) also matches by its digits.</summary>
        static bool WordsMatch(XElement row, string text)
        {
            text = text.Trim();
            if (text == "") return true;
            var values = row.Descendants().Where(d => !d.HasElements).Select(d => d.Value).ToList();
            // Leading zeros dropped, so 01632 960123 finds +44 1632 960123.
            string digits = X.Digits(text).TrimStart('0');
            if (digits.Length >= 3 && !text.Any(char.IsLetter) && values.Any(v => X.Digits(v).Contains(digits))) return true;
            return text.Split((char[])null, StringSplitOptions.RemoveEmptyEntries)
                       .All(w => values.Any(v => v.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0));
        }

        static readonly string[] PresenceStates = { "DirectionState", "UserState", "AgentState", "DndState", "ForwardState", "MessageState" };

        /// <summary>The paths of a Fields element with their expressions; null = all fields. The field State
        /// brings the other presence states with it.</summary>
        static List<(string Path, string Expr)> FieldList(XElement fields)
        {
            if (fields == null) return null;
            var list = fields.HasElements ? X.Leaves(fields).Select(l => (l.Path, l.El.Value.Trim())).ToList()
                     : fields.Value.Split(',').Select(s => s.Trim()).Where(s => s != "").Select(s => (s, "")).ToList();
            if (list.Any(f => X.Eq(f.Item1, "State")))
                list.AddRange(PresenceStates.Where(p => !list.Any(f => X.Eq(f.Item1, p))).Select(p => (p, "")));
            return list.Count == 0 ? null : list;
        }

        /// <summary>The row reduced to the fields (all when null), Id always first; relation paths
        /// come out nested under their segments (CreateUser.ShortName → CreateUser\ShortName).</summary>
        XElement Project(XElement row, List<(string Path, string Expr)> fields, string name)
        {
            var o = new XElement(name, new XElement("Id", X.Str(row, "Id")));
            foreach (var (path, expr) in fields ?? new List<(string, string)> { ("All", "") })
            {
                var segs = X.Segs(path);
                if (segs.Length == 0) continue;
                if (expr != "")
                {
                    bool quoted = expr.Length >= 2 && expr.StartsWith("'") && expr.EndsWith("'");
                    string literal = quoted ? expr.Substring(1, expr.Length - 2).Replace("''", "'")
                                   : Resolve(row, expr)?.Value ?? expr;
                    Put(o, segs, new XElement("v", literal));
                    continue;
                }
                bool all = X.Eq(segs.Last(), "All");
                var target = all ? segs.Take(segs.Length - 1).ToArray() : segs;
                var node = target.Length == 0 ? row : Resolve(row, string.Join("\\", target));
                if (node == null) continue;
                if (target.Length == 0) foreach (var c in node.Elements().ToList()) X.MergeInto(o, c);
                else Put(o, target, node);
            }
            o.Descendants().Where(d => X.Eq(X.N(d), "Password")).Remove();
            return o;
        }

        static void Put(XElement o, string[] segs, XElement node)
        {
            for (int i = 0; i < segs.Length - 1; i++)
            {
                var c = X.Child(o, segs[i]);
                if (c == null) o.Add(c = new XElement(X.Enc(segs[i])));
                o = c;
            }
            X.MergeInto(o, new XElement(X.Enc(segs.Last()), node.Nodes()));
        }

        List<XElement> Sort(List<XElement> rows, XElement sorts)
        {
            IOrderedEnumerable<XElement> q = null;
            var cmp = Comparer<string>.Create(CompareValues);
            bool firstDesc = false;
            foreach (var (path, el) in X.Leaves(sorts))
            {
                bool desc = el.Value.Trim().StartsWith("D", StringComparison.OrdinalIgnoreCase);
                Func<XElement, string> key = r => Resolve(r, path)?.Value ?? "";
                if (q == null) firstDesc = desc;
                q = q == null ? (desc ? rows.OrderByDescending(key, cmp) : rows.OrderBy(key, cmp))
                              : (desc ? q.ThenByDescending(key, cmp) : q.ThenBy(key, cmp));
            }
            // Rows equal on every sort field keep the order they were made in, newest first when
            // the first field is sorted descending.
            if (q != null) q = firstDesc ? q.ThenByDescending(r => rows.IndexOf(r)) : q.ThenBy(r => rows.IndexOf(r));
            return q?.ToList() ?? rows;
        }

        /// <summary>As dates, then as numbers, then as text.</summary>
        static int CompareValues(string a, string b)
        {
            var inv = CultureInfo.InvariantCulture;
            if (LooksLikeDate(a) && LooksLikeDate(b)
                && DateTime.TryParse(a, inv, DateTimeStyles.None, out var da) && DateTime.TryParse(b, inv, DateTimeStyles.None, out var db))
                return da.CompareTo(db);
            if (double.TryParse(a, NumberStyles.Float, inv, out var x) && double.TryParse(b, NumberStyles.Float, inv, out var y))
                return x.CompareTo(y);
            return string.Compare(a, b, StringComparison.OrdinalIgnoreCase);
        }

        static bool LooksLikeDate(string s) => s.Length >= 8 && s.IndexOfAny(new[] { '-', '/', ':' }) > 0;
    }
}
