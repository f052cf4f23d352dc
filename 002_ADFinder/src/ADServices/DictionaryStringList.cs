using System;
using System.Collections.Generic;

namespace ADFinder.ADServices
{
	/// <summary>
	/// Directory attribute name to value. Attribute names are case-insensitive, as in the directory.
	/// </summary>
	public class DictionaryStringList : Dictionary<string, string>
	{
		public DictionaryStringList()
			: base(StringComparer.OrdinalIgnoreCase)
		{
		}
	}
}
