using System;

namespace BelviRen.Enumerations
{
	/// <summary>
	/// The attribute that CalculateValue and CombineStrings alias by name; no member of it is read.
	/// </summary>
	public class ReadableNameAttribute : Attribute
	{
	}
}
