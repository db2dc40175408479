using System;

namespace SqlNormalization
{
    /// <summary>
    /// Carries the provider's licence data in the assembly (a placeholder in this project).
    /// </summary>
    [AttributeUsage(AttributeTargets.Assembly)]
    internal sealed class AssemblyLicenseAttribute : Attribute
    {
        internal readonly string Data;

        public AssemblyLicenseAttribute(string data)
        {
            Data = data;
        }
    }
}
