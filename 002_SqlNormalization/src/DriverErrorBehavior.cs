/*
 * Adds no logic; its type alone marks exceptions as driver faults.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
    internal sealed class DriverErrorBehavior : EvdeFen.Sql.ErrorBehavior {
        public DriverErrorBehavior()
            : base() {
        }
    }
}
