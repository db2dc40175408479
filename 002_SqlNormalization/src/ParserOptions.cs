/*
 * Holds no state and defines only a public parameterless constructor.
 */
namespace SqlNormalization {
	internal class ParserOptions {
		public ParserOptions() {
		}
	}
}
