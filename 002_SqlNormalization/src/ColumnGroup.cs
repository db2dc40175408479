/*
 * Pairs a group name with its column specs and a column count.
 */
namespace SqlNormalization
{
  internal sealed class ColumnGroup
  {
    /// <summary>
    /// Takes the count from the array length, so columns must not be null.
    /// </summary>
    public ColumnGroup(string name, ColumnSpec[] columns)
    {
      this.Name = name;
      this.Columns = columns;
      this.ColumnCount = this.Columns.Length;
    }

    /// <summary>
    /// Lets the caller give a count that need not match the array length.
    /// </summary>
    public ColumnGroup(string name, ColumnSpec[] columns, int columnCount)
    {
      this.Name = name;
      this.Columns = columns;
      this.ColumnCount = columnCount;
    }

    public string Name;

    public int ColumnCount;

    public ColumnSpec[] Columns;
  }
}
