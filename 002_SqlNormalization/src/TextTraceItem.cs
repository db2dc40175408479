/*
 * Supplies its stored location hint as the text of a trace item.
 */
namespace SqlNormalization {
    internal class TextTraceItem : IStringProvider {
        public string GetText() {
            string ret = location_hint;

            

            return ret;
        }

        private string location_hint;
    }
}
