using System.Collections.Generic;

namespace ADFinder.DBS
{
    /// <summary>
    /// What the local and the remote column configurations give together.
    /// </summary>
    public class DbConfig
    {
        private static DbConfig m_inst;

        public static DbConfig Inst
        {
            get
            {
                if (m_inst == null)
                    m_inst = new DbConfig();
                return m_inst;
            }
        }

        /// <summary>
        /// Directory attribute name to the UI name of its local column, for every attribute that
        /// has a local column; built afresh on each read.
        /// </summary>
        public Dictionary<string, string> AdDbsColNameToLocalColUiNameList
        {
            get
            {
                Dictionary<string, string> list = new Dictionary<string, string>();
                foreach (RemoteDbConfig.TblColumnsConfig.TblColInfoItem remote in RemoteDbConfig.Inst.tblColumnsConfig.GetList())
                {
                    LocalDbConfig.TblColumnsConfig.TblColInfoItem local = LocalDbConfig.Inst.tblColumnsConfig.ColItem(remote.local_dbsColName);
                    if (local != null)
                        list[remote.ad_dbsColName] = local.uiColName;
                }
                return list;
            }
        }
    }
}
