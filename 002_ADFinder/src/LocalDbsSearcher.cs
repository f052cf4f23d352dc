/*
 * Searches the TBL_Users table of the foreground local database and returns a sorted, filtered
 * DataView. FindUser turns the search text into a row filter of Like clauses over the configured
 * searchable columns. In RAM-cached mode, read from AppReg, the whole table is loaded once and
 * each search only changes the view's RowFilter. Otherwise a search either runs a SELECT TOP query
 * or, when CachedSearch decides the previous result already holds every match, just refilters that
 * result. m_view is shared state that LoadFullDbsTableToRam, ExecuteSQL1 and FindUser all replace
 * or refilter.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;

namespace ADFinder
{
	using ADFinder.DBS;

	/// <summary>
	/// Summary description for LocalDbsSearcher.
	/// </summary>
	internal class LocalDbsSearcher : LocalDb
	{
		private Form 		caller = null;
		/// <summary>
		/// Current result view; LastSearchTable, ViewNumOfUsersFound and the cache logic all read
		/// it.
		/// </summary>
		private DataView 	m_view = null;
		/// <summary>
		/// Empty table named TBL_Users until LoadFullDbsTableToRam replaces it; blank searches
		/// filter its default view.
		/// </summary>
		private DataTable		m_tbl = null;
    
		private int			m_ViewNumOfUsersFound;
		/// <summary>
		/// Set once in the constructor from the registry value 1; chooses between the full
		/// in-memory table and per-search queries.
		/// </summary>
		private bool		m_DbsUseRamCachedDataTable;
		private CachedSearch cachedSearch;

		const bool USE_UNION_ALL = false;
		const string szSortByField = "FirstName";

		private                 string connString = String.Empty;

		/// <summary>
		/// Copies the rows the view currently shows, in its sort order, into a new table; a search
		/// or load must have set m_view first.
		/// </summary>
		public DataTable LastSearchTable 
		{
			get {return m_view.ToTable(); }
		}
		public LocalDbsSearcher()
		{
			// Starts with a threshold of 9 rows and a TOP of 10; searchStrLen2TOP replaces both
			// before the first query.
			cachedSearch               = new CachedSearch(9);
			m_DbsUseRamCachedDataTable = AppReg.Instance.DbsUseRamCachedDataTable == 1;
			m_tbl 						= new DataTable("TBL_Users");
		}
		//=============================================================
		//=============================================================
		public bool Open(string LocalDbsName, bool bOpenConn)
		{
			// With bOpenConn false nothing is opened and true is returned; otherwise the result
			// depends on OpenPoolConnection reaching LocalDbsName.
			bool retVal = false;

			if(bOpenConn == true)
			{
				bool dbsWereSwapped = false;
			
				if(OpenPoolConnection(LocalDbsName, ref dbsWereSwapped) != null)
				{
					retVal = true;
				}
			}
			else
			{
				retVal = true;
			}
			return retVal;
		}
		//=============================================================
		//=============================================================
		public bool Close()
		{
			// Releases the table, then the base class command and connection; always returns true.
			PrvDispose(true);
			return true;
		}

		//=============================================================
		//=============================================================
		private void PrvDispose(bool disposing) 
		{
			if(disposing)  
			{
				if(m_tbl != null)
				{
					m_tbl.Dispose();
				}
				this.Dispose(true);
			}
		}

		//===================================================	
		//===================================================
		public Form Caller
		{
			set 
			{
				caller = value;
			}
		}
		//===================================================
		//===================================================
		public int ViewNumOfUsersFound
		{
			get 
			{
				return m_ViewNumOfUsersFound;
			}

			set 
			{
				m_ViewNumOfUsersFound = value;
			}

		}
		//===================================================
		// LoadFullDbsTableToRam: RAM cached data table
		//===================================================
		bool m_bFirstTimeLoadFullDbsTableToRam = true;
		/// <summary>
		/// Reads all rows, replaces m_tbl and shows them unfiltered; with RAM mode off ExecuteSQL1
		/// also points m_view at the same table.
		/// </summary>
		public void LoadFullDbsTableToRam() 
		{
			m_tbl = ExecuteSQL1("select * from TBL_Users", SQLType.Select);
			m_view = m_tbl.DefaultView;
			m_view.RowFilter = string.Empty;

			m_bFirstTimeLoadFullDbsTableToRam = false;
		}
		//===================================================
		// DisposeCacheTable: RAM cached data table
		//===================================================
		public void DisposeCacheTable() 
		{
			m_tbl.Dispose();
		}
		//===================================================	
		//===================================================
		private bool IsLoadFullDbsTableToRamNeeded() 
		{
			// A reload is needed on first use, with no view, or when the foreground file differs
			// from the stored name, as after a swap. ExecuteSQL1 opens through
			// OpenForegroundConnection, which stores that name, so the check settles after one
			// load.
			if
			(
				m_bFirstTimeLoadFullDbsTableToRam == true ||
				m_view == null
			)
			{
				return true;
			}
			string szDbsFileName = LocalDbHandling.GetForegroundDbsName();
			return this.CompareLocalDbsName(ref szDbsFileName) == false;
		}

		//===================================================
		//===================================================
		private void InitRamCachedDataTable()
		{
			// Loads the table only in RAM mode and only when IsLoadFullDbsTableToRamNeeded says
			// so.
			if
			(
				m_DbsUseRamCachedDataTable == true &&
				IsLoadFullDbsTableToRamNeeded() == true
			)
			{
				LoadFullDbsTableToRam();
			}
			return;
		}

		//===================================================
		//===================================================
		public DataView FindUser(string searchString)
		{
			// Blank input gives an empty view through the always-false filter "0 = 1" and turns
			// the cache off, so the next search starts fresh.
			if(searchString.Trim() == string.Empty) 
			{
				m_view = m_tbl.DefaultView;
				m_view.RowFilter = "0 = 1";
				this.ViewNumOfUsersFound = 0;
				cachedSearch.SetCacheOff();
				return m_view;
			}
			//-------------------------------------------
			string szRowFilter = string.Empty;
			string szSingleSearchItem = string.Empty;

			// Words are joined with AND and each word may match any searchable column. Example:
			// words jo and sm over columns A and B give ((A Like 'pre jo post') OR (B Like ...))
			// AND ((A Like ...sm...) OR (B Like ...)), with pre and post from each column's
			// config.
			string[] searchItems = SplitCriteria(searchString);

			int           numOfCols = 0;
			LocalDbConfig.TblColumnsConfig.TblColInfoItem[] searchableCols = 
				LocalDbConfig.Inst.tblColumnsConfig.GetSearchableColsList(ref numOfCols);


			int searchItemsIdx;
			int colIdx;
			for(searchItemsIdx = 0; searchItemsIdx < searchItems.Length; searchItemsIdx++) 
			{
				szSingleSearchItem = string.Empty;
				for(colIdx = 0; colIdx < numOfCols; colIdx++) 
				{
				
					// Single quotes are doubled so a word like O'Neil stays inside the string
					// literal.
					szSingleSearchItem += 	
						"(" +
						searchableCols[colIdx].dbsColName 	+ 
						" Like '" +
						searchableCols[colIdx].preSearchMethod +
						searchItems[searchItemsIdx].Replace("'", "''") + 
						searchableCols[colIdx].postSearchMethod + 
						"')";

					if(colIdx < numOfCols - 1) 
					{
						szSingleSearchItem += " OR ";
					}
				}
              
				// Empty only when there are no searchable columns; then the word adds nothing to
				// the filter.
				if(szSingleSearchItem != string.Empty)
				{
					szRowFilter += "(" + szSingleSearchItem + ")";
                    
					if(searchItemsIdx < searchItems.Length - 1) 
					{
						szRowFilter += " AND ";
					}
				}
			}

			// With no searchable column nothing can match; the filter must still be valid.
			if(szRowFilter == string.Empty)
			{
				szRowFilter = "0 = 1";
			}

			// Optional registry rule: keep only users with a non-empty Phone not containing
			// DELETE, or a non-empty Mobile. Appended with AND, it narrows every branch below.
			if(AppReg.Instance.SiSearchResultIncludePhone == 1)
			{
				szRowFilter += " AND (((Phone <> '') AND (Phone not like '%DELETE%')) OR (Mobile <> ''))";
			}
      
			// RAM mode: the filter runs entirely on the in-memory table, reloaded first if the
			// foreground file changed.
			if(m_DbsUseRamCachedDataTable == true)
			{
				if(IsLoadFullDbsTableToRamNeeded() == true)
				{
					LoadFullDbsTableToRam();
				}
				m_view.Sort      = szSortByField;
				m_view.RowFilter = szRowFilter;;
			}
			else
			{
				// True only when the last query's rows are known to include every match of the new
				// text; the view is then refiltered without touching the database.
				if(cachedSearch.UseCache(searchString) == true)
				{
					m_view.Sort      = szSortByField;
					m_view.RowFilter = szRowFilter;
				}
				else
				{
					// The row limit grows with text length: 1 char gives TOP 40, 3 chars TOP 200,
					// 8 or more TOP 50000. ExecuteSQL1 replaces m_view with the query result, so
					// its return value is not needed.
					int apprIntSearchLimit4TOPCount = cachedSearch.searchStrLen2TOP(searchString);
					string TopStrHead = " TOP " + apprIntSearchLimit4TOPCount.ToString() + " * ";

					string srchStr = "SELECT" + TopStrHead + "FROM TBL_Users WHERE " + szRowFilter;
					ExecuteSQL1(srchStr, SQLType.Select);
					m_view.Sort = szSortByField;
				}
				// Checks the row count against the threshold set above so the next search can
				// decide whether refiltering is enough.
				cachedSearch.UpdateCacheState(m_view.Count, searchString);
			}
					
			// In query mode the count cannot exceed the TOP used.
			this.ViewNumOfUsersFound = m_view.Count;
        
			return m_view;
		}

       
		//===============================================================
		//===============================================================
		private DataTable ExecuteSQL1(string expression, SQLType sqlType)
		{
			// Opens a foreground connection for this one statement and closes it at the end, so
			// each call reconnects. A Select in RAM mode fills a new table and returns it without
			// touching m_view; a Select otherwise loads rows through a reader with Upsert and
			// points m_view at the result; any other type runs as a non-query and returns null.
			OleDbConnection conn =null;
			bool 			DbsWasSwapped = false;
			conn = OpenForegroundConnection(ref DbsWasSwapped);

			DataTable t = null;
			OleDbCommand myCommand = conn.CreateCommand();
			myCommand.CommandType = CommandType.Text;
			myCommand.CommandText = expression;
		
			if(sqlType == SQLType.Select)
			{   
				if(m_DbsUseRamCachedDataTable == true)
				{
					OleDbDataAdapter da = new OleDbDataAdapter();
					da.AcceptChangesDuringFill = true;
					da.SelectCommand = myCommand;
					t = new DataTable("TBL_Users");
					{
						// FillSchema before Fill copies column definitions from the source, such
						// as types and key information, into the new table.
						da.FillSchema(t, SchemaType.Source);
						da.Fill(t);
					}
					da.Dispose();
					da = null;
				}
				else
				{
					OleDbDataReader reader = myCommand.ExecuteReader();
					t = new DataTable("TBL_Users");
					t.Load(reader, LoadOption.Upsert);

					m_view = t.DefaultView;
					reader.Close();
					reader.Dispose();
					reader = null;	
				}
			}
			else
			{
				myCommand.ExecuteNonQuery();				
			}
          
			myCommand.Dispose();
			myCommand = null;

			CloseConnection();

			return t;
		}

		/// <summary>
		/// Splits on spaces and drops empties: "  jo   sm " gives jo and sm.
		/// </summary>
		private string [] SplitCriteria(string criteria)
		{
			return (criteria.Trim().Split(
				new string[] {" "},
				StringSplitOptions.RemoveEmptyEntries));
		}

		public int TopNum
		{
			get 
			{
				// In query mode reports the TOP of the last query; RAM mode uses no TOP, so a
				// fixed 500000 is returned.
				if(m_DbsUseRamCachedDataTable != true && this.cachedSearch != null)
				{
					return cachedSearch.TOP;
				}
				return 500000;
			}
		}

		//=========================================================
		//=========================================================
		public class CachedSearch
		{
			//---------------------------------------------
			private int  m_lastSearchStrLength = 0;
			/// <summary>
			/// On when the last query returned fewer rows than its TOP, so its result held every
			/// match and later searches may refilter it.
			/// </summary>
			private bool m_bSearchCacheActive  = false;
			private string m_lastSearchStr = string.Empty; 
          
			/// <summary>
			/// Set to TOP minus one by searchStrLen2TOP; the current value starts equal and, once
			/// the cache turns on, drops to the row count found.
			/// </summary>
			private int m_maxRecordsToUseCachedResults      = 1000000;
			private int m_currentMaxRecordsToUseCachedResults= 1000000;
			private int m_TOP                               = 1000 ;

			/// <summary>
			/// Texts whose matches are known to lie in the cached result; m_searchStrIdx -1 means
			/// empty, and at most 68 entries are kept because AddSearchStrings stops at index 67.
			/// </summary>
			private string[] m_SearchStrings = new string [70] ;
			private int			m_searchStrIdx   = -1; 
			//---------------------------------------------

			//---------------------------------------------
			public CachedSearch(int maxRecordsToUseCachedResults) 
			{
				this.m_maxRecordsToUseCachedResults   = maxRecordsToUseCachedResults;
				this.m_currentMaxRecordsToUseCachedResults  = maxRecordsToUseCachedResults;
				this.m_TOP                            = maxRecordsToUseCachedResults+1 ;  
			}

			//---------------------------------------------
			// TopNumRecords
			//---------------------------------------------
			public int TOP
			{
				get
				{
					return m_TOP;
				}
			}
			//---------------------------------------------
			// assign Topnumrecords
			//---------------------------------------------
			public int searchStrLen2TOP(string searchString)
			{
				// Index is the text length clamped to the last entry: length 4 gives 500, length
				// 12 gives 50000. Thresholds sit one below TOP, so a count equal to TOP, where the
				// query may have been cut off, never turns the cache on.
				int[] topBySearchLen = 
					{   20, 40, 100, 200, 
						500,
						1000, 
						4000, 
						10000,
						50000
					};
				m_TOP                                = 
					topBySearchLen[Math.Min(searchString.Length, topBySearchLen.Length-1)];
				m_currentMaxRecordsToUseCachedResults      = m_TOP - 1;
				m_maxRecordsToUseCachedResults             = m_TOP - 1;
				return m_TOP;
			}    
			//---------------------------------------------
			// Determine if Cache can be used for searching
			//---------------------------------------------
			public bool UseCache(string szSerach)
			{
				int currentNumOfChars   = szSerach.Length;
				// True when the new string is shorter than the last one; a shorter query can only
				// reuse the cache if that exact string was stored earlier, and a longer one only if
				// it extends the last one.
				bool bShrinkingLen  = (currentNumOfChars < m_lastSearchStrLength);
				bool bReturn              = false;

				if (bShrinkingLen == true) 
				{
					if(m_searchStrIdx >= 0)
					{
						int i;
						// Shorter text reuses the cache only if this exact text is in the history,
						// as when going back from abcde to abcd after both were recorded.
						for(i = 0; i <= m_searchStrIdx ; i++)
						{
							if(m_SearchStrings[i].CompareTo(szSerach)==0)
							{
								bReturn = true;
								break;
							}
						}
					}
					if(bReturn == false)
					{
						this.SetCacheOff();
					}
				}
				else if (szSerach.StartsWith(m_lastSearchStr, StringComparison.Ordinal))
				{
					// Extending or repeating the last text reuses the result only while the cache
					// is on.
					bReturn = this.m_bSearchCacheActive;
				}
				else
				{
					this.SetCacheOff();
				}
				// Stored even when the cache turns off, so the next call compares against this
				// length.
				m_lastSearchStrLength = currentNumOfChars;

				return bReturn;
			}
			//---------------------------------------------
			// UpdateCacheState
			//---------------------------------------------
			public void UpdateCacheState(int foundNumOfUsers, string searchString)
			{
				//----------------------------------
				if
				(
					foundNumOfUsers       > 0
					&& foundNumOfUsers    <= m_currentMaxRecordsToUseCachedResults
				)
				{
					// Reached only when rows were found and no more than the current threshold.
					// Example: threshold 199, cache off, 50 rows for abc give threshold 50, cache
					// on, history [abc]; then 10 rows for abcde add both abcd and abcde.
					int currentNumOfChars = -1;
					int lastNumOfChars    = -1;

					bool bNonOneCharAdded = false ;
					if(IsCacheOff() == true)	// Original search without help
					{
						m_currentMaxRecordsToUseCachedResults = foundNumOfUsers ;
						m_bSearchCacheActive = true;
					}
					else
					{
						currentNumOfChars = searchString.Length;
						lastNumOfChars    = m_lastSearchStr.Length;
						// When more than one char was added, each intermediate prefix is recorded
						// so going back one char at a time still finds a match in UseCache.
						bNonOneCharAdded  = currentNumOfChars > lastNumOfChars + 1;
						if(bNonOneCharAdded == true)
						{
							string szPrefix = m_lastSearchStr;
							for(int i = lastNumOfChars; i < currentNumOfChars; i++)
							{
								szPrefix += searchString[i];
								AddSearchStrings(szPrefix);
							}
						}
					}
					if(bNonOneCharAdded == false)
					{
						AddSearchStrings(searchString);
					}
				}
				else // foundNumOfUsers is Zero OR foundNumOfUsers > min
				{
					// Zero or too many rows turn the cache off; the text is still stored below.
					SetCacheOff();
				}
				m_lastSearchStr = searchString; 
				return ;
			}
			//---------------------------------------------
			// IsCacheOff
			//---------------------------------------------
			public bool IsCacheOff() 
			{
				return !m_bSearchCacheActive;
			}
			//---------------------------------------------
			// IsCacheOn
			//---------------------------------------------
			public bool IsCacheOn() 
			{
				return m_bSearchCacheActive;
			}
			//---------------------------------------------
			// SetCacheOff
			//---------------------------------------------
			public void SetCacheOff() 
			{
				// Clears the history and restores the threshold last set by searchStrLen2TOP.
				m_bSearchCacheActive = false;
				m_searchStrIdx       = -1;
				m_currentMaxRecordsToUseCachedResults = m_maxRecordsToUseCachedResults;
				return ;
			}
			//---------------------------------------------
			// AddSearchStrings
			//---------------------------------------------
			public void AddSearchStrings(string szSearch)
			{
				// Ignores duplicates; once 68 entries are stored, further texts are dropped
				// without notice.
				if(m_searchStrIdx >= 0)
				{
					int i;
					for(i = 0; i <= m_searchStrIdx ; i++)
					{
						if(m_SearchStrings[i].CompareTo(szSearch) == 0)
						{
							return;
						}
					}
				}

				if(m_searchStrIdx >= -1 && m_searchStrIdx < m_SearchStrings.GetUpperBound(0)-2) 
				{
					m_SearchStrings[++m_searchStrIdx] = szSearch;
				}
				
			}
		}

		//----------------------------------------------------------------
		//----------------------------------------------------------------
		//Synchronizer DBS Thread
		//----------------------------------------------------------------
		public delegate void SyncDelegateProgress(Form sender, string message, int percent, bool isFinished, Exception exc);
		public delegate bool SyncDelegate();

	}
}
