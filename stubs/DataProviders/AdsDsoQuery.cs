// Part of the OLE DB and ADODB stand-ins: provider ADsDSOObject, the Active Directory SQL
// dialect run as an LDAP search through System.DirectoryServices.
using System;
using System.Data;

namespace ADFinder
{
    public static class AdsDsoQuery
    {
        public static DataTable Run(string sql, string user, string password, int pageSize = 0) { throw new NotSupportedException("ADsDSOObject: not yet served."); }
    }
}
