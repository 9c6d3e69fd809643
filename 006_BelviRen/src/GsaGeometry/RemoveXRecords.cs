/*
 * Declares an empty internal class with only a parameterless constructor.
 */
namespace BelviRen.GsaGeometry {
	internal class RemoveXRecords {
		public RemoveXRecords() {
		}
	}
}
