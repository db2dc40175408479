/*
 * Exception that carries a string code and a details text alongside its message, used by ToString
 * and by serialization.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace SqlNormalization
{
    [Serializable]
    public class CodedException : Exception
    {
        private string code;
        private string details;

        public CodedException(string code, string message)
            : base(message)
        {
            this.code = code;
            // Details default to the code, or empty when the code is null, followed by ' -- ' and
            // the message. The third constructor takes details verbatim.
            details = ((code == null) ? "" : code) + " -- " + message;
        }

        public CodedException(string code, string message, Exception innerException)
            : base(message, innerException)
        {
            this.code = code;
            details = ((code == null) ? "" : code) + " -- " + message;
        }

        public CodedException(string code, string message, string details)
            : base(message)
        {
            this.code = code;
            this.details = details;
        }

        public string GetBaseMessage()
        {
            return Message;
        }

        public string GetDetails()
        {
            return details;
        }

        public void SetDetails(string details)
        {
            this.details = details;
        }

        public string GetCode()
        {
            return code;
        }

        /// <summary>
        /// The bracketed prefix is added only for a non-null, non-empty code; code E1 with message
        /// m gives '[E1] m'.
        /// </summary>
        public override string ToString()
        {
            if (code == null || code.Equals(""))
            {
                return Message;
            }
            return "[" + code + "] " + Message;
        }

        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            bool flag = info == null;

            if (flag)
            {
                throw new ArgumentNullException("info");
            }
            // Details and code are stored under the keys 'GetDetails' and 'GetCode' before the
            // base data is added.
            info.AddValue("GetDetails", GetDetails());
            info.AddValue("GetCode", GetCode());
            base.GetObjectData(info, context);
        }
    }
}
