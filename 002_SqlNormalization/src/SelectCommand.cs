/*
 * Handles SELECT and other data statements on the cached query path. ApplyPassThrough,
 * OnInitialize and NormalizeStatement filter catalogs, bind parameters and rewrite bit columns and
 * column metadata. ApplyRewrites then simplifies the query: a WHERE that is always true is
 * dropped, and ExecutionFlags becomes 2 when the WHERE is always false or LIMIT is 0.
 * ExecuteUncached reuses the current statement when its original text matches the parser.
 * ProcessResultSet passes each result to the cache session's Track.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
	internal class SelectCommand : AutoCacheQuery
	{
		public override void ApplyPassThrough()
		{
			// A plain SELECT (not SELECT INTO) gets catalog/schema filtering unless pass-through
			// is on, plus a syntax check; every other statement uses the base handling.
			if (Parser.GetSelect() != null && Parser.GetSelectInto() == null)
			{
				if (!Connection.IsQueryPassThrough())
				{
					ApplyCatalogSchemaFilter();
				}
				CheckSyntax();
			}
			else
			{
				base.ApplyPassThrough();
			}
		}

		protected internal override void OnInitialize()
		{
			if (!Connection.IsQueryPassThrough())
			{
				BindParameters();
			}
		}

		public override void NormalizeStatement()
		{
			base.NormalizeStatement();

			if (PassThroughMode.IsEnabled())
			{
				return;
			}

			if (Parser.GetSelect() != null ||
				Parser.GetInsert() != null ||
				Parser.GetUpdate() != null ||
				Parser.GetDelete() != null ||
				Parser.GetUpsert() != null ||
				Parser.GetGetDeleted() != null)
			{
				new BitAsBoolNormalizer(Session).Modify(Parser);

				IDataAccess daowner = this.GetDataAccess();
				KeyedMap<string, ColumnCollection> columnMap = new KeyedMap<string, ColumnCollection>();
				// Walks the data access chain to the first ScriptedDataAccess and, if one is
				// found, reads column metadata for each source table through a new
				// ScriptedDataAccess, keyed by table name. A failure leaves the map partly or
				// fully empty, and MetadataModifier still runs with it.
				while ((daowner != null))
				{
					if (daowner is ScriptedDataAccess)
					{
						try
						{
							ScriptedDataAccess dao = new ScriptedDataAccess(Session, null);
							SqlCollection<SqlTable> sourceTn = SqlUtilities.GetSourceTables(Parser.GetStatement());
							if (sourceTn != null)
							{
								foreach (SqlTable tn in sourceTn)
								{
									ColumnInfo[] infos = dao.GetColumns(tn.GetCatalog(), tn.GetSchema(), tn.GetName(), null);
									if (infos != null)
									{
										columnMap.Put(tn.GetName(), new ColumnCollection(infos));
									}
								}
							}
						}
						catch (System.Exception)
						{
							// do nothing.
						}

						break;
					}

					daowner = daowner.GetNext();
				}

				new MetadataModifier(Session, columnMap).Modify(Parser);
			}
		}

		protected internal override IResultSet ProcessResultSet(IResultSet rs)
		{
			rs = base.ProcessResultSet(rs);

			CacheSession ms = Session.GetCacheSession();
			ms.Track(TargetTable, Parser, rs);

			return rs;
		}

		protected internal override IResultSet ExecuteUncached()
		{
			int endRow = GetExecutionFlags();
			IDataAccess daowner = this.GetDataAccess();
			// The current statement is reused only when a prepared query exists and its original
			// text matches the parser's by IsKeyMatch; otherwise a new statement carries the
			// metadata under DataMetadata.
			if (CurrentStatement != null &&
				this.PreparedQuery != null &&
				StringHelper.IsKeyMatch(CurrentStatement.GetQuery().GetQuery().GetOriginal(), Parser.GetOriginal()))
			{
				return daowner.ExecuteQuery(CurrentStatement, Parameters, endRow);
			}

			SQLQuery query = new SQLQuery(Parser, GetAttempt(), null, null);

			KeyedMap<string, object> settings = new KeyedMap<string, object>();
			settings.Put("DataMetadata", GetMetadata());
			query.SetSettings(settings);

			CurrentStatement = CreateStatement2(daowner, query);

			return daowner.ExecuteQuery(CurrentStatement, Parameters, endRow);
		}

		public override bool ApplyRewrites()
		{
			bool isModified = false;

			// prevStmt is compared by reference at the end; a different statement object means
			// parameters must be bound again.
			SqlStatement prevStmt = Parser.GetStatement();

			// resolve fragments
			Normalize(Parser);

			// Expanding * needs a named target that is not a function value table, the
			// ExpandAsteriskColumn option and no pass-through mode; isModified is set only if the
			// expanded parser differs.
			if (TargetTable != null && !StringHelper.IsNullOrEmpty(TargetTable.GetName()) && !TargetTable.IsFunctionValueTable() && Session.GetBoolOption(DbOptions.ExpandAsteriskColumn, false) && !PassThroughMode.IsEnabled())
			{
				SqlParser query = WildcardExpander.ExpandForMetadataSource(Parser, this);
				if (!query.Equals(Parser))
				{
					isModified = true;
					ReplaceParser(query);
				}
			}

			// Optimize the SELECT statement by removing the CRITERIA if it evaluate to true.
			bool caseSensitive = StringHelper.IsKeyMatch("CaseSensitive", Connection.GetConnectionProperty("QueryEngineMode"));
			// For example, WHERE 1 = 1 evaluates to true and the criteria are removed, while WHERE
			// 1 = 0 evaluates to false and sets ExecutionFlags to 2. A result that is not boolean
			// changes nothing.
			if (CanEvaluateCriteria(caseSensitive))
			{
				SqlValue where = SqlUtilities.EvaluateExpression(Parser.GetSelect().GetCriteria(), caseSensitive);
				if (where.GetValueType() == SqlValueType.BOOLEAN)
				{
					if (!where.GetValueAsBool(true))
					{
						ExecutionFlags = 2;
					}
					else
					{
						Parser.GetSelect().SetCriteria(null);
						ReplaceParser(Parser);
						isModified = true;
					}
				}
			}

			if (Parser.GetSelect() != null && Parser.GetSelect().GetLimit() == 0)
			{
				ExecutionFlags = 2;
			}

			if((object)prevStmt != (object)Parser.GetStatement())
			{
				isModified = true;
				BindParameters();
			}

			// The base rewrites always run, and the non-short-circuit | combines their result with
			// the local one.
			isModified = base.ApplyRewrites() | isModified;
			return isModified;
		}

		public override bool ShouldNormalize()
		{
			// Some data sources such as the local data source does not required * to be defined in the SELECT statement. However,
			// it needs to be handled correctly while going thru the data path. Thus the flag to allow the tests to bypass the checks.
			bool allowNoTableQuery = Session.GetBoolOption(DbOptions.SupportNoTableQuery, false);
			// Normalization is needed only for a SELECT with no table or a no-table name, and only
			// while pass-through and SupportNoTableQuery are both off.
			if ((PassThroughMode.IsEnabled() || allowNoTableQuery || Parser.GetSelect() == null || Parser.GetSelect().GetTable() != null &&
				!SqlUtilities.IsNoTable(Parser.GetSelect().GetTable().GetName())))
			{
				return false;
			}
			else
			{
				return true;
			}
		}

		private bool CanEvaluateCriteria(bool caseSensitive)
		{
			// Do not need to evaluate the criteria expression for non-standard query processors
			if (!Session.GetBoolOption(DbOptions.AllowEvaluateCriteria, true))
			{
				return false;
			}

			// Criteria are folded only when the option allows it, a WHERE exists, the table does
			// not resolve to a function value table, and the expression can be evaluated with the
			// chosen case sensitivity.
			SqlQueryStatement select = Parser.GetSelect();
			if (select == null || select.GetCriteria() == null)
			{
				return false;
			}

			// Do not need to evaluate the criteria expression for SELECT of function value tables
			if (select.GetTable() != null && select.GetTable().Resolve() != null && select.GetTable().Resolve().IsFunctionValueTable())
			{
				return false;
			}

			if (!SqlUtilities.IsExpressionEvaluatable(select.GetCriteria(), caseSensitive))
			{
				return false;
			}

			return true;
		}
	}
}
