/*
 * Holds the general settings section on top of Reg_Base. SetDefaultValues passes each key and its
 * default, together with the customer parameter table, to AddHashTable, placing integers in
 * hTableInt and strings in hTableStr. Each property reads its key from the matching table and
 * writes it through SetKeyValue. Registry reads and writes are left entirely to the base class.
 */
using System;
using System.Collections;

namespace ADFinder.AppRegistry 
{
	internal class Reg_General : Reg_Base
	{
        public Reg_General(bool bCurrentUser, string regPath, bool bWritable)
			: base(bCurrentUser, regPath, bWritable)
		{
        }

        public override void SetDefaultValues(Hashtable htCustomerParams)
        {
            AddHashTable(htCustomerParams, hTableInt, "EMP_SITE_BROWSER", 0); // Internal browser will be the default browser
            AddHashTable(htCustomerParams, hTableStr, "EMP_PHOTO_URL", ADFinder.Features.EmployeeInfo.EmpPhotoUrl);
            AddHashTable(htCustomerParams, hTableStr, "EMP_SITE_URL", ADFinder.Features.EmployeeInfo.EmpSiteUrl);
            // The three record flags default to 1 for inactive accounts and nameless records, and
            // 0 for records without a phone.
            AddHashTable(htCustomerParams, hTableInt, "DBS_AD_AVOID_INACTIVE_ACCOUNT_RECORD", 1);
            AddHashTable(htCustomerParams, hTableInt, "DBS_AD_AVOID_NO_PHONE_RECORD", 0);
            AddHashTable(htCustomerParams, hTableInt, "DBS_AD_AVOID_NO_NAMES_RECORD", 1);
            AddHashTable(htCustomerParams, hTableInt, "SI_SEARCH_RESULT_INCLUDE_PHONE", 0); // default is not included
            AddHashTable(htCustomerParams, hTableInt, "SYNC_INTERVAL", 21600000); // Every 6 hours==21600000
            AddHashTable(htCustomerParams, hTableInt, "HIDE_FORM_FADING_TIMEOUT", 15000);
        }

        /// <summary>
        /// No section-specific logic; writing and loading are delegated unchanged to Reg_Base.
        /// </summary>
        public override void WriteDefaultValuesToRegistry()
        {
            base.WriteDefaultValuesToRegistry();
        }

        public override void LoadValuesFromRegistry()
        {
            base.LoadValuesFromRegistry();
        }

        public int EmployeeSiteBrowseMethod
        {
            // Convert.ToInt32 turns a missing entry (null) into 0, so the integer getters never
            // throw for an absent key.
            get { return Convert.ToInt32(hTableInt["EMP_SITE_BROWSER"]); }
            // Setters pass the value to SetKeyValue under the same key the getter reads.
            set { SetKeyValue("EMP_SITE_BROWSER", value); }
        }

        public string EmployeePhotoUrl
        {
            // A missing string entry makes ToString throw NullReferenceException, unlike the
            // integer getters.
            get { return hTableStr["EMP_PHOTO_URL"].ToString(); }
            set { SetKeyValue("EMP_PHOTO_URL", value); }
        }

        public string EmployeeSiteUrl
        {
            get { return hTableStr["EMP_SITE_URL"].ToString(); }
            set { SetKeyValue("EMP_SITE_URL", value); }
        }

        public int DbsAD_AvoidInactiveAccountRecord
        {
            get { return Convert.ToInt32(hTableInt["DBS_AD_AVOID_INACTIVE_ACCOUNT_RECORD"]); }
            set { SetKeyValue("DBS_AD_AVOID_INACTIVE_ACCOUNT_RECORD", value); }
        }

        public int DbsAD_AvoidNoPhoneRecord
        {
            get { return Convert.ToInt32(hTableInt["DBS_AD_AVOID_NO_PHONE_RECORD"]); }
            set { SetKeyValue("DBS_AD_AVOID_NO_PHONE_RECORD", value); }
        }

        public int DbsAD_AvoidNoNamesRecord
        {
            get { return Convert.ToInt32(hTableInt["DBS_AD_AVOID_NO_NAMES_RECORD"]); }
            set { SetKeyValue("DBS_AD_AVOID_NO_NAMES_RECORD", value); }
        }

        public int SiSearchResultIncludePhone
        {
            get { return Convert.ToInt32(hTableInt["SI_SEARCH_RESULT_INCLUDE_PHONE"]); }
            set { SetKeyValue("SI_SEARCH_RESULT_INCLUDE_PHONE", value); }
        }

        public int Sync_Interval
        {
            get { return Convert.ToInt32(hTableInt["SYNC_INTERVAL"]); }
            set { SetKeyValue("SYNC_INTERVAL", value); }
        }

        public int HideFormFadingTimeout
        {
            get { return Convert.ToInt32(hTableInt["HIDE_FORM_FADING_TIMEOUT"]); }
            set { SetKeyValue("HIDE_FORM_FADING_TIMEOUT", value); }
        }
	}
}
