/*
 * Copies rows from source tables or a query into a cache destination, optionally in successive
 * time windows driven by a time-check column, while recording per-statement status. ResolveTable
 * builds the options and opens the destination access. NormalizeStatement builds the target list
 * and the status saver. OpenResultSet then runs each target's Replicate under a lock named after
 * its cache table and sums the affected rows. Each ReplicateTarget (TableTarget for a table,
 * StatementTarget for a query) finds its filter column, uses ChangeWindow to build windowed cache
 * and get-deleted queries, and runs them through SaveResult, which fills a ReplicateQuery from the
 * row read by ReplicateResultReader. The shared noFilterColumn instance is a sentinel compared by
 * reference, meaning no time-check column was found.
 */
using System;
using System.Collections.Generic;

using EvdeFen.Sql;


namespace SqlNormalization {

	/// <summary>
	/// The replicate implementation.
	/// </summary>
	internal sealed class ReplicateCommand : StatementBase {
		
		/// <summary>
		/// The marker used when no time check column is available.
		/// </summary>
		private static SqlGeneralColumn noFilterColumn = new SqlGeneralColumn((string)null);
		
		public static string StatusDbName = "evdefen_sync_status.db";
		
		/// <summary>
		/// The logger to use.
		/// </summary>
		private ILogger logger = null;

		/// <summary>
		/// The tables and queries to replicate.
		/// </summary>
		private ReplicateTarget[] targets = null;

		/// <summary>
		/// The replication start date.
		/// </summary>
		private DateValue replicateStartDate = null;

		/// <summary>
		/// The replication end date.
		/// </summary>
		private DateValue replicateEndDate = null;

		/// <summary>
		/// The number of affected rows.
		/// </summary>
		private int affectedRows = 0;

		/// <summary>
		/// The number of deleted rows.
		/// </summary>
		private int deletedRows = 0;

		/// <summary>
		/// The status saver.
		/// </summary>
		private ReplicateStatus statusSaver = null;

		/// <summary>
		/// The destination database connection.
		/// </summary>
		private IRealDbDataAccess destinationAccess = null;

		/// <summary>
		/// The SQL information of the destination.
		/// </summary>
		private KeyedMap<string, string> sqlInfo = null;

		/// <summary>
		/// The initialization error.
		/// </summary>
		private Exception initializationError = null;

		
		/// <summary>
		/// The status table.
		/// </summary>
		private nnw statusTable = null;

		
		/// <summary>
		/// The replication options.
		/// </summary>
		public QueryOptions Options = null;

		
		/// <summary>
		/// The cache tolerance in seconds.
		/// </summary>
		public int ToleranceSeconds = 0;

		/// <summary>
		/// One unit of replication, either a table or a query. Subclasses must run ResetCounters
		/// before Replicate, because ResetCounters builds the column list, the read statement and
		/// the cache table, and clears the cached FilterColumn. GetFilterColumn computes its value
		/// lazily and keeps it until the next reset. A result equal to noFilterColumn disables time
		/// windows, the get-deleted query and the filter column name in load options.
		/// </summary>
		internal abstract class ReplicateTarget {
			
			/// <summary>
			/// the parent task.
			/// </summary>
			protected ReplicateCommand Owner;

			
			/// <summary>
			/// the logger.
			/// </summary>
			protected ILogger Logger;

			
			/// <summary>
			/// the options.
			/// </summary>
			protected QueryOptions Options;

			
			/// <summary>
			/// The number of affected records.
			/// </summary>
			protected int AffectedRows;

			/// <summary>
			/// The number of updated records.
			/// </summary>
			protected int UpdatedRows;

			
			/// <summary>
			/// Gets the column name used for validating the cache. Could be NULL.
			/// </summary>
			protected SqlColumn FilterColumn = null;

			/// <summary>
			/// The source table.
			/// </summary>
			public SqlTable SourceTable;

			
			/// <summary>
			/// The replicate definition.
			/// </summary>
			public SqlReplicateStatement Statement = null;

			
			/// <summary>
			/// The original source table.
			/// </summary>
			protected SqlTable ResolvedTable = null;

			/// <summary>
			/// The destination table.
			/// </summary>
			protected SqlTable CacheTable = null;
			
			///<summary>
			///The source columns.
			///</summary>
			protected SqlCollection<SqlColumn> Columns = null;

			/// <summary>
			/// initializes a new instance.
			/// </summary>
			/// <param name="a">the task</param>
			/// <param name="h">the table</param>
			protected ReplicateTarget(ReplicateCommand a, SqlTable h) {
				Owner = a;
				SourceTable = h;
				// Options is read from the owner at construction, so the owner's ResolveTable must
				// already have built Options. Because the same object is shared, later changes to
				// Owner.Options fields, such as the skip-delete flags set in NormalizeStatement,
				// are seen here.
				Logger = this.Owner.Connection.GetLogger();
				Options = Owner.Options;
				// The default Statement is the parsed replicate statement. TableTarget and
				// CreatePrefixedTarget replace it, which changes what is passed to the status
				// saver and, for StatementTarget, which table becomes the cache table.
				Statement = a.GetParser().GetReplicate();
			}

			/// <summary>
			/// Removes the column.
			/// </summary>
			public abstract void RemoveColumn(string p0);

			/// <summary>
			/// Gets the table to read from.
			/// </summary>
			/// <return>returns the table.</return>
			public abstract SqlTable GetReplicateTable();

			/// <summary>
			/// Gets the replicate read query to use.
			/// </summary>
			/// <return>returns the read query.</return>
			public abstract SqlStatement GetStatement3();

			/// <summary>
			/// Gets the destination table to replicate to.
			/// </summary>
			/// <return>returns the table.</return>
			public abstract SqlTable GetCacheTable();

			/// <summary>
			/// Gets the column name used for validating the cache. Could be NULL.
			/// </summary>
			/// <return>returns the column name.</return>
			public abstract SqlColumn GetFilterColumn();

			/// <summary>
			/// Gets the current status.
			/// </summary>
			/// <param name="p0">the table</param>
			/// <return>returns the status.</return>
			protected abstract ColumnCollection GetTableMetadata(SqlTable p0);

			/// <summary>
			/// Gets the number of affected records.
			/// </summary>
			/// <return>returns the count.</return>
			public int GetAffectedRows() {
				return this.AffectedRows;
			}

			/// <summary>
			/// Gets the number of updated records.
			/// </summary>
			/// <return>returns the count.</return>
			public int GetUpdatedRows() {
				return this.UpdatedRows;
			}

			/// <summary>
			/// start or restart
			/// </summary>
			public virtual void ResetCounters() {
				this.AffectedRows = 0;
				this.UpdatedRows = 0;
				// Clearing FilterColumn forces GetFilterColumn to recompute it against the
				// metadata that the subclass has just reloaded. That is why the overrides call
				// this last.
				this.FilterColumn = null;
			}

			/// <summary>
			/// execute and save the cache.
			/// </summary>
			/// <param name="a">the log message</param>
			/// <return>returns the count.</return>
			public int Replicate(string a, QueryParameterCollection h) {
				// The status step is taken only when a status saver exists and neither Options.j
				// nor Options.cum is set. If statusSaver.K() then returns true, z is set and o and
				// p are read from the saver. z enables the get-deleted queries, o feeds the
				// tolerance check, and p seeds the first window. l is passed to SaveStatus as the
				// window start-time argument and is refreshed after each window.
				DateValue l = DateValue.u();
				AffectedRows = 0;
				UpdatedRows = 0;
				DateValue o = null;
				DateValue p = null;
				bool z = false;
				bool ac;
				bool ap;
				ChangeWindow ae;
				CacheQueryHandler af;
				ReplicateQuery ak;
				ReplicateQuery al;
				Exception am;
				int ao;
				ap = Owner.statusSaver == null;
				if (!ap) {
					ap = Options.j || Options.cum;
					if (!ap) {
						Owner.statusSaver.G(Statement);
						ap = !Owner.statusSaver.K();
						if (!ap) {
							z = true;
							o = Owner.statusSaver.L();
							p = Owner.statusSaver.e();
						}
					}
				}
				// When ShouldReplicate declines, the method returns 0 without building any query,
				// so neither deletes nor loads run for this target.
				ap = Owner.ShouldReplicate(o);
				if (!ap) {
					ap = Logger == null;
					if (!ap) {
						Logger.Log(2, LogModule.SqlCache.WithConnId(Owner.Connection.GetConnectionId()), "LastModifiedTime, '{0}' is within Cache Tolerance. Skipping Replicate command.", new object[]{p == null ? "" : o.ToString()});
					}
					ao = 0;
				} else {
					// ac stays false for the first window only. From the second window on, the
					// freshly built CacheOptions have bit 0 cleared in u and Q, and also in w
					// unless brn is set, and P is forced true. This way the bit-0 settings apply
					// only to the first window.
					ac = false;
					ae = new ChangeWindow(this, p);
					af = Owner.CreateCacheHandler();
					// CreateQuery returns null when the read statement has no columns. In that
					// case the loop body never runs and the method returns 0.
					ak = this.CreateQuery(ae, h);
					al = null;
					ap = !z;
					if (!ap) {
						al = this.CreateDeletedQuery(ae);
					}
					try {
						while (ak != null) {
							// a is the key that OpenResultSet registered in ResultCache2. Once its
							// flag is cleared, the next window throws "Operation interrupted"
							// instead of starting. A null key skips this check.
							ap = a == null || ResultCache2.IsFlagged(a);
							if (!ap) {
								throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "Operation interrupted.");
							}
							// The delete query for a window runs before the load query for the
							// same window. When Options.cuf is set, its failure is swallowed and
							// loading continues.
							ap = al == null;
							if (!ap) {
								try {
									this.PrepareDelete(af, a, al);
									Owner.SaveResult(af, al);
								} catch (Exception) {
									ap = Options.cuf;
									if (!ap) {
										throw;
									}
								}
							}
							// PrepareCache replaces af.CacheOptions with a new object, so the flag
							// changes below apply to that window's options and never build up
							// across windows.
							this.PrepareCache(af, a, ak);
							ap = !ac;
							if (!ap) {
								ap = af.CacheOptions.brn;
								if (!ap) {
									af.CacheOptions.w &= ~1;
								}
								af.CacheOptions.u &= ~1;
								af.CacheOptions.Q &= ~1;
								af.CacheOptions.P = true;
							}
							// A non-empty ErrorMessage read back from the destination's result row
							// is turned into an exception here. The catch block below then records
							// it in the status.
							this.AffectedRows += Owner.SaveResult(af, ak);
							ap = StringHelper.IsNullOrEmpty(ak.ErrorMessage);
							if (!ap) {
								throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, ak.ErrorMessage);
							}
							ap = Owner.statusSaver == null;
							if (!ap) {
								// Status is saved after every successful window, so a failure in a
								// later window keeps the progress of the earlier ones.
								Owner.SaveStatus(Statement, AffectedRows, ak.RowCount, l, ak.EndParam, ak.MaxTime, ak.ErrorMessage, FilterColumn);
							}
							// AdvanceWindow returns false once there is no further bound, ending
							// the loop after this window. Otherwise the next window's queries are
							// built with the advanced thresholds.
							ap = ae.AdvanceWindow();
							if (!ap) {
								break;
							}
							ak = this.CreateQuery(ae, h);
							ap = !z;
							if (!ap) {
								al = this.CreateDeletedQuery(ae);
							}
							l = DateValue.u();
							ac = true;
						}
					} catch (Exception bg) {
						am = bg;
						// The error text is stored on the current query and saved as an error
						// status before rethrowing, but only when both a query and a status saver
						// exist.
						ap = ak == null || Owner.statusSaver == null;
						if (!ap) {
							ak.ErrorMessage = StringHelper.GetMessage(am);
							Owner.SaveStatus(Statement, AffectedRows, ak.RowCount, l, ak.EndParam, ak.MaxTime, ak.ErrorMessage, FilterColumn);
						}
						throw;
					} finally {
						// The handler is closed on success and on failure. An exception from
						// closing is caught and not rethrown, so it cannot hide the original
						// exception.
						try {
							af.CloseStatement();
						} catch (Exception bh) {
							am = bh;
						}
					}
					// The result is the sum of the row counts that SaveResult returned for every
					// load window of this call.
					ao = this.AffectedRows;
				}
				return ao;
			}

			/// <summary>
			/// Copy the table.
			/// </summary>
			/// <param name="a">the table</param>
			/// <return>returns the table to return.</return>
			protected SqlTable CopyTable(SqlTable a) {
				// The copy is built from catalog, schema and name only, so other properties of the
				// input table, such as an alias, are not carried over.
				return SqlTable.CreateBuilder(a.GetCatalog(), a.GetSchema(), a.GetName()).Build();
			}

			/// <summary>
			/// Returns the primary key columns of the table.
			/// </summary>
			/// <param name="a">the table</param>
			/// <return>returns the array.</return>
			protected string[] GetPrimaryKeyColumns(SqlTable a) {
				// Each key column is placed at its 1-based key sequence. For example, keys
				// reported as (seq 2, "B") and (seq 1, "A") give ["A", "B"]. Any exception is
				// logged, and the method returns whatever was built so far: null if the lookup
				// itself failed.
				string[] h = null;
				PrimaryKeyInfo[] l;
				try {
					l = Owner.Connection.GetPrimaryKeys(a.GetCatalog(), a.GetSchema(), a.GetName());
					h = new string[l.Length];
					for (int o = 0; (o < l.Length); o++) {
						int p = l[o].GetKeySeq();
						h[(p - 1)] = l[o].GetColumnName();
					}
				} catch (Exception z) {
					bool ac = Logger == null;
					if (!ac) {
						Logger.Log(2, LogModule.SqlCache.WithConnId(Owner.Connection.GetConnectionId()), ("ErrorMessage.ERR_GET_PK" + StringHelper.GetMessage(z)));
					}
				}
				return h;
			}

			/// <summary>
			/// Modify the column name of the column.
			/// </summary>
			/// <param name="a">the column</param>
			/// <return>returns the column.</return>
			protected SqlColumn QualifyColumn(SqlColumn a) {
				// When Options.cui or Options.cuj is set, the output name is rebuilt in upper case
				// (cui takes precedence) or lower case. A general column keeps its source name and
				// gets its alias, or its own name, cased as the new alias; for example, Name
				// becomes Name AS NAME under cui. Formula and constant columns change only when
				// they already have an alias. Wildcard columns are returned unchanged.
				bool h = Options.cui;
				bool l = Options.cuj;
				bool ac;
				if ((h || l)) {
					ac = ((a is SqlGeneralColumn) && !(a is SqlWildcardColumn));
					if (ac) {
						string o = a.GetColumnName();
						ac = a.HasAlias();
						if (ac) {
							o = a.GetAlias();
						}
						o = this.ApplyCase(o, h, l);
						a = new SqlGeneralColumn(a.GetTable(), a.GetColumnName(), o, a.GetValueExpr(), true);
					} else {
						ac = (a is SqlFormulaColumn);
						if (ac) {
							SqlFormulaColumn p = ((SqlFormulaColumn)(a));
							ac = p.HasAlias();
							if (ac) {
								string o = this.ApplyCase(a.GetAlias(), h, l);
								ac = (p is SqlAnalyticFormulaColumn);
								if (ac) {
									a = new SqlAnalyticFormulaColumn(p.GetColumnName(), o, p.GetParameters(), true, p.GetOverClause(), ((SqlAnalyticFormulaColumn)(p)).GetNullPolicy());
								} else {
									a = new SqlFormulaColumn(p.GetColumnName(), o, p.GetParameters(), true, p.GetOverClause());
								}
							}
						} else {
							ac = (a is SqlConstantColumn);
							if (ac) {
								SqlConstantColumn z = ((SqlConstantColumn)(a));
								ac = z.HasAlias();
								if (ac) {
									string o = this.ApplyCase(a.GetAlias(), h, l);
									a = new SqlConstantColumn(o, ((SqlValueExpression)(z.GetExpr())));
								}
							}
						}
					}
				}
				return a;
			}

			/// <summary>
			/// Modify the column name of the column.
			/// </summary>
			/// <param name="a">the table</param>
			/// <return>returns the table.</return>
			protected SqlTable QualifyTable(SqlTable a) {
				// Catalog, schema and name are each cased like the columns in QualifyColumn. Null
				// or empty parts pass through unchanged. Without either option the same table
				// object is returned.
				bool h = Options.cui;
				bool l = Options.cuj;
				SqlTable ae;
				if ((h || l)) {
					string o = this.ApplyCase(a.GetCatalog(), h, l);
					string p = this.ApplyCase(a.GetSchema(), h, l);
					string z = this.ApplyCase(a.GetName(), h, l);
					ae = SqlTable.CreateBuilder(o, p, z).Build();
				} else {
					ae = a;
				}
				return ae;
			}

			/// <summary>
			/// Gets the column used for deciding the time time check area.
			/// </summary>
			/// <param name="a">the connection</param>
			/// <param name="h">the table</param>
			/// <param name="l">the status</param>
			/// <return>returns the names.</return>
			protected string[] GetTimeCheckColumns(IDataConnection a, SqlTable h, ColumnCollection l) {
				// The candidate names come from the connection property ReplicateTimeCheckColumns
				// and the ReplicationIgnoreColumns list. That list is read from the connection's
				// own options when it is a DataConnection, otherwise from the global option
				// builder, and defaults to a single empty string.
				string o = StringHelper.NullToEmpty(a.GetConnectionProperty("ReplicateTimeCheckColumns"), "");
				string p;
				string ak;
				string[] z;
				ak = ",";
				string[] aq;
				if (a is DataConnection) {
					DataConnection al = (DataConnection)(a);
					string[] ao = new string[1];
					ao[0] = "";
					aq = al.GetDbOptionStringsOr(DbOptions.ReplicationIgnoreColumns, ao);
				} else {
					DbOptionBuilder ap = DataProvider.OptionBuilder;
					string[] ac = new string[1];
					ac[0] = "";
					aq = ap.GetConfigAsStringArray(DbOptions.ReplicationIgnoreColumns, ac);
				}
				p = StringHelper.um(ak, aq);
				z = ConnectionHelpers.GetColumnNamesWithLog(a, h, Logger, o, p);
				// Columns flagged in the metadata as time-check columns are placed in the
				// collection first, and the property-derived names z are then merged in through
				// StringHelper.pa. Callers take the first name in this order that exists on the
				// table.
				ItemCollection<string> ae = this.GetMetaTimeCheckColumns(l);
				StringHelper.pa(ae, z);
				return ae.ToArray();
			}

			/// <summary>
			/// Tests the time stamp.
			/// </summary>
			/// <param name="a">the timestamp</param>
			/// <return>returns the result.</return>
			private bool UsesTimeWindow(DateValue a) {
				// Windowing is off when Options.E is set or the target has no filter column. A
				// select over more than one table is always windowed.
				bool af = !Options.E;
				bool ae;
				if (!af) {
					ae = false;
				} else {
					SqlColumn h = this.GetFilterColumn();
					af = !(h == ReplicateCommand.noFilterColumn);
					if (!af) {
						ae = false;
					} else {
						SqlStatement l = this.GetStatement3();
						af = l is SqlSelectStatement;
						if (af) {
							af = ((SqlSelectStatement)(l)).GetTables().Size() <= 1;
							if (!af) {
								return true;
							}
						}
						// A null a means no previous status value, i.e. an initial replication.
						// Then the read table's name is compared in lower case against each entry
						// of IgnoreIntervalsOnInitialReplicate, and a match disables windowing for
						// this first run.
						af = a == null;
						if (af) {
							SqlTable o = l.GetTable();
							string p = o.GetName().ToLower();
							string[] z = DataProvider.OptionBuilder.GetConfigAsStringArray(DbOptions.IgnoreIntervalsOnInitialReplicate);
							af = z == null;
							if (!af) {
								string[] am = z;
								for (int ao = 0; (ao < am.Length); ao++) {
									string ac = am[ao];
									af = !ac.ToLower().Equals(p);
									if (!af) {
										return false;
									}
								}
							}
						}
						ae = true;
					}
				}
				return ae;
			}

			/// <summary>
			/// Create the parameter based on the condition.
			/// </summary>
			/// <param name="a">the parameter</param>
			/// <param name="h">the paramters</param>
			/// <return>returns the result.</return>
			private ReplicateQuery CreateQuery(ChangeWindow a, QueryParameterCollection h) {
				// A read statement without columns produces no query. Otherwise a clone is wrapped
				// in a cache statement aimed at the cache table, so the window conditions added
				// here stay off the statement that GetStatement3 returns for every window.
				bool ac = !(this.GetStatement3().GetColumns().Size() == 0);
				ReplicateQuery ae;
				if (!ac) {
					ae = null;
				} else {
					SqlCacheStatement l = new SqlCacheStatement(null);
					l.SetTable(this.GetCacheTable());
					SqlStatement o = ((SqlStatement)(this.GetStatement3().Clone()));
					SqlColumn p = this.GetFilterColumn();
					ac = !(p == ReplicateCommand.noFilterColumn);
					if (ac) {
						// A WHERE clause that already uses the filter column is rejected before
						// the window conditions are added. Otherwise the user's condition and the
						// window bounds on the same column would be combined.
						this.ValidateCriteria(this.GetStatement3().GetCriteria(), p.GetColumnName());
						ac = a.Threshold != null;
						if (ac) {
							// The start bound is added only when there is a Threshold, and the end
							// bound only when there is also a NextThreshold. With no window the
							// query reads everything, and with a last open-ended window it reads
							// everything after the start.
							o.AddCondition(new SqlCriteria(p, a.StartComparison, new SqlValueExpression("@replparam1")));
							ac = a.NextThreshold != null;
							if (ac) {
								o.AddCondition(new SqlCriteria(p, a.EndComparison, new SqlValueExpression("@replparam2")));
							}
						}
					}
					l.SetCacheStatement(o);
					SqlBuilder z = SqlBuilder.CreateBuilder();
					z.SetStatement(l);
					// The built statement is turned back into SQL text and parsed again, giving
					// the handler a fresh parser for this window. The bound values are supplied
					// later by ReplicateQuery.BuildParameters.
					SqlParser af = SqlParser.Parse(z.Build());
					ae = new ReplicateQuery(af, a.Threshold, a.NextThreshold, h);
				}
				return ae;
			}

			/// <summary>
			/// Create the parameter for getting deleted.
			/// </summary>
			/// <param name="a">the paramter</param>
			/// <return>returns the result.</return>
			private ReplicateQuery CreateDeletedQuery(ChangeWindow a) {
				SqlColumn h;
				SqlTable l;
				TableInfo o;
				SqlGetDeletedStatement p;
				SqlCacheStatement z;
				ReplicateQuery ac;
				// A get-deleted query is built only when all of these hold: the
				// ReplicationSupportDeleted option is on, there is a start Threshold, Options.U, a
				// SkipDelete key in cuv, Options.j and Options.cum are all absent, a filter column
				// exists, and a single source table can be named.
				bool ae = DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.ReplicationSupportDeleted, false);
				if (!ae) {
					ac = null;
				} else {
					ae = !(a.Threshold == null);
					if (!ae) {
						ac = null;
					} else {
						ae = !Options.U && !StringHelper.IsKeyMatch(Options.cuv, "SkipDelete") && !Options.j && !Options.cum;
						if (!ae) {
							ae = !Options.U && !StringHelper.IsKeyMatch(Options.cuv, "SkipDelete") || Logger == null;
							if (!ae) {
								Logger.Log(2, LogModule.SqlCache.WithConnId(Owner.Connection.GetConnectionId()), "The GetDeleted is skipped because the user specifies SKIP_DELETED or the destination provider doesn't support delete operation at all.");
							}
							ac = null;
						} else {
							h = this.GetFilterColumn();
							ae = !(h == ReplicateCommand.noFilterColumn);
							if (!ae) {
								ac = null;
							} else {
								l = this.GetReplicateTable();
								ae = !(l == null);
								if (!ae) {
									ac = null;
								} else {
									// GetTableInfo throws when neither a table nor a view matches,
									// so that error comes out of this method. A found table whose
									// SupportGetDeleted extra info is read as false by
									// StringHelper.Qc, with default true, produces no query.
									o = Owner.GetTableInfo(l);
									ae = o == null || StringHelper.Qc(o.GetExtraInfo("SupportGetDeleted"), true);
									if (!ae) {
										ac = null;
									} else {
										// An aliased table is rebuilt without its alias before it
										// becomes the target of the get-deleted statement.
										ae = !l.HasAlias();
										if (!ae) {
											l = SqlTable.CreateBuilder(l.GetCatalog(), l.GetSchema(), l.GetName()).Build();
										}
										p = new SqlGetDeletedStatement(null);
										p.SetTable(l);
										p.SetCriteria(new SqlCriteria(h, a.StartComparison, new SqlValueExpression("@replparam1")));
										ae = a.NextThreshold != null;
										if (ae) {
											p.AddCondition(new SqlCriteria(h, a.EndComparison, new SqlValueExpression("@replparam2")));
										}
										z = new SqlCacheStatement(null);
										z.SetTable(this.GetCacheTable());
										z.SetCacheStatement(p);
										// Unlike load queries, delete queries carry no user
										// parameters, only the window bounds.
										ac = new ReplicateQuery(SqlParser.Parse(SqlBuilder.CreateBuilder().Build(z)), a.Threshold, a.NextThreshold, null);
									}
								}
							}
						}
					}
				}
				return ac;
			}

			/// <summary>
			/// Initializes the parameter.
			/// </summary>
			/// <param name="a">the parameter</param>
			/// <param name="h">the query</param>
			/// <param name="l">the parameter</param>
			private void PrepareCache(CacheQueryHandler a, string h, ReplicateQuery l) {
				// The handler is reconfigured for each window because the parser changes from one
				// window to the next. P is forced false when Options.j or Options.cum is set. v
				// receives the ResultCache2 key, and e is true when the window has an end bound.
				LoadOptions o;
				bool p = l == null;
				if (!p) {
					a.SetConnection(Owner.Connection);
					a.SetParser(l.Parser);
					a.SetColumnDefinitions(Statement.GetColumnDefinitions());
					a.SetAttempt(1);
					a.SetTransformEvents(Owner.Connection.GetTransformEvents());
					a.SetDataAccess(Owner.destinationAccess);
					o = new LoadOptions();
					CopyOptions(o);
					p = !Options.j && !Options.cum;
					if (!p) {
						o.P = false;
					}
					o.v = h;
					o.e = (l.EndParam != null);
					// Primary key columns from the handler's current options are reused. When none
					// are present, for example on the first window or after PrepareDelete has
					// replaced the options without bsc, they are looked up again.
					p = a.CacheOptions == null || a.CacheOptions.bsc == null;
					if (!p) {
						o.bsc = a.CacheOptions.bsc;
					} else {
						o.bsc = GetPrimaryKeyColumns(this.GetReplicateTable());
					}
					a.CacheOptions = o;
					a.ResolveTable();
				}
			}

			/// <summary>
			/// Initializes the parameter.
			/// </summary>
			/// <param name="a">the parameter</param>
			/// <param name="h">the query</param>
			/// <param name="l">the parameter</param>
			private void PrepareDelete(CacheQueryHandler a, string h, ReplicateQuery l) {
				// Builds the same base options as PrepareCache but sets w to 4 instead of 3 and
				// always sets e. No column definitions are passed for the delete pass.
				LoadOptions o;
				bool p = l == null;
				if (!p) {
					a.SetConnection(Owner.Connection);
					a.SetParser(l.Parser);
					a.SetAttempt(1);
					a.SetTransformEvents(Owner.Connection.GetTransformEvents());
					a.SetDataAccess(Owner.destinationAccess);
					o = new LoadOptions();
					CopyOptions(o);
					o.w = 4;
					o.v = h;
					o.e = true;
					a.CacheOptions = o;
					a.ResolveTable();
				}
			}

			/// <summary>
			/// Validates the expression.
			/// </summary>
			/// <param name="a">the expression</param>
			/// <param name="h">the column</param>
			private void ValidateCriteria(SqlExpression a, string h) {
				// The WHERE tree is walked through conditions, NOT and criteria down to their
				// operands. Only an operand that is itself a column is checked, so a filter column
				// nested inside a function call is not seen.
				bool z = a != null;
				if (z) {
					z = a is SqlCondition;
					if (z) {
						SqlCondition l = ((SqlCondition)(a));
						this.ValidateCriteria(l.GetLeft(), h);
						this.ValidateCriteria(l.GetRight(), h);
					} else {
						z = a is SqlConditionNot;
						if (z) {
							SqlConditionNot o = ((SqlConditionNot)(a));
							this.ValidateCriteria(o.GetCondition(), h);
						} else {
							z = a is SqlCriteria;
							if (z) {
								SqlCriteria p = ((SqlCriteria)(a));
								this.ValidateOperand(p.GetLeft(), h);
								this.ValidateOperand(p.GetRight(), h);
							}
						}
					}
				}
			}

			/// <summary>
			/// Validates the expression.
			/// </summary>
			/// <param name="a">the expression</param>
			/// <param name="h">the column</param>
			private void ValidateOperand(SqlExpression a, string h) {
				bool l = ((((a != null) && (a is SqlColumn)) && StringHelper.IsKeyMatch(((SqlColumn)(a)).GetColumnName(), h)));
				if (l) {
					// Raised when a direct column operand matches the filter column name through
					// StringHelper.IsKeyMatch.
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The column [{0}] is not allowed in the WHERE clause of a replication", new object[]{h});
				}
			}

			/// <summary>
			/// Copy the parameter.
			/// </summary>
			/// <param name="a">the paramter</param>
			private void CopyOptions(LoadOptions a) {
				// Maps the query options onto load options. u is 59 when Options.j is set (with or
				// without O), 58 for O alone, and 0 otherwise.
				QueryOptions h = Options;
				a.w = 3;
				bool l;
				if ((h.O && h.j)) {
					a.u = 59;
				} else {
					l = (h.O && !h.j);
					if (l) {
						a.u = 58;
					} else {
						l = (!h.O && h.j);
						if (l) {
							a.u = 59;
						} else {
							a.u = 0;
						}
					}
				}
				// Q is built as bits: 1 for cum without j, 2 for ctw, 4 for cue and 8 for cty. For
				// example, ctw and cty together give 10.
				a.Q = 0;
				l = (h.cum && !h.j);
				if (l) {
					a.Q |= 1;
				}
				l = h.ctw;
				if (l) {
					a.Q |= 2;
				}
				l = h.cue;
				if (l) {
					a.Q |= 4;
				}
				l = h.cty;
				if (l) {
					a.Q |= 8;
				}
				// p uses the same precedence as ApplyCase: 1 when cui is set, else 2 when cuj is
				// set, else 0.
				l = h.cui;
				if (l) {
					a.p = 1;
				} else {
					l = h.cuj;
					if (l) {
						a.p = 2;
					} else {
						a.p = 0;
					}
				}
				// Bit 1 of O is set when any entry of cuq matches DATA_TRUNCATE.
				l = h.cuq != null;
				if (l) {
					for (int o = 0; (o < h.cuq.Length); o++) {
						l = StringHelper.IsKeyMatch(h.cuq[o], "DATA_TRUNCATE");
						if (l) {
							a.O |= 1;
						}
					}
				}
				a.i = (h.x ? 0 : 1);
				a.E = h.p;
				a.I = false;
				a.brc = h.cud;
				a.x = h.cua;
				a.D = true;
				a.P = true;
				a.brd = h.T;
				a.S = h.cuo;
				a.c = h.Y;
				// Calling GetFilterColumn here computes it on first use. The sentinel becomes a
				// null column name in the options.
				a.bqy = ((this.GetFilterColumn() == ReplicateCommand.noFilterColumn) ? null : this.GetFilterColumn().GetColumnName());
				a.a = h.cuk;
				a.v = null;
				a.bqz = !h.W;
				a.n = h.cup;
				a.bre = h.Q;
				a.brf = h.cut;
				a.g = h.v;
				a.b = h.cun;
				a.brm = h.cuv;
				a.brn = h.N;
			}

			/// <summary>
			/// Modifies the name.
			/// </summary>
			/// <param name="a">the name</param>
			/// <param name="h">the upper case</param>
			/// <param name="l">the lower case</param>
			/// <return>returns the name.</return>
			private string ApplyCase(string a, bool h, bool l) {
				// A null or empty name is returned as given. Upper case wins when both flags are
				// set. ToUpper and ToLower follow the current culture.
				string o = a;
				string p;
				bool z = !StringHelper.IsNullOrEmpty(a);
				if (!z) {
					p = a;
				} else {
					z = !h;
					if (!z) {
						p = o.ToUpper();
					} else {
						z = !l;
						if (!z) {
							p = o.ToLower();
						} else {
							p = o;
						}
					}
				}
				return p;
			}

			/// <summary>
			/// Gets the list of meta columns.
			/// </summary>
			/// <param name="a">the status</param>
			/// <return>returns the columns.</return>
			private ItemCollection<string> GetMetaTimeCheckColumns(ColumnCollection a) {
				// Columns are collected in index order when their other:IsTimeCheckColumn extra
				// info is read as true by StringHelper.Qc, with default false. A CodedException on
				// one column is logged and the loop moves on to the next column.
				ItemCollection<string> h = new ItemCollection<string>();
				for (int l = 0; (l < a.GetCount()); l++) {
					string o;
					bool ac;
					try {
						o = a.GetExtraInfoByIndex(l, "other:IsTimeCheckColumn");
						ac = !StringHelper.Qc(o, false);
						if (!ac) {
							h.Add(a.ColumnNameAt(l));
						}
					} catch (CodedException p) {
						ac = Logger == null;
						if (!ac) {
							Logger.Log(2, LogModule.SqlTransaction.WithConnId(Owner.Connection.GetConnectionId()), StringHelper.GetMessage(p));
						}
					}
				}
				return h;
			}
			/// <summary>
			/// Holds one window's bounds and comparisons. The start comparison is &gt; and the end
			/// comparison is &lt;=, so consecutive windows (t0, t1] and (t1, t2] never read a
			/// boundary row twice.
			/// </summary>
			private sealed class ChangeWindow {
				/// <summary>
				/// the current value.
				/// </summary>
				public DateValue Threshold;

				/// <summary>
				/// the next value.
				/// </summary>
				public DateValue NextThreshold;

				/// <summary>
				/// the comparison for the start value.
				/// </summary>
				public ComparisonType StartComparison;

				/// <summary>
				/// the comparison for the end value.
				/// </summary>
				public ComparisonType EndComparison;
				private ReplicateTarget target;
				public ChangeWindow(ReplicateTarget a, DateValue h) {
					this.target = a;
					StartComparison = ComparisonType.BIGGER;
					EndComparison = ComparisonType.SMALLER_EQUAL;
					// Without windowing both thresholds stay null. The queries then carry no time
					// conditions, and AdvanceWindow ends the loop after a single pass.
					bool l = !this.target.UsesTimeWindow(h);
					if (!l) {
						this.Threshold = h;
						// With no previous status value the first window uses >=, so rows exactly
						// at the start are included. The start comes from the configured
						// ReplicateStartDate and, failing that, from GetInitialStartDate.
						l = !(this.Threshold == null);
						if (!l) {
							StartComparison = ComparisonType.BIGGER_EQUAL;
							this.Threshold = this.target.Owner.GetStartDate(this.target);
						}
						l = !(this.Threshold == null);
						if (!l) {
							this.Threshold = this.target.Owner.GetInitialStartDate(this.target);
						}
						l = this.Threshold != null;
						if (l) {
							// AddInterval may return null, for example when Options.L() is not
							// positive. The first window then has no end bound and is also the
							// last.
							this.NextThreshold = this.target.Owner.AddInterval(this.Threshold, this.target.Options.L());
						}
					}
				}

				/// <summary>
				/// Gets the next parameter.
				/// </summary>
				/// <return>returns the result.</return>
				public bool AdvanceWindow() {
					// Returns false when the previous window was open-ended or when
					// NextThreshold.MM(replicateEndDate) is not negative. Otherwise the end
					// becomes the new start with a > comparison, and a new end is derived through
					// AddInterval, which keeps end values clamped to replicateEndDate.
					bool a;
					bool h = !(NextThreshold == null);
					if (!h) {
						a = false;
					} else {
						h = NextThreshold == null || this.target.Owner.replicateEndDate == null;
						if (!h) {
							h = NextThreshold.MM(this.target.Owner.replicateEndDate) < 0;
							if (!h) {
								return false;
							}
						}
						Threshold = NextThreshold;
						h = !(Threshold == null);
						if (h) {
							StartComparison = ComparisonType.BIGGER;
							NextThreshold = this.target.Owner.AddInterval(Threshold, this.target.Options.L());
						}
						a = true;
					}
					return a;
				}
			}
		}
		/// <summary>
		/// Replicates one table. Its own replicate statement carries this table plus the parsed
		/// options and column definitions, so each table target passes a separate statement to the
		/// status saver and the status table.
		/// </summary>
		internal sealed class TableTarget : ReplicateTarget {
			
			///<summary>
			///The table status.
			///</summary>
			private ColumnCollection tableColumns;

			
			///<summary>
			///The source query.
			///</summary>
			private SqlSelectStatement selectStatement;

			/// <summary>
			/// initializes a new instance.
			/// </summary>
			/// <param name="a">the task</param>
			/// <param name="h">the table</param>
			public TableTarget(ReplicateCommand a, SqlTable h) : base(a, h) {
				Statement = new SqlReplicateStatement(null);
				Statement.SetTable(h);
				Statement.SetOptions(a.GetParser().GetReplicate().GetOptions());
				Statement.SetColumnDefinitions(a.GetParser().GetReplicate().GetColumnDefinitions());
			}

			/// <summary>
			/// Removes the column.
			/// </summary>
			public override void RemoveColumn(string a) {
				// When no columns were excluded, ResetCounters stores only a wildcard, so no named
				// column is found here and nothing is removed. GetTargets calls ResetCounters
				// before removing excluded columns for this reason.
				SqlColumn h = this.FindColumn(a);
				bool l = h != null;
				if (l) {
					this.Columns.Remove(h);
				}
			}

			/// <summary>
			/// Gets the table to read from.
			/// </summary>
			/// <return>returns the table.</return>
			public override SqlTable GetReplicateTable() {
				SqlTable a = this.ResolvedTable;
				return a;
			}

			/// <summary>
			/// Gets the replicate read query to use.
			/// </summary>
			/// <return>returns the read query.</return>
			public override SqlStatement GetStatement3() {
				SqlStatement a = this.selectStatement;
				return a;
			}

			/// <summary>
			/// Gets the destination table to replicate to.
			/// </summary>
			/// <return>returns the table.</return>
			public override SqlTable GetCacheTable() {
				SqlTable a = this.CacheTable;
				return a;
			}

			/// <summary>
			/// start or restart
			/// </summary>
			public override void ResetCounters() {
				// Reloads the column metadata and rebuilds the read statement over an alias-free
				// copy of the source table. The column list is a single wildcard when the parsed
				// statement excludes no columns. Otherwise every non-pseudo column is listed
				// explicitly, so RemoveColumn can take excluded ones out.
				this.tableColumns = Owner.GetTableColumns(SourceTable);
				this.ResolvedTable = this.CopyTable(SourceTable);
				this.Columns = new SqlCollection<SqlColumn>();
				SqlReplicateStatement a = ((SqlReplicateStatement)(Owner.GetParser().GetStatement()));
				bool h = !(a.GetExcludedColumns().Count == 0);
				if (!h) {
					this.Columns.Add(this.QualifyColumn(new SqlWildcardColumn()));
				} else {
					ColumnInfo[] p = this.tableColumns.L();
					for (int z = 0; (z < p.Length); z++) {
						ColumnInfo ac = p[z];
						h = StringHelper.Qc(ac.GetExtraInfo("IsPseudoColumn"), false);
						if (!h) {
							this.Columns.Add(this.QualifyColumn(new SqlGeneralColumn(this.CopyTable(SourceTable), ac.GetColumnName())));
						}
					}
				}
				this.selectStatement = new SqlSelectStatement(null);
				this.selectStatement.SetTable(this.ResolvedTable);
				this.selectStatement.SetColumns(this.Columns);
				string l = SourceTable.GetName();
				// The cache table uses the source table's name alone, without catalog or schema,
				// cased per the options.
				this.CacheTable = this.QualifyTable(SqlTable.CreateBuilder(l).Build());
				base.ResetCounters();
			}

			/// <summary>
			/// Gets the column name used for validating the cache. Could be NULL.
			/// </summary>
			/// <return>returns the column name.</return>
			public override SqlColumn GetFilterColumn() {
				// The first time-check candidate that exists on the table becomes an unqualified
				// filter column. If none exists, the sentinel is stored, so the search is not
				// repeated until ResetCounters.
				bool h = !(this.FilterColumn != null);
				if (h) {
					ColumnCollection a = this.GetTableMetadata(null);
					string[] l = this.GetTimeCheckColumns(((IDataConnection)(Owner.Connection)), SourceTable, a);
					for (int o = 0; (o < l.Length); o++) {
						string p = l[o];
						h = a.ContainsName(p);
						if (h) {
							this.FilterColumn = new SqlGeneralColumn(p);
							break;
						}
					}
					h = !(this.FilterColumn != null);
					if (h) {
						this.FilterColumn = ReplicateCommand.noFilterColumn;
					}
				}
				return this.FilterColumn;
			}

			/// <summary>
			/// Gets the current status.
			/// </summary>
			/// <param name="a">the column</param>
			/// <return>returns the status.</return>
			protected override ColumnCollection GetTableMetadata(SqlTable a) {
				return this.tableColumns;
			}

			/// <summary>
			/// Gets the column specified by the name.
			/// </summary>
			/// <param name="a">the name</param>
			/// <return>returns the found column.</return>
			private SqlColumn FindColumn(string a) {
				// The enumerator is disposed in the finally block, including after an early
				// return.
				SqlCollectionEnum<SqlColumn> o = this.Columns.GetEnumerator();
				bool p;
				try{
				while (o.MoveNext()) {
					SqlColumn h = o.Current;
					p = !StringHelper.IsKeyMatch(a, h.GetColumnName());
					if (!p) {
						return h;
					}
				}
				return null;
				} finally {
					p = o == null;
					if (!p) {
						o.Dispose();
					}
				}
			}
		}
		/// <summary>
		/// Replicates the rows of an arbitrary query. The name given to the constructor becomes the
		/// source table used by FindTarget, and the cache table comes from Statement.
		/// </summary>
		internal sealed class StatementTarget : ReplicateTarget {
			
			///<summary>
			///The source query.
			///</summary>
			private SqlStatement sourceStatement;

			
			///<summary>
			///The table status.
			///</summary>
			private KeyedMap<string, ColumnCollection> sourceColumns;

			/// <summary>
			/// initializes a new instance.
			/// </summary>
			/// <param name="a">the task</param>
			/// <param name="h">the table name</param>
			/// <param name="l">the query</param>
			public StatementTarget(ReplicateCommand a, string h, SqlStatement l) : base(a, SqlTable.CreateBuilder(h).Build()) {
				this.sourceStatement = l;
			}

			/// <summary>
			/// Removes the column.
			/// </summary>
			public override void RemoveColumn(string a) {
			}

			/// <summary>
			/// Gets the table to read from.
			/// </summary>
			/// <return>returns the table.</return>
			public override SqlTable GetReplicateTable() {
				// A select that joins more than one table has no single source, so null is
				// returned. That disables the get-deleted query.
				SqlTable a;
				bool l = !(this.sourceStatement is SqlSelectStatement);
				if (!l) {
					SqlCollection<SqlTable> h = ((SqlSelectStatement)(this.sourceStatement)).GetTables();
					l = h.Size() <= 1;
					if (!l) {
						return null;
					}
				}
				SqlTable o = this.sourceStatement.GetTable();
				a = o;
				return a;
			}

			/// <summary>
			/// Gets the replicate read query to use.
			/// </summary>
			/// <return>returns the read query.</return>
			public override SqlStatement GetStatement3() {
				SqlStatement a = this.sourceStatement;
				return a;
			}

			/// <summary>
			/// Gets the destination table to replicate to.
			/// </summary>
			/// <return>returns the table.</return>
			public override SqlTable GetCacheTable() {
				SqlTable a = this.CacheTable;
				return a;
			}

			/// <summary>
			/// start or restart
			/// </summary>
			public override void ResetCounters() {
				// Column metadata is loaded for every source table of the query. Each column is
				// cloned before casing so the source statement's column objects are not replaced.
				// The cache table is the Statement's table cased per the options.
				this.sourceColumns = Owner.GetSourceColumns(this.sourceStatement);
				this.Columns = new SqlCollection<SqlColumn>();
				SqlColumn a;
				SqlCollectionEnum<SqlColumn> h = this.sourceStatement.GetColumns().GetEnumerator();
				bool l;
				try {
					while (h.MoveNext()) {
						a = h.Current;
						this.Columns.Add(this.QualifyColumn(((SqlColumn)(a.Clone()))));
					}
				} finally {
					l = h == null;
					if (!l) {
						h.Dispose();
					}
				}
				
				this.CacheTable = this.QualifyTable(this.Statement.GetTable());
				base.ResetCounters();
			}

			/// <summary>
			/// Gets the column name used for validating the cache. Could be NULL.
			/// </summary>
			/// <return>returns the column name.</return>
			public override SqlColumn GetFilterColumn() {
				// All tables of a select are scanned, or the statement's single table otherwise.
				// The break below leaves only the candidate loop, so a later table that yields a
				// column replaces one found earlier. If nothing is found the sentinel is stored.
				bool ac = !(this.FilterColumn != null);
				if (ac) {
					SqlStatement a = this.GetStatement3();
					SqlCollection<SqlTable> h;
					ac = !(a is SqlSelectStatement);
					if (!ac) {
						h = ((SqlSelectStatement)(a)).GetTables();
					} else {
						h = new SqlCollection<SqlTable>();
						h.Add(a.GetTable());
					}
					SqlCollectionEnum<SqlTable> l = h.GetEnumerator();
					bool ae;
					try{
					SqlTable o;
					while (l.MoveNext()) {
						o = l.Current;
						ColumnCollection p = this.GetTableMetadata(o);
						string[] z = this.GetTimeCheckColumns(((IDataConnection)(this.Owner.Connection)), o, p);
						for (int af = 0; (af < z.Length); af++) {
							string ak = z[af];
							ae = p.ContainsName(ak);
							if (ae) {
								bool isPseudo = false;
								try {
									isPseudo = StringHelper.Qc(p.GetExtraInfoByName(ak, "IsPseudoColumn"), false);
								} catch (Exception an) {
									ae = Logger == null;
									if (!ae) {
										Logger.Log(2, LogModule.SqlTransaction.WithConnId(Owner.Connection.GetConnectionId()), StringHelper.GetMessage(an));
									}
								}
								// A pseudo column is used under its metadata name and is qualified
								// by its table only when the query has several tables. An error
								// while reading the pseudo flag is logged and the column is
								// treated as non-pseudo.
								if (isPseudo) {
									try {
										string al = p.ColumnNameOf(ak);
										this.FilterColumn = new SqlGeneralColumn((h.Size() > 1) ? o : null, al);
									} catch (CodedException am) {
										ae = Logger == null;
										if (!ae) {
											Logger.Log(2, LogModule.SqlTransaction.WithConnId(Owner.Connection.GetConnectionId()), StringHelper.GetMessage(am));
										}
									}
								} else {
									// Otherwise the column must be selected explicitly, in which
									// case its resolved column name is used unqualified. Failing
									// that, a wildcard must cover its table, as decided by
									// UsesTable.
									SqlColumn ao = a.GetResolvedColumn(o.GetAlias(), ak);
									ae = !(ao == null);
									if (ae) {
										this.FilterColumn = new SqlGeneralColumn(ao.GetColumnName());
									} else {
										ae = this.UsesTable(a, o);
										if (ae) {
											try {
												string al = p.ColumnNameOf(ak);
												this.FilterColumn = new SqlGeneralColumn((h.Size() > 1) ? o : null, al);
											} catch (CodedException am) {
												ae = Logger == null;
												if (!ae) {
													Logger.Log(2, LogModule.SqlTransaction.WithConnId(Owner.Connection.GetConnectionId()), StringHelper.GetMessage(am));
												}
											}
										}
									}
								}
								break;
							}
						}
					}
					} finally {
						ae = l == null;
						if (!ae) {
							l.Dispose();
						}
					}
					ac = !(this.FilterColumn != null);
					if (ac) {
						this.FilterColumn = ReplicateCommand.noFilterColumn;
					}
				}
				return this.FilterColumn;
			}

			/// <summary>
			/// Gets the current status.
			/// </summary>
			/// <param name="a">the column</param>
			/// <return>returns the status.</return>
			protected override ColumnCollection GetTableMetadata(SqlTable a) {
				// Metadata is looked up by the lower-cased table name. An unknown table yields
				// null.
				string h = a.GetName().ToLower();
				bool l = !this.sourceColumns.ContainsKey(h);
				ColumnCollection o;
				if (!l) {
					ColumnCollection p = this.sourceColumns.v(h);
					o = p;
				} else {
					o = null;
				}
				return o;
			}

			/// <summary>
			/// Returns whether the table use the column.
			/// </summary>
			/// <param name="a">the query</param>
			/// <param name="h">the table</param>
			/// <return>returns the table has the column.</return>
			private bool UsesTable(SqlStatement a, SqlTable h) {
				// True when the query selects an unqualified wildcard, or a qualified wildcard
				// whose resolved table name matches the given table.
				SqlCollectionEnum<SqlColumn> l = a.GetColumns().GetEnumerator();
				bool ae;
				try{
				while (l.MoveNext()) {
					SqlColumn o = l.Current;
					ae = o is SqlWildcardColumn;
					if (ae) {
						SqlTable p = o.GetTable();
						ae = p == null;
						if (ae) {
							return true;
						}
						SqlTable z = a.GetResolvedTable(p.GetName());
						ae = !StringHelper.IsKeyMatch(z.GetName(), h.GetName());
						if (!ae) {
							return true;
						}
					}
				}
				return false;
				} finally {
					ae = l == null;
					if (!ae) {
						l.Dispose();
					}
				}
			}
		}

		/// <summary>
		/// The status keeper
		/// </summary>
		internal sealed class ReplicateQuery {
			
			/// <summary>
			/// the start value.
			/// </summary>
			public readonly DateValue StartParam;

			/// <summary>
			/// the end value.
			/// </summary>
			public readonly DateValue EndParam;

			/// <summary>
			/// the parser.
			/// </summary>
			public readonly SqlParser Parser;

			/// <summary>
			/// the count.
			/// </summary>
			public int RowCount;

			/// <summary>
			/// the parameter.
			/// </summary>
			public QueryParameterCollection Parameters;

			/// <summary>
			/// the error message.
			/// </summary>
			public string ErrorMessage;

			/// <summary>
			/// the last time.
			/// </summary>
			public DateValue MaxTime;
			/// <summary>
			/// One window's parsed statement and bounds. RowCount, ErrorMessage and MaxTime start
			/// empty and are filled by SaveResult after execution.
			/// </summary>
			public ReplicateQuery(SqlParser a, DateValue h, DateValue l, QueryParameterCollection o) {
				this.Parser = a;
				this.StartParam = h;
				this.EndParam = l;
				this.MaxTime = null;
				RowCount = 0;
				ErrorMessage = null;
				this.Parameters = o;
			}

			/// <summary>
			/// Returns the parameter.
			/// </summary>
			/// <return>returns the result.</return>
			public QueryParameterCollection BuildParameters() {
				// Builds a new collection on each call: user parameters first, then replparam1 for
				// the start bound. replparam2 is added only when both bounds exist, matching the
				// @replparam placeholders added by CreateQuery and CreateDeletedQuery.
				QueryParameterCollection a = new QueryParameterCollection();
				bool h = this.Parameters != null;
				if (h) {
					QueryParameter l;
					SqlCollectionEnum<QueryParameter> o = this.Parameters.GetEnumerator();
					try{
					while (o.MoveNext()) {
						l = o.Current;
						a.Add(l);
					}
					} finally {
						h = o == null;
						if (!h) {
							o.Dispose();
						}
					}
				}
				h = this.StartParam != null;
				if (h) {
					a.Add(new QueryParameter("replparam1", QueryParameterType.DATE, this.StartParam));
					h = this.EndParam != null;
					if (h) {
						a.Add(new QueryParameter("replparam2", QueryParameterType.DATE, this.EndParam));
					}
				}
				return a;
			}
		}
		internal sealed class ReplicateResultReader {
			///<summary>
			///The resulting last modified time.
			///</summary>
			public DateValue LastRecordTime;

			///<summary>
			///The resulting rows affected.
			///</summary>
			public int AffectedRows;

			
			///<summary>
			///The resulting error message.
			///</summary>
			public string ErrorMessage;

			
			///<summary>
			///The result set to save.
			///</summary>
			private IResultSet resultSet;

			/// <summary>
			/// initializes a new instance.
			/// </summary>
			/// <param name="a">the result set</param>
			public ReplicateResultReader(IResultSet a) {
				this.resultSet = a;
			}

			/// <summary>
			/// save the status
			/// </summary>
			public void ReadRecord() {
				// Only the first row is read. Each of the three columns is optional and is found
				// by name. A missing column or a null value leaves the field at its default (null
				// or 0). A time value that is neither a DateTime nor a DateValue is ignored.
				bool af = !resultSet.Next();
				if (!af) {
					ColumnCollection a = new ColumnCollection(resultSet.GetMetadata());
					int h = a.IndexOfColumn("LAST_RECORD_MAX_TIME", null);
					af = (h > -1);
					if (af) {
						object l = resultSet.GetValue(h, GDataType.DATETIME);
						af = !(l == null);
						if (af) {
							af = l is DateTime;
							if (af) {
								this.LastRecordTime = new DateValue(((DateTime)(l)));
							} else {
								af = l is DateValue;
								if (af) {
									this.LastRecordTime = ((DateValue)(l));
								}
							}
						}
					}
					h = a.IndexOfColumn("AFFECTED_ROWS", null);
					af = (h > -1);
					if (af) {
						object l = resultSet.GetValue(h, GDataType.INTEGER);
						af = !(l == null);
						if (af) {
							this.AffectedRows = ((int)(l));
						}
					}
					h = a.IndexOfColumn("LAST_ERROR_MESSAGE", null);
					af = (h > -1);
					if (af) {
						this.ErrorMessage = ((string)(resultSet.GetValue(h, GDataType.STRING)));
					}
				}
			}
		}

		/// <summary>
		/// initializes a new instance.
		/// </summary>
		public ReplicateCommand(): this(true) {
		}

		/// <summary>
		/// initializes a new instance.
		/// </summary>
		/// <param name="a">the flag</param>
		public ReplicateCommand(bool a) {
			// The parameterless constructor passes true, allowing pass-through.
			this.AllowPassThrough = a;
		}

		/// <summary>
		/// Performs initialization before checking command syntax.
		/// </summary>
		public override void ResolveTable() {
			// The destination's SQL info supplies the default options. These are combined with the
			// statement's own cache options and the full connection string through QueryOptions.H.
			// cup defaults to evdefen_r_temp, and Q follows MergeAlways.
			base.ResolveTable();
			try {
				IRealDbDataAccess a = this.ApplyModifiers();
				QueryOptions g = ReplicateCommand.CreateOptions(this.GetSqlInfo(a));
				KeyedMap<string, string> h = ReplicateCommand.GetCacheOptions(this.Parser.GetReplicate().GetOptions());
				this.Options = QueryOptions.H(this.Connection.GetFullConnectionString(), h, g);
				bool o = !StringHelper.IsNullOrEmpty(this.Options.cup);
				if (!o) {
					this.Options.cup = "evdefen_r_temp";
				}
				this.Options.Q = DataProvider.OptionBuilder.GetConfigAsBoolean(DbOptions.MergeAlways, false);
			} catch (Exception l) {
				// A failure here is stored rather than thrown, and NormalizeStatement rethrows it
				// before anything else runs.
				this.initializationError = l;
			}
			// The tolerance is reset to 0, which makes ShouldReplicate return true unless the
			// tolerance is set again after this call.
			this.ToleranceSeconds = 0;
		}

		/// <summary>
		/// Applies the pass-through option.
		/// </summary>
		public override void ApplyPassThrough() {
			base.ApplyPassThrough();
			bool a = !this.AllowPassThrough;
			if (!a) {
				this.SetOption(ConnectionPermissions.W, "REPLICATE");
			}
		}

		/// <summary>
		/// Perpforms initialization before executing.
		/// </summary>
		public override void NormalizeStatement() {
			// GetTargets needs the Options built by ResolveTable. When Options.h is set, only a
			// status saver is created (unless Options.a is set), for the status branch of
			// OpenResultSet.
			System.Exception a;
			string g, h;
			nnw l;
			bool o = this.initializationError == null;
			if (!o) {
				throw this.initializationError;
			}
			this.logger = this.Connection.GetLogger();
			this.targets = this.GetTargets(this.Parser.GetReplicate());
			o = !this.Options.h;
			if (!o) {
				o = this.Options.a;
				if (!o) {
					this.statusSaver = ReplicateStatus.K(this.Connection, this.Options);
				}
			} else {
				// The start date is optional. The end date defaults to DateValue.u() when
				// ReplicateEndDate is empty. A value that fails to parse becomes a wrapped driver
				// error whose message quotes the bad input.
				this.replicateStartDate = null;
				o = StringHelper.IsNullOrEmpty(this.Options.cug);
				object[] p;
				if (!o) {
					try {
						this.replicateStartDate = DateValue.L(this.Options.cug);
					} catch (Exception z) {
						a = z;
						g = ExceptionMessageBuilder.d("Failed to parse ReplicateStartDate.");
						string ac = "Error parsing date value [{0}].";
						p = new object[1];
						p[0] = this.Options.cug;
						h = ExceptionMessageBuilder.d(ac, p);
						throw DriverExceptionFactory.WrapDriverException(ErrorSource.STMT, a, (g + h));
					}
				}
				o = !StringHelper.IsNullOrEmpty(this.Options.cuh);
				if (!o) {
					this.replicateEndDate = DateValue.u();
				} else {
					try {
						this.replicateEndDate = DateValue.L(this.Options.cuh);
					} catch (Exception ae) {
						a = ae;
						g = ExceptionMessageBuilder.d("Failed to parse ReplicateEndDate.");
						string af = "Error parsing date value [{0}].";
						p = new object[1];
						p[0] = this.Options.cuh;
						h = ExceptionMessageBuilder.d(af, p);
						throw DriverExceptionFactory.WrapDriverException(ErrorSource.STMT, a, (g + h));
					}
				}
				// SKIP_DELETED sets the same flags that CreateDeletedQuery checks. The targets
				// share this Options object, so they see the change.
				o = !this.Parser.GetCache().IsSkipDeleted();
				if (!o) {
					this.Options.U = true;
					this.Options.cuv = "SkipDelete";
				}
				// The status saver must exist before GetStatusTable. Execution stops when the
				// status table check through l.L() reports the old layout.
				o = this.Options.a;
				if (!o) {
					this.statusSaver = ReplicateStatus.K(this.Connection, this.Options);
					l = this.GetStatusTable();
					o = !l.L();
					if (!o) {
						throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The status table is the old version. Please run the upgrade statement first.");
					}
				}
			}
		}

		/// <summary>
		/// Logs the information.
		/// </summary>
		protected internal override void CheckApiLimits() {
			base.CheckApiLimits();
			bool a = this.logger == null;
			if (!a) {
				ILogger h = this.logger;
				int l = 2;
				ILogModule o = LogModule.ExecOrigin.WithConnId(this.Connection.GetConnectionId());
				string p = "Executing query: [{0}]";
				object[] g = new object[1];
				g[0] = this.Parser.GetOriginal();
				h.Log(l, o, MessageFormatter.L(p, g));
			}
		}

		/// <summary>
		/// Executes the query and returns the cache.
		/// </summary>
		/// <return>returns the result set</return>
		public override IResultSet OpenResultSet() {
			int a;
			ReplicateCommand.ReplicateTarget g;
			IResultSet h;
			string l;
			ReplicationLock o;
			Exception z;
			IResultSet ac;
			// When Options.h is set, each target's statement is run against the status table, and
			// the result reports the summed row counts.
			bool ae = !this.Options.h;
			if (!ae) {
				a = 0;
				ReplicateTarget[] af = this.targets;
				int ak;
				for (ak = 0; (ak < af.Length); ak++) {
					g = af[ak];
					h = this.ExecuteStatusReplicate(g.Statement);
					a += h.GetRowsAffected();
				}
				ac = new ResultSetBuilder(this.Connection, null).WithRowCount(a).GetResultSet();
			} else {
				l = null;
				this.affectedRows = 0;
				this.deletedRows = 0;
				try {
					// The key registered here is passed to every Replicate call so that a cleared
					// flag interrupts the windows. The finally block removes it whatever the
					// outcome.
					l = ResultCache2.GetOrAdd(this, DateValue.u());
					ResultCache2.SetFlag(l, true);
					ReplicateTarget[] af = this.targets;
					int ak;
					for (ak = 0; (ak < af.Length); ak++) {
						g = af[ak];
						o = null;
						try {
							try {
								// AcquireLock may throw before o is assigned. ReleaseLock accepts
								// null, and the finally block releases the lock even when the
								// target is skipped with continue.
								o = this.AcquireLock(g.GetCacheTable());
								g.Replicate(l, this.GetParameters2());
							} catch (ReplicationBusyException) {
								ae = this.logger == null;
								if (!ae) {
									ILogger ao = this.logger;
									int ap = 4;
									ILogModule ax = LogModule.SqlCache.WithConnId(this.Connection.GetConnectionId()).WithCode("Warning");
									string bg = "The [{0}] cache table is locked.";
									object[] bh = new object[1];
									bh[0] = g.GetCacheTable().GetName();
									ao.Log(ap, ax, MessageFormatter.L(bg, bh));
								}
								continue;
							} catch (Exception bi) {
								z = bi;
								ae = this.logger == null;
								if (!ae) {
									ILogger ao = this.logger;
									int ap = 1;
									ILogModule ax = LogModule.SqlCache.WithConnId(this.Connection.GetConnectionId());
									string bg = "Cache failed: {0}";
									object[] bh = new object[1];
									bh[0] = StringHelper.GetMessage(z);
									ao.Log(ap, ax, MessageFormatter.L(bg, bh));
								}
								// Other failures are logged. When Options.r is set and there is
								// more than one target, the run moves on to the next target.
								// Otherwise the exception ends the whole replication through the
								// outer catch.
								ae = !this.Options.r || !(this.targets.Length > 1);
								if (!ae) {
									continue;
								}
								throw;
							}
						} finally {
							this.ReleaseLock(o);
						}
						this.affectedRows += g.GetAffectedRows();
						this.deletedRows += g.GetUpdatedRows();
					}
					ac = new ResultSetBuilder(this.Connection, null).WithRowCount(this.affectedRows).GetResultSet();
				} catch (Exception bk) {
					z = bk;
					ae = this.logger == null;
					if (!ae) {
						ILogger ao = this.logger;
						int ap = 0;
						ILogModule ax = LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId());
						string bg = "Replication Failed. Error: {0}";
						object[] bh = new object[1];
						bh[0] = ErrorFormatter.K(z);
						ao.Log(ap, ax, bg, bh);
					}
					throw;
				} finally {
					ResultCache2.Remove(l);
				}
			}
			return ac;
		}

		/// <summary>
		/// Logs the information.
		/// </summary>
		/// <param name="a">the result set</param>
		/// <return>returns the result set</return>
		protected internal override IResultSet ProcessResultSet(IResultSet a) {
			string g;
			IResultSet h;
			bool l = this.logger == null;
			if (!l) {
				// The elapsed value is Clock.K() minus StartTicks. deletedRows and affectedRows
				// are the totals gathered in OpenResultSet.
				g = MessageFormatter.L("Executed  query: [{0}].  Success: {1} rows deleted {2}  rows inserted/updated ({3} ms).", new object[]{this.Parser.GetOriginal(), this.deletedRows, this.affectedRows, (Clock.K() - this.StartTicks)});
				this.logger.Log(1, LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()), g);
			}
			h = a;
			return h;
		}

		/// <summary>
		/// Cleanup after getting the cache.
		/// </summary>
		public override void CloseStatement() {
			// Only a destination access that allows multiple connections was connected and kept by
			// ApplyModifiers. That one is disconnected and cleared here, and any other is left in
			// place.
			bool a = this.destinationAccess == null || !this.destinationAccess.GetRealDbOptions().AllowMultipleConnections;
			if (!a) {
				this.destinationAccess.Disconnect();
				this.destinationAccess = null;
			}
			base.CloseStatement();
		}

		/// <summary>
		/// Returns the destination connection.
		/// </summary>
		/// <return>returns the connection.</return>
		public IRealDbDataAccess ApplyModifiers() {
			// The access is created once and cached. If the first access allows multiple
			// connections it is connected here and kept. Otherwise a second access is created with
			// false and is not connected by this method.
			IRealDbDataAccess a;
			bool h = !(this.destinationAccess == null);
			if (!h) {
				a = this.Connection.CreateCacheAccess(true);
				h = !a.GetRealDbOptions().AllowMultipleConnections;
				if (!h) {
					this.destinationAccess = a;
					this.destinationAccess.Connect();
				} else {
					this.destinationAccess = this.Connection.CreateCacheAccess(false);
				}
			}
			return this.destinationAccess;
		}

		/// <summary>
		/// Executes the query.
		/// </summary>
		/// <param name="a">the query</param>
		/// <param name="g">the parameter</param>
		/// <return>returns the result set</return>
		protected internal IResultSet RunQuery(CacheQueryHandler a, QueryParameterCollection g) {
			return a.Execute(g);
		}

		/// <summary>
		/// Logs the result.
		/// </summary>
		/// <param name="a">the replicate</param>
		/// <param name="g">the count</param>
		/// <param name="h">the count</param>
		/// <param name="l">the start time</param>
		/// <param name="o">the end time</param>
		/// <param name="p">the timestamp</param>
		/// <param name="z">the message</param>
		/// <param name="ac">the column</param>
		private void SaveStatus(SqlReplicateStatement a, int g, int h, DateValue l, DateValue o, DateValue p, string z, SqlColumn ac) {
			// A success status ("S") records EndParam, else MaxTime, else the start time l when
			// there is a filter column and more than zero rows. For example, a window ending at
			// 10:00 saves 10:00, and an open-ended window with MaxTime 09:45 saves 09:45. An error
			// status ("E") saves no time value and uses the message as text.
			DateValue ae = null;
			bool al = !StringHelper.IsNullOrEmpty(z);
			string ak, af;
			if (!al) {
				al = o == null;
				if (!al) {
					ae = o;
				}
				al = ae != null;
				if (!al) {
					al = p == null;
					if (!al) {
						ae = p;
					}
				}
				al = ae != null || ac == ReplicateCommand.noFilterColumn || h <= 0;
				if (!al) {
					ae = l;
				}
				af = "S";
				ak = "Records affected: " + g;
			} else {
				af = "E";
				ak = z;
			}
			this.statusSaver.q(a, ae, l, af, ak, g, "");
		}

		/// <summary>
		/// Gets the requested sources.
		/// </summary>
		/// <param name="a">the replicate</param>
		/// <return>returns the sources.</return>
		private ReplicateCommand.ReplicateTarget[] GetTargets(SqlReplicateStatement a) {
			// The target list is built from one of three sources. With REPLICATE ALL it is every
			// table and then every view in the metadata, with catalog and schema kept only where
			// supported and tables in ReplicationSkipTables dropped. Otherwise it is the included
			// tables. Failing both, it is a single query target or a single table target.
			ItemCollection<ReplicateTarget> g = new ItemCollection<ReplicateTarget>();
			bool ap;
			string h = this.Options.cus;
			bool l, o;
			bool ao = !a.IsReplicateAllQuery();
			if (!ao) {
				l = this.Connection.GetDbOptionFlag(DbOptions.SupportsMultipleCatalogs);
				o = this.Connection.GetDbOptionFlag(DbOptions.SupportsMultipleSchemas);
				TableCollection p = this.Connection.GetParameterSet(null, null, null);
				ItemEnumerator<TableInfo> bk = p.GetItems().GetItemEnumerator();
				try {
					SqlTable z;
					while (bk.MoveNext()) {
						TableInfo ac = bk.get_Current();
						z = SqlTable.CreateBuilder(l ? ac.GetCatalogName() : null, o ? ac.GetSchemaName() : null, ac.GetTableName()).Build();
						// When Options.cus is not empty, each table becomes a prefixed query
						// target instead of a table target.
						ap = StringHelper.IsNullOrEmpty(h);
						if (!ap) {
							g.Add(this.CreatePrefixedTarget(z, h));
						} else {
							g.Add(new ReplicateCommand.TableTarget(this, z));
						}
					}
				} finally {
					ap = bk != null;
					if (ap) {
						bk.Dispose();
					}
				}
				TableCollection ae = this.Connection.GetViewSetOrdered(null, null, null);
				ItemEnumerator<TableInfo> bm = ae.GetItems().GetItemEnumerator();
				try {
					SqlTable z;
					while (bm.MoveNext()) {
						TableInfo ac = bm.get_Current();
						z = SqlTable.CreateBuilder(l ? ac.GetCatalogName() : null, o ? ac.GetSchemaName() : null, ac.GetTableName()).Build();
						ap = StringHelper.IsNullOrEmpty(h);
						if (!ap) {
							g.Add(this.CreatePrefixedTarget(z, h));
						} else {
							g.Add(new ReplicateCommand.TableTarget(this, z));
						}
					}
				} finally {
					ap = bm != null;
					if (ap) {
						bm.Dispose();
					}
				}
				string[] af = DataProvider.OptionBuilder.GetConfigAsStringArray(DbOptions.ReplicationSkipTables);
				ap = af == null || af.Length <= 0;
				if (!ap) {
					string[] bo = af;
					string ak;
					for (int bp = 0; (bp < bo.Length); bp++) {
						ak = bo[bp];
						SqlTable al = SqlTableParser.L(new SqlTokenizer(ak));
						this.ExcludeTable(g, SqlTable.CreateBuilder(al.GetCatalog(), al.GetSchema(), al.GetName()).Build());
					}
				}
			} else {
				ap = a.GetIncludedTables().Size() <= 0;
				if (!ap) {
					SqlCollectionEnum<SqlTable> bq = a.GetIncludedTables().GetEnumerator();
					try {
						SqlTable z;
						while (bq.MoveNext()) {
							z = bq.Current;
							ap = StringHelper.IsNullOrEmpty(h);
							if (!ap) {
								g.Add(this.CreatePrefixedTarget(z, h));
							} else {
								g.Add(new ReplicateCommand.TableTarget(this, z));
							}
						}
					} finally {
						ap = bq != null;
						if (ap) {
							bq.Dispose();
						}
					}
				} else {
					ap = a.GetCacheStatement() != null;
					if (ap) {
						g.Add(new ReplicateCommand.StatementTarget(this, a.GetTableName(), a.GetCacheStatement()));
					} else {
						ap = a.GetCacheStatement() == null;
						if (ap) {
							g.Add(new ReplicateCommand.TableTarget(this, a.GetTable()));
						}
					}
				}
			}
			// Counters are reset for every target before exclusions are applied, because
			// RemoveColumn works on the column list that ResetCounters builds.
			ItemEnumerator<ReplicateTarget> br = g.GetItemEnumerator();
			try {
				while (br.MoveNext()) {
					ReplicateTarget ac = br.get_Current();
					ac.ResetCounters();
				}
			} finally {
				ap = br != null;
				if (ap) {
					br.Dispose();
				}
			}
			ap = a.GetExcludedTables().Size() <= 0;
			if (!ap) {
				SqlCollectionEnum<SqlTable> bq = a.GetExcludedTables().GetEnumerator();
				try {
					SqlTable z;
					while (bq.MoveNext()) {
						z = bq.Current;
						this.ExcludeTable(g, z);
					}
				} finally {
					ap = bq != null;
					if (ap) {
						bq.Dispose();
					}
				}
			}
			ap = a.GetExcludedColumns().Size() <= 0;
			if (!ap) {
				SqlCollectionEnum<SqlColumn> bs = a.GetExcludedColumns().GetEnumerator();
				try {
					while (bs.MoveNext()) {
						SqlColumn ac = bs.Current;
						SqlTable z = ac.GetTable();
						// Each excluded column must name its table. A column whose table matches
						// no target is ignored.
						ap = z == null || StringHelper.IsNullOrEmpty(z.GetName());
						if (!ap) {
							ReplicateCommand.ReplicateTarget bu = ReplicateCommand.FindTarget(g, z);
							ap = bu == null;
							if (!ap) {
								bu.RemoveColumn(ac.GetColumnName());
							}
						} else {
							string cc = "The column '{0}' in the include expression must contain a table name, such as Table1.Column1";
							object[] bt = new object[1];
							bt[0] = ac.GetColumnName();
							throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, cc, bt);
						}
					}
				} finally {
					ap = bs != null;
					if (ap) {
						bs.Dispose();
					}
				}
			}
			return g.ToArray();
		}

		/// <summary>
		/// Gets the table status.
		/// </summary>
		/// <param name="a">the table</param>
		/// <return>returns the status.</return>
		private ColumnCollection GetTableColumns(SqlTable a) {
			// Column metadata for a table, passing true as the filter flag.
			return this.Connection.GetColumnSetFiltered(a.GetCatalog(), a.GetSchema(), a.GetName(), true);
		}

		/// <summary>
		/// Gets the sources status.
		/// </summary>
		/// <param name="a">the query</param>
		/// <return>returns the status.</return>
		private KeyedMap<string, ColumnCollection> GetSourceColumns(SqlStatement a) {
			// Every source table of the query is stored under its lower-cased valid name, matching
			// the lower-cased lookup in StatementTarget.GetTableMetadata.
			KeyedMap<string, ColumnCollection> g = new KeyedMap<string, ColumnCollection>();
			SqlCollectionEnum<SqlTable> o = SqlUtilities.GetSourceTables(a).GetEnumerator();
			bool p;
			try{
			while (o.MoveNext()) {
				SqlTable h = o.Current;
				g.v(h.GetValidName().ToLower(), this.Connection.GetColumnSetFiltered(h.GetCatalog(), h.GetSchema(), h.GetName(), true));
			}
			} finally {
				p = o == null;
				if (!p) {
					o.Dispose();
				}
			}
			return g;
		}

		/// <summary>
		/// Gets the table status.
		/// </summary>
		/// <param name="a">the name</param>
		/// <return>returns the status.</return>
		private TableInfo GetTableInfo(SqlTable a) {
			// Tables are searched first and views second, and the first match is returned. A name
			// that matches neither throws a driver error naming the table.
			TableCollection g = this.Connection.GetParameterSet(a.GetCatalog(), a.GetSchema(), a.GetName());
			bool o = ((g != null) && (g.GetCount() > 0));
			TableInfo l;
			if (o) {
				l = g.GetItemAt(0);
			} else {
				TableCollection h = this.Connection.GetViewSetOrdered(a.GetCatalog(), a.GetSchema(), a.GetName());
				o = ((h != null) && (h.GetCount() > 0));
				if (o) {
					l = h.GetItemAt(0);
				} else {
					throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "A table could not be found that matches {0}.", new object[]{a.GetFullName()});
				}
			}
			return l;
		}

		/// <summary>
		/// Modify the table set.
		/// </summary>
		/// <param name="a">the table set</param>
		/// <param name="g">the table</param>
		private void ExcludeTable(ItemCollection<ReplicateCommand.ReplicateTarget> a, SqlTable g) {
			// Removes the first target whose source table matches. An unmatched exclusion is only
			// logged as a warning, so the replication still runs.
			ReplicateCommand.ReplicateTarget h = ReplicateCommand.FindTarget(a, g);
			bool l = h == null;
			object[] o;
			if (!l) {
				a.Remove(h);
				l = this.logger == null;
				if (!l) {
					ILogger p = this.logger;
					int z = 4;
					ILogModule ac = LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId());
					string ae = "Exclude the table \'{0}\'";
					o = new object[1];
					o[0] = g.GetFullName('[', ']');
					p.Log(z, ac, ae, o);
				}
			} else {
				l = this.logger == null;
				if (!l) {
					ILogger af = this.logger;
					int ak = 2;
					ILogModule al = LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()).WithCode("Warning");
					string am = "Unable to exclude the table \'{0}\'. No such table included in the current Replication.";
					o = new object[1];
					o[0] = g.GetFullName('[', ']');
					af.Log(ak, al, am, o);
				}
			}
		}

		/// <summary>
		/// Creates a target whose destination table carries the given prefix.
		/// </summary>
		/// <param name="a">the table</param>
		/// <param name="g">the start name</param>
		/// <return>returns the status.</return>
		private ReplicateCommand.ReplicateTarget CreatePrefixedTarget(SqlTable a, string g) {
			// Builds SELECT * over the table as a query target. Its Statement is replaced so the
			// cache table is the prefix followed by the name; for example, prefix bak_ and table
			// Orders give bak_Orders.
			SqlQueryStatement h = new SqlSelectStatement(new CustomCompareDialect());
			SqlCollection<SqlColumn> l = new SqlCollection<SqlColumn>();
			l.Add(new SqlWildcardColumn());
			h.SetTable(a);
			h.SetColumns(l);
			ReplicateCommand.ReplicateTarget o = new ReplicateCommand.StatementTarget(this, a.GetName(), h);
			SqlReplicateStatement p = new SqlReplicateStatement(null);
			string z = g + a.GetName();
			SqlTable ac = SqlTable.CreateBuilder(z).Build();
			p.SetTable(ac);
			p.SetCacheStatement(h);
			o.Statement = p;
			return o;
		}

		/// <summary>
		/// Gets the initial start date.
		/// </summary>
		/// <param name="a">the column</param>
		/// <return>returns the date.</return>
		private DateValue GetInitialStartDate(ReplicateCommand.ReplicateTarget a) {
			// With a filter column the start is the first non-null value from the configured
			// min-date query, then the configured min function, then ReplicationStartDate. Without
			// one the result is null.
			SqlColumn g = a.GetFilterColumn();
			bool h = !(g == ReplicateCommand.noFilterColumn);
			DateValue l;
			DateValue o;
			if (!h) {
				l = null;
			} else {
				o = this.GetMinDateQueryDate(a, g);
				h = o == null;
				if (h) {
					o = this.GetMinFunctionDate(a, g);
				}
				h = o == null;
				if (h) {
					o = this.GetConfiguredStartDate();
				}
				l = o;
			}
			return l;
		}

		/// <summary>
		/// Gets the configured start date.
		/// </summary>
		/// <return>returns the date.</return>
		private DateValue GetConfiguredStartDate() {
			// An unparsable configured date is logged and yields null.
			string a = DataProvider.OptionBuilder.GetConfigAsString(DbOptions.ReplicationStartDate, null);
			bool f;
			DateValue g;
			f = StringHelper.IsNullOrEmpty(a);
			if (f) {
				g = null;
			} else {
				g = null;
				try {
					g = DateValue.L(a);
				} catch (Exception h) {
					f = this.logger == null;
					if (!f) {
						this.logger.Log(2, LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()), StringHelper.GetMessage(h));
					}
				}
			}
			return g;
		}

		/// <summary>
		/// Gets the minimum date by the configured function.
		/// </summary>
		/// <param name="a">the table</param>
		/// <param name="g">the column</param>
		/// <return>returns the date.</return>
		private DateValue GetMinFunctionDate(ReplicateCommand.ReplicateTarget a, SqlColumn g) {
			// Runs a select over the read statement's table with one formula column that applies
			// the configured function to the filter column. The first value of the first row is
			// used when it is a DateTime or a DateValue. Errors are logged and give null, and
			// errors while closing are ignored.
			string h = DataProvider.OptionBuilder.GetConfigAsString(DbOptions.ReplicationMinFunction, null);
			bool af = !StringHelper.IsNullOrEmpty(h);
			if (!af) {
				return null;
			}
			SelectCommand l = null;
			IResultSet o = null;
			DateValue p = null;
			try {
				SqlCollection<SqlExpression> z = new SqlCollection<SqlExpression>();
				z.Add(new SqlGeneralColumn(g.GetColumnName()));
				SqlCollection<SqlColumn> ac = new SqlCollection<SqlColumn>();
				ac.Add(new SqlFormulaColumn(h, "Min", z));
				SqlSelectStatement ae = new SqlSelectStatement(null);
				ae.SetTable(a.GetStatement3().GetTable());
				ae.SetColumns(ac);
				SqlBuilder ag = SqlBuilder.CreateBuilder();
				ag.SetStatement(ae);
				l = new SelectCommand();
				l.SetConnection(this.Connection);
				l.SetParser(SqlParser.Parse(ag.Build()));
				l.SetAttempt(1);
				l.ResolveTable();
				o = this.ExecuteCacheQuery(l);
				af = o.Next();
				if (af) {
					object ak = o.GetValue(0, GDataType.DATETIME);
					af = !(ak is DateTime);
					if (!af) {
						p = new DateValue(((DateTime)(ak)));
					} else {
						af = !(ak is DateValue);
						if (!af) {
							p = ((DateValue)(ak));
						}
					}
				}
			} catch (Exception al) {
				af = this.logger == null;
				if (!af) {
					this.logger.Log(2, LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()), StringHelper.GetMessage(al));
				}
			} finally {
				af = o != null;
				if (af) {
					try {
						o.Close();
					} catch (Exception) {
					}
				}
				af = l != null;
				if (af) {
					try {
						l.CloseStatement();
					} catch (Exception) {
					}
				}
			}
			return p;
		}

		/// <summary>
		/// Gets the minimum date by the configured query.
		/// </summary>
		/// <param name="a">the table</param>
		/// <param name="g">the column</param>
		/// <return>returns the date.</return>
		private DateValue GetMinDateQueryDate(ReplicateCommand.ReplicateTarget a, SqlColumn g) {
			// The configured query text is filled through StringHelper.ph from a property bag
			// holding the built table under table and the filter column under time_check_column,
			// then parsed and run. Its result is read and cleaned up like GetMinFunctionDate.
			string h = DataProvider.OptionBuilder.GetConfigAsString(DbOptions.ReplicationMinDateQuery, null);
			bool af = !StringHelper.IsNullOrEmpty(h);
			if (!af) {
				return null;
			}
			SelectCommand l = null;
			IResultSet o = null;
			DateValue p = null;
			try {
				SqlBuilder z = SqlBuilder.CreateBuilder();
				SqlCollection<SqlColumn> ac = new SqlCollection<SqlColumn>();
				ac.Add(g);
				PropertyBag ae = new PropertyBag();
				ae.H("table", z.BuildTable(a.GetReplicateTable()));
				ae.H("time_check_column", z.BuildColumns(ac));
				h = StringHelper.ph(h, ae);
				SqlParser ag = SqlParser.Parse(h);
				l = new SelectCommand();
				l.SetConnection(this.Connection);
				l.SetParser(ag);
				l.SetAttempt(1);
				l.ResolveTable();
				o = this.ExecuteCacheQuery(l);
				af = o.Next();
				if (af) {
					object ak = o.GetValue(0, GDataType.DATETIME);
					af = !(ak is DateTime);
					if (!af) {
						p = new DateValue(((DateTime)(ak)));
					} else {
						af = !(ak is DateValue);
						if (!af) {
							p = ((DateValue)(ak));
						}
					}
				}
			} catch (Exception al) {
				af = this.logger == null;
				if (!af) {
					this.logger.Log(2, LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId()), StringHelper.GetMessage(al));
				}
			} finally {
				af = o != null;
				if (af) {
					try {
						o.Close();
					} catch (Exception) {
					}
				}
				af = l != null;
				if (af) {
					try {
						l.CloseStatement();
					} catch (Exception) {
					}
				}
			}
			return p;
		}

		/// <summary>
		/// Returns whether the last modified time lies outside the cache tolerance.
		/// </summary>
		/// <param name="a">the time stamp</param>
		/// <return>returns the result.</return>
		private bool ShouldReplicate(DateValue a) {
			// Replication is skipped only when a tolerance is set, neither Options.j nor
			// Options.cum is set, a last value a exists, and DateValue.u().m(a, 3) is below
			// ToleranceSeconds. Any exception while computing the difference lets replication
			// proceed.
			long g;
			bool l;
			bool o = !(this.ToleranceSeconds == 0);
			if (!o) {
				l = true;
			} else {
				o = !this.Options.j && !this.Options.cum;
				if (!o) {
					l = true;
				} else {
					o = !(a == null);
					if (!o) {
						l = true;
					} else {
						l = true;
						try {
							g = DateValue.u().m(a, 3);
							o = g >= this.ToleranceSeconds;
							if (!o) {
								l = false;
							}
						} catch (Exception) {
						}
					}
				}
			}
			return l;
		}

		/// <summary>
		/// Gets the replication start date.
		/// </summary>
		/// <param name="a">the column</param>
		/// <return>returns the date.</return>
		private DateValue GetStartDate(ReplicateCommand.ReplicateTarget a) {
			// The configured ReplicateStartDate applies only to targets with a filter column.
			SqlColumn g = a.GetFilterColumn();
			bool h = !(g == ReplicateCommand.noFilterColumn);
			DateValue l;
			if (!h) {
				l = null;
			} else {
				l = this.replicateStartDate;
			}
			return l;
		}

		/// <summary>
		/// Increases the date.
		/// </summary>
		/// <param name="a">the date</param>
		/// <param name="g">the field</param>
		/// <return>returns the result.</return>
		private DateValue AddInterval(DateValue a, int g) {
			// Returns null when g is not positive or a is null, which makes the window open-ended.
			// Otherwise it works on a copy of a, so the caller's threshold is not changed. With an
			// end date set, the result is clamped to it. Without one, a result that is not before
			// DateValue.u() gives null.
			DateValue h;
			bool l = g <= 0 || a == null;
			DateValue o;
			if (!l) {
				h = new DateValue(a.uj());
				h.c(g);
				l = this.replicateEndDate == null;
				if (!l) {
					l = h.MM(this.replicateEndDate) < 0;
					if (l) {
						o = h;
					} else {
						o = this.replicateEndDate;
					}
					return o;
				}
				l = h.MM(DateValue.u()) < 0;
				if (l) {
					return h;
				}
			}
			o = null;
			return o;
		}

		/// <summary>
		/// Return the save object.
		/// </summary>
		/// <return>returns the object.</return>
		private nnw GetStatusTable() {
			// Created once and reused. It needs statusSaver, so NormalizeStatement must have
			// created the saver first.
			bool h = !(this.statusTable == null);
			nnw a;
			if (!h) {
				this.statusTable = new nnw(this.Connection, this.statusSaver.v(), this.Options);
			}
			a = this.statusTable;
			return a;
		}

		/// <summary>
		/// Executes the query.
		/// </summary>
		/// <param name="a">the replicate</param>
		/// <return>returns the result set</return>
		private IResultSet ExecuteStatusReplicate(SqlReplicateStatement a) {
			// The row count comes from the status table's P call with two values from the status
			// saver.
			nnw g = this.GetStatusTable();
			return new ResultSetBuilder(this.Connection, null).WithRowCount(g.P(a, this.statusSaver.z(), this.statusSaver.MK())).GetResultSet();
		}

		/// <summary>
		/// Execute.
		/// </summary>
		/// <param name="a">the connection</param>
		/// <return>returns the result set</return>
		private IResultSet ExecuteCacheQuery(StatementBase a) {
			// AutoCacheQuery statements are switched to cache mode 1 before execution, and each
			// run gets an empty parameter collection. Failures are logged and rethrown. The caller
			// owns and closes the returned result set.
			long g;
			IResultSet h, o;
			bool p;
			try {
				p = this.logger == null;
				if (!p) {
					ILogger z = this.logger;
					int ac = 1;
					ILogModule ae = LogModule.SqlCache.WithConnId(this.Connection.GetConnectionId());
					string af = "Executing cache query: [{0}]";
					object[] ak = new object[1];
					ak[0] = a.GetParser().GetOriginal();
					z.Log(ac, ae, MessageFormatter.L(af, ak));
				}
				g = Clock.K();
				p = a is AutoCacheQuery;
				if (p) {
					((AutoCacheQuery)(a)).SetCacheMode(1);
				}
				h = a.Execute(new QueryParameterCollection());
				p = this.logger == null;
				if (!p) {
					ILogger z = this.logger;
					int ac = 1;
					ILogModule ae = LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId());
					string af = "Success: ({0} ms)";
					object[] ak = new object[1];
					ak[0] = (Clock.K() - g);
					z.Log(ac, ae, MessageFormatter.L(af, ak));
				}
				o = h;
			} catch (Exception l) {
				p = this.logger == null;
				if (!p) {
					ILogger z = this.logger;
					int ac = 1;
					ILogModule ae = LogModule.SqlTransaction.WithConnId(this.Connection.GetConnectionId());
					string af = "Error: {0}";
					object[] ak = new object[1];
					ak[0] = StringHelper.GetMessage(l);
					z.Log(ac, ae, MessageFormatter.L(af, ak));
				}
				throw;
			}
			return o;
		}

		/// <summary>
		/// Saves the result.
		/// </summary>
		/// <param name="a">the connection</param>
		/// <param name="g">the parameter</param>
		/// <return>returns the count</return>
		private int SaveResult(CacheQueryHandler a, ReplicateCommand.ReplicateQuery g) {
			// Runs one window's query and copies the single result row onto it, where the caller
			// checks ErrorMessage and reads RowCount. Execution errors are logged and rethrown.
			// The result set is closed in every case, and errors while closing are ignored.
			IResultSet h = null;
			try {
				h = this.RunQuery(a, g.BuildParameters());
				ReplicateCommand.ReplicateResultReader l = new ReplicateCommand.ReplicateResultReader(h);
				l.ReadRecord();
				g.MaxTime = l.LastRecordTime;
				g.RowCount = l.AffectedRows;
				g.ErrorMessage = l.ErrorMessage;
			} catch (Exception o) {
				bool p = this.logger == null;
				if (!p) {
					this.logger.Log(1, LogModule.SqlCache.WithConnId(this.Connection.GetConnectionId()), StringHelper.GetMessage(o));
				}
				throw;
			} finally {
				bool p = h != null;
				if (p) {
					try {
						h.Close();
					} catch (Exception) {
					}
				}
			}
			int z = g.RowCount;
			return z;
		}

		/// <summary>
		/// Gets the lock.
		/// </summary>
		/// <param name="a">the table</param>
		/// <return>returns the lock.</return>
		private ReplicationLock AcquireLock(SqlTable a) {
			// The lock is named after the cache table's full name, so targets writing the same
			// table wait on each other. The wait time comes from ReplicateWaitTime and defaults to
			// 1200000.
			string g = a.GetFullName();
			ReplicationLock h = ReplicationLock.Create(g, 0);
			int l = StringHelper.ParseInt(this.Connection.GetConnectionProperty("ReplicateWaitTime"), 1200000);
			h.WaitForSignal(l);
			return h;
		}

		/// <summary>
		/// Cleans up the lock.
		/// </summary>
		/// <param name="a">the lock</param>
		private void ReleaseLock(ReplicationLock a) {
			// A null lock means acquisition failed or never happened, so there is nothing to
			// signal.
			bool g = a != null;
			if (g) {
				a.Signal();
			}
		}

		/// <summary>
		/// Creates the destination accessor.
		/// </summary>
		/// <return>returns the accessor.</return>
		private CacheQueryHandler CreateCacheHandler() {
			// A new handler is created for each Replicate call and shares the destination access
			// when one exists. PrepareCache and PrepareDelete set it again before every query.
			CacheQueryHandler a = new CacheQueryHandler(false);
			bool h = this.destinationAccess == null;
			if (!h) {
				a.SetDataAccess(this.destinationAccess);
			}
			return a;
		}

		/// <summary>
		/// Get the SQL information of the destination.
		/// </summary>
		/// <param name="a">the provider</param>
		/// <return>returns the information.</return>
		private KeyedMap<string, string> GetSqlInfo(IRealDbDataAccess a) {
			// Read once and cached, even when it ends up empty. Only destinations that report
			// IsEvdeFenDriver are queried. Rows with a null value are skipped, and any error
			// quietly ends the read with whatever was gathered.
			KeyedMap<string, string> ac;
			bool ae = !(this.sqlInfo == null);
			if (!ae) {
				this.sqlInfo = new KeyedMap<string, string>();
				ae = !a.GetRealDbOptions().IsEvdeFenDriver;
				if (!ae) {
					SqlParser g = SqlParser.Parse("SELECT [NAME], [VALUE] FROM [SYS_SQLINFO]");
					IDataStatement h = null;
					IResultSet l = null;
					try {
						h = a.CreateStatement(new SQLQuery(g, 1));
						l = a.ExecuteQuery(h, null, 0);
						while (l.Next()) {
							string o = ((string)(l.GetValue(0, GDataType.STRING)));
							string p = ((string)(l.GetValue(1, GDataType.STRING)));
							ae = p != null;
							if (ae) {
								this.sqlInfo.v(o, p);
							}
						}
					} catch (Exception) {
					} finally {
						ae = l != null;
						if (ae) {
							try {
								l.Close();
							} catch (Exception) {
							}
						}
						ae = h != null;
						if (ae) {
							try {
								h.Close();
							} catch (Exception) {
							}
						}
					}
				}
			}
			ac = this.sqlInfo;
			return ac;
		}

		/// <summary>
		/// Creates the option.
		/// </summary>
		/// <param name="a">the options</param>
		/// <return>returns the option.</return>
		private static QueryOptions CreateOptions(KeyedMap<string, string> a) {
			// When PREFERRED_CACHE_OPTIONS is present, its text is expanded into a map that builds
			// the defaults. When SQL_CAP is present but StringHelper.QJ returns -1 for DELETE,
			// deletes are turned off through U and SkipDelete.
			bool ac = a.ContainsKey("PREFERRED_CACHE_OPTIONS");
			QueryOptions g;
			if (ac) {
				KeyedMap<string, string> h = new KeyedMap<string, string>();
				string l = a.v("PREFERRED_CACHE_OPTIONS");
				ac = StringHelper.IsNullOrEmpty(l);
				if (!ac) {
					QueryOptions.A(l, h);
				}
				g = QueryOptions.H("", h, null);
			} else {
				g = new QueryOptions();
			}
			ac = a.ContainsKey("SQL_CAP");
			if (ac) {
				string o = a.v("SQL_CAP");
				ac = StringHelper.IsNullOrEmpty(o);
				if (!ac) {
					string[] p = StringHelper.uV(o, ',');
					ac = !(StringHelper.QJ(p, "DELETE") == -1);
					if (!ac) {
						g.U = true;
						g.cuv = "SkipDelete";
					}
				}
			}
			return g;
		}

		/// <summary>
		/// Gets the table status.
		/// </summary>
		/// <param name="a">the table set</param>
		/// <param name="g">the table</param>
		/// <return>returns the found table.</return>
		private static ReplicateTarget FindTarget(ItemCollection<ReplicateTarget> a, SqlTable g) {
			ReplicateCommand.ReplicateTarget h;
			SqlTable l;
			ItemEnumerator<ReplicateTarget> p = a.GetItemEnumerator();
			bool z;
			try {
				while (p.MoveNext()) {
					h = p.get_Current();
					l = h.SourceTable;
					// Catalog and schema are compared only when the searched table gives them, and
					// the name is always compared. For example, Orders matches a target for any
					// catalog or schema, while sales.Orders needs schema sales. The first match
					// wins.
					z = g.GetCatalog() != null && !StringHelper.IsKeyMatch(g.GetCatalog(), l.GetCatalog()) || g.GetSchema() != null && !StringHelper.IsKeyMatch(g.GetSchema(), l.GetSchema()) || !StringHelper.IsKeyMatch(g.GetName(), l.GetName());
					if (!z) {
						return h;
					}
				}
			} finally {
				z = p != null;
				if (z) {
					p.Dispose();
				}
			}
			return null;
		}

		/// <summary>
		/// Gets the table status.
		/// </summary>
		/// <param name="a">the option set</param>
		/// <return>returns the remaining options.</return>
		private static KeyedMap<string, string> GetCacheOptions(SqlCollection<SqlCacheOption> a) {
			// Null or empty input yields null. Otherwise each option is stored under its
			// lower-cased name with its evaluated value as a string.
			bool o = !(a == null || a.Size() <= 0);
			KeyedMap<string, string> g;
			if (o) {
				g = new KeyedMap<string, string>();
				SqlCollectionEnum<SqlCacheOption> p = a.GetEnumerator();
				try {
					while (p.MoveNext()) {
						SqlCacheOption h = p.Current;
						g.v(h.GetOpName().ToLower(), h.GetOpValue().Evaluate().GetValueAsString(""));
					}
				} finally {
					o = p == null;
					if (!o) {
						p.Dispose();
					}
				}
				
				return g;
			}
			return null;
		}
	}
}
