using CdCore;
using CdData;
namespace CdContacts
{
	/// <summary>
	/// Singleton
	/// Refreshes the form's data by
	/// re-getting the selected data record
	/// Created a ViewModel pattern class to 
	/// make sure that changes to model (which in this case 
	/// some other process). Full view model architecture 
	/// has to wait until OO re architecture.
	/// </summary>
	internal class ContactRecord_ViewModel
	{
        /// <summary>
        /// Contact Record Form
        /// </summary>
        private ContactRecordForm m_thisView;

        /// <summary>
        /// Singleton
        /// </summary>
        private static ContactRecord_ViewModel singleToneRef = null;

        /// <summary>
        /// Contact Record instance
        /// </summary>
        private ContactData m_ContactRecord = null;

        /// <summary>
        /// Singleton
        /// </summary>
        public static ContactRecord_ViewModel Instance(ContactRecordForm thisView)
        {
            if ( singleToneRef == null )
            {
                singleToneRef = new ContactRecord_ViewModel(thisView);
            }
            else
            {
                // The existing instance is rebound to the newest form, so every caller shares
                // whichever form registered last.
                singleToneRef.Init(thisView);
            }
            return singleToneRef;
        }
        /// <summary>
        /// Singleton
        /// </summary>
        public static ContactRecord_ViewModel Instance()
        {
            if ( singleToneRef == null )
            {
                // Creates an instance with no form bound; setting a non-null ContactRecord before
                // Instance(form) is called fails when the form is used.
                singleToneRef = new ContactRecord_ViewModel();
            }
            return singleToneRef;
        }
        /// <summary>
        /// Singleton
        /// </summary>
        private ContactRecord_ViewModel()
        {

        }
		/// <summary>
		/// Constructor stores reference to form
		/// View created
		/// </summary>
		/// <param name="thisView">Reference to the form</param>
		private ContactRecord_ViewModel(ContactRecordForm thisView)
		{
            Init(thisView);
		}
		private void Init(ContactRecordForm thisView)
		{
			m_thisView = thisView;
		}
		/// <summary>
		/// Contact Record 
		/// Refereshes the view with the record data
		/// </summary>
		public ContactData ContactRecord
		{
			get { return m_ContactRecord; }
			set 
			{
				m_ContactRecord = value;
				UpdateView_ContactData(m_ContactRecord);
			}
		}
		/// <summary>
		/// Refreshes the form's data
		/// </summary>
		/// <param name="cRecord">Contact record</param>
		private void UpdateView_ContactData(ContactData cRecord)
		{
			// A null record is stored but leaves the form showing the previous contact's data.
			if ( cRecord != null )
			{
				m_thisView.PersonPicture(cRecord.m_PictureUrl,cRecord.m_NoPictureUrl);
				// Each field has its own catch, so a failing lookup empties only that field and the
				// rest still fill; no field keeps the previous contact's value.
				try
				{
					m_thisView.txtFullName = cRecord.m_recordColNameValsList["First Name"]+" "+cRecord.m_recordColNameValsList["Last Name"];
					m_thisView.Text     = " "+m_thisView.txtFullName;
				}
				catch { m_thisView.txtFullName = string.Empty; m_thisView.Text = string.Empty; }
				try
				{
					m_thisView.txtPhone = cRecord.m_recordColNameValsList["Phone"];
				}
				catch { m_thisView.txtPhone = string.Empty; }
				try
				{
					m_thisView.txtMobile = cRecord.m_recordColNameValsList["Mobile"];
				}
				catch { m_thisView.txtMobile = string.Empty; }
				try
				{
					m_thisView.txtEmail = cRecord.m_recordColNameValsList["Email"];
				}
				catch { m_thisView.txtEmail = string.Empty; }
                m_thisView.PersonData(cRecord);
				// Repaints once, after all fields are set.
				m_thisView.Refresh();
			}
		}
	}
}
