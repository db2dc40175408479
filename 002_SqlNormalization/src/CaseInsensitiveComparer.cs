/*
 * Orders strings with String.Compare while ignoring case, for any place that needs an
 * IComparer<string>.
 */
namespace SqlNormalization {
    using System;
    using System.Collections.Generic;
    using EvdeFen.Sql;

    internal class CaseInsensitiveComparer : IComparer<string> {
        public int Compare(string X, string Y) {
            return String.Compare(X, Y, true);
        }
    }
}
