/*
 * Holds option values with plain getters and setters, supplying defaults for the two cultures and
 * working out the RealDB flag from connection settings on first use.
 */
using System.Globalization;

namespace SqlNormalization {

    public class ProviderOptions {
        private string name = null;
        private System.Type valueType;
        private System.Type nativeType;
        private System.Nullable<bool> isRealDb;
        private bool enabled;
        private CultureInfo currentCulture;
        private CultureInfo culture;

        public string GetName() {
            return this.name;
        }

        public void SetName(string name) {
            this.name = name;
        }

        public System.Type GetValueType() {
            return this.valueType;
        }

        public System.Type GetNativeType() {
            return this.nativeType;
        }

        /// <summary>
        /// While unset, falls back to CultureInfo.CurrentCulture, read on each call, so changes to
        /// the thread's culture show through.
        /// </summary>
        public CultureInfo GetCurrentCulture() {
            CultureInfo a;
            {
                bool c = !(currentCulture == null);
                if (!c) {
                    a = CultureInfo.CurrentCulture;
                }
                else
                    a = this.currentCulture;
            }
            return a;
        }

        public void SetCurrentCulture(CultureInfo culture) {
            this.currentCulture = culture;
        }

        /// <summary>
        /// While unset, falls back to CultureInfo.InvariantCulture, unlike GetCurrentCulture.
        /// </summary>
        public CultureInfo GetCulture() {
            CultureInfo a;
            {
                bool c = !(this.culture == null);
                if (!c) {
                    a = CultureInfo.InvariantCulture;
                }
                else
                    a = this.culture;
            }
            return a;
        }

        public void SetCulture(CultureInfo culture) {
            this.culture = culture;
        }

        /// <summary>
        /// Computed once, by matching the RealDB setting against TRUE with StringHelper.IsKeyMatch,
        /// and kept in isRealDb; later changes to the setting are not seen by this instance.
        /// </summary>
        public bool IsRealDb() {
            bool a;
            {
                bool c = !(this.isRealDb != null);
                if (c) {
                    this.isRealDb = new System.Nullable<bool>(StringHelper.IsKeyMatch(ConnectionSettings2.GetSetting("RealDB"), "TRUE"));
                }
                a = this.isRealDb.Value;
            }
            return a;
        }

        public void SetEnabled(bool enabled) {
            this.enabled = enabled;
        }

        public bool IsEnabled() {
            return this.enabled;
        }
    }
}
