/*
 * Declares the three severity levels, information, warning and error (values 1 to 3), that a
 * posted event message can carry.
 */
#pragma warning disable 1591

namespace Autodesk.AECC.Interop.Land
{
	[System.Runtime.InteropServices.TypeIdentifierAttribute("E932008F-0082-4186-8DF9-3D5372B7DC57", "Autodesk.AECC.Interop.Land.AeccEventMessageType")]
	[System.Runtime.InteropServices.GuidAttribute("E9320554-0082-4186-8DF9-3D5372B7DC57")]
	public enum AeccEventMessageType
	{
		aeccEventMessageInformation = 1,
		aeccEventMessageWarning = 2,
		aeccEventMessageError = 3,
	}
}
