/*
 * Creates driver exceptions tagged with DriverErrorBehavior, and recognises driver faults either
 * by that tag or by the LegacyFault type.
 */
using EvdeFen.Sql;
namespace SqlNormalization {
    internal sealed class DriverErrorFactory : DriverErrors {
        public static DriverException CreateDriverException(ErrorRecord record) {
            return new DriverException(record).SetBehavior(new DriverErrorBehavior());
        }

        public static bool IsDriverFault(CodedException error) {
            if (error is DriverException) {
                DriverException exception = (DriverException)error;
                // A DriverException carrying any other behavior, or none, does not count as a
                // driver fault.
                return exception.GetBehavior() is DriverErrorBehavior;
            }
            else {
                return error is LegacyFault;
            }
        }
    }
}
