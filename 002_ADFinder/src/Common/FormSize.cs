namespace ADFinder.Common
{
	/// <summary>
	/// The widths of the search window the settings offer.
	/// </summary>
	public enum FormSize
	{
		Normal = 450,
		Large = 700
	}
}
