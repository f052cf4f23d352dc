/*
 * Keeps a table of domain entries keyed by registry value name, shared with the base class through
 * hTableStr and m_regKey. Defaults come from a stream reader, LoadValuesFromRegistry layers the
 * stored values on top, and WriteDefaultValuesToRegistry writes the table back. ADDomainsNameList
 * hands out the values.
 */
using System;
using System.Data;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Collections.Specialized;
using System.IO;

namespace ADFinder.AppRegistry
{
    class Reg_AdDomains : Reg_Base
    {
        public Reg_AdDomains(bool bCurrentUser, string regPath, bool bWritable): 
                            base(bCurrentUser, regPath, bWritable)
        {
        }

        public void SetDefaultValues(StreamReader sr)
        {
            AddHashTable(sr, hTableStr, "AD_DOMAIN1", "Default"); 
        }

        public void WriteDefaultValuesToRegistry()
        {
            foreach (String keyVal in hTableStr.Keys)
            {
                // Every entry is written as a string value through ToString, and the key must have
                // been opened writable through the constructor's bWritable flag.
                this.m_regKey.SetValue(keyVal, hTableStr[keyVal].ToString(), RegistryValueKind.String);
            }
        }

        public void LoadValuesFromRegistry()
        {
            // With no open key the table keeps whatever it already held.
            if (this.m_regKey != null)
            {
                string[] nameList = this.m_regKey.GetValueNames();
                string nextValStr;
                foreach (string nextName in nameList)
                {
                    // A value that fails to read is skipped and the loop goes on with the next
                    // name.
                    try
                    {
                        // A stored name replaces the entry of the same name, and any other name is
                        // added, so AD_DOMAIN2 would extend the list.
                        if (hTableStr.ContainsKey(nextName) == true)
                        {
                            hTableStr[nextName] = this.m_regKey.GetValue(nextName);
                        }
                        else
                        {
                            nextValStr = this.m_regKey.GetValue(nextName).ToString();
                            hTableStr.Add(nextName, nextValStr);
                        }
                    }
                    catch
                    {
                    }
                }
            }
        }

        public StringCollection ADDomainsNameList
        {
            get
            {
                // A new collection is built on every read, so callers that change it leave the
                // table untouched.
                StringCollection domainNames = new StringCollection();
                foreach (String nextVal in hTableStr.Values)
                {
                    domainNames.Add(nextVal);
                }

                return domainNames;
            }
        }
    }
}
