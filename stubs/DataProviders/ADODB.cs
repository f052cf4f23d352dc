// Stand-in for the ADODB COM library (ActiveX Data Objects), which has no place outside
// Windows. Only provider ADsDSOObject and only the members the program calls: the query is
// run as an LDAP search by AdsDsoQuery.
using System;
using System.Collections.Generic;
using System.Data;
using System.Runtime.InteropServices;

namespace ADODB
{
    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }

    public enum BookmarkEnum { adBookmarkCurrent = 0, adBookmarkFirst = 1, adBookmarkLast = 2 }

    public class Connection
    {
        public string Provider { get; set; }
        public int State { get; private set; }

        public void Open(string ConnectionString, string UserID, string Password, int Options)
        {
            if (!string.Equals(Provider, "ADsDSOObject", StringComparison.OrdinalIgnoreCase))
                throw new COMException("Provider cannot be found. It may not be properly installed.");
            User = UserID;
            this.Password = Password;
            State = (int)ObjectStateEnum.adStateOpen;
        }

        public void Close()
        {
            State = (int)ObjectStateEnum.adStateClosed;
        }

        internal string User;
        internal string Password;
    }

    public class ConnectionClass : Connection { }

    public class Property
    {
        public object Value { get; set; }
    }

    public class Properties
    {
        private readonly Dictionary<string, Property> m_items = new Dictionary<string, Property>(StringComparer.OrdinalIgnoreCase);

        [System.Runtime.CompilerServices.IndexerName("Item")]
        public Property this[object index]
        {
            get
            {
            // An unknown name gives a new, empty property in this stub; ADO raises an error for a
            // property the provider does not define.
            string name = Convert.ToString(index);
            Property p;
            if (!m_items.TryGetValue(name, out p))
                m_items[name] = p = new Property();
            return p;
            }
        }
    }

    public class Command
    {
        private readonly Properties m_props = new Properties();

        public Connection ActiveConnection { get; set; }
        public string CommandText { get; set; }
        public Properties Properties { get { return m_props; } }

        public Recordset Execute(out object RecordsAffected, [Optional] ref object Parameters, int Options = -1)
        {
            if (ActiveConnection == null || ActiveConnection.State != (int)ObjectStateEnum.adStateOpen)
                throw new COMException("Operation is not allowed when the object is closed.");
            // Only "Page Size" is read here, and Parameters and Options are ignored. A Searchscope
            // or Timeout property the program sets has no effect, whereas ADO honours them.
            int pageSize = 0;
            object size = Properties["Page Size"].Value;
            if (size != null) pageSize = Convert.ToInt32(size);
            DataTable table = ADFinder.AdsDsoQuery.Run(CommandText, ActiveConnection.User, ActiveConnection.Password, pageSize);
            RecordsAffected = table.Rows.Count;
            return new Recordset(table);
        }
    }

    public class CommandClass : Command { }

    public class Recordset
    {
        private readonly DataTable m_table;
        private int m_pos;

        internal Recordset(DataTable table) { m_table = table; }

        public bool EOF { get { return m_pos >= m_table.Rows.Count; } }

        public void MoveFirst()
        {
            if (m_table.Rows.Count == 0)
                throw new COMException("Either BOF or EOF is True, or the current record has been deleted.");
            m_pos = 0;
        }

        /// <summary>Up to Rows records from the current one, as object[field, record]; moves past them.</summary>
        public object GetRows(int Rows, object Start, object Fields)
        {
            // Start is ignored: the rows always begin at the current record, whereas ADO begins at
            // the bookmark given, such as adBookmarkFirst.
            var names = new List<string>();
            if (Fields is Array)
                foreach (object f in (Array)Fields) names.Add(Convert.ToString(f));
            else if (Fields != null && !(Fields is System.Reflection.Missing))
                names.Add(Convert.ToString(Fields));
            else
                foreach (DataColumn c in m_table.Columns) names.Add(c.ColumnName);
            int count = Math.Max(0, Math.Min(Rows < 0 ? int.MaxValue : Rows, m_table.Rows.Count - m_pos));
            var result = new object[names.Count, count];
            for (int r = 0; r < count; r++, m_pos++)
                for (int f = 0; f < names.Count; f++)
                    result[f, r] = m_table.Columns.Contains(names[f]) ? m_table.Rows[m_pos][names[f]] : DBNull.Value;
            return result;
        }

        /// <summary>The records not yet handed out, for OleDbDataAdapter.Fill.</summary>
        internal IDataReader RemainingRows()
        {
            DataTable rest = m_table.Clone();
            for (; m_pos < m_table.Rows.Count; m_pos++)
                rest.ImportRow(m_table.Rows[m_pos]);
            return rest.CreateDataReader();
        }
    }
}
