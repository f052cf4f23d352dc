/*
 * Holds remote data source settings read from the registry: Active Directory domain and Excel file
 * entries as strings, and an integer flag choosing OLEDB or ADO for Excel. SetDefaultValues seeds
 * the string and integer tables from customer parameters, LoadValuesFromRegistry fills them from
 * the key, and htRemoteDataSources returns a sorted copy of the string table.
 */
using System;
using System.CodeDom;
using System.Data;
using System.Collections;
using System.Windows.Forms;
using Microsoft.Win32;

namespace ADFinder.AppRegistry
{
    internal class Reg_RemoteSources : Reg_Base
    {
        public System.Collections.SortedList htRemoteDataSources
        {
            get
            {
                // The copy is ordered by key, and adding or removing its entries leaves hTableStr
                // unchanged.
                System.Collections.SortedList shtTemp = new System.Collections.SortedList();
                foreach (string szKey in hTableStr.Keys)
                {
                    shtTemp.Add(szKey, hTableStr[szKey]);
                }
                return shtTemp;
            }
        }

        // True(!=0) - Access Excel via OLEDB
        // False(0)  - Access Excel via ADO
        public int          IsExcelUseOledbFlag
        {
            // If the lookup yields null, Convert.ToInt32 returns 0, which selects ADO.
            get{ return Convert.ToInt32(hTableInt["EXCEL_USE_OLEDB"]); }
            set{ SetKeyValue("EXCEL_USE_OLEDB",value); }
        }

        public Reg_RemoteSources(bool bCurrentUser
                                ,string regPath
                                ,bool bWritable)
                        : base(bCurrentUser, regPath, bWritable)
        {;}


        public override void SetDefaultValues(Hashtable htCustomerParams)
        {
            // AD
            AddHashTable(htCustomerParams, hTableStr, "AD_DOMAIN01", "Default");
            // Excel
            AddHashTable(htCustomerParams,hTableInt,"EXCEL_USE_OLEDB",0);

            AddHashTableWildCard(htCustomerParams, hTableStr, "EXCEL_FILE");
            AddHashTableWildCard(htCustomerParams, hTableStr, "AD_DOMAIN");
        }

        public override void WriteDefaultValuesToRegistry()
        {
            base.WriteDefaultValuesToRegistry();
        }

        public override void LoadValuesFromRegistry()
        {
            // Read all kind of remote data sources
            base.LoadValuesFromRegistry("AD_DOMAIN");
            base.LoadValuesFromRegistry("EXCEL_FILE");

            // Every value name under the key is read, including names outside the two prefixes; a
            // failing value is logged and the rest still load.
            if (m_regKey != null)
            {
                string[] reg_keys = m_regKey.GetValueNames();
                foreach (string t_key in reg_keys)
                {
                    try
                    {
                        // An existing key takes the raw registry object, while a new key stores
                        // its string form.
                        if (hTableStr.ContainsKey(t_key))
                            hTableStr[t_key] = m_regKey.GetValue(t_key);
                        else
                        {
                            hTableStr.Add(t_key, m_regKey.GetValue(t_key).ToString());
                        }
                    }
                    catch(Exception ex)
                    {
                        AppLogger.LogMsgErr0("Reg_AdDomains.cs: Reading Registry 'LoadValues: foreach' Failed.\r\n" + ex.ToString());
                    }
                }
            }
        }
    }


}
