/*
 * Keeps 27 named settings in inherited properties and lets callers look them up, read, write,
 * reset and export them by name. Each setting has a display name with spaces and a compact name
 * without; Contains and ReadValue accept either form, Supports compares only against the display
 * form, and TryGet and TrySet compare against lowercase compact strings, all through KeyComparer.
 * Synchronize assigns every default and Supports resets a single one. Apply copies current values
 * into a PropertyBag only where the bag lacks that key. Every public member lists the same 27
 * settings in the same order, so adding or renaming a setting means editing each member.
 */
using System;
using System.Collections.Generic;

namespace SqlNormalization
{
    /// <summary>
    /// Setting keys and the properties that store them do not share names: Timeout is kept in
    /// QuotaMb, Max Rows in SyncInterval and Auth Scheme in HubName. Use the branch tables below to
    /// find where a key lives, and keep the pairing identical in every method.
    /// </summary>
    internal sealed class PowerBiSettings : SyncProvider
    {
        /// <summary>
        /// Overwrites all 27 properties with defaults, whatever they held before. The same defaults
        /// are written again, one at a time, in Supports, so a default changed here must be changed
        /// there too or the two paths will disagree.
        /// </summary>
        public override void Synchronize()
        {
            HubName = "AzureAD";
            UserName = "GLOBAL";
            NodeName = "";
            WorkspacePath = "";
            DataPath = "";
            ChannelName = "";
            UseCompression = false;
            IsReadOnly = false;
            Description = "";
            IsActive = false;
            // Max Rows defaults to -1. TrySet accepts any Int32 for it, and this class puts no
            // range on the value.
            SyncInterval = -1;
            RootFolder = "";
            HostName = "";
            TempDirectory = "";
            Title = "";
            Version = "*";
            SecondaryUser = "PEMKEY_BLOB";
            ProxyAddress = "NONE";
            // Response Row Limit defaults to 100000 and Timeout, stored in QuotaMb below, defaults
            // to 60; these and SyncInterval are the three settings converted with Convert.ToInt32
            // in TrySet.
            HistoryLength = 100000;
            AutoStart = false;
            IsVerified = false;
            ReplicaName = "MeasureGroup";
            ClientSecret = "";
            ThrowsOnMissingKey = false;
            QuotaMb = 60;
            StatusText = "1";
            SourceTag = "";
        }

        /// <summary>
        /// Despite the query-like name, a match has a side effect: it resets that one property to
        /// the value Synchronize gives it and returns true. Only display names with spaces are
        /// compared, so whether a compact name such as "MaxRows" matches depends on KeyComparer.
        /// Example: Supports("Timeout") sets QuotaMb back to 60 and returns true.
        /// </summary>
        public override bool Supports(string name)
        {
            // Starts true so that only the final else, reached when no display name matched,
            // reports false; on that path no property is touched.
            bool result = true;
            if (KeyComparer.Compare(name, "Auth Scheme") == 0)
            {
                HubName = "AzureAD";
            }
            else if (KeyComparer.Compare(name, "Azure Environment") == 0)
            {
                UserName = "GLOBAL";
            }
            else if (KeyComparer.Compare(name, "Azure Tenant") == 0)
            {
                NodeName = "";
            }
            else if (KeyComparer.Compare(name, "Browsable Schemas") == 0)
            {
                WorkspacePath = "";
            }
            else if (KeyComparer.Compare(name, "Catalog") == 0)
            {
                DataPath = "";
            }
            else if (KeyComparer.Compare(name, "Custom Headers") == 0)
            {
                ChannelName = "";
            }
            else if (KeyComparer.Compare(name, "Expose Member Keys") == 0)
            {
                UseCompression = false;
            }
            else if (KeyComparer.Compare(name, "Expression In Description") == 0)
            {
                IsReadOnly = false;
            }
            else if (KeyComparer.Compare(name, "Extra Properties") == 0)
            {
                Description = "";
            }
            else if (KeyComparer.Compare(name, "Include Join Columns") == 0)
            {
                IsActive = false;
            }
            else if (KeyComparer.Compare(name, "Max Rows") == 0)
            {
                SyncInterval = -1;
            }
            else if (KeyComparer.Compare(name, "OAuth Client Id") == 0)
            {
                RootFolder = "";
            }
            else if (KeyComparer.Compare(name, "OAuth Client Secret") == 0)
            {
                HostName = "";
            }
            else if (KeyComparer.Compare(name, "OAuth JWT Cert") == 0)
            {
                TempDirectory = "";
            }
            else if (KeyComparer.Compare(name, "OAuth JWT Cert Password") == 0)
            {
                Title = "";
            }
            else if (KeyComparer.Compare(name, "OAuth JWT Cert Subject") == 0)
            {
                Version = "*";
            }
            else if (KeyComparer.Compare(name, "OAuth JWT Cert Type") == 0)
            {
                SecondaryUser = "PEMKEY_BLOB";
            }
            else if (KeyComparer.Compare(name, "Power BI Environment") == 0)
            {
                ProxyAddress = "NONE";
            }
            else if (KeyComparer.Compare(name, "Response Row Limit") == 0)
            {
                HistoryLength = 100000;
            }
            else if (KeyComparer.Compare(name, "Show Hidden Entities") == 0)
            {
                AutoStart = false;
            }
            else if (KeyComparer.Compare(name, "Split Measures") == 0)
            {
                IsVerified = false;
            }
            else if (KeyComparer.Compare(name, "Split Measures On") == 0)
            {
                ReplicaName = "MeasureGroup";
            }
            else if (KeyComparer.Compare(name, "SSL Server Cert") == 0)
            {
                ClientSecret = "";
            }
            else if (KeyComparer.Compare(name, "Throws Key Not Found") == 0)
            {
                ThrowsOnMissingKey = false;
            }
            else if (KeyComparer.Compare(name, "Timeout") == 0)
            {
                QuotaMb = 60;
            }
            else if (KeyComparer.Compare(name, "Verbosity") == 0)
            {
                StatusText = "1";
            }
            else if (KeyComparer.Compare(name, "Workspace") == 0)
            {
                SourceTag = "";
            }
            else
            {
                // Unknown name: nothing is reset, and the caller learns the key is not one of the
                // 27.
                result = false;
            }
            return result;
        }

        /// <summary>
        /// Builds a new list on every call, so a caller may add to or sort it without changing what
        /// later calls return. Entries are display names, in the same order as the other tables.
        /// </summary>
        public override List<string> GetAvailableKeys()
        {
            List<string> keys = new List<string>();
            keys.Add("Auth Scheme");
            keys.Add("Azure Environment");
            keys.Add("Azure Tenant");
            keys.Add("Browsable Schemas");
            keys.Add("Catalog");
            keys.Add("Custom Headers");
            keys.Add("Expose Member Keys");
            keys.Add("Expression In Description");
            keys.Add("Extra Properties");
            keys.Add("Include Join Columns");
            keys.Add("Max Rows");
            keys.Add("OAuth Client Id");
            keys.Add("OAuth Client Secret");
            keys.Add("OAuth JWT Cert");
            keys.Add("OAuth JWT Cert Password");
            keys.Add("OAuth JWT Cert Subject");
            keys.Add("OAuth JWT Cert Type");
            keys.Add("Power BI Environment");
            keys.Add("Response Row Limit");
            keys.Add("Show Hidden Entities");
            keys.Add("Split Measures");
            keys.Add("Split Measures On");
            keys.Add("SSL Server Cert");
            keys.Add("Throws Key Not Found");
            keys.Add("Timeout");
            keys.Add("Verbosity");
            keys.Add("Workspace");
            return keys;
        }

        /// <summary>
        /// Read-only membership test: true when name matches either spelling of any setting under
        /// KeyComparer. Example: "MaxRows" and "Max Rows" both return true. The || chain stops at
        /// the first match. Catalog, Timeout, Verbosity and Workspace pass the same string twice
        /// because their two forms are spelled alike.
        /// </summary>
        public override bool Contains(string name)
        {
            return IsAlias(name, "AuthScheme", "Auth Scheme")
                || IsAlias(name, "AzureEnvironment", "Azure Environment")
                || IsAlias(name, "AzureTenant", "Azure Tenant")
                || IsAlias(name, "BrowsableSchemas", "Browsable Schemas")
                || IsAlias(name, "Catalog", "Catalog")
                || IsAlias(name, "CustomHeaders", "Custom Headers")
                || IsAlias(name, "ExposeMemberKeys", "Expose Member Keys")
                || IsAlias(name, "ExpressionInDescription", "Expression In Description")
                || IsAlias(name, "ExtraProperties", "Extra Properties")
                || IsAlias(name, "IncludeJoinColumns", "Include Join Columns")
                || IsAlias(name, "MaxRows", "Max Rows")
                || IsAlias(name, "OAuthClientId", "OAuth Client Id")
                || IsAlias(name, "OAuthClientSecret", "OAuth Client Secret")
                || IsAlias(name, "OAuthJWTCert", "OAuth JWT Cert")
                || IsAlias(name, "OAuthJWTCertPassword", "OAuth JWT Cert Password")
                || IsAlias(name, "OAuthJWTCertSubject", "OAuth JWT Cert Subject")
                || IsAlias(name, "OAuthJWTCertType", "OAuth JWT Cert Type")
                || IsAlias(name, "PowerBIEnvironment", "Power BI Environment")
                || IsAlias(name, "ResponseRowLimit", "Response Row Limit")
                || IsAlias(name, "ShowHiddenEntities", "Show Hidden Entities")
                || IsAlias(name, "SplitMeasures", "Split Measures")
                || IsAlias(name, "SplitMeasuresOn", "Split Measures On")
                || IsAlias(name, "SSLServerCert", "SSL Server Cert")
                || IsAlias(name, "ThrowsKeyNotFound", "Throws Key Not Found")
                || IsAlias(name, "Timeout", "Timeout")
                || IsAlias(name, "Verbosity", "Verbosity")
                || IsAlias(name, "Workspace", "Workspace");
        }

        /// <summary>
        /// Tries the compact form first and then the display form, and returns true if either
        /// compares equal. Any case or spacing rules come entirely from KeyComparer.
        /// </summary>
        private bool IsAlias(string name, string compactName, string displayName)
        {
            return KeyComparer.Compare(name, compactName) == 0 || KeyComparer.Compare(name, displayName) == 0;
        }

        /// <summary>
        /// Returns the current property value boxed as object: a string for the text settings, a
        /// bool for the six flags and an int for the three numeric ones. Keys are matched against
        /// lowercase compact strings, so a display name with spaces matches only if KeyComparer
        /// treats it as equal. Example: after Synchronize, TryGet("maxrows", out v) gives true with
        /// v a boxed -1.
        /// </summary>
        public override bool TryGet(string name, out object value)
        {
            // An out parameter must be assigned on every path. Setting it first means a miss
            // returns false with value still null.
            value = null;
            bool found = true;
            if (KeyComparer.Compare(name, "authscheme") == 0)
            {
                value = HubName;
            }
            else if (KeyComparer.Compare(name, "azureenvironment") == 0)
            {
                value = UserName;
            }
            else if (KeyComparer.Compare(name, "azuretenant") == 0)
            {
                value = NodeName;
            }
            else if (KeyComparer.Compare(name, "browsableschemas") == 0)
            {
                value = WorkspacePath;
            }
            else if (KeyComparer.Compare(name, "catalog") == 0)
            {
                value = DataPath;
            }
            else if (KeyComparer.Compare(name, "customheaders") == 0)
            {
                value = ChannelName;
            }
            else if (KeyComparer.Compare(name, "exposememberkeys") == 0)
            {
                // Flag settings come back as boxed bool, not as text, so callers must unbox or
                // convert before using them as strings.
                value = UseCompression;
            }
            else if (KeyComparer.Compare(name, "expressionindescription") == 0)
            {
                value = IsReadOnly;
            }
            else if (KeyComparer.Compare(name, "extraproperties") == 0)
            {
                value = Description;
            }
            else if (KeyComparer.Compare(name, "includejoincolumns") == 0)
            {
                value = IsActive;
            }
            else if (KeyComparer.Compare(name, "maxrows") == 0)
            {
                value = SyncInterval;
            }
            else if (KeyComparer.Compare(name, "oauthclientid") == 0)
            {
                value = RootFolder;
            }
            else if (KeyComparer.Compare(name, "oauthclientsecret") == 0)
            {
                value = HostName;
            }
            else if (KeyComparer.Compare(name, "oauthjwtcert") == 0)
            {
                value = TempDirectory;
            }
            else if (KeyComparer.Compare(name, "oauthjwtcertpassword") == 0)
            {
                value = Title;
            }
            else if (KeyComparer.Compare(name, "oauthjwtcertsubject") == 0)
            {
                value = Version;
            }
            else if (KeyComparer.Compare(name, "oauthjwtcerttype") == 0)
            {
                value = SecondaryUser;
            }
            else if (KeyComparer.Compare(name, "powerbienvironment") == 0)
            {
                value = ProxyAddress;
            }
            else if (KeyComparer.Compare(name, "responserowlimit") == 0)
            {
                value = HistoryLength;
            }
            else if (KeyComparer.Compare(name, "showhiddenentities") == 0)
            {
                value = AutoStart;
            }
            else if (KeyComparer.Compare(name, "splitmeasures") == 0)
            {
                value = IsVerified;
            }
            else if (KeyComparer.Compare(name, "splitmeasureson") == 0)
            {
                value = ReplicaName;
            }
            else if (KeyComparer.Compare(name, "sslservercert") == 0)
            {
                value = ClientSecret;
            }
            else if (KeyComparer.Compare(name, "throwskeynotfound") == 0)
            {
                value = ThrowsOnMissingKey;
            }
            else if (KeyComparer.Compare(name, "timeout") == 0)
            {
                value = QuotaMb;
            }
            else if (KeyComparer.Compare(name, "verbosity") == 0)
            {
                value = StatusText;
            }
            else if (KeyComparer.Compare(name, "workspace") == 0)
            {
                value = SourceTag;
            }
            else
            {
                // No key matched; value keeps the null assigned at the start.
                found = false;
            }
            return found;
        }

        /// <summary>
        /// Converts the incoming object to the property's type with System.Convert and stores it,
        /// matching keys the same way TryGet does. Each call assigns at most one property. If a
        /// conversion throws, the exception propagates before the assignment, so that property
        /// keeps its old value. Example: TrySet("timeout", "30") sets QuotaMb to 30 and returns
        /// true.
        /// </summary>
        public override bool TrySet(string name, object value)
        {
            bool applied = true;
            if (KeyComparer.Compare(name, "authscheme") == 0)
            {
                // Convert.ToString on a null object yields an empty string, so passing null clears
                // a text setting.
                HubName = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "azureenvironment") == 0)
            {
                UserName = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "azuretenant") == 0)
            {
                NodeName = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "browsableschemas") == 0)
            {
                WorkspacePath = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "catalog") == 0)
            {
                DataPath = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "customheaders") == 0)
            {
                ChannelName = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "exposememberkeys") == 0)
            {
                // Convert.ToBoolean maps null to false and parses "true" or "False" in any case.
                // Other text such as "yes" throws FormatException, and a number converts to true
                // when nonzero.
                UseCompression = Convert.ToBoolean(value);
            }
            else if (KeyComparer.Compare(name, "expressionindescription") == 0)
            {
                IsReadOnly = Convert.ToBoolean(value);
            }
            else if (KeyComparer.Compare(name, "extraproperties") == 0)
            {
                Description = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "includejoincolumns") == 0)
            {
                IsActive = Convert.ToBoolean(value);
            }
            else if (KeyComparer.Compare(name, "maxrows") == 0)
            {
                // Convert.ToInt32 maps null to 0 and parses "250" as 250. Non-numeric text throws
                // FormatException, and values outside Int32, such as 3000000000L, throw
                // OverflowException.
                SyncInterval = Convert.ToInt32(value);
            }
            else if (KeyComparer.Compare(name, "oauthclientid") == 0)
            {
                RootFolder = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "oauthclientsecret") == 0)
            {
                HostName = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "oauthjwtcert") == 0)
            {
                TempDirectory = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "oauthjwtcertpassword") == 0)
            {
                Title = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "oauthjwtcertsubject") == 0)
            {
                Version = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "oauthjwtcerttype") == 0)
            {
                SecondaryUser = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "powerbienvironment") == 0)
            {
                ProxyAddress = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "responserowlimit") == 0)
            {
                HistoryLength = Convert.ToInt32(value);
            }
            else if (KeyComparer.Compare(name, "showhiddenentities") == 0)
            {
                AutoStart = Convert.ToBoolean(value);
            }
            else if (KeyComparer.Compare(name, "splitmeasures") == 0)
            {
                IsVerified = Convert.ToBoolean(value);
            }
            else if (KeyComparer.Compare(name, "splitmeasureson") == 0)
            {
                ReplicaName = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "sslservercert") == 0)
            {
                ClientSecret = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "throwskeynotfound") == 0)
            {
                ThrowsOnMissingKey = Convert.ToBoolean(value);
            }
            else if (KeyComparer.Compare(name, "timeout") == 0)
            {
                QuotaMb = Convert.ToInt32(value);
            }
            else if (KeyComparer.Compare(name, "verbosity") == 0)
            {
                StatusText = Convert.ToString(value);
            }
            else if (KeyComparer.Compare(name, "workspace") == 0)
            {
                SourceTag = Convert.ToString(value);
            }
            else
            {
                // Unknown key: no property changes, and the false result lets the caller report or
                // skip the name.
                applied = false;
            }
            return applied;
        }

        /// <summary>
        /// Maps either spelling of a setting to its display name, using the same alias pairs as
        /// Contains and the same order. Example: "ResponseRowLimit" returns "Response Row Limit".
        /// The first match returns, so order matters only if KeyComparer would let one name match
        /// two pairs.
        /// </summary>
        public override string ReadValue(string name)
        {
            if (IsAlias(name, "AuthScheme", "Auth Scheme")) return "Auth Scheme";
            if (IsAlias(name, "AzureEnvironment", "Azure Environment")) return "Azure Environment";
            if (IsAlias(name, "AzureTenant", "Azure Tenant")) return "Azure Tenant";
            if (IsAlias(name, "BrowsableSchemas", "Browsable Schemas")) return "Browsable Schemas";
            if (IsAlias(name, "Catalog", "Catalog")) return "Catalog";
            if (IsAlias(name, "CustomHeaders", "Custom Headers")) return "Custom Headers";
            if (IsAlias(name, "ExposeMemberKeys", "Expose Member Keys")) return "Expose Member Keys";
            if (IsAlias(name, "ExpressionInDescription", "Expression In Description")) return "Expression In Description";
            if (IsAlias(name, "ExtraProperties", "Extra Properties")) return "Extra Properties";
            if (IsAlias(name, "IncludeJoinColumns", "Include Join Columns")) return "Include Join Columns";
            if (IsAlias(name, "MaxRows", "Max Rows")) return "Max Rows";
            if (IsAlias(name, "OAuthClientId", "OAuth Client Id")) return "OAuth Client Id";
            if (IsAlias(name, "OAuthClientSecret", "OAuth Client Secret")) return "OAuth Client Secret";
            if (IsAlias(name, "OAuthJWTCert", "OAuth JWT Cert")) return "OAuth JWT Cert";
            if (IsAlias(name, "OAuthJWTCertPassword", "OAuth JWT Cert Password")) return "OAuth JWT Cert Password";
            if (IsAlias(name, "OAuthJWTCertSubject", "OAuth JWT Cert Subject")) return "OAuth JWT Cert Subject";
            if (IsAlias(name, "OAuthJWTCertType", "OAuth JWT Cert Type")) return "OAuth JWT Cert Type";
            if (IsAlias(name, "PowerBIEnvironment", "Power BI Environment")) return "Power BI Environment";
            if (IsAlias(name, "ResponseRowLimit", "Response Row Limit")) return "Response Row Limit";
            if (IsAlias(name, "ShowHiddenEntities", "Show Hidden Entities")) return "Show Hidden Entities";
            if (IsAlias(name, "SplitMeasures", "Split Measures")) return "Split Measures";
            if (IsAlias(name, "SplitMeasuresOn", "Split Measures On")) return "Split Measures On";
            if (IsAlias(name, "SSLServerCert", "SSL Server Cert")) return "SSL Server Cert";
            if (IsAlias(name, "ThrowsKeyNotFound", "Throws Key Not Found")) return "Throws Key Not Found";
            if (IsAlias(name, "Timeout", "Timeout")) return "Timeout";
            if (IsAlias(name, "Verbosity", "Verbosity")) return "Verbosity";
            if (IsAlias(name, "Workspace", "Workspace")) return "Workspace";
            // An empty string, not null, marks an unknown name, so callers should test for length
            // zero.
            return "";
        }

        /// <summary>
        /// Exports all 27 current values as strings keyed by compact name, filling only the gaps.
        /// Entries the bag already has are left untouched, so values put into the bag before this
        /// call take precedence over these properties. Example: with defaults and an empty bag,
        /// MaxRows gets "-1", Timeout "60" and ExposeMemberKeys "False".
        /// </summary>
        public override void Apply(PropertyBag bag)
        {
            AddMissing(bag, "AuthScheme", HubName.ToString());
            AddMissing(bag, "AzureEnvironment", UserName.ToString());
            AddMissing(bag, "AzureTenant", NodeName.ToString());
            AddMissing(bag, "BrowsableSchemas", WorkspacePath.ToString());
            AddMissing(bag, "Catalog", DataPath.ToString());
            AddMissing(bag, "CustomHeaders", ChannelName.ToString());
            // bool.ToString produces "True" or "False" with a capital letter; Convert.ToBoolean in
            // TrySet reads either form back.
            AddMissing(bag, "ExposeMemberKeys", UseCompression.ToString());
            AddMissing(bag, "ExpressionInDescription", IsReadOnly.ToString());
            AddMissing(bag, "ExtraProperties", Description.ToString());
            AddMissing(bag, "IncludeJoinColumns", IsActive.ToString());
            // Int32.ToString formats with the current culture, so the text written for the numeric
            // settings follows that culture.
            AddMissing(bag, "MaxRows", SyncInterval.ToString());
            AddMissing(bag, "OAuthClientId", RootFolder.ToString());
            AddMissing(bag, "OAuthClientSecret", HostName.ToString());
            AddMissing(bag, "OAuthJWTCert", TempDirectory.ToString());
            AddMissing(bag, "OAuthJWTCertPassword", Title.ToString());
            AddMissing(bag, "OAuthJWTCertSubject", Version.ToString());
            AddMissing(bag, "OAuthJWTCertType", SecondaryUser.ToString());
            AddMissing(bag, "PowerBIEnvironment", ProxyAddress.ToString());
            AddMissing(bag, "ResponseRowLimit", HistoryLength.ToString());
            AddMissing(bag, "ShowHiddenEntities", AutoStart.ToString());
            AddMissing(bag, "SplitMeasures", IsVerified.ToString());
            AddMissing(bag, "SplitMeasuresOn", ReplicaName.ToString());
            AddMissing(bag, "SSLServerCert", ClientSecret.ToString());
            AddMissing(bag, "ThrowsKeyNotFound", ThrowsOnMissingKey.ToString());
            AddMissing(bag, "Timeout", QuotaMb.ToString());
            AddMissing(bag, "Verbosity", StatusText.ToString());
            AddMissing(bag, "Workspace", SourceTag.ToString());
        }

        /// <summary>
        /// Adds one entry unless the bag already holds the key. The presence check uses
        /// StringHelper.NormalizeKey while the write uses StringHelper.DisplayKey. The guard keeps
        /// an existing entry from being overwritten only if both helpers lead the bag to the same
        /// entry.
        /// </summary>
        private static void AddMissing(PropertyBag bag, string key, string value)
        {
            // Look up the bag by the normalized form of the compact key, so an entry already
            // stored under that form blocks the default from being written.
            if (!bag.ContainsKey(StringHelper.NormalizeKey(key)))
            {
                bag.SetValue(StringHelper.DisplayKey(key), value);
            }
        }
    }
}
