/*
 * GetCompanyDictionaryName always returns an empty string.
 */
namespace BelviRen.SybeTraC3DM
{
	public static class Utilities
	{
		public static string GetCompanyDictionaryName()
		{
			return string.Empty;
		}
	}
}
