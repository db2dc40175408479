/*
 * Reuses PostgreSQL parsing and building for Redshift and changes only how column definitions are
 * written.
 */
using System.Data.CData.Sql;
using System.Text;


namespace SqlNormalization {
	// Reshift SQL Dialect
	internal class RedshiftDialect : PostgreSqlDialect {
		/// <summary>
		/// Matches the PostgreSQL form except that auto-increment columns become INTEGER or BIGINT
		/// IDENTITY(1,1), starting at 1 and stepping by 1; other types throw CodedException.
		/// </summary>
		public override string BuildColumnDefinition(SqlColumnDefinition col) {
			StringBuilder buf = new StringBuilder();
			buf.Append(Options.QuoteIdentifierWithDot(EncodeIdentifier(col.ColumnName, "\"", "\"")));
			if (StringHelper.IsNullOrEmpty(col.AutoIncrement)) {
				buf.Append(" ").Append(DialectUtilities.AppendDataType(col.DataType, col.ColumnSize, col.Scale));
			} else {
				if (StringHelper.IsKeyMatch(col.DataType, "integer")) {
					buf.Append(" INTEGER IDENTITY(1,1)");
				} else if (StringHelper.IsKeyMatch(col.DataType, "bigint")) {
					buf.Append(" BIGINT IDENTITY(1,1)");
				} else {
					throw new CodedException("RedshiftDialect", "The datatype \""+col.DataType+"\" does not support auto increment.");
				}
			}
			if (!StringHelper.IsNullOrEmpty(col.DefaultValue)) {
				buf.Append(" DEFAULT ").Append(col.DefaultValue);
			}
			return buf.ToString();
		}
	}
}
