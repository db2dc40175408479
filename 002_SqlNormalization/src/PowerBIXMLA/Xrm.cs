namespace SqlNormalization.PowerBIXMLA {
    /// <summary>
    /// Exposes a string field that is never assigned here, so PV returns null unless a base class
    /// or other code sets it.
    /// </summary>
    internal class Xrm : XrA {

        public string PV() {
            return value;
        }

        private string value;

    }
}
