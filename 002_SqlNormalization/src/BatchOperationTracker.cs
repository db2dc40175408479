/*
 * Wraps the first data-access layer in the connection's chain that can manage batches. Adds,
 * executes and queries are passed on to it, with logging, per-statement validation and optional
 * transaction control added around them. Each AddBatch validates a statement text once per batch,
 * then forwards it; at verbosity 2 or more it records the statement type and table so ExecuteBatch
 * can log per-table summaries. When no batch layer is found, adds do nothing and counts, rows and
 * results come back empty or zero.
 */
using System;
using System.Collections.Generic;
using EvdeFen.Sql;
namespace SqlNormalization
{
	internal class BatchOperationTracker : IBatchOperationMgr
	{
		private DataConnection connection;
		private IBatchOperationMgr batchManager;
		private Dictionary<string, string> preparedStatements;
		/// <summary>
		/// Starts at 1, is incremented after every ExecuteBatch (success or failure), and is handed
		/// to the batch validator.
		/// </summary>
		internal int batchGeneration = 1;
		private bool disableAutoCommit;
		private ILogger logger;
		private int verbosity;
		/// <summary>
		/// Created at declaration, so RecordBatchEntry, ClearBatch and the execute cleanup always
		/// find a dictionary even when the constructor does not replace it.
		/// </summary>
		private Dictionary<StatementType, List<BatchEntry>> batchStats = new Dictionary<StatementType, List<BatchEntry>>();


		public BatchOperationTracker(DataConnection connection)
		{
			this.connection = connection;
			this.preparedStatements = new Dictionary<string, string>();
			// A failure while looking up the batch layer is swallowed; batchManager stays null and
			// every forwarding method falls back to its no-op or zero result.
			try
			{
				this.batchManager = QueryBatchOperationDataAccess(connection);
			}
			catch (System.Exception)
			{
			}
			
			// An explicit connection property wins; otherwise the database option decides,
			// defaulting to true.
			this.disableAutoCommit = connection.GetBoolProperty("DisableAutoCommitInBatch", 
                		                          	connection.GetDbOptionBool(DbOptions.DisableAutoCommitInBatch, true)
				);
			this.verbosity = connection.GetVerbosity();
			this.logger = connection.GetLogger();
			if (this.logger != null && this.verbosity >= 2)
			{
				this.batchStats = new Dictionary<StatementType, List<BatchEntry>>();
			}
		}

		
		/// <summary>
		/// The index is the delegated count minus one, so this must run after the delegated
		/// AddBatch: after the third add the count is 3 and the entry gets index 2.
		/// </summary>
		private void RecordBatchEntry(SqlParser sqlParser)
		{
			int i = this.batchManager.GetBatchCount() - 1;
			StatementType statementType = sqlParser.GetStatementType();
			SqlTable table = (sqlParser.GetStatement() == null) ? null : sqlParser.GetStatement().GetTable();
			if (!this.batchStats.ContainsKey(statementType))
			{
				this.batchStats.Add(statementType, new List<BatchEntry>());
			}
			this.batchStats[statementType].Add(new BatchEntry(i, table));
		}
		public void AddBatch(IDataStatement dataStatement, SqlParser sqlParser)
		{
			if (this.batchManager != null)
			{
				this.PrepareStatement(sqlParser);
				if (this.logger != null && this.verbosity >= 4)
				{
					SqlTextBuilder b = new SqlTextBuilder();
					b.Append("Executing general addbatch operation.");
					b.Append(" Query:");
					// Falls back to the original SQL text when the parser produced no statement.
					string text = (sqlParser.GetStatement() == null) ? sqlParser.GetOriginal() : sqlParser.GetStatement().ToString();
					b.Append(text);
					b.Append(".");
					this.connection.GetLogger().Log(4, LogModule.SqlBulk, b.ToString(), new object[0]);
				}
				this.batchManager.AddBatch(dataStatement, sqlParser);
				if (this.logger != null && this.verbosity >= 2)
				{
					this.RecordBatchEntry(sqlParser);
				}
			}
		}
		/// <summary>
		/// Same flow as the other overload, but also logs each parameter at verbosity 4.
		/// </summary>
		public void AddBatch(IDataStatement dataStatement, SqlParser sqlParser, QueryParameterCollection parameters)
		{
			if (this.batchManager != null)
			{
				this.PrepareStatement(sqlParser);
				if (this.logger != null && this.verbosity >= 4)
				{
					SqlTextBuilder b = new SqlTextBuilder();
					b.Append("Executing general addbatch operation.");
					b.Append(" Query:");
					string text = (sqlParser.GetStatement() == null) ? sqlParser.GetOriginal() : sqlParser.GetStatement().ToString();
					b.Append(text);
					b.Append(".");
					this.connection.GetLogger().Log(4, LogModule.SqlBulk, b.ToString(), new object[0]);
				}
				this.batchManager.AddBatch(dataStatement, sqlParser, parameters);
				if (this.logger != null)
				{
					if (this.verbosity >= 4)
					{
						SqlTextBuilder b2 = new SqlTextBuilder();
						b2.Append("Inserted data. Parameters:");
						for (int i = 0; i < parameters.Size(); i++)
						{
							if (i != 0)
							{
								b2.Append(",");
							}
							QueryParameter queryParameter = parameters.Get(i);
							object originalValue = queryParameter.GetOriginalValue();
							if (originalValue == null)
							{
								b2.Append("[null]");
							}
							else if (object.ReferenceEquals(originalValue, NullMarkers.l))
							{
								b2.Append("EXPLICIT_NULL");
							}
							else
							{
								b2.Append(queryParameter.GetValueAsString());
							}
						}
						b2.Append(".");
						this.connection.GetLogger().Log(4, LogModule.SqlBulk, b2.ToString(), new object[0]);
					}
					if (this.verbosity >= 2)
					{
						this.RecordBatchEntry(sqlParser);
					}
				}
			}
		}
		/// <summary>
		/// Emptying the prepared set means every statement text is validated again in the next
		/// batch.
		/// </summary>
		public void ClearBatch()
		{
			this.preparedStatements.Clear();
			if (this.batchManager != null)
			{
				this.batchManager.ClearBatch();
			}
			if (this.batchStats != null)
			{
				this.batchStats.Clear();
			}
		}
		public int[] ExecuteBatch()
		{
			// True only when this call switched autocommit off. It drives the commit on success,
			// the rollback on failure, and the restore in finally.
			bool flag = false;
			try
			{
				if (this.disableAutoCommit && this.IsAutoCommit())
				{
					flag = this.SetAutoCommit(false);
				}
			}
			catch (System.Exception ex)
			{
				// If switching autocommit off fails, the error is only logged and the batch runs
				// under the current mode.
				this.connection.LogMessage(2, LogModule.SqlBulk, ex.Message, new object[0]);
			}
			int[] result;
			try
			{
				int[] array = new int[0];
				if (this.batchManager != null)
				{
					array = this.batchManager.ExecuteBatch();
					if (flag)
					{
						this.connection.CommitChanges();
					}
				}
				if (this.logger != null && this.verbosity >= 2)
				{
					this.LogBatchSummary();
				}
				result = array;
			}
			catch (System.Exception ex2)
			{
				// A rollback failure is logged at level 1 so it cannot hide the batch error, which
				// is rethrown converted with the BULK source.
				try
				{
					if (flag)
					{
						this.connection.RollbackChanges();
					}
				}
				catch (System.Exception ex3)
				{
					if (this.logger != null)
					{
						this.logger.Log(1, LogModule.SqlBulk, ex3.Message, new object[0]);
					}
				}
				throw DriverErrors.ToOmExceptionFromSource(ex2, ErrorSource.BULK);
			}
			finally
			{
				// Runs on both paths, so the recorded entries never leak into the next batch and
				// the generation always advances.
				if (this.batchStats != null)
				{
					this.batchStats.Clear();
				}
				this.batchGeneration++;
				if (flag)
				{
					this.SetAutoCommit(true);
				}
			}
			return result;
		}


		/// <summary>
		/// For each statement type, groups entries by full table name using a visited array, and
		/// logs one line per table with operation count, summed affected rows and failures. For
		/// example, UPDATE entries on A, B, A give A with 2 operations and B with 1.
		/// </summary>
		private void LogBatchSummary()
		{
			foreach (StatementType current in this.batchStats.Keys)
			{
				List<BatchEntry> list = this.batchStats[current];
				bool[] array = new bool[list.Count];
				string typeName = current.ToString();
				for (int i = 0; i < list.Count; i++)
				{
					if (!array[i])
					{
						int num = 0;
						int num2 = 0;
						int num3 = 0;
						BatchEntry entry = list[i];
						// Entries without a table are grouped together under one placeholder name.
						string text = (entry.Table == null) ? "UNKNOWN TABLE" : entry.Table.GetFullName();
						for (int j = i; j < list.Count; j++)
						{
							if (!array[j])
							{
								BatchEntry other = list[j];
								string text2 = (other.Table == null) ? "UNKNOWN TABLE" : other.Table.GetFullName();
								if (text2.Equals(text))
								{
									array[j] = true;
									num++;
									num2 += this.GetBatchAffectedRows(other.BatchIndex);
									if (this.GetBatchError(other.BatchIndex) != null)
									{
										// Each failing entry also gets its own level-1 error line
										// before the summary.
										this.connection.GetLogger().Log(1, LogModule.SqlBulk, "Executing batch failed. Error: " + StringHelper.GetMessage(this.GetBatchError(other.BatchIndex)), new object[0]);
										num3++;
									}
								}
							}
						}
						object[] args = new object[5];
						args[0] = typeName;
						args[1] = text;
						args[2] = num;
						args[3] = num2;
						args[4] = num3;
						this.connection.LogMessage(2, LogModule.SqlBulk, MessageFormatter.L("Executed batch {0} on [{1}]. Operations: {2}. Affected rows: {3}. Failures: {4}.", args), new object[0]);
					}
				}
			}
		}
		public int GetBatchAffectedRows(int batchIndex)
		{
			if (this.batchManager != null)
			{
				return this.batchManager.GetBatchAffectedRows(batchIndex);
			}
			return 0;
		}
		public System.Exception GetBatchError(int batchIndex)
		{
			if (this.batchManager != null)
			{
				return this.batchManager.GetBatchError(batchIndex);
			}
			return null;
		}
		public int GetBatchCount()
		{
			if (this.batchManager != null)
			{
				return this.batchManager.GetBatchCount();
			}
			return 0;
		}
		public void SetContextVariable(string key, string value)
		{
			if (this.batchManager != null)
			{
				this.batchManager.SetContextVariable(key, value);
			}
		}
		/// <summary>
		/// Walks the chain through GetNext and returns the first layer implementing the interface,
		/// or null when the chain ends.
		/// </summary>
		private static IBatchOperationMgr QueryBatchOperationDataAccess(DataConnection connection)
		{
			IDataAccess dataAccess = connection.GetDataAccess2();
			while (dataAccess != null)
			{
				if (dataAccess is IBatchOperationMgr)
				{
					return (IBatchOperationMgr)dataAccess;
				}
				dataAccess = dataAccess.GetNext();
			}
			return null;
		}
		private bool IsAutoCommit()
		{
			return this.connection.IsAutoCommitEnabled();
		}
		/// <summary>
		/// Always reports success; ExecuteBatch stores this result as its flag.
		/// </summary>
		private bool SetAutoCommit(bool enabled)
		{
			this.connection.SetAutoCommitMode(enabled);
			return true;
		}
		/// <summary>
		/// Keyed by original SQL text, so repeated texts in one batch are validated only once. A
		/// null parser or a null text skips validation.
		/// </summary>
		private void PrepareStatement(SqlParser sqlParser)
		{
			if (sqlParser != null && sqlParser.GetOriginal() != null && !this.preparedStatements.ContainsKey(sqlParser.GetOriginal()))
			{
				BatchUpdateValidator.CanRunAsBatch(sqlParser, this.connection, this.batchGeneration);
				this.preparedStatements.Add(sqlParser.GetOriginal(), "true");
			}
		}
	}
	/// <summary>
	/// Pairs a delegated batch index with the statement's table, which is null when the parser
	/// produced no statement.
	/// </summary>
	internal sealed class BatchEntry
	{
		public readonly SqlTable Table;


		public readonly int BatchIndex;

		internal BatchEntry(int index, SqlTable table)
		{
			this.BatchIndex = index;
			this.Table = table;
		}
	}
}
