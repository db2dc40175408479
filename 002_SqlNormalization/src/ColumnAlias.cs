/*
 * Holds one result column's name, display name, index, ordinal, formula and source. The shorter
 * constructors fill in defaults by chaining down to the six-argument form.
 */
using System;

namespace SqlNormalization
{
  internal sealed class ColumnAlias
  {
    /// <summary>
    /// The name is used as the display name too.
    /// </summary>
    public ColumnAlias(string name, int index, int ordinal) : this(name, name, index, ordinal)
    {
    }

    /// <summary>
    /// Leaves Formula and Source null.
    /// </summary>
    public ColumnAlias(string name, string displayName, int index, int ordinal) : this(name, displayName, index, ordinal, null, null)
    {
    }

    public ColumnAlias(string name, string displayName, int index, int ordinal, ColumnMapping formula, string source)
    {
      this.Name = name;
      this.Ordinal = ordinal;
      this.Index = index;
      this.DisplayName = displayName;
      this.Formula = formula;
      this.Source = source;
    }

    public string Name;

    public int Index;

    public int Ordinal;

    public string DisplayName;

    public ColumnMapping Formula;

    public string Source;
  }
}
