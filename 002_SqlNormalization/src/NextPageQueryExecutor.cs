/*
 * Runs a query described by a request document and sends the result rows, preceded by schema rows
 * unless a next page is being fetched, to the request's sink. ExecuteQuery either parses and binds
 * the "query" property text, or, when that is empty, takes a parsed query, parameters and query id
 * stored on the request and copies every request property into the query settings. It registers
 * itself as a page watcher so that OnPageEnd can store a page token. WriteResultSet then writes
 * that token into an extra rows@next column. A rows@next request property sets
 * _isFetchingNextPage, which suppresses the schema rows.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization {
  internal sealed class NextPageQueryExecutor : AuthRequest, INextPageWatcher {

    /// <summary>
    /// Set by OnPageEnd; while null, no token is written into any row.
    /// </summary>
    private string _lastPageToken;
    /// <summary>
    /// Turns non-string column values into strings; it comes from the request's connection when
    /// that is a DataConnection, otherwise a default converter is created.
    /// </summary>
    private ValueConverter2 _converter;

    public string GetNextPageToken() {
      return "";
    }

    public void ExecuteQuery(IDocumentStore request) {
      IPropertyBag requestProps = request.GetProperties();
      String query = requestProps.Get("query");
      SqlParser queryExpression = CreateExpression(request, query);
      SQLQuery sqlQuery;
      string nextPageRows = request.GetProperty("rows@next");
      QueryParameterCollection dsQueryParameters;

      if (request.GetObject("connection") is DataConnection) {
        _converter = ((DataConnection)request.GetObject("connection")).GetTableCommands();
      } else {
        _converter = ValueConverter2.Default.Create();
      }
      dsQueryParameters = new QueryParameterCollection();

      if (queryExpression == null) {
        queryExpression = (SqlParser)request.GetObject("query");
        dsQueryParameters = (QueryParameterCollection) request.GetObject("parameters");
        string queryId = (string) request.GetObject("queryid");
        // Command type is 4 when the parser produced no statement, otherwise 1.
        sqlQuery = new SQLQuery(queryExpression, queryExpression.GetStatement() == null ? 4 : 1, queryId);

        KeyedMap<string, object> settings = new KeyedMap<string, object>();
        sqlQuery.SetSettings(settings);
        // Multi-valued properties are stored as string arrays and single ones as a string; a key
        // with two values becomes a two-element array.
        foreach (String next in requestProps.GetKeys()) {
          int propSize = requestProps.GetValueCount(next);
          if (propSize > 1) {
            String[] propArray = new String[propSize];
            for (int i = 0; i < propSize; i++) {
              propArray[i] = requestProps.GetValue(next, i);
            }
            settings.Put(next, propArray);
          } else {
            settings.Put(next, requestProps.Get(next));
          }
        }
        if (!string.IsNullOrEmpty(nextPageRows)) {
          settings.Put("rows@next", new PageInfo(nextPageRows));
          // Means we are trying to pull the next page.
          _isFetchingNextPage = true;
        }
      } else {
        // Parameters were already bound into the expression by CreateExpression, so the collection
        // passed on stays empty.
        sqlQuery = new SQLQuery(queryExpression, queryExpression.GetStatement() == null ? 4 : 1);
      }
      if (queryExpression == null) {
        return;
      }
      IDataStatement stmt = null;
      IResultSet rs = null;
      try {
        IDataAccess serverDataAccess = (IDataAccess) request.GetObject("dataaccess");
        // Execution goes to the next data access layer when one exists, otherwise to this one.
        var nextServerDataAccess = serverDataAccess.GetNext();
        if (nextServerDataAccess != null) {
          stmt = nextServerDataAccess.CreateStatement(sqlQuery);
          rs = nextServerDataAccess.ExecuteQuery(stmt, dsQueryParameters, 0);
        } else {
          stmt = serverDataAccess.CreateStatement(sqlQuery);
          rs = serverDataAccess.ExecuteQuery(stmt, dsQueryParameters, 0);
        }

        // The watcher is registered before rows are read, so a token reported during
        // WriteResultSet can still reach a row.
        rs.AddNextPageWatcher(this);
        WriteResultSet(request, rs);
      } catch (Exception ex) {
        // Any failure is converted to a driver exception; the finally block then closes the result
        // set before the statement, ignoring close errors so they cannot replace the original one.
        throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.CORE);
      } finally {
        if (rs != null) {
          try {
            rs.Close();
          } catch (Exception) {
          }
        }
        if (stmt != null) {
          try {
            stmt.Close();
          } catch (Exception) {
          }
        }
      }
    }

    /// <summary>
    /// Maps each column's lowercased alias, or its name when there is no alias, to its index, and
    /// adds rows@next after them. Three columns take indexes 0 to 2 and rows@next takes 3.
    /// </summary>
    public void WriteResultSet(IDocumentStore row, IResultSet rs) {
      PropertyBag tbl = new PropertyBag();
      ColumnInfo[] metaColumnsInfo = rs.GetMetadata();
      if (metaColumnsInfo == null) {
        return;
      }
      for (int i = 0; i < metaColumnsInfo.Length; i++) {
        ColumnInfo colInfo = metaColumnsInfo[i];
        string keyName = colInfo.GetColumnAlias() != null ? colInfo.GetColumnAlias() : colInfo.GetColumnName();
        keyName = keyName.ToLower();
        tbl.AddKey(keyName, i);
      }
      tbl.AddKey("rows@next", metaColumnsInfo.Length);
      if (!_isFetchingNextPage) {
        for (int i = 0; i < metaColumnsInfo.Length; i++) {
          ColumnInfo colInfo = metaColumnsInfo[i];
          row.SetProperty("Ordinal", "" + i);
          row.SetProperty("@isschema", "true");
          row.SetProperty("IsKey", colInfo.GetIsKey() ? "true" : "false");
          row.SetProperty("NumericScale", "" + colInfo.GetScale());
          row.SetProperty("NumericPrecision", "" + colInfo.GetPrecision());
          row.SetProperty("ColumnSize", "" + colInfo.GetColumnSize());
          row.SetProperty("DataTypeName", ColumnFactory.GetTypeName(colInfo.GetDataType()));
          row.SetProperty("Description", colInfo.GetDescription());
          row.SetProperty("IsAutoIncrement", colInfo.GetIsAutoIncrement() ? "true" : "false");
          row.SetProperty("BaseCatalogName", colInfo.GetCatalogName());
          row.SetProperty("BaseSchemaName", colInfo.GetSchemaName());
          row.SetProperty("BaseTableName", colInfo.GetTableName());
          row.SetProperty("TableName", colInfo.GetTableAlias());
          row.SetProperty("BaseColumnName", colInfo.GetColumnName());
          row.SetProperty("ColumnName", colInfo.GetColumnAlias());
          row.SetSchemaFinished();
        }
      }
      ResultSinkHandle sink = ((ConnectionStatement)row).GetSink();
      DataTypeList values = null;
      bool tokenWritten = false;
      // Each row is sent only when the next one is read or after the loop, so the last row stays
      // unsent and can still receive the token.
      while (rs.Next()) {
        if (values != null) {
          RowDefinition page = new RowDefinition(false, tbl, values, (DataTypeList)null);
          RowSource message = new RowSource((string)null, page);
          sink.Send(message);
        }
        values = new DataTypeList(tbl.GetKeysMap());
        values.SetKeys(tbl.GetKeysMap());
        for (int i = 0; i < metaColumnsInfo.Length; i++) {
          object val = rs.GetValue(i, 16);
          if (!(val is string)) {
            values.SetValue(i, _converter.ConvertToString(val));
          } else {
            values.SetValue(i, (string) val);
          }
        }
        // The token goes on the first row built after _lastPageToken becomes known, and only once.
        if (!tokenWritten && _lastPageToken != null) {
          values.SetValue((int)tbl.GetIndex("rows@next"), _lastPageToken);
          tokenWritten = true;
        }
      }
      // If the token only arrived after the last Next call, it lands on the final, still unsent
      // row.
      if (!tokenWritten && _lastPageToken != null && values != null) {
        values.SetValue((int)tbl.GetIndex("rows@next"), _lastPageToken);
      }
      if (values != null) {
        RowDefinition page = new RowDefinition(false, tbl, values, (DataTypeList)null);
        RowSource message = new RowSource((string)null, page);
        sink.Send(message);
      }
    }

    /// <summary>
    /// Returns null for empty text. It throws with the parser's message when parsing produced no
    /// statement, and binds the request's parameters using default datetime formats, converting any
    /// binding error.
    /// </summary>
    private static SqlParser CreateExpression(IDocumentStore request, string query) {
      SqlParser queryExpression = null;
      if (!StringHelper.IsNullOrEmpty(query)) {
        queryExpression = SqlParser.Parse(query);
        if (queryExpression.GetStatement() == null && queryExpression.GetFailedParseException() != null) {
          throw DriverExceptionFactory.CreateDriverException(ErrorSource.CORE, StringHelper.GetMessage(queryExpression.GetFailedParseException()), new object[0]);
        }
        try {
          QueryParameterCollection queryParameters = (QueryParameterCollection) request.GetObject("parameters");
          ConnectionHelpers.BindStatementParameters(queryExpression, queryParameters, SqlValue.DEFAULTDATETIMEFORMATS);
        } catch (Exception ex) {
          throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.CORE);
        }
      }
      return queryExpression;
    }

    public void OnNextPage(Object obj) {
    }

    /// <summary>
    /// Keeps the latest page token for WriteResultSet to put into the rows@next column.
    /// </summary>
    public void OnPageEnd(PageInfo pageInfo) {
      _lastPageToken = pageInfo.GetPageToken();
    }

    private bool _isFetchingNextPage = false;
  }
}
