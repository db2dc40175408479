/*
 * Holds an ordered list of query parameters that may contain null slots, with resizing and a deep
 * copy built on the base collection's Size, Add and RemoveAt.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;

namespace EvdeFen.Sql
{
  public sealed class QueryParameterCollection : SqlCollection<QueryParameter>
  {
    public static QueryParameterCollection Empty = new QueryParameterCollection();

    public QueryParameterCollection(){}

    public QueryParameterCollection(int capacity) : base(capacity)
    {
    }
    /// <summary>
    /// Grows by appending nulls or shrinks by removing from the end: size 3 to 5 adds two null
    /// entries, and 5 to 2 removes indices 4, 3 and 2 in that order.
    /// </summary>
    public void SetSize(int size)
    {
      int capacity = Size();
      if (capacity == size)
        return;
      if (capacity < size)
      {
        for (int index = capacity; index < size; ++index)
          Add(null);
      }
      else
      {
        for (int index = capacity; index > size; --index)
          RemoveAt(index - 1);
      }
    }

    /// <summary>
    /// Deep copy that clones each parameter; a null entry is copied as null.
    /// </summary>
    public override object Clone()
    {
      QueryParameterCollection parameterCollection = new QueryParameterCollection(Size());
      foreach (QueryParameter queryParameter in this)
        parameterCollection.Add(queryParameter == null ? null : (QueryParameter)queryParameter.Clone());
      return parameterCollection;
    }
  }
}
