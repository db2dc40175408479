/*
 * Specialises stored-procedure handling for EXEC statements. When the parser holds an EXEC, the
 * procedure table comes from that EXEC and values are bound straight from the parser. Parameter
 * metadata is loaded and matched to the EXEC arguments by name. Without an EXEC, each step falls
 * back to the base class. LoadParameters fills the four parameter collections that the base
 * class's lazy getters and NormalizeStatement read later, keeping BoundParameters and BoundValues
 * as parallel lists.
 */
using EvdeFen.Sql;
using System;

namespace SqlNormalization
{
    internal sealed class ExecStoredProcedureQuery : StoredProcedureQuery
    {
        protected internal override SqlTable GetProcedureTable()
        {
            // Unlike the base version, this result is not cached: while an EXEC is present the
            // table is read from it again on every call.
            SqlTable sqlTable;
            if (this.Parser.GetExec() == null)
                sqlTable = base.GetProcedureTable();
            else
                sqlTable = this.Parser.GetExec().GetTable();
            return sqlTable;
        }

        protected internal override void BindParameters2()
        {
            // Binds values directly, skipping the per-parameter renaming that the base
            // BindParameters2 performs first.
            this.BindParameterValues(this.Parser, this.Parameters, this.Connection.wM());
        }

        protected internal override void LoadParameters()
        {
            if (this.Parser.GetExec() == null)
            {
                // ParameterInfos is cleared because the base LoadParameters returns at once when
                // it is already set.
                this.ParameterInfos = (ProcedureParameterCollection)null;
                base.LoadParameters();
            }
            else
            {
                this.GetConnection();
                // Metadata is loaded once; a later call finds ParameterInfos set and leaves all
                // the collections as they are.
                if (this.ParameterInfos != null)
                    return;

                SqlTable sqlTable = this.GetProcedureTable();
                try
                {
                    string strCatalog = sqlTable.GetCatalog();
                    string strSchema = sqlTable.GetSchema();
                    string strName = sqlTable.GetName();
                    this.ParameterInfos = new ProcedureParameterCollection(this.GetMetadata().GetProcedureParameterMetadata(strCatalog, strSchema, strName));
                    this.ProcedureParameters = new ProcedureParameterCollection();
                    // A "*" entry of type 1 only sets HasWildcard and is removed. Types 1, 2 and 4
                    // (those the base IsInputParameter accepts) go to ProcedureParameters, and any
                    // other type stays only in ParameterInfos.
                    foreach (SpParameterInfo SpParameterInfo in this.ParameterInfos.H())
                    {
                        if ("*".Equals(SpParameterInfo.GetParameterName()) && SpParameterInfo.GetParamType() == 1)
                        {
                            this.ParameterInfos.RemoveItem(SpParameterInfo);
                            this.HasWildcard = true;
                        }
                        else if (SpParameterInfo.GetParamType() == 1 || SpParameterInfo.GetParamType() == 4 || SpParameterInfo.GetParamType() == 2)
                        {
                            this.ProcedureParameters.AddItem(SpParameterInfo);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Any failure while reading metadata is rethrown as a statement error.
                    throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.STMT);
                }
                // Binding is done only for EXEC statements; in any other case BoundParameters and
                // BoundValues stay unset.
                if (this.Parser == null || this.Parser.GetStatement() == null || this.Parser.GetStatementType() != StatementType.EXEC)
                    return;

                this.BoundParameters = new ProcedureParameterCollection();
                this.BoundValues = new ItemCollection<SqlValueExpression>();
                SqlCollection<SqlColumn> columns = this.Parser.GetStatement().GetColumns();
                for (int index1 = 0; index1 < columns.Size(); ++index1)
                {
                    SqlColumn sqlColumn = columns.Get(index1);
                    SqlValueExpression sqlValueExpression = (SqlValueExpression)sqlColumn.GetValueExpr();
                    // Literal arguments and anonymous parameters get no binding entry, so
                    // BoundValues holds only named parameter expressions.
                    if (!sqlValueExpression.IsParameter())
                        continue;
                    if (sqlValueExpression.IsAnonymousParameter())
                        continue;
                    SpParameterInfo sqlParam = this.FindParameterByName(sqlColumn.GetColumnName(), 0);
                    if (sqlParam == null)
                    {
                        // These fallback lookups run only when the name did not match directly.
                        // For example, "@p#2" has '#' at index 2 and is looked up as "@p", while a
                        // plain "p" is tried as "@p".
                        int num = sqlColumn.GetColumnName() == null ? -1 : sqlColumn.GetColumnName().IndexOf("#");
                        if (num > -1)
                            sqlParam = this.FindParameterByName(sqlColumn.GetColumnName().Substring(0, num), 0);
                        else if (StringHelper.QS(sqlColumn.GetColumnName(), "@"))
                            sqlParam = this.FindParameterByName(sqlColumn.GetColumnName(), 1);
                        else
                            sqlParam = this.FindParameterByName("@" + sqlColumn.GetColumnName(), 0);
                    }
                    // A named argument that matches no metadata parameter fails the whole load.
                    if (sqlParam == null)
                        throw DriverExceptionFactory.CreateDriverException(ErrorSource.STMT, "The parameter '{0}' does not exist.", (object)sqlColumn.GetColumnName());
                    // Both are added together so that index i in BoundParameters describes the
                    // value at index i in BoundValues.
                    this.BoundParameters.AddItem(sqlParam);
                    this.BoundValues.Add(sqlValueExpression);
                }
            }
        }
    }
}
