/*
 * Keeps a local Jet database of directory users and searches it. Sync takes a user table from
 * ADConnector, then empties TBL_Users and reinserts every row in one transaction while raising
 * SyncProgress. LoadCache reads TBL_Users into cacheTbl. FindUser builds a LIKE filter from the
 * FinderRegistry settings and applies it either to the cached view or to a fresh TOP query. The
 * database file sits in the application base directory and is rebuilt from an embedded resource
 * when missing; ValidateLocalDbsFile also replaces one that cannot be opened. FindUser returns the
 * shared view field, so LoadCache or an earlier query must have set it first.
 */
namespace ADFinder
{
	using System;
	using System.Data;
	using System.Windows.Forms;
	using System.Data.OleDb;
	using System.IO;
	using System.Reflection;
	using System.Resources;
	using System.Security.Cryptography;
	using System.Configuration;

	internal class DBConnector
	{
		/// <summary>
		/// Tells ExecuteSQL whether to read rows into a DataTable (Select) or only run a non-query
		/// (Else).
		/// </summary>
		enum SQLType  {Select, Else}
		/// <summary>
		/// Reassigned by every OpenConnection and Sync call, so it does not keep a connection open
		/// between calls.
		/// </summary>
		private OleDbConnection conn;
		private string connString = string.Empty;
		/// <summary>
		/// In-memory copy of TBL_Users filled by LoadCache; FindUser filters its DefaultView when
		/// RAM caching is on.
		/// </summary>
		private DataTable cacheTbl;
		/// <summary>
		/// The view FindUser returns; set by LoadCache, by FindUser in cached mode and by
		/// ExecuteSQL in reader mode.
		/// </summary>
		private DataView view;
		private Form caller;
		public	event	SyncDelegateProgress SyncProgress;

		/// <summary>
		/// LIKE prefix (1) and suffix (2) wrapped around each search word, one pair per field;
		/// UpdateSearchMethodStrings overwrites them before each search, e.g. "" and "%" turn "smi"
		/// into 'smi%', a starts-with match.
		/// </summary>
		private string m_sName1 = "";
		private string m_sName2 = "";
		private string m_sSurn1 = "";
		private string m_sSurn2 = "%";
		private string m_sPhone1 = "%";
		private string m_sPhone2 = "%";
		private string m_sFax1 = "%";
		private string m_sFax2 = "%";
		private string m_sMobile1 = "%";
		private string m_sMobile2 = "%";
		private string m_sEmail1 = "%";
		private string m_sEmail2 = "%";
		private string m_sTitle1 = "%";
		private string m_sTitle2 = "%";
		private string m_sDepart1 = "%";
		private string m_sDepart2 = "%";
		private string m_sNotes1 = "%";
		private string m_sNotes2 = "%";
		private string m_sOffice1 = "";
		private string m_sOffice2 = "%";

		private int m_ViewNumOfUsersFound = 0;



		public DBConnector()
		{
			// Points at a file named ADfinder with no extension in the base directory, the same
			// path the file checks and CreateDefaultDB use.
			connString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + 
				AppDomain.CurrentDomain.BaseDirectory + "ADfinder" + 
				";Jet OLEDB:Database Password=DB_PASSWORD;";
			cacheTbl = new DataTable();
		}

		public Form Caller
		{ set {caller = value;}}

		public int ViewNumOfUsersFound
		{
			set {m_ViewNumOfUsersFound = value;}
			get {return m_ViewNumOfUsersFound;}
		}

		/// <summary>
		/// A file that cannot be opened is deleted, so the check below rebuilds it from the
		/// embedded copy; a file that opens is closed again at once.
		/// </summary>
		public void ValidateLocalDbsFile()
		{
			string dbsPath = AppDomain.CurrentDomain.BaseDirectory + "ADfinder";
			if (File.Exists(dbsPath) == true)
			{
				// With false, OpenConnection returns null on failure instead of throwing.
				OleDbConnection conn = OpenConnection(connString, false);
				if (conn == null)
				{
					File.Delete(dbsPath);
				}
				else
				{
					if (conn.State != ConnectionState.Closed)
						conn.Close();
					conn.Dispose();
					conn = null;
				}
			}
			if (File.Exists(dbsPath) == false)
			{
				CreateDefaultDB();
			}
		}

		/// <summary>
		/// lock(this) serializes Sync calls on one instance; any exception is passed to
		/// SyncProgress and turned into a false result instead of propagating.
		/// </summary>
		public bool Sync()
		{
			lock(this)
			{
				bool success = true;
				try
				{
					ValidateLocalDbsFile();

					ADConnector adConnector = new ADConnector(ConfigurationSettings.AppSettings["ad_path"]);
					if (SyncProgress != null)
						SyncProgress(caller, "Obtaining AD users list", 0, false, null);
					// The user list is fetched before the database is touched, so a failure here
					// leaves TBL_Users as it was.
					DataTable allUsers = adConnector.GetAllUsers();
					if (SyncProgress != null)
						SyncProgress(caller, "AD users list successfully obtained.", 100, true, null);
					conn = new OleDbConnection(connString);
					using(conn)
					{
						if (conn.State != ConnectionState.Open)
						{
							if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "ADfinder") == false)
							{
								CreateDefaultDB();
							}
							conn.Open();
						}
						// The delete and all inserts share one transaction, so a failing insert
						// rolls back to the previous contents instead of leaving a partly filled
						// table.
						OleDbTransaction trans = conn.BeginTransaction();
						OleDbCommand cmd = conn.CreateCommand();
						cmd.Transaction = trans;
						cmd.CommandType = CommandType.Text;
						try
						{
							cmd.CommandText = "DELETE * FROM TBL_Users";
							cmd.ExecuteNonQuery();
							int percent = 0;
							int total  = allUsers.Rows.Count;
							int cur    = 1;
							bool finished	= false;
							foreach (DataRow row in allUsers.Rows)
							{
								// For 4 rows this gives 25, 50, 75, 100, and finished turns true
								// on the last row; with 0 rows the loop never runs and no progress
								// is raised.
								percent = (int)(((float)cur/(float)total)*100d);
								cur++;
								// Values are placed inside quoted literals; ValidateRow strips
								// single quotes so a value cannot close the literal, and cuts each
								// value to its column width.
								cmd.CommandText = "INSERT into TBL_Users (FirstName,LastName,Mobile,Phone,Fax,Office,Department,Email,Title,Notes) values('";
								cmd.CommandText += ValidateRow(70, row["givenName"].ToString()) + "','";
								cmd.CommandText += ValidateRow(70, row["sn"].ToString()) + "','";
								cmd.CommandText += ValidateRow(40, row["mobile"].ToString()) + "','";
								cmd.CommandText += ValidateRow(40, row["telephoneNumber"].ToString()) + "','";
								cmd.CommandText += ValidateRow(40, row["facsimileTelephoneNumber"].ToString()) + "','";
								cmd.CommandText += ValidateRow(140, row["physicalDeliveryOfficeName"].ToString()) + "','";
								cmd.CommandText += ValidateRow(50, row["department"].ToString()) + "','";
								cmd.CommandText += ValidateRow(80, row["mail"].ToString()) + "','";
								cmd.CommandText += ValidateRow(50, row["title"].ToString()) + "','";
								cmd.CommandText += ValidateRow(255, row["info"].ToString()) + "')";
								cmd.ExecuteNonQuery();
								if (percent >=100)
									finished = true;
								if (SyncProgress != null)
									SyncProgress(caller, "Updating...", percent, finished, null);
							}
							trans.Commit();
						}
						catch(Exception E)
						{
							trans.Rollback();
							// Passes the error to the outer catch, which reports it through
							// SyncProgress.
							throw E;
						}
						finally
						{
							cmd.Dispose();
							if (conn.State != ConnectionState.Closed)
								conn.Close();
							conn.Dispose();
							cmd = null;
							conn = null;
							adConnector = null;
						}
					}
				}
				catch(Exception E)
				{
					success = false;
					if (SyncProgress != null)
						SyncProgress(caller, "Exception occured.", 0, false, E);
				}
				return success;
			}
		}

		/// <summary>
		/// Removes every apostrophe, then truncates: "O'Brien" with limit 70 becomes "OBrien", and
		/// a 300-character info value is cut to 255.
		/// </summary>
		private string ValidateRow(int FieldMaxLen, string szRow)
		{
			szRow = szRow.Replace("'","");
			if (szRow.Length > FieldMaxLen)
				szRow = szRow.Remove(FieldMaxLen);
			return szRow;
		}

		public void LoadCache()
		{
			if (File.Exists(AppDomain.CurrentDomain.BaseDirectory + "ADfinder") == false)
			{
				CreateDefaultDB();
			}
			// Clearing RowFilter makes the view show every cached row until the next search.
			cacheTbl = ExecuteSQL("select * from TBL_Users", SQLType.Select);
			view = cacheTbl.DefaultView;
			view.RowFilter = string.Empty;
		}

		public void DisposeCacheTable()
		{
			cacheTbl.Dispose();
		}

		public void UpdateSearchMethodStrings()
		{
			SetSearchMethodString(ref m_sName1,		ref m_sName2,	FinderRegistry.SiSearchMethod_Name);
			SetSearchMethodString(ref m_sSurn1,		ref m_sSurn2,	FinderRegistry.SiSearchMethod_Surname);
			SetSearchMethodString(ref m_sPhone1,	ref m_sPhone2,	FinderRegistry.SiSearchMethod_Phone);
			SetSearchMethodString(ref m_sFax1,		ref m_sFax2,	FinderRegistry.SiSearchMethod_Fax);
			SetSearchMethodString(ref m_sMobile1,	ref m_sMobile2,	FinderRegistry.SiSearchMethod_Mobile);
			SetSearchMethodString(ref m_sEmail1,	ref m_sEmail2,	FinderRegistry.SiSearchMethod_Email);
			SetSearchMethodString(ref m_sTitle1,	ref m_sTitle2,	FinderRegistry.SiSearchMethod_Title);
			SetSearchMethodString(ref m_sDepart1,	ref m_sDepart2,	FinderRegistry.SiSearchMethod_Department);
			SetSearchMethodString(ref m_sNotes1,	ref m_sNotes2,	FinderRegistry.SiSearchMethod_Notes);
			SetSearchMethodString(ref m_sOffice1,	ref m_sOffice2,	FinderRegistry.SiSearchMethod_Office);
		}

		public DataView FindUser(string searchString)
		{
			// The filter "0 = 1" matches no row, so blank input yields an empty view; this relies
			// on view already being set.
			if (searchString.Trim() == string.Empty)
			{
				view.RowFilter = "0 = 1";
				ViewNumOfUsersFound = 0;
			}
			else
			{
				UpdateSearchMethodStrings();

				string filter = string.Empty;

				string srchFilter = string.Empty;
				string srchCombiner = string.Empty;
				// Apostrophes are doubled for the filter literals; consecutive spaces produce
				// empty words, whose pattern is just the prefix and suffix.
				string[] criteria = SplitCriteria(searchString.Trim());
				for(int i = 0; i < criteria.Length; i++)
				{
					// Each word's clauses start without a combiner, whichever field is enabled first.
					srchFilter = string.Empty;
					srchCombiner = string.Empty;

					if (FinderRegistry.SiSearchBy_Name == 1)
					{
						srchFilter += "(FirstName Like '" + m_sName1 + criteria[i] + m_sName2 +"')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Surname == 1)
					{
						srchFilter += srchCombiner + "(LastName Like '" + m_sSurn1 + criteria[i] + m_sSurn2 +"')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Phone == 1)
					{
						srchFilter += srchCombiner + "(Phone Like '" + m_sPhone1 + criteria[i] + m_sPhone2 +"')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Fax == 1)
					{
						srchFilter += srchCombiner + "(Fax Like '" + m_sFax1 + criteria[i] + m_sFax2 + "')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Mobile == 1)
					{
						srchFilter += srchCombiner + "(Mobile Like '" + m_sMobile1 + criteria[i] + m_sMobile2 +"')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Email == 1)
					{
						srchFilter += srchCombiner + "(Email Like '" + m_sEmail1 + criteria[i] + m_sEmail2 +"')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Title == 1)
					{
						srchFilter += srchCombiner + "(Title Like '" + m_sTitle1 + criteria[i] + m_sTitle2 + "')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Department == 1)
					{
						srchFilter += srchCombiner + "(Department Like '" + m_sDepart1 + criteria[i] + m_sDepart2 +"')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Notes == 1)
					{
						srchFilter += srchCombiner + "(Notes Like '" + m_sNotes1 + criteria[i] + m_sNotes2 +"')";
						srchCombiner = " OR ";
					}
					if (FinderRegistry.SiSearchBy_Office == 1)
					{
						srchFilter += srchCombiner + "(Office Like '" + m_sOffice1 + criteria[i] + m_sOffice2 + "')";
					}
					// Fields are ORed within a word and words are ANDed: "john smith" with name
					// and surname on and starts-with gives ((FirstName Like 'john%') OR (LastName
					// Like 'john%')) AND ((FirstName Like 'smith%') OR (LastName Like 'smith%')).
					if (srchFilter != string.Empty)
					{
						filter += "(" + srchFilter + ")";
						if (i < criteria.Length-1)
							filter += " AND ";
					}
				}
				if (FinderRegistry.SiSearchResultIncludePhone == 1)
				{
					if (filter != string.Empty)
						filter += " AND ";
					// Keeps only rows whose Phone is non-empty and does not contain DELETE.
					filter += "(Phone <> '') AND (Phone not like '%DELETE%')";
				}



				// Cached mode filters in memory; otherwise a TOP n query runs and the reader
				// branch of ExecuteSQL replaces view, so the discarded return value is not needed.
				if (FinderRegistry.DbsUseRamCachedDataTable == 1)
				{
					view = cacheTbl.DefaultView;
					view.Sort = "FirstName";
					view.RowFilter = filter;
				}
				else
				{
					string top = " TOP " + FinderRegistry.DbsSelectTOPNumber.ToString() + " ";
					string sql = "SELECT" + top + "* FROM TBL_Users WHERE " + filter;
					ExecuteSQL(sql, SQLType.Select);
					view.Sort = "FirstName";
				}


				ViewNumOfUsersFound = view.Count;
			}
			// Records the trimmed search, with apostrophes doubled, and the current time for
			// LastSearch; this also runs for blank searches.
			ExecuteSQL("UPDATE TBL_Utils SET last_search = '" + searchString.Trim().Replace("'", "''")  + "',last_update = '" + DateTime.Now.ToString() + "'", SQLType.Else);

			return view;
		}

		/// <summary>
		/// Unrecognized method values fall back to starts-with.
		/// </summary>
		private void SetSearchMethodString(ref string szLikePrefix, ref string szLikeSuffix, int RegFieldSerachMethod)
		{
			switch(RegFieldSerachMethod)
			{
				case FinderRegistry.SiSearchMethod_LookFor_StartsWith:
					szLikePrefix = "";
					szLikeSuffix = "%";
					break;
				case FinderRegistry.SiSearchMethod_LookFor_Contains:
					szLikePrefix = "%";
					szLikeSuffix = "%";
					break;
				case FinderRegistry.SiSearchMethod_LookFor_Exact:
					szLikePrefix = "";
					szLikeSuffix = "";
					break;
				default:
					szLikePrefix = "";
					szLikeSuffix = "%";
					break;
			}
		}

		/// <summary>
		/// Uses only the first two words, matches them by prefix against first or last name, and
		/// always filters the cached table.
		/// </summary>
		public DataView FindUser_Orignial(string searchString)
		{
			if (searchString.Trim() == string.Empty)
			{
				view.RowFilter = "0 = 1";
			}
			else
			{
				string filter = string.Empty;
				string[] criteria = SplitCriteria(searchString);
				filter = "((FirstName Like '" + criteria[0] + "%') OR (LastName Like '" + criteria[0] + "%'))" ;
				if (criteria.Length > 1 && criteria[1].Trim() != string.Empty)
				{
					filter += " AND ((LastName Like '" + criteria[1] + "%') OR (FirstName Like '" + criteria[1] + "%'))";
				}
				view = cacheTbl.DefaultView;
				view.Sort = "FirstName";
				view.RowFilter = filter;
			}
			ExecuteSQL("UPDATE TBL_Utils SET last_search = '" + searchString.Trim().Replace("'", "''")  + "',last_update = '" + DateTime.Now.ToString() + "'", SQLType.Else);
			return view;
		}

		/// <summary>
		/// Hands back the stored text through txt and reruns it through FindUser, which stores it
		/// again; the table must hold at least one row.
		/// </summary>
		public DataView LastSearch(ref string txt)
		{
			DataTable dt = ExecuteSQL("SELECT * FROM TBL_Utils", SQLType.Select);
			txt = dt.Rows[0]["last_search"].ToString();
			return FindUser(dt.Rows[0]["last_search"].ToString());
		}

		/// <summary>
		/// Also stores the connection in the conn field; on failure it throws an
		/// ApplicationException wrapping the error, or returns null when bThrowException is false.
		/// </summary>
		private OleDbConnection OpenConnection(string connString, bool bThrowException)
		{
			conn = new OleDbConnection(connString);
			if (conn.State != ConnectionState.Open)
			{
				try
				{
					conn.Open();
				}
				catch (Exception E)
				{
					if (bThrowException)  {throw new ApplicationException("Unable to open connection to local db.\r\n Failed with error " + E.Message, E);}
					else {conn.Dispose(); conn = null;}
				}
			}
			return conn;
		}

		/// <summary>
		/// Opens and closes its own connection on every call. In cache mode an adapter with
		/// FillSchema brings column types and keys; otherwise a reader loads the table and also
		/// resets view. Non-select statements return null.
		/// </summary>
		private DataTable ExecuteSQL(string expression, SQLType sqlType)
		{
			OleDbConnection externConnection = null;
			externConnection = OpenConnection(connString, true);

			DataTable dt = null;
			OleDbCommand cmd = externConnection.CreateCommand();
			cmd.CommandType = CommandType.Text;
			cmd.CommandText = expression;
			if (sqlType == SQLType.Select)
			{
				if (FinderRegistry.DbsUseRamCachedDataTable == 1)
				{
					OleDbDataAdapter da = new OleDbDataAdapter();
					da.AcceptChangesDuringFill = true;
					da.SelectCommand = cmd;
					dt = new DataTable("TBL_Users");
					da.FillSchema(dt, SchemaType.Source);
					da.Fill(dt);
					da.Dispose(); da = null;
				}
				else
				{
					OleDbDataReader odbdrRes = cmd.ExecuteReader();
					dt = new DataTable("TBL_Users");
					dt.Load(odbdrRes,LoadOption.OverwriteChanges);
					view = dt.DefaultView;
					odbdrRes.Close();
					odbdrRes.Dispose(); odbdrRes = null;
				}
			}
			else
			{
				cmd.ExecuteNonQuery();
			}
			cmd.Dispose();
			if (externConnection.State != ConnectionState.Closed)
				externConnection.Close();
			externConnection.Dispose();
			cmd = null;
			externConnection= null;
			return dt;
		}

		private string[] SplitCriteria(string criteria)
		{
			// " a  b'c " becomes "a  b'c", then "a  b''c", then ["a", "", "b''c"].
			return criteria.Trim().Replace("'", "''").Split(Convert.ToChar(" "));
		}
		
		/// <summary>
		/// Deletes any existing file and writes the embedded resource to the path byte for byte,
		/// reading the whole stream into one buffer sized by its Length.
		/// </summary>
		private void CreateDefaultDB()
		{
			string path = AppDomain.CurrentDomain.BaseDirectory + "ADfinder";
			byte[] buffer;
			Assembly thisExe = System.Reflection.Assembly.GetExecutingAssembly();
			System.IO.Stream file = thisExe.GetManifestResourceStream("ADFinder.ADFinder");
			if (File.Exists(path) == true)
			{
				File.Delete(path);
			}
			buffer = new byte[(int)file.Length];
			file.Read(buffer, 0, (int)file.Length);
			System.IO.FileStream outFile = System.IO.File.Create(path);
			outFile.Write(buffer, 0, buffer.Length);
			outFile.Close();
			file.Close();
		}

		public delegate bool SyncDelegate();
		/// <summary>
		/// Signature of SyncProgress; exc is null except when Sync reports a failure.
		/// </summary>
		public delegate void SyncDelegateProgress(Form sender, string message, int percent, bool isFinished, Exception exc);
	}
}
