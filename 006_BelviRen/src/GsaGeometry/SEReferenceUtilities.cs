/*
 * Extension that prepares a reference string for literal use. Null or whitespace yields an empty
 * string. Values starting with two backslashes followed by XP or UV pass through unchanged, and
 * any other value gets \SE prepended.
 */
namespace BelviRen.GsaGeometry {
	using System;

	using BelviRen.Autodesk.Civil.Runtime;
	using BelviRen.Enumerations;
	using BelviRen.GsaGeometry;

	using static BelviRen.GsaGeometry.GsaGeometryHelper;
	using BelviRen.Utilities;
	using System.Windows;

	internal static class SEReferenceUtilities {
		public static string AdjustSERefForLiteral( this string SeRef ) {

			string Result = string.Empty;
			if ( !SeRef.IsNullOrWhitespace() ) {

				if ( SeRef.StartsWith( "\\\\XP" ) || SeRef.StartsWith( "\\\\UV" ) ) {
					Result = SeRef;
				} else {
					Result = "\\SE" + SeRef;
				}

			}

			return Result;
		}
	}
}
