/*
 * Manages one OleDb connection to a local database file, plus an optional transaction and command
 * bound to it. Open can validate or rebuild the file, builds the connection string through
 * LocalDbHandling and, if the file is missing, writes a default database from an embedded resource
 * and adds a TBL_Users table whose columns come from LocalDbConfig. OpenPoolConnection keeps the
 * connection open across calls while the requested file name matches m_szLocalDbsName, and closes
 * and reopens it when the name changes. TransBegin needs an open connection, and commit or
 * rollback act only while the transaction's connection is still open.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

namespace ADFinder.DBS
{
	//=============================================================================
	//=============================================================================
	// class for Datbase access to the Local MDB file
	//=============================================================================

	/// <summary>
	/// Summary description for LocalDb.
	/// </summary>
	internal class LocalDb
	{
		/// <summary>
		/// The single connection every method here uses; CloseConnection disposes it and sets it to
		/// null, which IsConnOpen reads as closed.
		/// </summary>
		internal 	OleDbConnection m_conn  = null;
		/// <summary>
		/// Set only by TransBegin; commit and rollback check that its connection is still open
		/// before acting.
		/// </summary>
		internal 	OleDbTransaction m_trans = null;
	    /// <summary>
	    /// Command created by TransBegin and bound to m_trans; Dispose releases it.
	    /// </summary>
	    internal 	OleDbCommand m_cmd = null;
		/// <summary>
		/// Rebuilt by every call to the four-argument Open, even when no connection is opened.
		/// </summary>
		internal  	string m_connString = String.Empty;
		/// <summary>
		/// File the open connection points to; OpenPoolConnection compares against it to decide
		/// whether the connection can be reused, and sets it after a successful open.
		/// </summary>
		internal    string m_szLocalDbsName;
		
		/// <summary>
		/// Reached through NotifyCB; locks this instance while making sure a connection to the
		/// foreground file is open, and returns true when one was obtained. Whether the files were
		/// swapped is ignored.
		/// </summary>
		public bool NotifyCallbackFunc(int NotifyMsg)
		{
			bool retVal = false;

			lock(this)
			{
				bool dbsWereSwapped = false;
				if(OpenForegroundConnection(ref dbsWereSwapped) != null)
				{
					retVal = true;
				}
			}
			return retVal;
		}

		public LocalDb()  
		{
			NotifyCB = new NotifyInvokeDelegate(NotifyCallbackFunc);
		}

		public delegate bool NotifyInvokeDelegate(int NotifyMsg);
		
		public NotifyInvokeDelegate NotifyCB   = null;
		
		/// <summary>
		/// Releases the transaction command first and then the connection; only the disposing path
		/// does anything, and any exception is logged rather than thrown. Open calls this after a
		/// failure so the instance is left without a connection.
		/// </summary>
		public void Dispose(bool disposing)
		{
			try
			{
				if(disposing)  
				{
					if(m_cmd != null)
					{
						m_cmd.Dispose() ;
						m_cmd = null;
					}

					CloseConnection();
				}
			}
			catch(Exception ex)
			{
				AppLogger.LogMsgErr0("LocalDb.cs: Failed to Dispose ex: " + ex.Message);
			}
		}

		public string szLocalDbsName
		{
			get
			{
				return m_szLocalDbsName;
			}
			set
			{
				m_szLocalDbsName = value;
			}
		}

		public bool IsConnClosed() 
		{
			return !IsConnOpen();
		}

		public bool IsConnOpen() 
		{
			if(m_conn == null)
			{
				return false;
			}
            return m_conn.State == ConnectionState.Open;
		}

		/// <summary>
		/// Closes only when not already closed, then disposes and clears the field so IsConnOpen
		/// returns false and a later Open builds a fresh connection; errors are logged, not thrown.
		/// </summary>
		public void CloseConnection()
		{
			try
			{
				if(m_conn != null)
				{
					if(m_conn.State != ConnectionState.Closed)
					{
						m_conn.Close();
					}
					m_conn.Dispose();
					m_conn = null;
				}
			}
			catch(Exception ex)
			{
				AppLogger.LogMsgErr0("LocalDb.cs: Failed to close connection ex: " + ex.Message);
			}
		}

		public OleDbConnection Connection()
		{
			return m_conn;
		}

		/// <summary>
		/// Returns false without changing state when there is no open connection. On success the
		/// new command replaces m_cmd and is bound to the transaction as a text command, so SQL run
		/// through m_cmd is part of it.
		/// </summary>
		public bool TransBegin()
		{
			bool retVal = true;
			try
			{
				if(m_conn != null && m_conn.State == System.Data.ConnectionState.Open)
				{
					m_trans = m_conn.BeginTransaction();
					m_cmd   = m_conn.CreateCommand();
					m_cmd.Transaction = m_trans;
					m_cmd.CommandType = CommandType.Text;
				}
				else
				{
					retVal = false;
				}
			}
			catch(Exception ex)
			{
				retVal = false;
				AppLogger.LogMsgErr1("LocalDb.cs: Failed to Start Transaction\r\n" + ex.ToString());
			}
			return retVal;
		}

		/// <summary>
		/// Returns false when the commit fails; the failure is logged.
		/// </summary>
		public bool TransCommit()
		{
			// With no transaction, or its connection gone or closed, nothing is committed and true
			// is still returned; false comes only from a failing Commit.
			if
			(	
				m_trans != null && 
				m_trans.Connection != null && 
				m_trans.Connection.State == System.Data.ConnectionState.Open
			)
			{
				try
				{
					m_trans.Commit();
				}
				catch (Exception ex)
				{
					AppLogger.LogMsgErr1("LocalDb.cs: Failed to Commit Transaction\r\n" + ex.ToString());
					return false;
				}
			}
			return true;
		}


		/// <summary>
		/// Rolls back only while the transaction's connection is open; any exception from Rollback
		/// is swallowed, so callers get no sign of failure.
		/// </summary>
		public void TransRollback()
		{
			try
			{
				if
				(	
					m_trans != null && 
					m_trans.Connection != null && 
					m_trans.Connection.State == System.Data.ConnectionState.Open
				 )
				{
					m_trans.Rollback();
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// Uses the stored file name; returns false when no name has been set or when the other
		/// overload throws.
		/// </summary>
		public bool Open(bool bValidateFile, bool bDeleteDbs, bool bOpenConn)
		{
			try 
			{
				if(this.m_szLocalDbsName != null)
				{
					return Open(this.m_szLocalDbsName, bValidateFile, bDeleteDbs, bOpenConn);
				}
			}
			catch(Exception)
			{
			}

			return false;
		}

		//====================================================================
		//====================================================================
		public bool Open(string szLocalDbsName, bool bValidateFile, bool bDeleteDbs, bool bOpenConn)
		{
			// Steps run in order: optional validation, which may delete and recreate the file; the
			// connection string; then, only if bOpenConn is true, a new connection opened after
			// creating a default database when the file is absent. With bOpenConn false only
			// m_connString changes and true is returned. Any exception disposes command and
			// connection through Dispose(true) and gives false. The seq log messages mark how far
			// it got.
			AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #1: " + Path.GetFileName(szLocalDbsName));
			bool retVal = true;
			
			try
			{
				if(bValidateFile == true)
				{
					AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #2");
					ValidateLocalDbsFile(
						szLocalDbsName, 
						bDeleteDbs
					);
				}

				AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #3");
				m_connString = LocalDbHandling.GetConnectString(szLocalDbsName);
				AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #4");
				if(bOpenConn == true)
				{
					AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #5");
					m_conn = new OleDbConnection(m_connString);
					AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #6");
					if (m_conn.State != System.Data.ConnectionState.Open)
					{
						AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #7");
						// The file must exist before Open, so a missing one is replaced by the
						// default database here even when validation was skipped.
						if(File.Exists(szLocalDbsName) == false)
						{
							AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #8");
							CreateDefaultDB(szLocalDbsName);
						}
						AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #9");
						m_conn.Open();
					}
				}
			}
			catch(Exception ex)
			{
				AppLogger.LogMsgErr1("LocalDb.cs: Failed to Open Local Connection.\r\n" + ex.ToString());
				this.Dispose(true);
				retVal = false;
			}

			AppLogger.LogMsgInfo3("LocalDb.cs: Open DBS seq #10 ret: " + retVal);
			return retVal;
		}
		public bool CompareLocalDbsName(ref string DbsFileNameToBeCompared)
		{
			// Uses String.CompareTo, a culture-sensitive comparison, and throws if no name is
			// stored yet.
			return this.m_szLocalDbsName.CompareTo(DbsFileNameToBeCompared) == 0;
		}
		public OleDbConnection OpenForegroundConnection(ref bool bDbsWereSwapped)
		{
			// Asks LocalDbHandling which file is currently in the foreground and opens, or reuses,
			// a connection to it.
			return OpenPoolConnection(
				LocalDbHandling.GetForegroundDbsName(),
				ref bDbsWereSwapped
				);
		}
		public OleDbConnection OpenBackgroundConnection(ref bool bDbsWereSwapped)
		{
			return OpenPoolConnection(
				LocalDbHandling.GetForegroundDbsName(),
				ref bDbsWereSwapped
				);
		}
		/// <summary>
		/// Three outcomes: an open connection to the same file is returned as is; an open
		/// connection to another file is closed and bSwapDataBase set before reopening; a closed
		/// connection is reopened with bSwapDataBase left false. Example: open on a.mdb, request
		/// b.mdb, so a.mdb is closed, the flag is true, b.mdb is opened and becomes
		/// m_szLocalDbsName. Returns null if the open fails.
		/// </summary>
		public OleDbConnection OpenPoolConnection(string LocalDbsName, ref bool bSwapDataBase)
		{
			OleDbConnection retVal = null;
			bSwapDataBase = false;
			if(IsConnOpen() == true)
			{
				if(m_szLocalDbsName.CompareTo(LocalDbsName) == 0)
				{
					retVal = m_conn;
				}
				else
				{
					this.CloseConnection();
					bSwapDataBase = true;
				}
			}
			
			if(retVal == null)
			{
				// Opens without validation or deletion; the name is recorded only once the
				// connection is confirmed open, so a failed open keeps the old name.
				if(Open(LocalDbsName, false, false, true) == true)
				{
					if(IsConnOpen() == true)
					{
						m_szLocalDbsName = LocalDbsName;
						retVal = m_conn;
					}
				}
			}
			return retVal;
		}

		/// <summary>
		/// Unlike OpenPoolConnection it never switches files: it reuses the open connection or
		/// reopens the stored m_szLocalDbsName.
		/// </summary>
		public OleDbConnection OpenConnection()
		{
			OleDbConnection retVal = null;
			if(this.IsConnOpen() == true)
			{
				retVal = m_conn;
			}

			if(retVal == null)
			{
				if(Open(m_szLocalDbsName, false, false, true) == true)
				{
					if(this.IsConnOpen() == true)
					{
						retVal = m_conn;
					}
				}
			}
			return retVal;
		}


		/// <summary>
		/// Probes the file with a throwaway connection that is disposed in every case; true when it
		/// opens, false if Open throws.
		/// </summary>
		public static bool ValidateLocalDbsConnection(string szLocalDbsFileName)
		{
			bool retVal = true;
			string szDbsFileName = string.Empty;
			string szConn = szDbsFileName = LocalDbHandling.GetConnectString(szLocalDbsFileName);

			OleDbConnection conn = new OleDbConnection(szConn);
			if (conn.State != System.Data.ConnectionState.Open)
			{
                try
				{
					conn.Open();
				}
				catch
				{
					retVal = false;
				}
				finally
				{
					conn.Dispose();
					conn = null;
				}
			}
			return retVal;
		}


		public enum ValidateDbType
		{
			Yes,		// Perform a check of Dbs file
			No			// Don't check Dbs file
		}

		public enum DeleteDbType
		{
			Yes,		// Delete current local  Dbs file.
			No			// Don't delete Dbs file
		}

		public enum OpenConnType
		{
			Yes,		// Open connection already
			No			// Open connection on demand
		}

		internal enum SQLType
		{
			Select,
			Else
		}

		//===================================================================================
		// ValidateLocalDbsFile 
		//===================================================================================
		public static void ValidateLocalDbsFile(string szLocalDbsName, bool bDeleteDbs)
		{
			// Afterwards the file exists unless creating it failed: an existing file is optionally
			// deleted and rebuilt, then deleted if it cannot be opened, and any missing file is
			// created from the default database. Example: an unreadable file with bDeleteDbs false
			// fails the probe, is deleted, and a default one is created.
			AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #1 : " + szLocalDbsName);

			if (File.Exists(szLocalDbsName) == true)
			{
				AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #2");
				if(bDeleteDbs == true)
				{
					// The rebuilt file still goes through the connection probe below, so if it
					// cannot be opened it is removed and created once more.
					DeleteDbsFile(szLocalDbsName);
					AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #3");
					CreateDefaultDB(szLocalDbsName);
				}
				AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #4");

				if(ValidateLocalDbsConnection(szLocalDbsName) == false)
				{
					AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #5 : Delete: " + szLocalDbsName);
					DeleteDbsFile(szLocalDbsName);
					AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #6");
				}
					
			}
			
			AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #7");
			if(File.Exists(szLocalDbsName) == false)
			{
				AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #8");
				CreateDefaultDB(szLocalDbsName);
			}
			AppLogger.LogMsgInfo3("ValidateLocalDbsFile seq #9");
		}

		/// <summary>
		/// Failures are logged and not thrown, so the file may still exist afterwards;
		/// ValidateLocalDbsFile then skips creating a new one.
		/// </summary>
		public static void DeleteDbsFile(string	szLocalDbsName)
		{
			try
			{
				File.Delete(szLocalDbsName);
			}
			catch(Exception ex)
			{
				AppLogger.LogMsgErr1("LocalDb.cs: File.Delete(" + szLocalDbsName + ") Exception: " + ex.Message.ToString());
			}
			return;
		}

		//===================================================================================
		//===================================================================================
		// create a default local database (and corresponding table)
		//===================================================================================

		private static void CreateDefaultDB(string	szLocalDbsName)
		{
			// The table is created only when the database file was written.
			if(CreateMDBInstance(szLocalDbsName) == true)
			{
				CreateDbsTable(
					szLocalDbsName, 
					"TBL_Users"
					);
			}
			return;
		}
		
		///=================================================
		/// CreateDbsTable
		///=================================================
		private static int CreateDbsTable(string szLocalDbsName, string szSqlTableName)
		{
			// Returns the result of SqlHelper.CreateTable, or 0 when anything throws.
			int retVal = 0;

			try
			{
				// Every configured column becomes a Text column of width 255 without primary key,
				// named by its dbsColName.
				LocalDbConfig.TblColumnsConfig.TblColInfoItem[] items = LocalDbConfig.Inst.tblColumnsConfig.GetList();
				int cntList = LocalDbConfig.Inst.tblColumnsConfig.GetListSize();

				SqlHelper.TableColInfo[] tableColInfo = new SqlHelper.TableColInfo[cntList];
				int i;
				for(i = 0; i < cntList; i++)
				{
					try
					{
						tableColInfo[i].colName     = items[i].dbsColName;
						tableColInfo[i].colType     = SqlHelper.eColtype.Text;
						tableColInfo[i].primaryKey  = false;
						tableColInfo[i].colWidth    = 255;
					}
					catch
					{
						tableColInfo[i].colWidth    = 255;
					}
				}
				string connString = LocalDbHandling.GetConnectString(szLocalDbsName);
				SqlHelper sqlHelper = new SqlHelper(SqlHelper.eDbsProvider.OleDbClient);
				retVal = sqlHelper.CreateTable(connString, szSqlTableName, tableColInfo,true);
			}
			catch(Exception ex)
			{
				AppLogger.LogMsgErr0("LocalDb.cs: CreateDbsTable(): Exception: " + ex.Message);
				retVal = 0;
			}
			return retVal;
		}

		///=================================================
		/// CreateMDBInstance
		///=================================================
		private static bool CreateMDBInstance(string	szLocalDbsName)
		{
			// Writes the embedded database image to disk, replacing any existing file and creating
			// the folder first. Any exception, including a missing resource, is logged and gives
			// false.
			bool retVal = true;

			try
			{
				Assembly a = Assembly.GetExecutingAssembly();
				Stream stream  = a.GetManifestResourceStream("ADFinder.ADFinder");
				if(File.Exists(szLocalDbsName) == true)
				{
					File.Delete(szLocalDbsName);
				}

				Directory.CreateDirectory(
					Path.GetDirectoryName(szLocalDbsName));
				// Buffer sized to the full resource length and filled by a single Read call.
				byte[] MDbInstanceData = new byte[stream.Length];
				stream.Read(
					MDbInstanceData, 
					0, 
					(int)stream.Length
					);
				
				FileStream MDbInstanceFile;
				MDbInstanceFile = File.Create(szLocalDbsName);
				MDbInstanceFile.Write(MDbInstanceData, 0, MDbInstanceData.Length);
				MDbInstanceFile.Close();
				stream.Close();
			}
			catch(Exception ex)
			{
				AppLogger.LogMsgErr0("LocalDb.cs: CreateDefaultDB(): Exception: " + ex.Message);
				retVal = false;
			}

			return retVal;
		}
	}
}
