/*
 * A SELECT statement copy that carries a distinct flag, a SelectMode and a case-insensitive set of
 * table aliases. Clone and Copy keep all three when the source is another AliasedSelectStatement.
 */
using System;
using System.Collections.Generic;

using EvdeFen.Sql;

namespace SqlNormalization {

// テーブル別名を記録するSELECT文.
internal sealed partial class AliasedSelectStatement : SqlSelectStatement {

	private bool distinct;
	private HashSet<string> aliases;


	/// <summary>
	/// Copies distinct and mode from another AliasedSelectStatement; any other source gets distinct
	/// true and mode Plain.
	/// </summary>
	public AliasedSelectStatement(SqlSelectStatement source)
			: this(source,
					source is AliasedSelectStatement ? ((AliasedSelectStatement)source).distinct : true,
					source is AliasedSelectStatement ? ((AliasedSelectStatement)source).mode : SelectMode.Plain) {
		}


	private SqlCollection<SqlColumn> columns = new SqlCollection<SqlColumn>();
	private SelectMode mode = SelectMode.Plain;


	public AliasedSelectStatement(SqlSelectStatement source, bool distinct, SelectMode mode)
			: base(source.GetDialectProcessor()) {
		this.distinct = distinct;
		this.mode = mode;
		Copy(source);
		}


	public SqlCollection<SqlColumn> GetColumns() {
		return this.columns;
		}


	public override object Clone() {
		return new AliasedSelectStatement(this);
		}


	/// <summary>
	/// When the source is an AliasedSelectStatement, its columns are cloned and its aliases are
	/// copied into a new set, so the copy shares neither. Otherwise the columns start empty.
	/// </summary>
	protected override void Copy(SqlStatement source) {
		base.Copy(source);
		AliasedSelectStatement other = source as AliasedSelectStatement;
		if (other != null) {
			this.columns = (SqlCollection<SqlColumn>)other.columns.Clone();
			if (other.aliases != null) {
				this.aliases = new HashSet<string>();
				foreach (string alias in other.aliases) {
					this.aliases.Add(alias);
					}
				}
			}
		else {
			this.columns = new SqlCollection<SqlColumn>();
			}
		}


	public bool IsDistinct() {
		return this.distinct;
		}


	public bool IsPlain() {
		return this.mode == SelectMode.Plain;
		}


	public bool IsWrapped() {
		return this.mode == SelectMode.Wrapped;
		}


	public void RegisterAlias(SqlTable table) {
		// Aliases are stored lowercased and a null alias is skipped, so ContainsAlias matches
		// regardless of case and returns false before any registration.
		if (this.aliases == null) {
			this.aliases = new HashSet<string>();
			}
		string alias = table.GetAlias();
		if (alias != null) {
			this.aliases.Add(alias.ToLower());
			}
		}


	public bool ContainsAlias(SqlTable table) {
		return this.aliases != null && table.GetAlias() != null && this.aliases.Contains(table.GetAlias().ToLower());
		}
	}
}
