/*
 * A UNION statement copied from another one that also carries an alias and an all flag, both set
 * after the copy.
 */
using EvdeFen.Sql;

namespace SqlNormalization {
// 別名付きのUNION文.
internal sealed class NamedUnionStatement : SqlSelectUnionStatement {

	private string alias;
	private bool all;


	public NamedUnionStatement(SqlSelectUnionStatement source, string alias, bool all)
			: base(source.GetLeft(), source.GetDialectProcessor()) {
		Copy(source);
		this.alias = alias;
		this.all = all;
		}


	public string GetAlias() {
		return this.alias;
		}


	public bool IsAll() {
		return this.all;
		}
	}
}
