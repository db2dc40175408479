using System.Collections.Generic;

namespace SqlNormalization
{
    public interface IErrorRecordVisitor
    {
        void VisitMessage(string message);
        void VisitRecord(string source, int code, string message, string stackFrame, IDictionary<string, string> properties);
    }
}
