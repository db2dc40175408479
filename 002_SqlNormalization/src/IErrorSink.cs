/*
 * Reports errors as an Exception or a string, and warnings as a code string plus a message.
 */
using System;
namespace SqlNormalization
{
    internal interface IErrorSink
    {
        void ReportError(Exception error);

        void ReportError(string message);

        void ReportWarning(string code, string message);
    }
}
