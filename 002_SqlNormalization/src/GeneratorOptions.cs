/*
 * Holds code generation settings as public mutable fields with defaults. Name starts as null,
 * Wildcard as "*" and every other string as empty, Limit as -1, Enabled and Strict as true and the
 * other flags as false. Mappings and Cache are created fresh for each instance, so no two
 * instances share them.
 */
using System.Text.RegularExpressions;
using System.Windows.Forms;
using EvdeFen.Sql;
using System.ComponentModel;
using System.Data.Common;

namespace SqlNormalization
{
    internal sealed class GeneratorOptions
    {
        public string Name = null;
        public string Prefix = "";
        public string Header = "";
        public string Wildcard = "*";
        public string Suffix = "";
        public bool IncludeComments = false;
        public string Separator = "";
        public string Indent = "";
        public string PackageName = "";
        public string Prologue = "";
        public string Epilogue = "";
        public string Label = "";
        public string Comment = "";
        public string Marker = "";
        public string Group = "";
        public string Description = "";
        public string Tag = "";
        public DataTypeList Mappings = new DataTypeList();
        public bool Enabled = true;
        public bool Strict = true;
        public bool Verbose = false;
        public bool Trim = false;
        public bool DebugEnabled;
        public bool SkipEmpty = false;
        public bool Sorted = false;
        public int Limit = -1;
        public bool Deferred;
        public PropertyBag Cache = new PropertyBag();
    }
}
