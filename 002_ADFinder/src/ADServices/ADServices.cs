/*
 * Finds the current Windows user's Active Directory entry and reads or writes its attributes.
 * GetCurrentUser builds LDAP filters and hands each one to GetUser, which binds through
 * GetDirectoryObject and runs a subtree FindOne. When no path is given, GetDirectoryObject falls
 * back to the domain root read from rootDSE. GetCurrentUserProperties and SetUserInfo then work on
 * the SearchResult that GetCurrentUser returns. All state is static: the bind credentials set by
 * SetUserAndPassword, the base filter, the last cn found (also written to AppReg so the next run
 * tries it first) and the last error text, which several failing paths overwrite.
 */
using System;
using System.DirectoryServices;
using System.IO;
using System.Text;
using System.Windows.Forms;

using ADFinder.ADServices;

namespace ADFinder.ADServices
{
	class ADServices
	{
		#region fields
		/// <summary>
		/// Credentials for a secure bind, used only when a caller passes true for the password
		/// flag; both stay null until SetUserAndPassword succeeds.
		/// </summary>
		static string m_ADUserId = null;
		static string m_ADPassword = null;
		static bool m_bUsePassword = false;
		#endregion
		static string m_lastErrorMsg = string.Empty;
		
		static string m_AD_UserName_CN = string.Empty;
		/// <summary>
		/// Base filter terms that GetCurrentUser splices inside the (&amp; ... ) it builds around
		/// each search, so a value set through SearchFilterPath lands in that same spot.
		/// </summary>
		static string m_searchFilterPath = "(objectCategory=user)(objectClass=person)";

		public static bool SetUserAndPassword(string userId, string password)
		{
			// If either argument is null, any earlier credentials stay in place and false is
			// returned.
			if (userId != null && password != null)
			{
				m_ADUserId = userId;
				m_ADPassword = password;
				m_bUsePassword = true;
				return true;
			}
			return false;
		}

		public ADServices()
		{
		}
		
		public DictionaryStringList GetUserProperties(string adPath, bool bPasswordRequired, ref SearchResult sr )
		{
			 return GetCurrentUserProperties(adPath, null, bPasswordRequired, ref sr);
		}

		public static DictionaryStringList GetCurrentUserProperties(string adPath, DictionaryStringList PropertiesToSearchList, bool bPasswordRequired, ref SearchResult sr ) // GetUserProperties
		{
			DictionaryStringList rtnList = null;
			try
			{
				sr = GetCurrentUser(adPath, PropertiesToSearchList, bPasswordRequired);
				// Update Active Directory only for these properties in PropertiesToSearchList:
				
				if (sr != null && PropertiesToSearchList != null)
				{
					//User is a user so need to mod the ldap object
					DirectoryEntry de = sr.GetDirectoryEntry();
					bool bChanged = false;
					// Each requested attribute that the entry lacks is given a single space and
					// committed on its own; a failed commit is only logged, so the loop goes on
					// with the next name.
					foreach(string propertyName in PropertiesToSearchList.Keys) 
					{
						if ( ! de.Properties.Contains(propertyName))
						{
							bChanged = true;
							de.Properties[propertyName].Add(" ");
							try 
							{
								de.CommitChanges(); 
							}
							catch (Exception ex) 
							{
								AppLogger.LogMsgErr1("ADServices.cs: GetCurrentUserProperties: de.CommitChanges() Exception: " + ex.Message.ToString() );
							}
						}
					}
					if (bChanged)
					{
						sr = GetCurrentUser(adPath, PropertiesToSearchList, bPasswordRequired); //We must reissue GetCurrentUser in order to get an updated SearchResult object
					}
				}
				if (sr != null)
				{

					rtnList = new DictionaryStringList();
					foreach(string propertyName in sr.Properties.PropertyNames) 
					{
						// Only the first value of each attribute is kept, so a multi-valued
						// attribute comes back as just one string.
						rtnList.Add(propertyName, sr.Properties[propertyName][0].ToString());
					}
				}
			}
			catch (Exception ex) 
			{
				AppLogger.LogMsgErr1("ADServices.cs: GetCurrentUserProperties: Exception: " + ex.Message.ToString() );
				m_lastErrorMsg = ex.Message;
			}
			return rtnList;
		}

		/// <summary>
		/// The search loop advances with ++, so the members must keep this order with Ouit last;
		/// after the wildcard step the increment lands on Ouit and ends the loop.
		/// </summary>
		private enum TypeSearchState
		{
			ByPreviousFound_CN,
			ByCoreId,
			ByWildCard_CN,
			Ouit
		}

		private static DirectoryEntry GetDirectoryObject(string szADPath, bool bUsePassword)
		{
			DirectoryEntry de = null;

			if (szADPath == null)
			{
				// create a szADPath to default domain root
				string sysPath = string.Empty;
				if (!GetDefaultAdPath(ref sysPath))
				{
					return null; 
				}
				szADPath = sysPath;
			}
			if (bUsePassword)
			{
				de = new DirectoryEntry(szADPath, m_ADUserId, m_ADPassword, AuthenticationTypes.Secure);
			}
			else
			{
				de = new DirectoryEntry(szADPath);
			}
			return de;
		}

		/// <summary>
		/// Escapes the LDAP filter metacharacters as hex pairs, so parentheses, backslashes and
		/// asterisks in a name are matched as characters rather than read as filter syntax; e.g.
		/// a(b)* becomes a\28b\29\2a, or a\28b\29* when keepWildcards is true.
		/// </summary>
		private static string EscapeLdapFilterValue(string value, bool keepWildcards)
		{
			StringBuilder sb = new StringBuilder();
			foreach (char c in value)
			{
				switch (c)
				{
					case '\\': sb.Append("\\5c"); break;
					case '*': sb.Append(keepWildcards ? "*" : "\\2a"); break;
					case '(': sb.Append("\\28"); break;
					case ')': sb.Append("\\29"); break;
					case '\0': sb.Append("\\00"); break;
					default: sb.Append(c); break;
				}
			}
			return sb.ToString();
		}

		/// <summary>
		/// Tries up to three searches in order: the cn cached in AppReg, then the Windows login
		/// name as samaccountname, then a wildcard cn match. It returns the last result found, or
		/// null; a wildcard match is kept only when its samaccountname is the login name.
		/// </summary>
		public static SearchResult GetCurrentUser(string adPath, DictionaryStringList PropertiesList, bool bPasswordRequired)
		{
			SearchResult findUser = null;
			try
			{
				string loginCoreId = System.Environment.UserName;
				string loginCN = AppReg.Instance.AD_UserName_CN;
				TypeSearchState eSearchState = TypeSearchState.ByPreviousFound_CN;

				string sysFilter = String.Empty;

				// Each pass builds one filter and runs one search; a state whose input is empty
				// jumps to the next state with continue, which skips the search for that pass.
				while (eSearchState != TypeSearchState.Ouit)
				{
					switch (eSearchState)
					{
						case TypeSearchState.ByPreviousFound_CN:
							if (loginCN.Length > 0)
							{
								// If this cached-cn search finds nothing, loginCN keeps the cached
								// cn, and the wildcard step later reuses it as its pattern instead
								// of *UserName*.
								sysFilter = "(&" + m_searchFilterPath + "(cn=" + EscapeLdapFilterValue(loginCN, false) + "))";
							}
							else{
								eSearchState = TypeSearchState.ByCoreId;
								continue;
							}
							break;
						case TypeSearchState.ByCoreId:
							if (loginCoreId.Length > 0)
							{
								sysFilter = "(&" + m_searchFilterPath + "(samaccountname=" + EscapeLdapFilterValue(loginCoreId, false) + "))";
							}
							else{
								eSearchState = TypeSearchState.ByWildCard_CN;
								continue;
							}
							break;
						case TypeSearchState.ByWildCard_CN:
							// E.g. login name jdoe with no cn left gives
							// (&(objectCategory=user)(objectClass=person)(objectClass=user)(cn=*jdoe*));
							// the asterisks survive because keepWildcards is true.
							if (loginCN.Length == 0) loginCN = "*"+System.Environment.UserName+"*";
							sysFilter = "(&" + m_searchFilterPath + "(objectClass=user)(cn=" + EscapeLdapFilterValue(loginCN, true) + "))";
							break;
						case TypeSearchState.Ouit:
							break;
					}
					findUser = GetUser(adPath, sysFilter, PropertiesList, bPasswordRequired);
					// A wildcard match whose samaccountname is not the login name is another
					// person's entry: it is neither returned nor cached.
					if (findUser != null && eSearchState == TypeSearchState.ByWildCard_CN &&
						!(findUser.Properties.Contains("samaccountname") && loginCoreId.Equals(findUser.Properties["samaccountname"][0].ToString())))
						findUser = null;
					if (findUser != null)
					{
						if (findUser.Properties.Contains("samaccountname"))
						{
							string tryLoginCoreID = findUser.Properties["samaccountname"][0].ToString();
							if (tryLoginCoreID != null && loginCoreId.Equals(tryLoginCoreID))
							{
								eSearchState = TypeSearchState.Ouit;
							}
						}
						// Any other result carrying a cn also ends the search and caches that cn,
						// even when samaccountname did not match.
						if (findUser.Properties.Contains("cn") && findUser.Properties["cn"][0] != null)
						{
							m_AD_UserName_CN = findUser.Properties["cn"][0].ToString();
							AppReg.Instance.AD_UserName_CN = m_AD_UserName_CN;
							eSearchState = TypeSearchState.Ouit;
						}

						// Reached only by a result with neither a matching samaccountname nor a
						// cn; the cached cn is cleared here and in AppReg, so later steps and
						// later runs fall back to the login name.
						if (eSearchState != TypeSearchState.Ouit)
						{
							loginCN = String.Empty;
							AppReg.Instance.AD_UserName_CN = "";
						}
					}
					if (eSearchState != TypeSearchState.Ouit) eSearchState++;
				}
			}
			catch(Exception ex){
				// Any exception, including one raised while reading AppReg, skips all remaining
				// steps and returns null.
				AppLogger.LogMsgErr1("ADServices.cs: GetCurrentUser(): Exception: " + ex.Message.ToString() );
				findUser = null;
			}
			return findUser;
		}
		
		/// <summary>
		/// Writes each value with its own commit, so one failure does not block the rest. An empty
		/// string is stored as a single space. Every field that could not be written is reported.
		/// </summary>
		public static bool SetUserInfo(SearchResult sr, DictionaryStringList propertiesList)
		{
			bool bUpdated = true;
			string szErrorMessage = string.Empty;
			DictionaryStringList unChgedPropertyList = new DictionaryStringList();

			// With a null sr nothing is written, no message is shown, and true is returned.
			if (sr != null)
			{
				DirectoryEntry de = sr.GetDirectoryEntry();
				foreach (string key in propertiesList.Keys )
				{
					string val = propertiesList[key];
					if (val.Equals("")){
						val = " ";
					}
					
					try{
						de.Properties[key].Value = val;
						de.CommitChanges();
					}
					catch(Exception ex){
						// Every field that could not be written or cleared is reported.
						szErrorMessage = ex.Message;
						// This records the value the field was to take.
						unChgedPropertyList.Add(key, de.Properties[key].Value.ToString());
						bUpdated = false;
						// The rejected change is dropped from the entry, so it is not sent again
						// with the next field.
						de.RefreshCache();
					}
				}
			}
			string screenPad;
			if ( ! bUpdated )
			{
				m_lastErrorMsg = "Error Submit User info. " + szErrorMessage;
				string fields = string.Empty;
				foreach (string key in unChgedPropertyList.Keys)
				{
					// For a four-letter key such as mail, PadRight(32) yields mail plus 28 spaces,
					// then a tab, before the colon.
					screenPad = key.PadRight(36 - key.Length, ' ') + "\t";
					fields = fields + screenPad + ": " + unChgedPropertyList[key] + "\r\n";
				}
				MessageBox.Show("Error: Submitting User info.\r\n\r\n" + szErrorMessage +  "\r\n Failed to change the following fields :\r\n" + fields, "Updating Active Directory User info Failed                     ", MessageBoxButtons.OK, MessageBoxIcon.Hand);
			} 
			return bUpdated;
		}

		public static SearchResult GetUser(string adPath, string adSearchFilter, DictionaryStringList PropertiesList, bool bUsePassword) // GetUser
		{
			// Cleared first, so after a successful search LastErrorMsg is empty; a not-found
			// result and a search exception each set their own text.
			m_lastErrorMsg = "";
			DirectoryEntry de = GetDirectoryObject(adPath, bUsePassword);
			if (de == null) return null;

			DirectorySearcher deSearcher = new DirectorySearcher();
			deSearcher.SearchRoot = de;
			deSearcher.Filter = adSearchFilter;
			// With no list, PropertiesToLoad stays empty and the search returns all of the entry's
			// attributes.
			if (PropertiesList != null)
			{
				foreach (string key in PropertiesList.Keys)
				{
					deSearcher.PropertiesToLoad.Add(key);
				}
				// samaccountname and cn are always loaded because GetCurrentUser tests both to
				// decide whether a match ends its search.
				if (!deSearcher.PropertiesToLoad.Contains("samaccountname")) deSearcher.PropertiesToLoad.Add("samaccountname");
				if (!deSearcher.PropertiesToLoad.Contains("cn")) deSearcher.PropertiesToLoad.Add("cn");
				deSearcher.PropertyNamesOnly = false;
			}
			// The server may spend at most 180 seconds on the search.
			deSearcher.ServerTimeLimit = new TimeSpan(0,0,180);
			deSearcher.SearchScope = SearchScope.Subtree;

			try
			{
				// FindOne returns only the first match anywhere in the subtree below the search
				// root.
				SearchResult rtnUser = deSearcher.FindOne();
				if (rtnUser == null) {
					m_lastErrorMsg = "User Not Found";
					return null;
				}
				return rtnUser;
			}
			catch (Exception e)
			{
				m_lastErrorMsg = "Error Finding User: " + e.Message;
			}
			return null;
		}

		/// <summary>
		/// cn of the last user found by GetCurrentUser in this process; empty until one is found.
		/// </summary>
		public static string AD_UserName_CN 
		{ 
			get 
			{
				return m_AD_UserName_CN; 
			}
		}

		public static String LastErrorMsg 
		{ 
			get 
			{
				return m_lastErrorMsg; 
			}
			set
			{
				m_lastErrorMsg = value;
			}
		}
		
		public static String SearchFilterPath 
		{ 
			get 
			{
				return m_searchFilterPath; 
			}
			set
			{
				m_searchFilterPath = value;
			}
		}
		
		public static bool GetDefaultDomainName (ref string szDomainName) //GetLocalDomainName
		{
		    szDomainName = null;
		    try
		    {
		        DirectoryEntry rootDSE = new DirectoryEntry("LDAP://rootDSE");
		        // defaultNamingContext holds the domain's distinguished name; a missing value
		        // throws on ToString and is reported as false like any other failure.
		        szDomainName = rootDSE.Properties["defaultNamingContext"].Value.ToString();
	            if (szDomainName.Trim() == string.Empty)
	            {
	                return false;
	            }
		    }            	
		    catch (Exception e)
		    {
	           	e.Message.ToString(); 
		        return false;
		    }
		    return true;
		}

		private static string GetLDAPConnString(string szDomainName)
		{
		    return "LDAP://" + szDomainName;
			
		}


		public static bool GetDefaultAdPath(ref string szDefaultAdPath)
		{
			bool bResult = false;
			// The same string carries the domain name and is then overwritten with the LDAP path;
			// on failure it may be left null or holding the blank name.
			if (GetDefaultDomainName(ref szDefaultAdPath))
			{
				szDefaultAdPath = GetLDAPConnString(szDefaultAdPath);
				bResult = (szDefaultAdPath != null);
			}
			return bResult;
		}
	}
}
