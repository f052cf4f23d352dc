/*
 * Wraps an OLEDBConn created in the constructor and passes GetAllUsers straight through to it,
 * returning that object's DataTable unchanged.
 */
using System.Data;
using ADFinder.Utils;
using System.Windows.Forms;

namespace ADFinder
{
	#region Exported Functions
	public class ADConnector
	{
        OLEDBConn ad = null;

        #region Constructor
        public ADConnector(string connectionString)
		{
            
             ad = new OLEDBConn();
        }
        #endregion

        #region Get All Users
        public DataTable GetAllUsers()
        {
            return ad.GetAllUsers();
        }
        #endregion
    }
    #endregion
}
