/*
 * Marks a Sybase connection. It recognises the provider by either of two case-insensitive name
 * prefixes, reports fixed provider and data-access names, and accepts three custom integer types:
 * unsigned bigint, unsigned int (under either spelling) and tinyint. Everything else comes from
 * BaseDataAccess.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    /// <summary>
    /// Implements Sybase specific connection interface.
    /// </summary>
    internal class SybaseProvider : BaseDataAccess
    {
        public SybaseProvider(IDataConnection connection) : base(connection)
        {
        }

        public override string GetProviderName()
        {
            return "Sybase";
        }

        /// <summary>
        /// Determines whether provider is Sybase.
        /// </summary>
        public static bool IsSybaseProvider(string provider)
        {
            // Null or empty names give false; otherwise either prefix matches, regardless of case.
            return !StringHelper.IsNullOrEmpty(provider) && (StringHelper.StartsWithIgnoreCase(provider, "sybase") ||
                StringHelper.StartsWithIgnoreCase(provider, "System.Data.CData.Sybase"));
        }

        public override string GetDataAccessName()
        {
            return "CDATASyBaseDataAccess";
        }

        protected internal override bool IsCustomTypeSupported(string typeName)
        {
            // Only these names, compared through IsKeyMatch, return true; any other type name,
            // including signed ones, returns false.
            if (StringHelper.IsKeyMatch(typeName, "UNSIGNED BIGINT"))
            {
                return true;
            }
            else if (StringHelper.IsKeyMatch(typeName, "UNSIGNED INT") || StringHelper.IsKeyMatch(typeName, "UNSIGNED INTEGER"))
            {
                return true;
            }
            else if (StringHelper.IsKeyMatch(typeName, "TINYINT"))
            {
                return true;
            }
            return false;
        }
    }
}
