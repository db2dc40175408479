/*
 * Records query activity as nested XML in an XmlTraceWriter, sent either to the file at outputPath
 * or to memory. The writer is created lazily by the first Begin call, which also opens a root
 * tracing element. Each Begin call opens an op element and pushes a TraceOperation, numbered by
 * lastOperationId. EndOperation writes the result schema or exception details and pops the stack,
 * so Begin and End calls must pair. Messages, parameters and evaluation results land inside
 * whichever op is open. GetSummary returns the collected text, and ReleaseOutput disposes the
 * writer.
 */
using System;

namespace SqlNormalization
{
	internal class QueryTracer : IStatementLogger
	{
		/// <summary>
		/// The lock is static, so every tracer instance in the process shares it and their writes
		/// are serialized.
		/// </summary>
		private static readonly System.Object SyncRoot = new System.Object();
		private XmlTraceWriter writer;
		private TraceOperation statementNode;
		/// <summary>
		/// Incremented before each push, so operation ids start at 1 and rise by one with every
		/// Begin call.
		/// </summary>
		private int lastOperationId;
		private readonly int schemaOperationId;
		private readonly System.String outputPath;
		/// <summary>
		/// Set when the outermost operation ends and cleared by Flush. It selects the api_context
		/// text in each operation header.
		/// </summary>
		private bool readingResult;
		/// <summary> Writes query or command into the log
		///
		/// </summary>
		/// <param name="dataStatement">the data Statement, may be null.</param>
		/// <param name="snippet">a comment or a statement text, may be null.</param>
		/// <param name="wasCanceled">if <em>true</em> specifies that the query processing has been canceled, <em>false</em> otherwise.
		/// </param>
		/// <param name="resultSetIndex">index of the result set (multiple recordsets only).
		/// </param>
		public void  BeginStatement(EvdeFen.Sql.IDataStatement dataStatement, System.String snippet, bool wasCanceled, int resultSetIndex)
		{
			// names and values are matched by position: instance carries the result set index and
			// new_query the canceled flag.
			OpenOperation(dataStatement, null, snippet, new System.String[]{"instance", "new_query"}, new System.String[]{StringHelper.nQ(resultSetIndex), StringHelper.BoolToString(wasCanceled)});
		}
		
		public void  BeginQuery(EvdeFen.Sql.IDataStatement dataStatement, System.String snippet)
		{
			StartOperation(dataStatement, (EvdeFen.Sql.SqlStatement) null, snippet);
		}
		
		public void  BeginIndexedStatement(EvdeFen.Sql.IDataStatement dataStatement, System.String snippet, int resultSetIndex)
		{
			OpenOperation(dataStatement, null, snippet, new System.String[]{"slice"}, new System.String[]{StringHelper.nQ(resultSetIndex)});
		}
		
		public void  BeginQuery(EvdeFen.Sql.SqlStatement parsedQuery, System.String snippet)
		{
			StartOperation(null, parsedQuery, snippet);
		}
		
		public void  BeginRawQuery(System.String snippet)
		{
			StartOperation(null, null, snippet);
		}

		public void  EndOperation(System.Exception ex, EvdeFen.Sql.IResultSet rs)
		{
			lock (SyncRoot)
			{
				// An End call with no operation open returns without writing anything.
				if (this.statementNode == null)
				{
					return ;
				}
				
				// The schema is written only on success with a result set, and only for the
				// operation whose id equals schemaOperationId. An exception is written only when
				// its message is non-empty. With neither a result set nor an exception, only the
				// close and pop below happen.
				if (rs != null && ex == null)
				{
					// Log resultset schema if result set fetch operation has been successful and non-null.
					if (this.statementNode.GetId() == this.schemaOperationId)
					{
						WriteResultSet(rs);
					}
				}
				else
				{
					if (ex != null)
					{
						System.String exceptionDesc = StringHelper.GetMessage(ex);
						if (!StringHelper.IsNullOrEmpty(exceptionDesc))
						{
							// Log error or exception info into log.
							XmlTraceWriter w = this.writer;
							w.L("exception", "");
							w.v("type", "", ex.ToString());
							w.HZ(exceptionDesc);
							w.ry();
						}
					}
				}
				
				// At least one element has been opended
				// so let's close it.
				this.writer.ry();
				// Popping returns the parent operation, so nested operations unwind in the reverse
				// order of their Begin calls.
				this.statementNode = this.statementNode.Pop();
				if (this.statementNode == null)
				{
					// Once the stack is empty, later operations are tagged "reading result" until
					// Flush runs.
					this.readingResult = true;
				}
			}
		}
		
		public void  LogOperation(System.String snippet, LogLevel kind)
		{
			// The ordinal -1 is not used, because only Slice messages write an ordinal.
			WriteMessage(snippet, kind, - 1);
		}
		
		public void  LogOperation(int ordinal, System.String snippet)
		{
			WriteMessage(snippet, LogLevel.Slice, ordinal);
		}
		/// <summary> This API method called after query rewriting and partial evaluation has been done.
		///
		/// </summary>
		/// <param name="queryResult">Partial query evaluation result.
		/// </param>
		/// <param name="pushingLevel">Current pushing level.
		/// </param>
		public void  LogEvaluation(EvdeFen.Sql.IQueryEvaluationResult queryResult, EvdeFen.Sql.OperationRank pushingLevel)
		{
			XmlTraceWriter w = this.writer;
			w.L("Evaluation_Result", "");
			w.R("Pushing_Level", "", ((System.Object) pushingLevel).ToString());
			System.String elementTag = "Unsupported_Elements";
			KeyedMap<EvdeFen.Sql.OperationRank, ItemCollection<System.Object>> operations = queryResult.GetUnsupportedOperations();
			// A per-rank operation map takes precedence. Without one, the flat element list is
			// written. With neither, the Evaluation_Result element is closed at once and the
			// method returns.
			if (operations == null)
			{
				ItemCollection<System.Object> elements = queryResult.GetUnsupportedElements();
				if (elements == null)
				{
					w.ry();
					return ;
				}
				w.L(elementTag, "");
				WriteUnsupportedElements(elements);
				w.ry();
			}
			else
			{
				// Each rank gets its own Unsupported_Elements element with a rank attribute.
				for (IValueHolder iterator = operations.f(); iterator.pr(); )
				{
					EvdeFen.Sql.OperationRank rank = (EvdeFen.Sql.OperationRank) iterator.pE();
					w.L(elementTag, "");
					w.v("rank", "", ((System.Object) rank).ToString());
					WriteUnsupportedElements(operations.v(rank));
					w.ry();
				}
			}
			
			w.ry();
		}
		
		public void  LogParameters(EvdeFen.Sql.IDataStatement ds)
		{
			// The check runs before locking, so a statement without parameters writes no
			// Parameters element at all.
			if (ds.GetQueryParameters() == null || ds.GetQueryParameters().Size() == 0)
			{
				// That means the query has no parameters.
				return ;
			}
			
			lock (SyncRoot)
			{
				try
				{
					this.writer.L("Parameters", "");
					for (EvdeFen.Sql.SqlCollectionEnum<EvdeFen.Sql.QueryParameter> qpEnum = ds.GetQueryParameters().GetEnumerator(); qpEnum.MoveNext(); )
					{
						EvdeFen.Sql.QueryParameter qp = qpEnum.Current;
						this.writer.L("Parameter", "");
						// The inner finally pairs each Parameter's L with its ry even if a name or
						// value getter throws. The outer finally does the same for Parameters.
						try
						{
							this.writer.R("Name", "", qp.GetName());
							this.writer.R("Value", "", qp.GetValueAsString());
						}
						finally
						{
							this.writer.ry();
						}
					}
				}
				finally
				{
					this.writer.ry();
				}
			}
		}
		
		/// <summary>
		/// Only resets readingResult; the writer itself is not touched.
		/// </summary>
		public void  Flush()
		{
			this.readingResult = false;
		}
		
		public System.String GetSummary()
		{
			lock (SyncRoot)
			{
				// With no writer, either before the first Begin call or after ReleaseOutput, the
				// summary is an empty string.
				if (this.writer == null)
				{
					return "";
				}
				this.writer.ry();
				
				System.String txt = "";
				if (!StringHelper.IsNullOrEmpty(this.outputPath))
				{
					// Tracing output into file.
					try
					{
						// Any failure reading the file is swallowed, and the summary stays empty.
						txt = StringHelper.e(this.outputPath);
					}
					catch (System.Exception)
					{
					}
				}
				else
				{
					// Tracing output into memory.
					txt = this.writer.v();
				}
				
				return txt;
			}
		}
		
		public void  ReleaseOutput()
		{
			lock (SyncRoot)
			{
				if (this.writer == null)
				{
					return ;
				}
				this.writer.Dispose();
				// Clearing the field makes the next Begin call create a fresh writer and a new
				// root element.
				this.writer = null;
			}
		}

		private void  CreateWriter()
		{
			this.writer = new XmlTraceWriter();
			this.writer.HU("IncludeXMLDeclaration=false");
			if (!StringHelper.IsNullOrEmpty(this.outputPath))
			{
				// Tracing output into file.
				StringHelper.ft(this.outputPath);
				this.writer.HU("CloseStream=true");
				// FileShare.ReadWrite lets other handles open the file while the trace stream
				// holds it.
				this.writer.RS(new wvi(this.outputPath, true, System.IO.FileShare.ReadWrite));
			}
		}
		
		private void  PushOperation(EvdeFen.Sql.SqlStatement stmt, System.String desc)
		{
			// The first push creates the root node, and later pushes nest under the current node.
			// Each push takes the next id.
			if (this.statementNode == null)
			{
				this.statementNode = new TraceOperation(stmt, desc, (this.lastOperationId = this.lastOperationId + 1));
			}
			else
			{
				this.statementNode = this.statementNode.Push(stmt, desc, (this.lastOperationId = this.lastOperationId + 1));
			}
		}

		private static EvdeFen.Sql.SqlStatement GetParsedStatement(EvdeFen.Sql.IDataStatement dataStatement)
		{
			EvdeFen.Sql.SQLQuery q = dataStatement.GetQuery();
			// A null at any step yields no statement, so the op gets no query element.
			EvdeFen.Sql.SqlParser p = q == null?null:q.GetQuery();
			return p == null?null:p.GetStatement();
		}
		
		private void  WriteOperationHeader(System.String desc)
		{
			this.writer.v("id", "", StringHelper.nQ(this.lastOperationId));
			this.writer.v("desc", "", desc);
			this.writer.v("api_context", "", this.readingResult?"reading result":"query execution");
		}

		private void  StartOperation(EvdeFen.Sql.IDataStatement dataStatement, EvdeFen.Sql.SqlStatement parsedQuery, System.String snippet)
		{
			OpenOperation(dataStatement, parsedQuery, snippet, new System.String[0], new System.String[0]);
		}


		private void  OpenOperation(EvdeFen.Sql.IDataStatement dataStatement, EvdeFen.Sql.SqlStatement parsedQuery, System.String snippet, System.String[] names, System.String[] values)
		{
			// The statement is taken from dataStatement only when no parsed query was passed.
			if (parsedQuery == null && dataStatement != null)
			{
				parsedQuery = GetParsedStatement(dataStatement);
			}
			
			lock (SyncRoot)
			{
				if (this.writer == null)
				{
					CreateWriter();
					// Flush clears readingResult, so the first operation of a new writer is tagged
					// as query execution.
					Flush();
					this.writer.L("tracing", "");
				}
				
				PushOperation(parsedQuery, snippet);
				
				this.writer.L("op", "");
				WriteOperationHeader(snippet);
				// values is indexed by names, so it must be at least as long as names.
				for (int i = 0; i < names.Length; ++i)
				{
					this.writer.v(names[i], "", values[i]);
				}
				
				if (parsedQuery != null)
				{
					this.writer.R("query", "", parsedQuery.ToString());
				}
			}
		}
		
		private void  WriteMessage(System.String snippet, LogLevel kind, int ordinal)
		{
			// Empty snippets are skipped before locking. With no writer yet, the message is
			// dropped, so messages sent before the first Begin call are lost.
			if (StringHelper.IsNullOrEmpty(snippet))
			{
				return ;
			}
			
			lock (SyncRoot)
			{
				if (this.writer == null)
				{
					return ;
				}
				
				// Slice messages get their own element carrying the ordinal.
				if (LogLevel.Slice.Equals(kind))
				{
					this.writer.L("slice", "");
					this.writer.v("ordinal", "", StringHelper.nQ(ordinal));
					this.writer.HZ(snippet);
					this.writer.ry();
					return ;
				}
				
				System.String embed = null;
				// Info and Detail map to info, Action to action, and Warning to warning. Any other
				// kind writes nothing.
				if (LogLevel.Info.Equals(kind) || LogLevel.Detail.Equals(kind))
				{
					// Pure info
					embed = "info";
				}
				else if (LogLevel.Action.Equals(kind))
				{
					embed = "action";
				}
				else if (LogLevel.Warning.Equals(kind))
				{
					embed = "warning";
				}
				
				if (embed != null)
				{
					this.writer.R(embed, "", snippet);
				}
			}
		}
		
		private void  WriteSchema(EvdeFen.Sql.ColumnInfo[] cis)
		{
			try
			{
				this.writer.L("Schema", "");
				for (int i = 0; i < cis.Length; i++)
				{
					EvdeFen.Sql.ColumnInfo ci = cis[i];
					this.writer.L("Column", "");
					try
					{
						this.writer.R("TableName", "", ci.GetTableName());
						this.writer.R("TableAlias", "", ci.GetTableAlias());
						this.writer.R("ColumnName", "", ci.GetColumnName());
						this.writer.R("ColumnAlias", "", ci.GetColumnAlias());
					}
					finally
					{
						// The finally runs the ry matching each Column's L even when a ColumnInfo
						// getter throws.
						this.writer.ry();
					}
				}
			}
			finally
			{
				this.writer.ry();
			}
		}
		
		private void  WriteResultSet(EvdeFen.Sql.IResultSet rs)
		{
			// Metadata is fetched outside the try, so its own exceptions propagate without the
			// tracing refinement.
			EvdeFen.Sql.ColumnInfo[] cis = rs.GetMetadata();
			try
			{
				this.writer.L("ResultSet", "");
				WriteSchema(cis);
			}
			catch (System.Exception e)
			{
				// A failure while writing the schema is rethrown with a tracing error record
				// attached. The finally still runs the ry matching ResultSet.
				throw DriverErrors.Refine(e, new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorCodes.SQL_SYNTAX_ERROR, "[Tracing info] Getting result set while tracing has been interrupted by exception."));
			}
			finally
			{
				this.writer.ry();
			}
		}
		
		private void  WriteUnsupportedElements(ItemCollection<System.Object> list)
		{
			EvdeFen.Sql.SqlBuilder formatter = EvdeFen.Sql.SqlBuilder.CreateBuilder();
			// Duplicates are detected with Equals and GetHashCode, so an element repeated in the
			// list is written once.
			System.Collections.Generic.HashSet<System.Object> uniqueSet = new System.Collections.Generic.HashSet<System.Object>();
			
			for (var enumerator = list.GetItemEnumerator(); enumerator.MoveNext(); )
			{
				System.Object o = enumerator.get_Current();
				if (uniqueSet.Contains(o))
				{
					continue;
				}
				
				uniqueSet.Add(o);
				System.String s = null;
				if (o is EvdeFen.Sql.SqlExpression)
				{
					s = formatter.BuildExpr((EvdeFen.Sql.SqlExpression) o);
				}
				else if (o is EvdeFen.Sql.SqlTable)
				{
					s = formatter.BuildTable((EvdeFen.Sql.SqlTable) o);
				}
				else if (o == QueryEvaluator.WhereKey)
				{
					s = "WHERE (partial only)";
				}
				else if (o == QueryEvaluator.ReservedKey)
				{
					s = "GROUP BY (partial)";
				}
				else if (o is EvdeFen.Sql.SqlJoin)
				{
					// A join is written as its condition expression rather than as the whole join.
					s = formatter.BuildExpr(((EvdeFen.Sql.SqlJoin) o).GetCondition());
				}
				
				if (s != null)
				{
					XmlTraceWriter w = this.writer;
					w.L("element", "");
					w.R("SQL_Clause", "", s);
					w.R("Object", "", o.ToString());
					w.ry();
				}
			}
		}
	}
}
