/*
 * Keeps display, search, column-width and timing settings in a static Hashtable that is backed by
 * one registry key under HKEY_CURRENT_USER or HKEY_LOCAL_MACHINE, chosen by appSettings. The
 * static constructor first fills the table with defaults. It then opens or creates the key, and
 * wipes and rewrites the key when its stored product version differs from the running one. Last,
 * it overlays integer values found in the registry. Each getter converts its table entry with
 * Convert.ToInt32, and each setter goes through SetKeyValue, which writes the registry first and
 * the table second.
 */
using System;
using System.Data;

using System.Collections;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Configuration;

namespace ADFinder
{
	/// <summary>
	/// Every member is static, so the settings are shared across the process and are loaded once,
	/// on first use of any member.
	/// </summary>
	public class FinderRegistry
	{
        /// <summary>
        /// Subkey path relative to the chosen root; the version check in the static constructor
        /// deletes this whole tree, including anything stored beneath it.
        /// </summary>
        private const string APP_REGISTERY_HIVE = "Software\\CorporateDirectory";
        /// <summary>
        /// One handle shared by every setter and by LoadValues; it is null when the key could not
        /// be opened or created, and then every setter throws ApplicationException.
        /// </summary>
        private static RegistryKey regKey;
        /// <summary>
        /// Maps setting name to value; entries start as boxed ints (UI_WIDTH_FORM as a string) and
        /// become strings once SetKeyValue writes them, and getters rely on Convert.ToInt32
        /// accepting both.
        /// </summary>
        private static Hashtable hTable;
        private static string[] Keys = null;

        // The SI_SEARCH_METHOD_* values: names default to starts-with, the other fields to contains.
        public const int SiSearchMethod_LookFor_StartsWith = 1;
        public const int SiSearchMethod_LookFor_Contains = 2;
        /// <summary>
        /// No default in SetDefaultValue uses this value; it can only arrive through a setter or a
        /// registry value of 3 read by LoadValues.
        /// </summary>
        public const int SiSearchMethod_LookFor_Exact = 3;

        #region Registry Settings

        #region Registry Configuraion Property
        ///////////////////////////REGISTRY_CONIG_BEGIN//////////////////

        public static int UiShow_Name
        {
            // Every getter follows this pattern: a stored "1" and a default 1 both give 1, and a
            // non-numeric string throws FormatException.
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_NAME"]);
            }
            // Every setter follows this pattern: the int is stored as its decimal string, and a
            // registry failure surfaces as ApplicationException with the table left unchanged.
            set
            {
                SetKeyValue("UI_SHOW_NAME", value.ToString());
            }
        }

        public static int UiShow_Surname
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_SURNAME"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_SURNAME", value.ToString());
            }
        }
        
        public static int UiShow_Phone
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_PHONE"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_PHONE", value.ToString());
            }
        }

        public static int UiShow_Email
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_EMAIL"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_EMAIL", value.ToString());
            } 
        }
    

        public static int UiShow_Mobile
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_MOBILE"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_MOBILE", value.ToString());
            }

        }

        public static int UiShow_Office
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_OFFICE"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_OFFICE", value.ToString());
            }
        }

        public static int UiShow_Fax
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_FAX"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_FAX", value.ToString());
            }
        }


        public static int UiShow_Department
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_DEPARTMENT"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_DEPARTMENT", value.ToString());
            }
        }
        public static int UiShow_Title
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_TITLE"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_TITLE", value.ToString());
            }
        }
        public static int UiShow_Notes
        {
            get
            {
                return Convert.ToInt32(hTable["UI_SHOW_NOTES"]);
            }
            set
            {
                SetKeyValue("UI_SHOW_NOTES", value.ToString());
            }
        }

        /// <summary>
        /// The SiSearchBy_* defaults are 1 for name, surname, phone, mobile, e-mail, department and
        /// title, and 0 for fax, office and notes.
        /// </summary>
        public static int SiSearchBy_Name
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_NAME"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_NAME", value.ToString());
            }
        }

        public static int SiSearchBy_Surname
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_SURNAME"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_SURNAME", value.ToString());
            }
        }

        public static int SiSearchBy_Phone
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_PHONE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_PHONE", value.ToString());
            }
        }

        public static int SiSearchBy_Email
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_EMAIL"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_EMAIL", value.ToString());
            }
        }

        public static int SiSearchBy_Mobile
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_MOBILE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_MOBILE", value.ToString());
            }
        }

        public static int SiSearchBy_Office
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_OFFICE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_OFFICE", value.ToString());
            }
        }

        public static int SiSearchBy_Fax
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_FAX"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_FAX", value.ToString());
            }
        }

        public static int SiSearchBy_Department
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_DEPARTMENT"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_DEPARTMENT", value.ToString());
            }
        }
        public static int SiSearchBy_Title
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_TITLE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_TITLE", value.ToString());
            }
        }
        public static int SiSearchBy_Notes
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_NOTES"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_NOTES", value.ToString());
            }
        }

        public static int SiSearchResultIncludePhone
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_RESULT_INCLUDE_PHONE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_RESULT_INCLUDE_PHONE", value.ToString());
            }
        }

        /// <summary>
        /// Holds one of the SiSearchMethod_LookFor_* constants; the setter stores any int without
        /// checking that it lies from 1 to 3.
        /// </summary>
        public static int SiSearchMethod_Name
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_NAME"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_NAME", value.ToString());
            }
        }
        public static int SiSearchMethod_Surname
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_SURNAME"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_SURNAME", value.ToString());
            }
        }
        public static int SiSearchMethod_Phone
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_PHONE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_PHONE", value.ToString());
            }
        }
        public static int SiSearchMethod_Email
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_EMAIL"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_EMAIL", value.ToString());
            }
        }
        public static int SiSearchMethod_Mobile
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_MOBILE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_MOBILE", value.ToString());
            }
        }
        public static int SiSearchMethod_Office
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_OFFICE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_OFFICE", value.ToString());
            }
        }
        public static int SiSearchMethod_Fax
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_FAX"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_FAX", value.ToString());
            }
        }
        public static int SiSearchMethod_Department
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_DEPARTMENT"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_DEPARTMENT", value.ToString());
            }
        }
        public static int SiSearchMethod_Title
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_TITLE"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_TITLE", value.ToString());
            }
        }

        public static int SiSearchMethod_Notes
        {
            get
            {
                return Convert.ToInt32(hTable["SI_SEARCH_METHOD_NOTES"]);
            }
            set
            {
                SetKeyValue("SI_SEARCH_METHOD_NOTES", value.ToString());
            }
        }

        public static int DbsUseRamCachedDataTable
        {
            get
            {
                return Convert.ToInt32(hTable["DBS_USE_RAM_CACHED_DATA_TABLE"]);
            }
            set
            {
                SetKeyValue("DBS_USE_RAM_CACHED_DATA_TABLE", value.ToString());
            }
        }

        public static int DbsSelectTOPNumber
        {
            get
            {
                return Convert.ToInt32(hTable["DBS_USER_SEARCH_SELECT_TOP_NUMBER"]);
            }
            set
            {
                SetKeyValue("DBS_USER_SEARCH_SELECT_TOP_NUMBER", value.ToString());
            }
        }

        /// <summary>
        /// The default is the integer value of Common.FormSize.Normal, kept as a string, so this
        /// getter converts from text even before anything is saved.
        /// </summary>
        public static int FormWidth
        { 
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_FORM"]);
            }
            set
            {
                SetKeyValue("UI_WIDTH_FORM", value.ToString());
            }
        }

        /// <summary>
        /// The width properties have no setter; their values change only through SaveColumnSize,
        /// whose column name must upper-case to the suffix used here, e.g. "FirstName" becomes
        /// UI_WIDTH_FIRSTNAME.
        /// </summary>
        public static int FnameWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_FIRSTNAME"]);
            }
        }

        public static int LnameWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_LASTNAME"]);
            }
        }

        public static int PhoneWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_PHONE"]);
            }
        }

        public static int eMailWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_EMAIL"]);
            }
        }

        public static int OfficeWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_OFFICE"]);
            }
        }

        public static int DepartmentWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_DEPARTMENT"]);
            }
        }

        public static int TitleWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_TITLE"]);
            }
        }

        public static int NotesWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_NOTES"]);
            }
        }

        public static int MobileWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_MOBILE"]);
            }
        }

        public static int FaxWidth
        {
            get
            {
                return Convert.ToInt32(hTable["UI_WIDTH_FAX"]);
            }
        }

        public static int Sync_Interval
        {
            get
            {
                return Convert.ToInt32(hTable["SYNC_INTERVAL"]);
            }
            set
            {
                SetKeyValue("SYNC_INTERVAL", value.ToString());
            }
        }
		
		public static int HideFormFadingTimeout
		{
			get
			{
				return Convert.ToInt32(hTable["HIDE_FORM_FADING_TIMEOUT"]);
			}
			set
			{
				SetKeyValue("HIDE_FORM_FADING_TIMEOUT",value.ToString());
			}
		}

        /// <summary>
        /// Writes each appSettings key and its value to the console, one line per key.
        /// </summary>
        private static void ShowConfig()
        {
            foreach(string key in ConfigurationManager.AppSettings)
            {   
                string value = ConfigurationManager.AppSettings[key];
                Console.WriteLine("Key: {0}, Value: {1}", key, value);
            }
        }
       
        /// <summary>
        /// Selects the root hive used for opening, creating and deleting the key alike.
        /// </summary>
        private static bool m_bCurrentUser = true;
        /// <summary>
        /// Order matters: defaults must be in hTable before SetDefaultValueInRegistry copies them
        /// and before LoadValues, which overwrites only keys already present.
        /// </summary>
        static FinderRegistry()
        {
            hTable = new Hashtable();

            // REGISTRY_HIVE must exist in appSettings, because CompareTo is called on the value
            // and a null there makes the type fail to initialize; only the exact text CURRENT_USER
            // selects HKEY_CURRENT_USER, and any other value selects HKEY_LOCAL_MACHINE.
            string strRegHive = ConfigurationManager.AppSettings["REGISTRY_HIVE"];
            m_bCurrentUser = strRegHive.CompareTo("CURRENT_USER") == 0;

            SetDefaultValue();

            // A hive the user may not write (HKEY_LOCAL_MACHINE without admin rights) leaves
            // regKey null, and the defaults are used.
            try { regKey = RegOpenSubKey(APP_REGISTERY_HIVE,true); }
            catch (System.Exception) { regKey = null; }
            
            // Starts true, so both a missing key (OpenSubKey returned null) and an exception in
            // the version check lead to recreating the key with defaults.
            bool bDeepCreate = true;

            if(regKey!=null)
            {
                 try
                {
                    string strCurrentAppVersion = System.Windows.Forms.Application.ProductVersion;
                    string strRegPrjVersion = null;
                    // When REG_PRODUCT_VERSION is absent, strRegPrjVersion stays null, and
                    // comparing a string with null gives a nonzero result, so a key without a
                    // version counts as a mismatch.
                    object res = regKey.GetValue("REG_PRODUCT_VERSION");
                    if (res != null)
                    {
                        strRegPrjVersion = res.ToString();
                    }

                    // Any difference, a lower version included, deletes the whole subtree, so
                    // every saved setting returns to its default after the product version
                    // changes.
                    if (strCurrentAppVersion.CompareTo (strRegPrjVersion)!=0)
                    {
                        (m_bCurrentUser ? Registry.CurrentUser : Registry.LocalMachine).DeleteSubKeyTree(APP_REGISTERY_HIVE);
                        // The handle is closed because its key was just deleted; regKey is
                        // reassigned below.
                        regKey.Close();

                        bDeepCreate = true;
                    }
                    else
                    {
                        // Versions match, so the stored values are kept and LoadValues reads them.
                        bDeepCreate = false;
                    }
                }
                catch(System.Exception ) 
                {
                
                }
                
            }
            if(bDeepCreate)
            {
                // CreateSubKey opens the key if it exists or creates it, writable in both cases.
                try { regKey  = RegCreateSubKey(APP_REGISTERY_HIVE); }
                catch (System.Exception) { regKey = null; }
                if(regKey!=null)
                {
                    // This also writes REG_PRODUCT_VERSION, so the next start finds a matching
                    // version and keeps the values saved in between.
                    SetDefaultValueInRegistry();
                }
            }

            // Runs on every path. If the key could not be opened or created, regKey is null,
            // LoadValues swallows the failure, and only the in-memory defaults are used.
            LoadValues();
        }

        #region Section of Registry
        private static RegistryKey RegCreateSubKey(string szName)
        {
            if(m_bCurrentUser)
            {
                return Registry.CurrentUser.CreateSubKey(szName);
            }
            else
            {
                return Registry.LocalMachine.CreateSubKey(szName);
            }
        }

        /// <summary>
        /// Returns null when the key does not exist; asking for write access that is refused throws
        /// instead.
        /// </summary>
        private static RegistryKey RegOpenSubKey(string szName,bool bWritable)
        {
            if(m_bCurrentUser)
            {
                return Registry.CurrentUser.OpenSubKey(szName,bWritable);
            }
            else
            {
                return Registry.LocalMachine.OpenSubKey(szName,bWritable);
            }
        }



        /// <summary>
        /// Copies every in-memory entry to the registry as a string; the caller has already checked
        /// that regKey is not null.
        /// </summary>
        private static void SetDefaultValueInRegistry()
        {
            foreach(string key in hTable.Keys)
            {
                regKey.SetValue(key,hTable[key].ToString());
            }
        }
        /// <summary>
        /// Each key is added once, and Hashtable.Add throws on a duplicate, which would abort the
        /// static constructor. A setting missing here reads as 0 through Convert.ToInt32(null), and
        /// LoadValues ignores its registry value.
        /// </summary>
        private static void SetDefaultValue()
        {
            hTable.Add("UI_SHOW_NAME",1);
            hTable.Add("UI_SHOW_SURNAME",1);
            hTable.Add("UI_SHOW_PHONE",1);
            hTable.Add("UI_SHOW_FAX",0);
            hTable.Add("UI_SHOW_MOBILE",1);
            hTable.Add("UI_SHOW_EMAIL",1);
            hTable.Add("UI_SHOW_OFFICE",0);
            hTable.Add("UI_SHOW_DEPARTMENT",1);
            hTable.Add("UI_SHOW_TITLE",1);
            hTable.Add("UI_SHOW_NOTES",0);
            hTable.Add("SI_SEARCH_NAME",1);
            hTable.Add("SI_SEARCH_SURNAME",1);
            hTable.Add("SI_SEARCH_PHONE",1);
            hTable.Add("SI_SEARCH_FAX",0);
            hTable.Add("SI_SEARCH_MOBILE",1);
            hTable.Add("SI_SEARCH_EMAIL",1);
            hTable.Add("SI_SEARCH_OFFICE",0);
            hTable.Add("SI_SEARCH_DEPARTMENT",1);
            hTable.Add("SI_SEARCH_TITLE",1);
            hTable.Add("SI_SEARCH_NOTES",0);
            hTable.Add("SI_SEARCH_METHOD_NAME",SiSearchMethod_LookFor_StartsWith);
            hTable.Add("SI_SEARCH_METHOD_SURNAME",SiSearchMethod_LookFor_StartsWith);
            // For the search methods, names and e-mail default to StartsWith and the other fields
            // to Contains.
            hTable.Add("SI_SEARCH_METHOD_PHONE",SiSearchMethod_LookFor_Contains);
            hTable.Add("SI_SEARCH_METHOD_FAX",SiSearchMethod_LookFor_Contains);
            hTable.Add("SI_SEARCH_METHOD_MOBILE",SiSearchMethod_LookFor_Contains);
            hTable.Add("SI_SEARCH_METHOD_OFFICE",SiSearchMethod_LookFor_Contains);
            hTable.Add("SI_SEARCH_METHOD_EMAIL",SiSearchMethod_LookFor_StartsWith);
            hTable.Add("SI_SEARCH_METHOD_DEPARTMENT",SiSearchMethod_LookFor_Contains);
            hTable.Add("SI_SEARCH_METHOD_TITLE",SiSearchMethod_LookFor_Contains);
            hTable.Add("SI_SEARCH_METHOD_NOTES",SiSearchMethod_LookFor_Contains);
            hTable.Add("SI_SEARCH_RESULT_INCLUDE_PHONE",0);
            hTable.Add("UI_WIDTH_FORM",Convert.ToString((int)Common.FormSize.Normal));
            hTable.Add("UI_WIDTH_FIRSTNAME",75);
            hTable.Add("UI_WIDTH_LASTNAME",75);
            hTable.Add("UI_WIDTH_EMAIL",160);
            hTable.Add("UI_WIDTH_PHONE",120);
            hTable.Add("UI_WIDTH_MOBILE",120);
            hTable.Add("UI_WIDTH_FAX",120);
            hTable.Add("UI_WIDTH_OFFICE",60);
            hTable.Add("UI_WIDTH_DEPARTMENT",72);
            hTable.Add("UI_WIDTH_TITLE",100);
            hTable.Add("UI_WIDTH_NOTES",60);
            // 6*3600*1000 = 21,600,000.
            hTable.Add("SYNC_INTERVAL",6*3600*1000);
            hTable.Add("HIDE_FORM_FADING_TIMEOUT",10000);
            hTable.Add("DBS_USE_RAM_CACHED_DATA_TABLE",0);
            hTable.Add("DBS_USER_SEARCH_SELECT_TOP_NUMBER",250);
            hTable.Add("REG_PRODUCT_VERSION",System.Windows.Forms.Application.ProductVersion);

        }


        
        /// <summary>
        /// Writes the registry before the table, so if SetValue fails (regKey null, access refused)
        /// the in-memory value stays as it was; the caught exception is replaced by an
        /// ApplicationException carrying only its message.
        /// </summary>
        private static void SetKeyValue(string Key,string Value)
        {
            try
            {
                regKey.SetValue(Key, Value);
                // The indexer adds the key if it is absent, which lets SaveColumnSize create new
                // UI_WIDTH_* entries.
                hTable[Key]=Value;
            }
            catch(System.Exception ex)
            {
                throw new System.ApplicationException(ex.Message);
            }
        }

        /// <summary>
        /// Overlays registry values onto the defaults, converting each with Convert.ToInt32. A
        /// value that fails conversion keeps its default. A null regKey makes GetValueNames throw,
        /// and the outer catch absorbs that, leaving every default in place.
        /// </summary>
        private static void LoadValues()
        {
            try
            {
                Keys = regKey.GetValueNames();
                foreach(string key in Keys)
                {
                    try
                    {
                        // Value names with no default are skipped, so registry entries this class
                        // does not define are never loaded.
                        if (hTable.ContainsKey(key))
                        {
                            hTable[key] = Convert.ToInt32(regKey.GetValue(key));
                        }
                    }
                    catch
                    {
                    }
                }
            }
            catch
            {
            }
        }

        #endregion

        ///////////////////////////REGISTRY_CONIG_END//////////////////
        #endregion

        #endregion

        #region Column size setting
        public static void SaveColumnSize(string ColMappingName, int ColWidth)
        {
            // Upper-casing makes the column name case-insensitive: "eMail" and "EMAIL" both give
            // UI_WIDTH_EMAIL. A name with no default entry is added to the table and the registry,
            // but LoadValues skips it on the next start.
            string Key = "UI_WIDTH_" + ColMappingName.ToUpper();
            // Failures, a null regKey included, are swallowed; the width is then neither written
            // to the registry nor updated in memory.
            try
            {
                SetKeyValue(Key, ColWidth.ToString());
            }
            catch
            {
            }
        }

        /// <summary>
        /// A name with no entry gives 0, because Convert.ToInt32 of null is 0; -1 comes only from
        /// an exception, such as a null ColMappingName or a non-numeric stored value.
        /// </summary>
        public static int LoadColumnSize(string ColMappingName)
        {
            try
            {
                string Key = "UI_WIDTH_" + ColMappingName.ToUpper();
                return Convert.ToInt32(hTable[Key]);
            }
            catch
            {
                return -1;
            }
        }
        #endregion
	}
}
