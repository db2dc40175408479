/*
 * Wraps the next data-access layer's metadata lookups and reshapes what they return according to
 * the owning connection's settings. These lookups are catalogs, schemas, tables, columns,
 * procedures, functions and their parameters. Each lookup logs a start message, takes millisecond
 * timestamps around the work, and logs either a success line with the result count and elapsed
 * time or an error line before rethrowing. Every lookup except GetTables and GetCatalogs reads
 * ReturnCatalog, ReturnSchema and UpperCaseIdentifiers to clear or upper-case names, and replaces
 * an entry only when something about it changed. GetColumns can also renumber ordinals per table,
 * and GetProcedureParameters can remap a parameter type code.
 */
using System;
using System.Security.Permissions;

namespace SqlNormalization {
	public partial class DataConnection : ConnectionBase, EvdeFen.Sql.IDataConnection, ILogSink {
		internal sealed partial class MetadataProxy : EvdeFen.Sql.ProxyIDataAccess, EvdeFen.Sql.IRelationalDataAccess
		{
			/// <summary>
			/// Asks the next layer for catalogs, then consults the owner's settings. A non-null
			/// result becomes an empty array when ReturnCatalog is false, so callers see zero
			/// catalogs rather than the real list. A null result is returned as null and logged as
			/// 0 results.
			/// </summary>
			public override EvdeFen.Sql.CatalogInfo[] GetCatalogs() {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing catalog query", new object[0]), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					EvdeFen.Sql.CatalogInfo[] catalogs = GetNext().GetCatalogs();
					if (catalogs != null) {
						// Load is called on the owner's ChangeNotifier before ReturnCatalog is
						// read from that same object; the other lookups read their settings from
						// owner.GetExtensionInfo() instead.
						owner.ChangeNotifier.Load(owner);
						ConnectionSettings2 settings = owner.ChangeNotifier;
						if (!settings.ReturnCatalog) {
							// An empty array, not null, is returned, so callers that iterate the
							// result need no null check in this case.
							catalogs = new EvdeFen.Sql.CatalogInfo[0];
						}
					}
					long end = Clock.GetMilliseconds();
					// Unlike the other lookups, which log completion at level 1, catalog success
					// is logged at level 2, the same level as the start message.
					owner.LogMessage(2, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  catalog query", new object[0]),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { catalogs == null ? 0 : catalogs.Length, end - start })
					}), new object[0]);
					return catalogs;
				} catch (Exception ex) {
					// The error line mirrors the success line's layout: the "Executed" prefix, a
					// space, then the exception message in place of the count and timing.
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  catalog query", new object[0]),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					// A bare throw rethrows the same exception with its original stack trace after
					// the failure has been logged.
					throw;
				}
			}

			/// <summary>
			/// Returns the next layer's schemas, possibly rewritten into a new array. For example,
			/// with ReturnSchema false, an entry with catalog SALES and schema dbo becomes SALES
			/// with a null schema. With UpperCaseIdentifiers also on, it becomes SALES with null
			/// passed through ToUpper.
			/// </summary>
			public override EvdeFen.Sql.SchemaInfo[] GetSchemas(string catalog) {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing schema query: [{0}]", new object[] { catalog ?? "<NULL>" }), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					EvdeFen.Sql.SchemaInfo[] schemas = GetNext().GetSchemas(catalog);
					if (schemas != null) {
						ConnectionSettings2 settings = owner.GetExtensionInfo();
						// When all three settings are at their pass-through values, the array from
						// the next layer is returned untouched and no per-entry work is done.
						if (settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema) {
							// The rewrite goes into a fresh array of the same length rather than
							// into the next layer's array. Entries that need no change are copied
							// across by reference.
							EvdeFen.Sql.SchemaInfo[] result = new EvdeFen.Sql.SchemaInfo[schemas.Length];
							for (int i = 0; i < schemas.Length; i++) {
								EvdeFen.Sql.SchemaInfo info = schemas[i];
								string catalogName = info.GetCatalogName();
								string schemaName = info.GetSchemaName();
								bool changed = false;
								// A name that is already null does not count as a change, so with
								// only ReturnCatalog false, an entry whose catalog is null is
								// reused as is.
								if (!settings.ReturnCatalog && catalogName != null) {
									catalogName = null;
									changed = true;
								}
								if (!settings.ReturnSchema && schemaName != null) {
									schemaName = null;
									changed = true;
								}
								// Upper-casing marks every entry as changed, even if its names
								// were already upper-case, so all entries are rebuilt whenever
								// this setting is on.
								if (settings.UpperCaseIdentifiers) {
									catalogName = StringHelper.ToUpper(catalogName);
									schemaName = StringHelper.ToUpper(schemaName);
									changed = true;
								}
								if (changed) {
									// CreateFrom takes the original entry plus the new names, so
									// any other data the entry carries comes from info.
									result[i] = EvdeFen.Sql.SchemaInfo.CreateFrom(info, catalogName, schemaName);
								} else {
									result[i] = info;
								}
							}
							schemas = result;
						}
					}
					long end = Clock.GetMilliseconds();
					// Completion is logged at level 1, one level below the level 2 start message.
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  schema query: [{0}]", new object[] { catalog ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { schemas == null ? 0 : schemas.Length, end - start })
					}), new object[0]);
					return schemas;
				} catch (Exception ex) {
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  schema query: [{0}]", new object[] { catalog ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					throw;
				}
			}

			/// <summary>
			/// Fetching and any reshaping of tables happen in CollectTables. This method only adds
			/// the start and completion log lines, timing and the rethrow on failure.
			/// </summary>
			public override EvdeFen.Sql.TableInfo[] GetTables(string catalog, string schema, string table, string[] tableTypes) {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing table schema query: [{0}]", new object[] { table ?? "<NULL>" }), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					// CollectTables receives the caller's arguments unchanged, including the
					// tableTypes filter, which appears in no log line here.
					EvdeFen.Sql.TableInfo[] tables = CollectTables(catalog, schema, table, tableTypes);
					long end = Clock.GetMilliseconds();
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  table schema query: Table: [{0}]", new object[] { table ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { tables == null ? 0 : tables.Length, end - start })
					}), new object[0]);
					return tables;
				} catch (Exception ex) {
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  table schema query: Table: [{0}]", new object[] { table ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					throw;
				}
			}

			/// <summary>
			/// Rewrites the column array from the next layer in place. It clears or upper-cases
			/// names as the other lookups do and can also renumber ordinals when the
			/// QueryFullMetadata option asks for it.
			/// </summary>
			public override EvdeFen.Sql.ColumnInfo[] GetColumns(string catalog, string schema, string table, string column) {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing column schema query: [{0}]", new object[] { table ?? "<NULL>" }), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					// The settings and the QueryFullMetadata option are read after the next layer
					// returns, so they are consulted even when the column array is null.
					EvdeFen.Sql.ColumnInfo[] columns = GetNext().GetColumns(catalog, schema, table, column);
					ConnectionSettings2 settings = owner.GetExtensionInfo();
					// Ordinals are renumbered only when the QueryFullMetadata option lists
					// "Columns". As in the other lookups, a null column array from the next
					// layer is passed through as null.
					bool renumber = DataConnection.IndexOfValue((string[])owner.GetDbOption(EvdeFen.Sql.DbOptions.QueryFullMetadata), "Columns") > -1;
					// Renumbering alone is enough to enter the loop, even when every name-related
					// setting is at its pass-through value.
					if (columns != null && (settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema || renumber)) {
						// nextOrdinal counts positions within the current table and is reset to 0
						// whenever a column belongs to a different table than the one before it.
						int nextOrdinal = 0;
						for (int i = 0; i < columns.Length; i++) {
							EvdeFen.Sql.ColumnInfo info = columns[i];
							string catalogName = info.GetCatalogName();
							string schemaName = info.GetSchemaName();
							string tableName = info.GetTableName();
							string columnName = info.GetColumnName();
							int ordinal = info.GetOrdinal();
							bool changed = false;
							if (!settings.ReturnCatalog && catalogName != null) {
								catalogName = null;
								changed = true;
							}
							if (!settings.ReturnSchema && schemaName != null) {
								schemaName = null;
								changed = true;
							}
							if (settings.UpperCaseIdentifiers) {
								catalogName = StringHelper.ToUpper(catalogName);
								schemaName = StringHelper.ToUpper(schemaName);
								tableName = StringHelper.ToUpper(tableName);
								columnName = StringHelper.ToUpper(columnName);
								changed = true;
							}
							if (renumber) {
								// The first column needs no comparison. It keeps nextOrdinal at 0,
								// so the first table always starts from 0.
								if (i > 0) {
									// Because replacements are written back into columns as the
									// loop goes, columns[i - 1] already carries the cleared or
									// upper-cased names. It is compared with this column's names
									// after the same rewriting.
									EvdeFen.Sql.ColumnInfo previous = columns[i - 1];
									// A column counts as the same table only if table, schema and
									// catalog all match the previous column. A change in any one
									// of them starts a new numbering run.
									bool sameTable = StringHelper.IsKeyMatch(tableName, previous.GetTableName()) && StringHelper.IsKeyMatch(schemaName, previous.GetSchemaName()) && StringHelper.IsKeyMatch(catalogName, previous.GetCatalogName());
									if (!sameTable) {
										nextOrdinal = 0;
									}
								}
								// Worked example: rows for T1 with ordinals 1 and 2, then a row
								// for T2 with ordinal 1, become 0, 1 and 0. The first row differs
								// from 0, the second from 1, and T2 resets the counter to 0.
								if (ordinal != nextOrdinal) {
									ordinal = nextOrdinal;
									changed = true;
								}
								// The counter advances for every column while renumbering, whether
								// or not its ordinal had to change.
								nextOrdinal++;
							}
							if (changed) {
								// The table and column names are each passed twice, so both
								// positions receive the same rewritten value. Every other
								// attribute is copied from the original entry.
								columns[i] = EvdeFen.Sql.ColumnInfo.CreateFrom(info, ordinal, catalogName, schemaName, tableName, tableName, columnName, columnName, info.GetDataType(), info.GetBinaryDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetIsDbGenerated(), info.GetIsOwnedByDB(), info.GetIsHidden(), info.GetIsNullable(), info.GetIsReadonly(), info.GetIsKey(), info.GetIsAutoIncrement(), info.GetDescription(), info.GetReference());
							}
						}
					}
					long end = Clock.GetMilliseconds();
					// The count in the success line is the length of the array that is returned. A
					// null result is logged as 0 results.
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  column schema query: [{0}]", new object[] { table ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { columns == null ? 0 : columns.Length, end - start })
					}), new object[0]);
					return columns;
				} catch (Exception ex) {
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed  column schema query: [{0}]", new object[] { table ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					throw;
				}
			}

			/// <summary>
			/// Rewrites procedure entries in place in the array returned by the next layer. Null
			/// names stay null and are not counted as changes.
			/// </summary>
			public override EvdeFen.Sql.SpInfo[] GetProcedures(string catalog, string schema, string procedure) {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing procedure schema query: [{0}]", new object[] { procedure ?? "<NULL>" }), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					EvdeFen.Sql.SpInfo[] procedures = GetNext().GetProcedures(catalog, schema, procedure);
					if (procedures != null) {
						ConnectionSettings2 settings = owner.GetExtensionInfo();
						// The loop runs only when at least one setting needs entries rewritten.
						// Otherwise the next layer's entries are returned exactly as received.
						if (settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema) {
							int count = procedures.Length;
							for (int i = 0; i < count; i++) {
								EvdeFen.Sql.SpInfo info = procedures[i];
								string catalogName = info.GetCatalogName();
								string schemaName = info.GetSchemaName();
								string procedureName = info.GetProcedureName();
								bool changed = false;
								if (!settings.ReturnCatalog && catalogName != null) {
									catalogName = null;
									changed = true;
								}
								if (!settings.ReturnSchema && schemaName != null) {
									schemaName = null;
									changed = true;
								}
								// Upper-casing covers catalog, schema and procedure name. The
								// procedure type, hidden flag and description are copied unchanged
								// from the original entry.
								if (settings.UpperCaseIdentifiers) {
									catalogName = StringHelper.ToUpper(catalogName);
									schemaName = StringHelper.ToUpper(schemaName);
									procedureName = StringHelper.ToUpper(procedureName);
									changed = true;
								}
								if (changed) {
									// This CreateFrom overload takes no specific name, unlike the
									// one used for functions below.
									procedures[i] = EvdeFen.Sql.SpInfo.CreateFrom(info, catalogName, schemaName, procedureName, info.GetProcedureType(), info.GetIsHidden(), info.GetDescription());
								}
							}
						}
					}
					long end = Clock.GetMilliseconds();
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure schema query: [{0}]", new object[] { procedure ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { procedures == null ? 0 : procedures.Length, end - start })
					}), new object[0]);
					return procedures;
				} catch (Exception ex) {
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure schema query: [{0}]", new object[] { procedure ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					throw;
				}
			}

			/// <summary>
			/// Behaves like GetProcedures for names. In addition, MapResultColumnsAsOutParameters
			/// on its own is enough to enter the loop, so parameter types can be remapped even when
			/// no name setting is active.
			/// </summary>
			public override EvdeFen.Sql.SpParameterInfo[] GetProcedureParameters(string catalog, string schema, string procedure) {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing procedure parameters schema query: [{0}]", new object[] { procedure ?? "<NULL>" }), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					EvdeFen.Sql.SpParameterInfo[] parameters = GetNext().GetProcedureParameters(catalog, schema, procedure);
					if (parameters != null) {
						ConnectionSettings2 settings = owner.GetExtensionInfo();
						if (settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema || settings.MapResultColumnsAsOutParameters) {
							for (int i = 0; i < parameters.Length; i++) {
								EvdeFen.Sql.SpParameterInfo info = parameters[i];
								string catalogName = info.GetCatalogName();
								string schemaName = info.GetSchemaName();
								string procedureName = info.GetProcedureName();
								string parameterName = info.GetParameterName();
								int paramType = info.GetParamType();
								bool changed = false;
								if (!settings.ReturnCatalog && catalogName != null) {
									catalogName = null;
									changed = true;
								}
								if (!settings.ReturnSchema && schemaName != null) {
									schemaName = null;
									changed = true;
								}
								// Only type code 3 is remapped, to 4. Parameters with any other
								// code keep their type unless a name change makes the entry be
								// rebuilt.
								if (settings.MapResultColumnsAsOutParameters && paramType == 3) {
									paramType = 4;
									changed = true;
								}
								if (settings.UpperCaseIdentifiers) {
									catalogName = StringHelper.ToUpper(catalogName);
									schemaName = StringHelper.ToUpper(schemaName);
									procedureName = StringHelper.ToUpper(procedureName);
									parameterName = StringHelper.ToUpper(parameterName);
									changed = true;
								}
								if (changed) {
									// The ordinal and id come from the original entry, so
									// rewriting names or type never reorders the parameters.
									parameters[i] = EvdeFen.Sql.SpParameterInfo.CreateFrom(info, info.GetOrdinal(), info.GetId(), catalogName, schemaName, procedureName, parameterName, paramType, info.GetDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetIsNullable(), info.GetIsRequired(), info.GetDataTypeName(), info.GetDescription());
								}
							}
						}
					}
					long end = Clock.GetMilliseconds();
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure parameters schema query: [{0}]", new object[] { procedure ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { parameters == null ? 0 : parameters.Length, end - start })
					}), new object[0]);
					return parameters;
				} catch (Exception ex) {
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure parameters schema query: [{0}]", new object[] { procedure ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					throw;
				}
			}

			/// <summary>
			/// Follows the same rules as GetProcedures but calls the next layer's function lookup.
			/// Its log lines use the same procedure-query wording, so the two lookups log
			/// identically.
			/// </summary>
			public override EvdeFen.Sql.SpInfo[] GetFunctions(string catalog, string schema, string function) {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing procedure schema query: [{0}]", new object[] { function ?? "<NULL>" }), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					EvdeFen.Sql.SpInfo[] functions = GetNext().GetFunctions(catalog, schema, function);
					if (functions != null) {
						ConnectionSettings2 settings = owner.GetExtensionInfo();
						if (settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema) {
							int count = functions.Length;
							for (int i = 0; i < count; i++) {
								EvdeFen.Sql.SpInfo info = functions[i];
								string catalogName = info.GetCatalogName();
								string schemaName = info.GetSchemaName();
								// The function's name is read through GetProcedureName, the same
								// accessor the procedure lookup uses on SpInfo.
								string functionName = info.GetProcedureName();
								bool changed = false;
								if (!settings.ReturnCatalog && catalogName != null) {
									catalogName = null;
									changed = true;
								}
								if (!settings.ReturnSchema && schemaName != null) {
									schemaName = null;
									changed = true;
								}
								if (settings.UpperCaseIdentifiers) {
									catalogName = StringHelper.ToUpper(catalogName);
									schemaName = StringHelper.ToUpper(schemaName);
									functionName = StringHelper.ToUpper(functionName);
									changed = true;
								}
								if (changed) {
									// The specific name is passed through from the original entry
									// and is not upper-cased along with the other names.
									functions[i] = EvdeFen.Sql.SpInfo.CreateFrom(info, catalogName, schemaName, functionName, info.GetSpecificName(), info.GetProcedureType(), info.GetIsHidden(), info.GetDescription());
								}
							}
						}
					}
					long end = Clock.GetMilliseconds();
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure schema query: [{0}]", new object[] { function ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { functions == null ? 0 : functions.Length, end - start })
					}), new object[0]);
					return functions;
				} catch (Exception ex) {
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure schema query: [{0}]", new object[] { function ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					throw;
				}
			}

			/// <summary>
			/// Same name handling as GetProcedureParameters, but no parameter type is remapped
			/// here. MapResultColumnsAsOutParameters plays no part in deciding whether to rewrite.
			/// </summary>
			public override EvdeFen.Sql.SpParameterInfo[] GetFunctionParameters(string catalog, string schema, string function) {
				owner.LogMessage(2, LogModule.MetaSchema, MessageFormatter.Format("Executing procedure parameters schema query: [{0}]", new object[] { function ?? "<NULL>" }), new object[0]);
				long start = Clock.GetMilliseconds();
				try {
					EvdeFen.Sql.SpParameterInfo[] parameters = GetNext().GetFunctionParameters(catalog, schema, function);
					if (parameters != null) {
						ConnectionSettings2 settings = owner.GetExtensionInfo();
						if (settings.UpperCaseIdentifiers || !settings.ReturnCatalog || !settings.ReturnSchema) {
							for (int i = 0; i < parameters.Length; i++) {
								EvdeFen.Sql.SpParameterInfo info = parameters[i];
								string catalogName = info.GetCatalogName();
								string schemaName = info.GetSchemaName();
								string functionName = info.GetProcedureName();
								string parameterName = info.GetParameterName();
								bool changed = false;
								if (!settings.ReturnCatalog && catalogName != null) {
									catalogName = null;
									changed = true;
								}
								if (!settings.ReturnSchema && schemaName != null) {
									schemaName = null;
									changed = true;
								}
								if (settings.UpperCaseIdentifiers) {
									catalogName = StringHelper.ToUpper(catalogName);
									schemaName = StringHelper.ToUpper(schemaName);
									functionName = StringHelper.ToUpper(functionName);
									parameterName = StringHelper.ToUpper(parameterName);
									changed = true;
								}
								if (changed) {
									// The specific name and parameter type are copied unchanged,
									// and the ordinal and id keep each parameter's original
									// position.
									parameters[i] = EvdeFen.Sql.SpParameterInfo.CreateFrom(info, info.GetOrdinal(), info.GetId(), catalogName, schemaName, functionName, info.GetSpecificName(), parameterName, info.GetParamType(), info.GetDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale(), info.GetIsNullable(), info.GetIsRequired(), info.GetDataTypeName(), info.GetDescription());
								}
							}
						}
					}
					long end = Clock.GetMilliseconds();
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure parameters schema query: [{0}]", new object[] { function ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Success: {0} results ({1} ms)", new object[] { parameters == null ? 0 : parameters.Length, end - start })
					}), new object[0]);
					return parameters;
				} catch (Exception ex) {
					// The exception is logged with its message only and then rethrown, so the
					// caller still gets the original failure.
					owner.LogMessage(1, LogModule.MetaSchema, StringHelper.FormatString("{0}{1}{2}", new string[] {
						MessageFormatter.Format("Executed procedure parameters schema query: [{0}]", new object[] { function ?? "<NULL>" }),
						" ",
						MessageFormatter.Format("Error: {0}", new object[] { StringHelper.GetMessage(ex) })
					}), new object[0]);
					throw;
				}
			}
		}
	}
}
