/*
 * Describes one column by its name, size and qualifier.
 */
namespace SqlNormalization
{
  internal sealed class ColumnSpec
  {
    public string Name;

    public int Size;

    public string Qualifier;

    /// <summary>
    /// Sets the qualifier to an empty string rather than null.
    /// </summary>
    public ColumnSpec(string name, int size) : this(name, "", size)
    {
    }

    public ColumnSpec(string name, string qualifier, int size)
    {
      this.Name = name;
      this.Size = size;
      this.Qualifier = qualifier;
    }
  }
}
