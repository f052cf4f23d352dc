// Part of the OLE DB and ADODB stand-ins: provider ADsDSOObject, the Active Directory SQL
// dialect run as an LDAP search through System.DirectoryServices.
//
// The dialect the program sends:
//   SELECT attr1,attr2,... FROM 'LDAP://host:port/dn' [WHERE condition] [ORDER BY attr [ASC|DESC]]
// A condition joins comparisons with AND, OR, NOT and parentheses; a comparison is
// attr = 'value', attr <> 'value' (also !=, <, <=, >, >=), attr LIKE 'va%' (% is the
// wildcard), attr IS [NOT] NULL. Strings are in single quotes with '' for a quote; numbers and
// TRUE/FALSE may stand bare. As in ADSI, * in an = value is a wildcard. The search is a subtree
// search (ADO's "Searchscope" 2) of the FROM object.
//
// The result is one table: a column (type object) per SELECT name, in that order and with that
// spelling; ADsPath is the entry's path LDAP://host:port/DN. One row an entry. As ADO gives
// them: an attribute the entry lacks is DBNull; an attribute that is multi-valued in the Active
// Directory schema is an object[] even with one value; an integer attribute is an int; any
// other attribute is its single value. DNs are written as AD writes them (CN=, OU=, DC=).
// SELECT * gives the ADsPath column alone, as ADsDSOObject does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.DirectoryServices;
using System.Globalization;
using System.Text;

namespace ADFinder
{
    public static class AdsDsoQuery
    {
        /// <summary>Attributes that are multi-valued in the Active Directory schema.</summary>
        private static readonly HashSet<string> s_multiValued = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "member", "memberOf", "directReports", "url", "objectClass", "description", "otherTelephone",
            "otherMobile", "otherFacsimileTelephoneNumber", "otherHomePhone", "otherIpPhone", "otherPager",
            "otherMailbox", "proxyAddresses", "servicePrincipalName", "managedObjects", "seeAlso",
            "postOfficeBox", "postalAddress", "businessCategory", "carLicense", "departmentNumber", "o", "ou",
            "userCertificate", "altSecurityIdentities", "showInAddressBook", "dnsRecord", "msDS-AllowedToDelegateTo",
        };

        /// <summary>Attributes that are single-valued in Active Directory: only the first value counts.</summary>
        private static readonly HashSet<string> s_singleValued = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "cn", "sn", "givenName", "initials", "displayName", "name", "mail", "telephoneNumber", "mobile",
            "facsimileTelephoneNumber", "homePhone", "pager", "ipPhone", "info", "title", "department", "company",
            "physicalDeliveryOfficeName", "streetAddress", "l", "st", "postalCode", "co", "c", "employeeID",
            "employeeNumber", "employeeType", "sAMAccountName", "userPrincipalName", "wWWHomePage", "manager",
            "distinguishedName", "userAccountControl", "groupType", "objectCategory", "managedBy",
        };

        /// <summary>Attributes of integer syntax: ADO hands them out as Int32.</summary>
        private static readonly HashSet<string> s_integers = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "userAccountControl", "groupType", "primaryGroupID", "sAMAccountType", "logonCount", "badPwdCount",
            "countryCode", "instanceType", "codePage", "systemFlags", "adminCount", "msDS-User-Account-Control-Computed",
        };

        /// <summary>Attributes holding DNs: written back the way AD writes DNs.</summary>
        private static readonly HashSet<string> s_dnValued = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "member", "memberOf", "directReports", "manager", "distinguishedName", "managedBy", "managedObjects",
            "seeAlso", "secretary", "assistant", "owner", "defaultNamingContext", "rootDomainNamingContext",
        };

        /// <summary>
        /// Runs one ADsDSOObject query. user/password: a simple bind when user is not empty (a DN, or
        /// DOMAIN\sAMAccountName, sAMAccountName or a userPrincipalName, looked up first), else an
        /// anonymous bind, which stands in for Windows' integrated sign-in. pageSize: the ADO
        /// "Page Size", a paging hint only: every matching entry is returned.
        /// </summary>
        public static DataTable Run(string sql, string user, string password, int pageSize = 0)
        {
            Query query = Parser.Parse(sql);
            string server, baseDn;
            SplitPath(query.Path, out server, out baseDn);

            var table = new DataTable("ADsDSOObject");
            var fetch = new List<string>();
            foreach (string name in query.Columns)
            {
                if (table.Columns.Contains(name))
                    continue;
                table.Columns.Add(name, typeof(object));
                if (!string.Equals(name, "ADsPath", StringComparison.OrdinalIgnoreCase))
                    fetch.Add(name);
            }
            foreach (SortKey key in query.OrderBy)
                if (!ContainsName(fetch, key.Attribute) && !string.Equals(key.Attribute, "ADsPath", StringComparison.OrdinalIgnoreCase))
                    fetch.Add(key.Attribute);
            // "1.1" asks for no attributes at all (an empty list would mean all of them).
            if (fetch.Count == 0)
                fetch.Add("1.1");

            var found = new List<Found>();
            try
            {
                string bindName = string.IsNullOrEmpty(user) ? null : ResolveBindName(query.Path, baseDn, user);
                string bindPassword = bindName == null ? null : (password ?? "");
                using (var root = new DirectoryEntry(query.Path, bindName, bindPassword, AuthenticationTypes.None))
                using (var searcher = new DirectorySearcher(root, query.Filter, fetch.ToArray(), SearchScope.Subtree))
                {
                    if (pageSize > 0)
                        searcher.PageSize = pageSize;
                    // A size limit of 0 leaves the LDAP library's own cap (1000) in place; AD with
                    // paging hands out everything.
                    searcher.SizeLimit = int.MaxValue;
                    foreach (SearchResult result in searcher.FindAll())
                        found.Add(new Found(DnOfPath(result.Path), result.Properties));
                }
            }
            catch (Exception ex)
            {
                // Every failure comes out as this OleDbException, also when called through the
                // ADODB Command stub. The ADODB interop library raises a COMException instead, so
                // code that catches only COMException would not see these errors.
                throw new OleDbException("ADsDSOObject: " + ex.Message + " (" + query.Path + ")", ex);
            }

            // Sorting happens here, after the whole result is in memory, on each entry's first
            // value compared as text with case ignored. Active Directory sorts on the server by
            // the attribute's own syntax, so integer attributes order differently: logonCount 10
            // comes before 9 here.
            if (query.OrderBy.Count > 0)
                found.Sort((a, b) => Compare(a, b, query.OrderBy));

            foreach (Found entry in found)
            {
                DataRow row = table.NewRow();
                foreach (DataColumn column in table.Columns)
                {
                    if (string.Equals(column.ColumnName, "ADsPath", StringComparison.OrdinalIgnoreCase))
                        row[column] = "LDAP://" + (server.Length > 0 ? server + "/" : "") + AdStyleDn(entry.Dn);
                    else
                        row[column] = Value(column.ColumnName, entry.Values(column.ColumnName));
                }
                table.Rows.Add(row);
            }
            table.AcceptChanges();
            return table;
        }

        private static bool ContainsName(List<string> names, string name)
        {
            foreach (string n in names)
                if (string.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                    return true;
            return false;
        }

        /// <summary>The value ADO would give for an attribute's values (null: the entry lacks it).</summary>
        private static object Value(string attribute, ResultPropertyValueCollection values)
        {
            if (values == null || values.Count == 0)
                return DBNull.Value;
            var items = new object[values.Count];
            for (int i = 0; i < items.Length; i++)
                items[i] = AdoValue(attribute, values[i]);
            if (s_multiValued.Contains(attribute))
                return items;
            if (items.Length == 1 || s_singleValued.Contains(attribute))
                return items[0];
            return items;
        }

        private static object AdoValue(string attribute, object value)
        {
            string text = value as string;
            // Values that System.DirectoryServices already gives as typed objects pass through
            // unchanged. A large-integer attribute such as pwdLastSet therefore stays a long here,
            // where ADO hands out a large-integer COM object.
            if (text == null)
                return value;
            if (s_integers.Contains(attribute))
            {
                int number;
                if (int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out number))
                    return number;
            }
            if (s_dnValued.Contains(attribute))
                return AdStyleDn(text);
            return text;
        }

        private static int Compare(Found a, Found b, List<SortKey> keys)
        {
            foreach (SortKey key in keys)
            {
                string x = a.SortText(key.Attribute), y = b.SortText(key.Attribute);
                int c;
                if (x == null || y == null)
                    c = x == null ? (y == null ? 0 : 1) : -1;   // entries without the value go last
                else
                    c = string.Compare(x, y, StringComparison.OrdinalIgnoreCase);
                if (c != 0)
                    return key.Descending ? -c : c;
            }
            return 0;
        }

        /// <summary>Splits LDAP://server/dn into server ("host:port") and dn.</summary>
        private static void SplitPath(string path, out string server, out string dn)
        {
            const string scheme = "LDAP://";
            if (path == null || !path.StartsWith(scheme, StringComparison.OrdinalIgnoreCase))
                throw new OleDbException("ADsDSOObject: only LDAP:// paths are served: '" + path + "'.");
            string rest = path.Substring(scheme.Length);
            int slash = rest.IndexOf('/');
            if (slash >= 0)
            {
                server = rest.Substring(0, slash);
                dn = rest.Substring(slash + 1);
            }
            else if (rest.IndexOf('=') >= 0)
            {
                // Serverless binding (LDAP://DC=corp,DC=example): no server to reach here.
                server = "";
                dn = rest;
            }
            else
            {
                server = rest;
                dn = "";
            }
        }

        /// <summary>The DN part of a search result's path (scheme://server/dn).</summary>
        private static string DnOfPath(string path)
        {
            int scheme = path.IndexOf("://", StringComparison.Ordinal);
            int start = scheme >= 0 ? scheme + 3 : 0;
            int slash = path.IndexOf('/', start);
            return slash >= 0 ? path.Substring(slash + 1) : "";
        }

        /// <summary>
        /// A DN as Active Directory writes it: attribute types in capitals (CN=, OU=, DC=) and
        /// special characters escaped with a backslash, not in hex.
        /// </summary>
        internal static string AdStyleDn(string dn)
        {
            if (string.IsNullOrEmpty(dn) || dn.IndexOf('=') < 0)
                return dn;
            var sb = new StringBuilder(dn.Length);
            bool inType = true;
            for (int i = 0; i < dn.Length; i++)
            {
                char ch = dn[i];
                if (inType)
                {
                    if (ch == '=')
                        inType = false;
                    sb.Append(inType ? char.ToUpperInvariant(ch) : ch);
                    continue;
                }
                if (ch == '\\' && i + 1 < dn.Length)
                {
                    int hex;
                    if (i + 2 < dn.Length && int.TryParse(dn.Substring(i + 1, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out hex)
                        && ",+\"\\<>;=#".IndexOf((char)hex) >= 0)
                    {
                        sb.Append('\\').Append((char)hex);
                        i += 2;
                    }
                    else
                    {
                        sb.Append(ch).Append(dn[i + 1]);
                        i++;
                    }
                    continue;
                }
                if (ch == ',' || ch == '+')
                {
                    sb.Append(ch);
                    // AD writes no blank after the separator.
                    while (i + 1 < dn.Length && dn[i + 1] == ' ')
                        i++;
                    inType = true;
                    continue;
                }
                sb.Append(ch);
            }
            return sb.ToString();
        }

        /// <summary>
        /// The DN to bind with. AD accepts DOMAIN\name, a bare sAMAccountName and a
        /// userPrincipalName as well as a DN; an LDAP server wants the DN, so anything else is
        /// looked up (anonymously) in the domain of the path first. Not found: returned as given,
        /// and the server refuses the bind.
        /// </summary>
        private static string ResolveBindName(string path, string baseDn, string user)
        {
            if (user.IndexOf('=') >= 0)
                return user;
            string name = user;
            int backslash = name.LastIndexOf('\\');
            if (backslash >= 0)
                name = name.Substring(backslash + 1);
            if (name.Length == 0)
                return user;
            string filter = name.IndexOf('@') >= 0
                ? "(userPrincipalName=" + EscapeValue(name, false) + ")"
                : "(sAMAccountName=" + EscapeValue(name, false) + ")";
            string domainPath = path.Substring(0, path.Length - baseDn.Length) + DomainOf(baseDn);
            try
            {
                using (var root = new DirectoryEntry(domainPath, null, null, AuthenticationTypes.None))
                using (var searcher = new DirectorySearcher(root, filter, new[] { "1.1" }, SearchScope.Subtree))
                {
                    SearchResultCollection results = searcher.FindAll();
                    if (results.Count == 1)
                        return DnOfPath(results[0].Path);
                }
            }
            catch (Exception)
            {
                // The bind itself reports what is wrong with the server.
            }
            return user;
        }

        /// <summary>The trailing DC= part of a DN (the domain), or the DN itself when it has none.</summary>
        private static string DomainOf(string dn)
        {
            string[] parts = dn.Split(',');
            int first = parts.Length;
            while (first > 0 && parts[first - 1].Trim().StartsWith("DC=", StringComparison.OrdinalIgnoreCase))
                first--;
            if (first == parts.Length)
                return dn;
            return string.Join(",", parts, first, parts.Length - first);
        }

        /// <summary>Escapes a value for an LDAP filter; keeps * as the wildcard when asked.</summary>
        private static string EscapeValue(string value, bool keepWildcard)
        {
            var sb = new StringBuilder(value.Length);
            foreach (char ch in value)
            {
                switch (ch)
                {
                    case '\\': sb.Append("\\5c"); break;
                    case '(': sb.Append("\\28"); break;
                    case ')': sb.Append("\\29"); break;
                    case '\0': sb.Append("\\00"); break;
                    case '*':
                        if (keepWildcard)
                        {
                            if (sb.Length == 0 || sb[sb.Length - 1] != '*')
                                sb.Append('*');
                        }
                        else
                            sb.Append("\\2a");
                        break;
                    default: sb.Append(ch); break;
                }
            }
            return sb.ToString();
        }

        // ---- the parsed query ----

        private sealed class SortKey
        {
            public string Attribute;
            public bool Descending;
        }

        private sealed class Query
        {
            public readonly List<string> Columns = new List<string>();
            public string Path;
            public string Filter = "(objectClass=*)";
            public readonly List<SortKey> OrderBy = new List<SortKey>();
        }

        private sealed class Found
        {
            public readonly string Dn;
            private readonly Dictionary<string, ResultPropertyValueCollection> m_values =
                new Dictionary<string, ResultPropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

            public Found(string dn, ResultPropertyCollection properties)
            {
                Dn = dn;
                foreach (string name in properties.PropertyNames)
                    if (!string.Equals(name, "ADsPath", StringComparison.OrdinalIgnoreCase))
                        m_values[name] = properties[name];
            }

            public ResultPropertyValueCollection Values(string name)
            {
                ResultPropertyValueCollection v;
                return m_values.TryGetValue(name, out v) ? v : null;
            }

            public string SortText(string name)
            {
                if (string.Equals(name, "ADsPath", StringComparison.OrdinalIgnoreCase))
                    return Dn;
                ResultPropertyValueCollection v = Values(name);
                return v == null || v.Count == 0 ? null : System.Convert.ToString(v[0], CultureInfo.InvariantCulture);
            }
        }

        // ---- the SQL dialect ----

        private enum Tok { Ident, String, Number, Symbol, End }

        private sealed class Token
        {
            public Tok Kind;
            public string Text;
            public int Pos;
            public bool Is(string keyword)
            {
                return (Kind == Tok.Ident || Kind == Tok.Symbol) && string.Equals(Text, keyword, StringComparison.OrdinalIgnoreCase);
            }
        }

        private sealed class Parser
        {
            private readonly string m_sql;
            private readonly List<Token> m_tokens;
            private int m_next;

            private Parser(string sql)
            {
                m_sql = sql;
                m_tokens = Tokenize(sql);
            }

            public static Query Parse(string sql)
            {
                if (string.IsNullOrWhiteSpace(sql))
                    throw new OleDbException("ADsDSOObject: empty command text.");
                return new Parser(sql).ParseQuery();
            }

            private Exception Error(string what)
            {
                Token t = Peek;
                string at = t.Kind == Tok.End ? "at the end" : "at '" + t.Text + "' (position " + t.Pos + ")";
                return new OleDbException("ADsDSOObject: syntax error " + at + ": " + what + ". Query: " + m_sql);
            }

            private Token Peek { get { return m_tokens[m_next]; } }

            private Token Take() { return m_tokens[m_next++]; }

            private void Expect(string keyword)
            {
                if (!Peek.Is(keyword))
                    throw Error("expected " + keyword);
                m_next++;
            }

            private Query ParseQuery()
            {
                var q = new Query();
                Expect("SELECT");
                if (Peek.Is("*"))
                {
                    Take();
                    q.Columns.Add("ADsPath");
                }
                else
                {
                    do
                    {
                        if (Peek.Kind != Tok.Ident)
                            throw Error("expected an attribute name");
                        q.Columns.Add(Take().Text);
                    } while (TakeIf(","));
                }
                Expect("FROM");
                if (Peek.Kind != Tok.String)
                    throw Error("expected the path in quotes, e.g. 'LDAP://server/DC=corp,DC=example'");
                q.Path = Take().Text.Trim();
                if (Peek.Is("WHERE"))
                {
                    Take();
                    q.Filter = ParseOr();
                }
                if (Peek.Is("ORDER"))
                {
                    Take();
                    Expect("BY");
                    do
                    {
                        if (Peek.Kind != Tok.Ident)
                            throw Error("expected an attribute name");
                        var key = new SortKey { Attribute = Take().Text };
                        if (Peek.Is("DESC")) { Take(); key.Descending = true; }
                        else if (Peek.Is("ASC")) Take();
                        q.OrderBy.Add(key);
                    } while (TakeIf(","));
                }
                TakeIf(";");
                if (Peek.Kind != Tok.End)
                    throw Error("unexpected text");
                return q;
            }

            private bool TakeIf(string symbol)
            {
                if (!Peek.Is(symbol))
                    return false;
                m_next++;
                return true;
            }

            private string ParseOr()
            {
                var parts = new List<string> { ParseAnd() };
                while (Peek.Is("OR"))
                {
                    Take();
                    parts.Add(ParseAnd());
                }
                return Join('|', parts);
            }

            private string ParseAnd()
            {
                var parts = new List<string> { ParseNot() };
                while (Peek.Is("AND"))
                {
                    Take();
                    parts.Add(ParseNot());
                }
                return Join('&', parts);
            }

            private static string Join(char op, List<string> parts)
            {
                if (parts.Count == 1)
                    return parts[0];
                var sb = new StringBuilder("(").Append(op);
                string prefix = "(" + op;
                foreach (string p in parts)
                {
                    // (a AND b) AND c gives one (&a b c).
                    if (p.StartsWith(prefix, StringComparison.Ordinal) && Balanced(p))
                        sb.Append(p, 2, p.Length - 3);
                    else
                        sb.Append(p);
                }
                return sb.Append(')').ToString();
            }

            /// <summary>True when the filter's first parenthesis closes at its very end.</summary>
            private static bool Balanced(string filter)
            {
                int depth = 0;
                for (int i = 0; i < filter.Length; i++)
                {
                    char ch = filter[i];
                    if (ch == '\\') { i += 2; continue; }
                    if (ch == '(') depth++;
                    else if (ch == ')' && --depth == 0) return i == filter.Length - 1;
                }
                return false;
            }

            private string ParseNot()
            {
                if (Peek.Is("NOT"))
                {
                    Take();
                    return "(!" + ParseNot() + ")";
                }
                if (Peek.Is("("))
                {
                    Take();
                    string inner = ParseOr();
                    if (!TakeIf(")"))
                        throw Error("expected )");
                    return inner;
                }
                return ParseComparison();
            }

            private string ParseComparison()
            {
                if (Peek.Kind != Tok.Ident)
                    throw Error("expected an attribute name");
                string attr = Take().Text;

                if (Peek.Is("IS"))
                {
                    Take();
                    bool not = false;
                    if (Peek.Is("NOT")) { Take(); not = true; }
                    Expect("NULL");
                    // IS NULL becomes "the attribute is absent". Presence is all LDAP can test, so
                    // an attribute that exists with an empty value still counts as not null.
                    return not ? "(" + attr + "=*)" : "(!(" + attr + "=*))";
                }

                bool negated = false;
                if (Peek.Is("NOT"))
                {
                    Take();
                    negated = true;
                    if (!Peek.Is("LIKE"))
                        throw Error("expected LIKE after NOT");
                }
                if (Peek.Is("LIKE"))
                {
                    Take();
                    string pattern = ParseValue().Replace('%', '*');
                    string like = pattern.Trim('*').Length == 0
                        ? "(" + attr + "=*)"
                        : "(" + attr + "=" + EscapeValue(pattern, true) + ")";
                    return negated ? "(!" + like + ")" : like;
                }

                if (Peek.Kind != Tok.Symbol)
                    throw Error("expected a comparison (=, <>, <, <=, >, >=, LIKE, IS NULL)");
                string op = Take().Text;
                string value = ParseValue();
                string exact = "(" + attr + "=" + EscapeValue(value, false) + ")";
                switch (op)
                {
                    case "=":
                        // An empty value turns "=" into an absence test here, because an LDAP
                        // filter cannot match an empty string.
                        if (value.Length == 0)
                            return "(!(" + attr + "=*))";
                        return "(" + attr + "=" + EscapeValue(value, true) + ")";
                    case "<>":
                    case "!=":
                        if (value.Length == 0)
                            return "(" + attr + "=*)";
                        return "(!" + exact + ")";
                    case ">=":
                        return "(" + attr + ">=" + EscapeValue(value, false) + ")";
                    case "<=":
                        return "(" + attr + "<=" + EscapeValue(value, false) + ")";
                    case ">":
                        return "(&(" + attr + ">=" + EscapeValue(value, false) + ")(!" + exact + "))";
                    case "<":
                        return "(&(" + attr + "<=" + EscapeValue(value, false) + ")(!" + exact + "))";
                    default:
                        m_next--;
                        throw Error("unknown comparison " + op);
                }
            }

            private string ParseValue()
            {
                Token t = Peek;
                if (t.Kind == Tok.String || t.Kind == Tok.Number)
                    return Take().Text;
                if (t.Is("TRUE") || t.Is("FALSE"))
                    return Take().Text.ToUpperInvariant();
                throw Error("expected a value in quotes");
            }

            private static List<Token> Tokenize(string sql)
            {
                var tokens = new List<Token>();
                int i = 0;
                while (true)
                {
                    while (i < sql.Length && char.IsWhiteSpace(sql[i]))
                        i++;
                    if (i >= sql.Length)
                        break;
                    char ch = sql[i];
                    int start = i;
                    if (ch == '\'' || ch == '"')
                    {
                        // A quoted string; the quote doubled stands for itself.
                        var sb = new StringBuilder();
                        i++;
                        while (true)
                        {
                            if (i >= sql.Length)
                                throw new OleDbException("ADsDSOObject: unclosed quote at position " + start + ". Query: " + sql);
                            if (sql[i] == ch)
                            {
                                if (i + 1 < sql.Length && sql[i + 1] == ch)
                                {
                                    sb.Append(ch);
                                    i += 2;
                                    continue;
                                }
                                i++;
                                break;
                            }
                            sb.Append(sql[i++]);
                        }
                        tokens.Add(new Token { Kind = Tok.String, Text = sb.ToString(), Pos = start });
                    }
                    else if (char.IsDigit(ch) || (ch == '-' && i + 1 < sql.Length && char.IsDigit(sql[i + 1])
                             && (tokens.Count == 0 || tokens[tokens.Count - 1].Kind == Tok.Symbol)))
                    {
                        i++;
                        while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '.'))
                            i++;
                        tokens.Add(new Token { Kind = Tok.Number, Text = sql.Substring(start, i - start), Pos = start });
                    }
                    else if (char.IsLetter(ch) || ch == '_')
                    {
                        // Attribute names may hold digits, '-', '_' and '.'.
                        while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '-' || sql[i] == '_' || sql[i] == '.'))
                            i++;
                        tokens.Add(new Token { Kind = Tok.Ident, Text = sql.Substring(start, i - start), Pos = start });
                    }
                    else
                    {
                        string two = i + 1 < sql.Length ? sql.Substring(i, 2) : "";
                        string sym = (two == "<>" || two == "!=" || two == ">=" || two == "<=") ? two : ch.ToString();
                        if ("=<>(),*;".IndexOf(sym[0]) < 0 && sym.Length == 1)
                            throw new OleDbException("ADsDSOObject: unexpected character '" + ch + "' at position " + i + ". Query: " + sql);
                        i += sym.Length;
                        tokens.Add(new Token { Kind = Tok.Symbol, Text = sym, Pos = start });
                    }
                }
                tokens.Add(new Token { Kind = Tok.End, Text = "", Pos = sql.Length });
                return tokens;
            }
        }
    }
}
