/*
 * Attaches one display string to a property, read back through GetDisplayName.
 */
using System;

namespace BelviRen
{
	/// <summary>
	/// AllowMultiple is false, so a property can carry at most one.
	/// </summary>
	[AttributeUsageAttribute(AttributeTargets.Property, AllowMultiple = false)]
	public class DisplayNameAttribute : Attribute
	{
		string DisplayNameField = string.Empty;
		public DisplayNameAttribute(string val)
		{
			DisplayNameField = val;
		}

		public string GetDisplayName()
		{
			return DisplayNameField;
		}
	}
}
