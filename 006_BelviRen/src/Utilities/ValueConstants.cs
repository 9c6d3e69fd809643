/*
 * The shared constant NullValuePlaceholder, so every caller compares against one spelling.
 */
namespace BelviRen.Utilities
{
	public static class ValueConstants
	{
		public const string NullValuePlaceholder = "NullValue";
	}
}
