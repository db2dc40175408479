/*
 * Defines two integer codes: 1 for imported keys and 2 for exported keys.
 */
namespace EvdeFen.Sql {
	public class ForeignKeyTypes {

		public const int IMPORT_KEY = 1;
		public const int EXPORT_KEY = 2;

		public ForeignKeyTypes() {
		}
	}
}
