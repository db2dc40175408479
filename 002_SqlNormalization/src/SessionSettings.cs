/*
 * SaveSettings builds a pending settings string of the form a:c?d. LoadSettings passes any pending
 * string to a new ConnectionStringBuilder and then clears it. A second LoadSettings therefore does
 * nothing until SaveSettings runs again.
 */
namespace SqlNormalization {
    internal class SessionSettings : ILogSink {

        private string pendingSettings;

        public void SaveSettings(string a, int c, string d, bool e) {
            SqlTextBuilder f = new SqlTextBuilder();
            bool g = !e;
            if (!g) {
                f.Append("");
            } else {
                f.Append("");
            }
            f.Append(a).Append(":").Append((object)c).Append("?").Append(d);
            pendingSettings = f.ToString();
        }

        public void LoadSettings() {
            ConnectionStringBuilder a;
            bool d = StringHelper.IsNullOrEmpty(pendingSettings);
            if (!d) {
                a = new ConnectionStringBuilder();
                try {
                    a.nu(pendingSettings);
                } catch (ProviderException c) {
                    NoOpScope.LogAndRethrow(c);
                }
                pendingSettings = null;
            }
        }
    }

}
