/*
 * Exposes the stored location hint as the text of a string provider.
 */
namespace SqlNormalization {
    internal class TextTraceItem : IStringProvider {
        public string GetText() {
            return location_hint;
        }

        private string location_hint;
    }
}
