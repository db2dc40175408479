/*
 * Builds driver exceptions from a format string and its arguments, tagging each with an
 * ErrorSource. The overload without a code delegates with code 0, and the wrapping overload hands
 * the built record and the original exception to Refine.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    class DriverExceptionFactory : DriverErrors
    {
        public static DriverException CreateDriverException(ErrorSource source, string message, params object[] formatArgs)
        {
            // Uses code 0 when the caller has no specific error code.
            return CreateDriverExceptionWithCode(source, 0, message, formatArgs);
        }

        public static DriverException CreateDriverExceptionWithCode(ErrorSource source, int code, string message, params object[] formatArgs)
        {
            return CreateFromRecord(ExceptionMessageBuilder.W(message, formatArgs).WithSource(source).WithCode(code).BuildDefaults());
        }

        public static DriverException WrapDriverException(ErrorSource source, Exception exception, string message, params object[] formatArgs)
        {
            return Refine(exception, ExceptionMessageBuilder.W(message, formatArgs).WithSource(source).BuildDefaults());
        }
    }

}
