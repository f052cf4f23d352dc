/*
 * Keeps the application's settings in the current user's registry and exposes them through one
 * shared object. On first access it builds seven section objects, each tied to one subkey under a
 * common root. It then fills each section with defaults, tries to open every subkey and checks the
 * stored product version. When a subkey is missing or the version differs, it recreates the keys
 * and writes defaults, taking overrides from a profile file beside the executable if one exists.
 * Finally it logs a dump of the registry and loads all values into memory, which the many
 * pass-through properties then read and write. The same text format is used both to dump keys to a
 * file and to parse the override file.
 */
using System.Collections.Generic;
using System.Collections;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;
using System;
using System.Drawing;
using System.Diagnostics;
using ADFinder.AppRegistry;
namespace ADFinder
{
    /// <summary>
    /// Acts as a facade over the section objects. Every property below forwards to one of the
    /// sections, and the private helpers run the same call on each section in list order.
    /// </summary>
    public class AppReg : Reg_Base
    {
        /// <summary>
        /// Root subkey shared by every section path and by the default registry dump. The section
        /// paths append to it, for example root + "\UI\Profile0".
        /// </summary>
        static string APP_REG_ROOT = @"Software\CorporateDirectory";
        /// <summary>
        /// Holds the single instance, which stays null until Instance is first read.
        /// </summary>
        private static AppReg refAppReg = null;
        private Reg_Base[] AppRegHive = null;
        private Reg_General RegObj_General;
        private Reg_RemoteSources RegObj_RemoteSources;
        private Reg_RegExprRules RegObj_RegExprRules;
        private Reg_UI RegObj_UI;
        private Reg_UIProfile0 RegObj_UIProfile0;
        private Reg_System RegObj_System;
        private Reg_Internal RegObj_Internal;
        /// <summary>
        /// Backs IsFirstInstallation. It is set from the version check in the constructor rather
        /// than from any install step.
        /// </summary>
        private bool m_bFirstInstallation;
        /// <summary>
        /// Chooses the hive: true means HKEY_CURRENT_USER and false means HKEY_LOCAL_MACHINE. The
        /// dump code uses it for the header prefix and to reopen keys. The constructor sets it to
        /// true before any key is built.
        /// </summary>
        private bool m_bCurrentUser = true;
        /// <summary>
        /// Fixes the order in which defaults are set, keys are opened, created and written, and
        /// values are loaded: General first, Internal last.
        /// </summary>
        private IList<Reg_Base> m_RegObjList = new List<Reg_Base>();
        private Hashtable hTable_StylesColors = new Hashtable();

        /// <summary>
        /// True after construction when the stored version is missing, unreadable or different from
        /// the running product version. In that case the keys were rebuilt from defaults.
        /// </summary>
        public bool IsFirstInstallation
        {
            get { return m_bFirstInstallation; }
            set { m_bFirstInstallation = value; }
        }

        public static AppReg Instance
        {
            get
            {
                // Lazy creation: the first read runs the whole constructor, including the registry
                // writes and the log dump. Later reads return the same object.
                if (refAppReg == null)
                {
                    refAppReg = new AppReg();
                }
                return (refAppReg);
            }
        }

        // Create an instance of the singleton class
        private AppReg() 
        {
            // Each section gets the same hive flag, its own subkey path and a third argument of
            // true. The order of the Add calls becomes the processing order for every bulk
            // operation. Defaults are set in memory before anything is opened, so the sections
            // hold values even if the registry cannot be read. The version check reads
            // Internal_RegProductVersion before Reg_LoadValuesFromRegistry has run here.
            m_bCurrentUser = true;

            string regSubKeyPath = APP_REG_ROOT;
            m_RegObjList.Add(RegObj_General = new Reg_General(m_bCurrentUser, regSubKeyPath, true));

            regSubKeyPath = APP_REG_ROOT + @"\RemoteSources";
            m_RegObjList.Add(RegObj_RemoteSources = new Reg_RemoteSources(m_bCurrentUser, regSubKeyPath, true));
            
            regSubKeyPath = APP_REG_ROOT + @"\RegExprRules";
            m_RegObjList.Add(RegObj_RegExprRules = new Reg_RegExprRules(m_bCurrentUser, regSubKeyPath, true));

            regSubKeyPath = APP_REG_ROOT + @"\UI";
            m_RegObjList.Add(RegObj_UI = new Reg_UI(m_bCurrentUser, regSubKeyPath, true));

            regSubKeyPath = APP_REG_ROOT + @"\UI\Profile0";
            m_RegObjList.Add(RegObj_UIProfile0 = new Reg_UIProfile0(m_bCurrentUser, regSubKeyPath, true));

            regSubKeyPath= APP_REG_ROOT + @"\System";
            m_RegObjList.Add(RegObj_System = new Reg_System(m_bCurrentUser, regSubKeyPath, true));
            
            regSubKeyPath = APP_REG_ROOT + @"\System\Internal";
            m_RegObjList.Add(RegObj_Internal = new Reg_Internal(m_bCurrentUser, regSubKeyPath, true));

            //-----------------------------------------
            //     write default values if needed
            //-----------------------------------------
            Reg_SetDefaultValues();

            //-------------------------------
            //         open registry
            //-------------------------------
            bool everyRegOpenSucceeded = OpenAllSubRegKeys(m_RegObjList);

            //----------------------------------------
            //  check to see if the reg keys OK
            //----------------------------------------
            bool oldRegExist = !ValidateRegistryVersion(RegObj_General.GetRegKey());
            // A null General key, a thrown exception or a mismatched version all make
            // ValidateRegistryVersion return false, so this flag becomes true.
            IsFirstInstallation=oldRegExist;

            //-------------------------------
            //   create registry if needed
            //-------------------------------
            if (!everyRegOpenSucceeded || oldRegExist)
            { //create
                // Creation stops at the first section that returns null. In that case no defaults
                // are written and the code goes straight to the dump and load.
                if (CreateAllSubRegKeys(m_RegObjList))
                {

                    //--------------------------------------------
                    //      load and use customer data ?
                    //--------------------------------------------
                    try
                    {
                        // BaseDirectory already ends in a separator, so the override file is
                        // looked up directly beside the executable, with no extension.
                        string szDefaultProfileFile = System.AppDomain.CurrentDomain.BaseDirectory + @"CustomerDefaultProfile";
                        if (File.Exists(szDefaultProfileFile))
                        { //load custom init
                            // The file uses the same quoted name=value lines that
                            // DumpResitryToFile writes. If parsing throws, the result is null, and
                            // passing null below gives the same plain defaults as the
                            // parameterless overload.
                            Hashtable htCustomDefaultProfile = LoadFileToHash(szDefaultProfileFile);

                            //----------------------------------------
                            //     use custom init - update local vals
                            //----------------------------------------
                            Reg_SetDefaultValues(htCustomDefaultProfile);//builds registrydefaults taking custom overrides if existing, and using defaults where not..
                            // Writes whatever the sections now hold as defaults, which is the
                            // overridden values where the file had matching names.
                            Reg_WriteDefaultValuesToRegistry();
                        }
                        else
                        { //use the regular defaults as they were set before - no override
                            //------------------------------------------
                            //     write regular defaults to registry
                            //------------------------------------------
                            Reg_WriteDefaultValuesToRegistry();
                        }

                    }
                    catch (Exception ex)
                    {
                        // Any failure while reading or applying the override file falls back to
                        // plain defaults. Those are reset first so that partly applied overrides
                        // are discarded before writing.
                        AppLogger.LogMsgErr1("FinderRegistry.cs::ValidateRegistryVersion: Exception ex:" + ex.Message.ToString());
                        
                        // Passing null here is identical to the parameterless overload, so each
                        // section returns to its built-in defaults.
                        Reg_SetDefaultValues();
                        //------------------------------------------
                        //     write regular defaults to registry
                        //------------------------------------------
                        Reg_WriteDefaultValuesToRegistry();
                    }
                }
            }

            // The dump happens before values are loaded. It therefore records the registry as it
            // is on disk after any rebuild, and only appears when the logger level is at least 1.
            DumpResitryToLog("Registry Dump #1");
            //----------------------------------------
            //     read from registry into memory
            //----------------------------------------
            Reg_LoadValuesFromRegistry();

        }


        /// <summary>
        /// Returns false as soon as one section's open returns null, so later sections are not
        /// opened. An empty list yields true.
        /// </summary>
        private bool OpenAllSubRegKeys(IList<Reg_Base> regObjList)
        {
            foreach (Reg_Base regObj in regObjList)
            {
                if (regObj.RegOpenSubKey() == null)
                {
                    return (false);
                }
            }
            return (true);
        }

        /// <summary>
        /// Same early exit as OpenAllSubRegKeys. A null from any section leaves later sections
        /// uncreated and returns false.
        /// </summary>
        private bool CreateAllSubRegKeys(IList<Reg_Base> regObjList)
        {
            foreach (Reg_Base regObj in regObjList)
            {
                if (regObj.RegCreateSubKey() == null)
                {
                    return (false);
                }
            }
            return (true);
        }

        public void DumpResitryToLog(string HeaderNote)
        {
            // Dumps the whole settings tree at trace level 1.
            DumpResitryToLog(APP_REG_ROOT, HeaderNote, 1);
        }

        public void DumpResitryToLog(string szRegKey ,string szHeaderNote , int logTraceLevel)
        {
            /* This function dumps all of the registry to the log file
             */
            if (logTraceLevel > AppLogger.LoggerTraceLevel) return;
            // Relative name, so the file is created in the process's current directory rather than
            // beside the executable.
            string tempFilename = "TmpCorpDirReg.txt";
           
            // The early return above means no registry access or file work is done when the
            // requested level exceeds the logger's level. For example, level 1 with logger level 0
            // returns at once.
            if (this.DumpResitryToFile(szRegKey, tempFilename))
            { //dump OK and tmpFile created
                try
                {
                    AppLogger.InsertFile(tempFilename, szHeaderNote, logTraceLevel);
                }
                catch (Exception ex)
                {
                    AppLogger.LogMsgErr0("AppReg.cs: failed to log Registry: Ex:" + ex.Message);
                }
                finally
                {
                    // Runs whether or not InsertFile threw, so the temporary copy of the settings
                    // does not stay on disk after a dump that reached this point.
                    if (File.Exists(tempFilename))
                    {
                        File.Delete(tempFilename); //delete tmp file with registry data
                    }
                }
            }

        }

        /// <summary>
        /// Depth-first walk that appends each descendant path right before recursing into it, so a
        /// parent always precedes its children. For example, root\UI is listed before
        /// root\UI\Profile0.
        /// </summary>
        private void GetRecurseAllSubKeys(string szRegSubKey, ref ArrayList subKeysList)
        {
            // Opens through the inherited RegOpenSubKey with the current hive flag. The key stays
            // open while its children are walked and is closed only after the loop.
            RegistryKey regKey = RegOpenSubKey(m_bCurrentUser, szRegSubKey, false);
            if (regKey.SubKeyCount > 0)
            {
                string[] subKeys = regKey.GetSubKeyNames();
                foreach (string subKey in subKeys)
                {
                    string szCurrSubKey = szRegSubKey + @"\" + subKey;
                    // Adds full paths relative to the hive, built by joining the parent path and
                    // child name with a backslash.
                    subKeysList.Add(szCurrSubKey); //if this node has child keys

                    //---------------------
                    // get it's sub keys
                    //---------------------
                    GetRecurseAllSubKeys(szCurrSubKey, ref subKeysList);

                }
            }
            regKey.Close();

        }

        /// <summary>
        /// Writes one bracketed header per key followed by quoted name=value lines. Any exception
        /// is logged and turns the result to false, and the writer is closed in every case.
        /// </summary>
        public bool DumpResitryToFile(string szRegKey, string destFilePathName)
        {
            /*  This procedure loads all of the values from the Registry file
             *  located in Registry location: Key
             *  given and writes it in .reg format to file destFilePathName,
             *  including all of its subkeys recursively
             */
            /*  sample file content:
             *  [HKEY_CURRENT_USER\Software\CorporateDirectory]
             *  "Height"="390"
             *  "Width"="230"
             *  "Y"="300"
             *  "X"="600"
             */

            bool bRet = true;
            StreamWriter sw = null;
            try
            {
                //--------------------------------------------
                //   make a list of all of the subkeys
                //--------------------------------------------
                
                ArrayList subKeysList = new ArrayList();
                // The starting key is listed first so its own values come before those of its
                // subkeys.
                subKeysList.Add(szRegKey);
                GetRecurseAllSubKeys(szRegKey, ref subKeysList);

                //--------------------
                //   create the file
                //--------------------
                string szHkeyHive;
                // Chooses the hive prefix for the headers only. The keys themselves are reopened
                // below with m_bCurrentUser, so the prefix matches the hive actually read.
                if (m_bCurrentUser)
                    szHkeyHive = @"HKEY_CURRENT_USER\";
                else
                    szHkeyHive = @"HKEY_LOCAL_MACHINE\";

                //-------------------
                //  write the file
                //-------------------
                sw = File.CreateText(destFilePathName); //cretae new / rewrite existing
                if (sw != null)
                {
                    //---------------------------------
                    //  go over all of the sub keys
                    //---------------------------------
                    foreach (string szCurrRegSubKey in subKeysList)
                    {
                        // The leading newline plus WriteLine puts an empty line before each
                        // header. ReadRegitryValsFromFile skips headers and blank lines because
                        // they do not start with a quote.
                        string szKeyName = "\n[" + szHkeyHive + szCurrRegSubKey + @"]"; //global key name
                        sw.WriteLine(szKeyName);

                        RegistryKey regKey = RegOpenSubKey(m_bCurrentUser, szCurrRegSubKey, false);

                        //-------------------
                        //  write the values
                        //-------------------
                        string[] valueNames = regKey.GetValueNames();
                        foreach (string valueName in valueNames)
                        {
                            Object ValueContent = regKey.GetValue(valueName);
                            // Values are written through their string conversion with no escaping.
                            // A DWORD 390 becomes "Height"="390", so everything reads back as
                            // strings.
                            string line = '\"' + valueName + "\"=\"" + ValueContent + '\"'; //as reg file format
                            sw.WriteLine(line);
                        }
                        regKey.Close();
                    }
                }
                else
                {
                    // Left as a fallback: the result is false and the failure is logged when no
                    // writer was obtained.
                    bRet = false;
                    AppLogger.LogMsgErr0("DumpResitryToFile()-1: Failed to open file");
                }

            }
            catch (Exception ex)
            {
                // Any failure while listing keys, opening a key or writing lines ends the dump
                // here. Lines written before the failure stay in the file.
                bRet = false;
                AppLogger.LogMsgErr0("DumpResitryToFile()-2: Failed Ex:" + ex.Message);
            }
            finally
            {
                // sw is still null if CreateText threw, so Close is called only on a writer that
                // was created.
                if (sw != null)
                {
                    sw.Close();
                }
            }
            return (bRet);

        }


        //**************************************************************
        //         update sync  in registry  properties of settings
        //**************************************************************
        public int SyncProgressGuiAnimator { get { return RegObj_Internal.SyncProgressGuiAnimator; } set { RegObj_Internal.SyncProgressGuiAnimator = value; } }
        public int SyncProgressGuiBar { get { return RegObj_Internal.SyncProgressGuiBar; } set { RegObj_Internal.SyncProgressGuiBar = value; } }

        //**************************************************************
        //         update General  local properties of settings
        //**************************************************************
        public int EmployeeSiteBrowseMethod { get { return RegObj_General.EmployeeSiteBrowseMethod; } set { RegObj_General.EmployeeSiteBrowseMethod = value; } }
        public string EmployeePhotoUrl { get { return RegObj_General.EmployeePhotoUrl; } set { RegObj_General.EmployeePhotoUrl = value; } }
        public string EmployeeSiteUrl { get { return RegObj_General.EmployeeSiteUrl; } set { RegObj_General.EmployeeSiteUrl = value; } }
        public int DbsAD_AvoidInactiveAccountRecord { get { return RegObj_General.DbsAD_AvoidInactiveAccountRecord; } set { RegObj_General.DbsAD_AvoidInactiveAccountRecord = value; } }
        public int DbsAD_AvoidNoPhoneRecord { get { return RegObj_General.DbsAD_AvoidNoPhoneRecord; } set { RegObj_General.DbsAD_AvoidNoPhoneRecord = value; } }
        public int DbsAD_AvoidNoNamesRecord { get { return RegObj_General.DbsAD_AvoidNoNamesRecord; } set { RegObj_General.DbsAD_AvoidNoNamesRecord = value; } }
        public int SiSearchResultIncludePhone { get { return RegObj_General.SiSearchResultIncludePhone; } set { RegObj_General.SiSearchResultIncludePhone = value; } }
        public int Sync_Interval { get { return RegObj_General.Sync_Interval; } set { RegObj_General.Sync_Interval = value; } }
        public int HideFormFadingTimeout { get { return RegObj_General.HideFormFadingTimeout; } set { RegObj_General.HideFormFadingTimeout = value; } }

        //**************************************************************
        //         update RemoteSources  local properties of settings
        //**************************************************************
        public SortedList htRemoteDataSources
        {
            // Only a getter is exposed, so callers cannot swap the section's list for another
            // instance through this property.
            get { return RegObj_RemoteSources.htRemoteDataSources; }
        }
            
        public int IsExcelUseOledbFlag { get { return RegObj_RemoteSources.IsExcelUseOledbFlag; } set { RegObj_RemoteSources.IsExcelUseOledbFlag = value; } }
        //**************************************************************
        //         update RegExprRules  local properties of settings
        //**************************************************************
        public int RegExpVarsSource { get { return RegObj_RegExprRules.RegExpVarsSource; } set { RegObj_RegExprRules.RegExpVarsSource = value; } }

        /// <summary>
        /// Also getter-only, returning the RegExprRules section's collection.
        /// </summary>
        public SortedList RegExpressionRulesList { get { return RegObj_RegExprRules.RegExpressionRulesList; } }

        //**************************************************************
        //         update UI  local properties of settings
        //**************************************************************
        public Rectangle UiForm_Rect { get { return RegObj_UI.UiForm_Rect; } set { RegObj_UI.UiForm_Rect = value; } }
        public Rectangle UiForm_RatioRect { get { return RegObj_UI.UiForm_RatioRect; } set { RegObj_UI.UiForm_RatioRect = value; } }
        public Reg_Base.LinkLabelInfo FormTitleLabel { get { return RegObj_UI.FormTitleLabel; } set { RegObj_UI.FormTitleLabel = value; } }
        public Reg_Base.ImageInfo FormTitleImage { get { return RegObj_UI.FormTitleImage; } set { RegObj_UI.FormTitleImage = value; } }
        public Reg_Base.LinkLabelInfo AboutUrlLinkLabel { get { return RegObj_UI.AboutUrlLinkLabel; } set { RegObj_UI.AboutUrlLinkLabel = value; } }
        public int UI_THEME_PROFILE_NUM { get { return RegObj_UI.UI_THEME_PROFILE_NUM; } set { RegObj_UI.UI_THEME_PROFILE_NUM = value; } }


        //**************************************************************
        //         update UIProfile0 (selected profile) local properties of settings
        //**************************************************************
        public bool UI_THEME_SIDE_BORDER_ENB { get { return (RegObj_UIProfile0.UI_THEME_SIDE_BORDER_ENB == 1); } set { RegObj_UIProfile0.UI_THEME_SIDE_BORDER_ENB = (value == true) ? 1 : 0; } }
        public Color UI_THEME_TITLE_COLOR { get { return RegObj_UIProfile0.UI_THEME_TITLE_COLOR; } set { RegObj_UIProfile0.UI_THEME_TITLE_COLOR = value; } }
        public System.Drawing.FontStyle UI_THEME_TITLE_FONT_STYLE { get { return RegObj_UIProfile0.UI_THEME_TITLE_FONT_STYLE; } set { RegObj_UIProfile0.UI_THEME_TITLE_FONT_STYLE = value; } }
        public bool UI_THEME_TOP_GLASS_STYLE_ENB { get { return (RegObj_UIProfile0.UI_THEME_TOP_GLASS_STYLE_ENB == 1); } set { RegObj_UIProfile0.UI_THEME_TOP_GLASS_STYLE_ENB = (value == true) ? 1 : 0; } }
        public Color UI_THEME_TOP_START_COLOR { get { return RegObj_UIProfile0.UI_THEME_TOP_START_COLOR; } set { RegObj_UIProfile0.UI_THEME_TOP_START_COLOR = value; } }
        public Color UI_THEME_TOP_END_COLOR { get { return RegObj_UIProfile0.UI_THEME_TOP_END_COLOR; } set { RegObj_UIProfile0.UI_THEME_TOP_END_COLOR = value; } }
        public int UI_THEME_TOP_SWITCH_POINT_PERCENT { get { return RegObj_UIProfile0.UI_THEME_TOP_SWITCH_POINT_PERCENT; } set { RegObj_UIProfile0.UI_THEME_TOP_SWITCH_POINT_PERCENT = value; } }

        public Color UI_THEME_MIDDLE_START_COLOR { get { return RegObj_UIProfile0.UI_THEME_MIDDLE_START_COLOR; } set { RegObj_UIProfile0.UI_THEME_MIDDLE_START_COLOR = value; } }
        public Color UI_THEME_MIDDLE_END_COLOR { get { return RegObj_UIProfile0.UI_THEME_MIDDLE_END_COLOR; } set { RegObj_UIProfile0.UI_THEME_MIDDLE_END_COLOR = value; } }
        public int UI_THEME_MIDDLE_SWITCH_POINT_PERCENT { get { return RegObj_UIProfile0.UI_THEME_MIDDLE_SWITCH_POINT_PERCENT; } set { RegObj_UIProfile0.UI_THEME_MIDDLE_SWITCH_POINT_PERCENT = value; } }

        public bool UI_THEME_BOTTOM_GLASS_STYLE_ENB { get { return (RegObj_UIProfile0.UI_THEME_BOTTOM_GLASS_STYLE_ENB == 1); } set { RegObj_UIProfile0.UI_THEME_BOTTOM_GLASS_STYLE_ENB = (value == true) ? 1 : 0; } }
        public Color UI_THEME_BOTTOM_START_COLOR { get { return RegObj_UIProfile0.UI_THEME_BOTTOM_START_COLOR; } set { RegObj_UIProfile0.UI_THEME_BOTTOM_START_COLOR = value; } }
        public Color UI_THEME_BOTTOM_END_COLOR { get { return RegObj_UIProfile0.UI_THEME_BOTTOM_END_COLOR; } set { RegObj_UIProfile0.UI_THEME_BOTTOM_END_COLOR = value; } }
        public int UI_THEME_BOTTOM_SWITCH_POINT_PERCENT { get { return RegObj_UIProfile0.UI_THEME_BOTTOM_SWITCH_POINT_PERCENT; } set { RegObj_UIProfile0.UI_THEME_BOTTOM_SWITCH_POINT_PERCENT = value; } }
        public bool UI_THEME_GLASS_GLOW_ENB { get { return (RegObj_UIProfile0.UI_THEME_GLASS_GLOW_ENB == 1); } set { RegObj_UIProfile0.UI_THEME_GLASS_GLOW_ENB = (value == true) ? 1 : 0; } }
        public Color UI_THEME_GLASS_GLOW_COLOR { get { return RegObj_UIProfile0.UI_THEME_GLASS_GLOW_COLOR; } set { RegObj_UIProfile0.UI_THEME_GLASS_GLOW_COLOR = value; } }

        public Color UI_THEME_HIDE_BUTTON_BACK_COLOR { get { return RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_BACK_COLOR; } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_BACK_COLOR = value; } }
        public Color UI_THEME_HIDE_BUTTON_FORE_COLOR { get { return RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_FORE_COLOR; } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_FORE_COLOR = value; } }
        public FontStyle UI_THEME_HIDE_BUTTON_FONT_STYLE { get { return RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_FONT_STYLE; } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_FONT_STYLE = value; } }
        public int UI_THEME_HIDE_BUTTON_CORNER_RADIUS { get { return RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_CORNER_RADIUS; } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_CORNER_RADIUS = value; } }
        public Color UI_THEME_HIDE_BUTTON_GLOW_COLOR { get { return RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_GLOW_COLOR; } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_GLOW_COLOR = value; } }
        public bool UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB { get { return (RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB == 1); } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB = (value == true) ? 1 : 0; } }
        public Color UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR { get { return RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR; } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR = value; } }
        public bool UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB { get { return (RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB == 1); } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB = (value == true) ? 1 : 0; } }
        public Color UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR { get { return RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR; } set { RegObj_UIProfile0.UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR = value; } }


        //------------------------------
        //    SQL columns info. for
        //  creating a table in AD
        //  and column mapping
        //------------------------------
        public string LocalDbsTableColumnsInfo { get { return RegObj_System.LocalDbsTableColumnsInfo; } set { RegObj_System.LocalDbsTableColumnsInfo = value; } }
        public string RemoteDbsTableColumnsInfo { get { return RegObj_System.RemoteDbsTableColumnsInfo; } set { RegObj_System.RemoteDbsTableColumnsInfo = value; } }

        /// <summary>
        /// The registry-side trace level of the System section. DumpResitryToLog compares against
        /// AppLogger.LoggerTraceLevel, not this property.
        /// </summary>
        public int LoggerTraceLevel { get { return RegObj_System.LoggerTraceLevel; } set { RegObj_System.LoggerTraceLevel = value; } }

        /// <summary>
        /// The stored product version that ValidateRegistryVersion compares with
        /// Application.ProductVersion.
        /// </summary>
        public string Internal_RegProductVersion { get { return RegObj_Internal.RegProductVersion; } set { RegObj_Internal.RegProductVersion = value; } }
        public string TrialUserDetails { get { return RegObj_Internal.TrialUserDetails; } set { RegObj_Internal.TrialUserDetails = value; } }
        public int DbsAD_RemoteDbTotalRows { get { return RegObj_Internal.DbsAD_RemoteDbTotalRows; } set { RegObj_Internal.DbsAD_RemoteDbTotalRows = value; } }
        public int DbsAD_NumOfRowsToGet { get { return RegObj_Internal.DbsAD_NumOfRowsToGet; } set { RegObj_Internal.DbsAD_NumOfRowsToGet = value; } }
        public int LocalDbsForegroundIndex { get { return RegObj_Internal.LocalDbsForegroundIndex; } set { RegObj_Internal.LocalDbsForegroundIndex = value; } }

        public int IsPersonalInfoUpdate { get { return RegObj_Internal.IsPersonalInfoUpdate; } set { RegObj_Internal.IsPersonalInfoUpdate = value; } }
        public int IsAdmin { get { return RegObj_Internal.IsAdmin; } set { RegObj_Internal.IsAdmin = value; } }
        public int IsGetAllUserInfoFields { get { return RegObj_Internal.IsGetAllUserInfoFields; } set { RegObj_Internal.IsGetAllUserInfoFields = value; } }

        public string AD_UserName_CN { get { return RegObj_Internal.AD_UserName_CN; } set { RegObj_Internal.AD_UserName_CN = value; } }
        public bool AD_IsLoginRequired { get { return RegObj_Internal.AD_IsLoginRequired; } set { RegObj_Internal.AD_IsLoginRequired = value; } }
        public string AD_UserName_SAMACCOUNTNAME { get { return RegObj_Internal.AD_UserName_SAMACCOUNTNAME; } set { RegObj_Internal.AD_UserName_SAMACCOUNTNAME = value; } }

        public int DbsUseRamCachedDataTable { get { return RegObj_Internal.DbsUseRamCachedDataTable; } set { RegObj_Internal.DbsUseRamCachedDataTable = value; } }
        public int TextTypingStartSearchTimeout { get { return RegObj_Internal.TextTypingStartSearchTimeout; } set { RegObj_Internal.TextTypingStartSearchTimeout = value; } }

        public int SysLaunchViaDesktopIcon { get { return RegObj_Internal.SysLaunchViaDesktopIcon; } set { RegObj_Internal.SysLaunchViaDesktopIcon = value; } }

        public bool Sys_IsUserFirstSearchDone { get { return RegObj_Internal.Sys_IsUserFirstSearchDone; } set { RegObj_Internal.Sys_IsUserFirstSearchDone = value; } }
        public string Sys_DefaultSearchString { get { return RegObj_Internal.Sys_DefaultSearchString; } set { RegObj_Internal.Sys_DefaultSearchString = value; } }


        //*********************************************************
        //             private functions of the application
        //*********************************************************
        ///==============================================
        //        ValidateRegistryVersion
        //==============================================
        private bool ValidateRegistryVersion(RegistryKey regKey)
        {
            /*  This function checks whether the version stored in the
             *   registry equals the application's product version.
             *   If it Doesn't match or simply not exist then it exists as
             *   false, overwise = true
             */
            bool exist = false;
            // A null key skips the comparison and yields false, which the constructor treats like
            // a version mismatch.
            if (regKey != null)
            {
                try
                {
                    // Application.ProductVersion is the running assembly's version string. It is
                    // compared ordinally to the stored one, and any difference, including a null
                    // stored value, counts as a mismatch.
                    string version = Application.ProductVersion;
                    string productVersion = null;
                    productVersion = Internal_RegProductVersion;
                    if (version.CompareTo(productVersion) != 0) 
                    {
                        // Calls DeleteSubKeyTree with an empty name on the General key before
                        // returning false. The constructor then runs its create-and-write-defaults
                        // path.
                        regKey.DeleteSubKeyTree(""); //if it doesn't match then delete key and rewrite -> because of newer or older version in installation
                        exist = false;
                    }
                    else
                    {
                        exist = true;
                    }
                }
                catch (Exception)
                {
                    // Any exception from reading the version or deleting the tree is treated as a
                    // mismatch, so the keys are rebuilt.
                    exist = false;
                }
            }

            return (exist);
        }//private bool ValidateRegistryVersion

        //==============================================
        //         set value classes defaults
        //==============================================

        private void Reg_SetDefaultValues()
        {
            // Null means no overrides, so every section uses its built-in defaults.
            Reg_SetDefaultValues(null);
        }


        //==============================================
        //         set value classes defaults
        //==============================================
        private void Reg_SetDefaultValues(Hashtable ht )
        {
            // Every section receives the same table. Each section's SetDefaultValues picks the
            // entries it uses from it.
            foreach ( Reg_Base regObj in m_RegObjList)
            {
                regObj.SetDefaultValues(ht);
            }
        }

        //==============================================
        //    write sub-class defaults to registry
        //  (from preset values in memory)
        //==============================================
        private void Reg_WriteDefaultValuesToRegistry()
        {
            // Writes each section's in-memory defaults in list order, so the rules for which
            // values exist are left to the sections.
            foreach (Reg_Base regObj in m_RegObjList)
            {
                regObj.WriteDefaultValuesToRegistry();
            }
        }

        //==============================================
        //      load registry values into memory
        //==============================================
        public void Reg_LoadValuesFromRegistry()
        {
            // The loop sits inside one try, so an exception in one section stops loading for every
            // section after it. That exception is logged instead of thrown.
            try
            {
                foreach (Reg_Base regObj in m_RegObjList)
                {
                    regObj.LoadValuesFromRegistry();
                }
            }
            catch (Exception ex)
            {
                AppLogger.LogMsgErr0("AppReg.cs: LoadValuesFromRegistry() ex: " + ex.Message);

            }
        }

        //========================================================================
        //       a general method to Invoke Class Functions by Name with Params
        //=========================================================================
        private Object InvokeClassMethod(Object classObj, string szMethodName, Object[] methodParams)
        {
            Object instanceReturnObject = null;
            /*
             *   This function calls a method from the ClassObj class with the 
             *   name of szMethodName
             */
            try
            {
                MethodInfo mi;

                // GetMethod by name alone finds only a public method, and throws when the name is
                // overloaded. A missing method gives null, and the Invoke below then throws.
                // Either case ends in the catch, and null is returned.
                mi = classObj.GetType().GetMethod(szMethodName);
                instanceReturnObject = mi.Invoke(classObj, methodParams);
            }
            catch (Exception ex)
            {
                string szParamList = string.Empty;
                foreach (Object o in methodParams)
                {
                    // Builds a printable argument list for the log, writing null arguments as the
                    // word null.
                    szParamList += (o == null) ? " null," : " " + o.ToString() + ",";
                }
                string szClassName = (classObj == null) ? "null." : classObj.GetType().Name + ".";
                // Frame 1 is the caller of this method. Its file name and line are filled in only
                // when debug symbols are available.
                StackFrame sf = new StackFrame(1, true);
                AppLogger.LogMsgErr0(sf.GetFileName() + " Line: " + sf.GetFileLineNumber() +
                    "\r\nInvokeClassMethod Exception\r\n\r\n" + szClassName + szMethodName + "(" + szParamList + ")\n\r\r\nException: " +  ex.Message.ToString() );
            }
            // Null both on failure and when the invoked method returns void, so callers cannot
            // tell these apart from the result alone.
            return (instanceReturnObject);
        } //private Object InvokeClassMethod

        //==============================================
        //     load file into an hashTable
        //==============================================
        private Hashtable LoadFileToHash(string szFileName)
        {
            Hashtable ht = null;
            // A missing file returns null instead of an empty table. Reg_SetDefaultValues then
            // handles it the same as no overrides.
            if (File.Exists(szFileName)) //LoadRegFile
            {
                StreamReader sr = File.OpenText(szFileName);//open file

                ht = ReadRegitryValsFromFile(sr); //load to hash by name:val
                sr.Close();
            }
            return (ht);
        }

        //==============================================
        //      read opened file into an hashTable
        //==============================================
        public Hashtable ReadRegitryValsFromFile(StreamReader sr)
        {
            Hashtable htTable = new Hashtable(); ;

            int lineCount = 0;
            try
            {
                string currLine = null;
                // Dropping the reader's buffer and seeking to the start makes parsing begin at the
                // first line, whatever the reader had already consumed.
                sr.DiscardBufferedData();
                sr.BaseStream.Seek(0, SeekOrigin.Begin);

                while (!sr.EndOfStream)
                {
                    currLine = sr.ReadLine();
                    lineCount++;
                    // Only lines starting with a quote are parsed. Bracketed key headers, blank
                    // lines and anything else are skipped.
                    if ((currLine.Length > 0) && (currLine[0] == '"'))
                    {
                        int eqPos = -1;
                        eqPos = currLine.IndexOf("\"=\"");
                        if (eqPos != -1)
                        {
                            // Trace for "Height"="390": the separator quote-equals-quote is found
                            // at index 7, so the name is Substring(1, 6) = Height. The value
                            // starts at 7 - 1 + 4 = 10, giving 390" before the trailing quote is
                            // removed.
                            string szKeyName = currLine.Substring(1, eqPos - 1);
                            // Brackets inside a name become spaces, so a name like a[1] is stored
                            // as "a 1 " with the spaces kept.
                            szKeyName = szKeyName.Replace('[', ' ');
                            szKeyName = szKeyName.Replace(']', ' ');
                            // For an empty value such as "A"="", this leaves a single quote, which
                            // the next check removes to give an empty string.
                            string szValue = currLine.Substring(((eqPos - 1) + 4));
                            if (szValue[szValue.Length - 1] == '\"')
                                szValue = szValue.Remove(szValue.Length - 1);
                            // Names are keyed without their registry key. When the same name
                            // appears under two keys, or twice, the last line read wins.
                            if (htTable.Contains(szKeyName))
                            {
                                htTable[szKeyName] = szValue;
                            }
                            else
                            {
                                htTable.Add(szKeyName, szValue);
                            }

                        }
                    }

                }

            }

            catch
            {
                // Any exception during parsing discards the whole table and returns null, not the
                // entries read so far.
                return (null);
            }
            return (htTable);
        }



    }//class

}
