/*
 * Immutable record of one primary key column: key sequence, key name, and the catalog, schema,
 * table and column it belongs to, plus extra info read through InfoUtilities. CreateFrom and Clone
 * build new instances that reuse the same extra-info list reference rather than copying it.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
	public sealed class PrimaryKeyInfo : IExtraInfo
	{
		private readonly short _keySeq;
		private readonly string _keyName;
		private readonly string _catalogName;
		private readonly string _schemaName;
		private readonly string _tableName;
		private readonly string _columnName;
		private readonly IList<string> _extraInfo;
		
		public PrimaryKeyInfo(short keySeq, string _keyName, string catalogName, string schemaName, string tableName, string columnName, IList<string> extraInfo)
		{
			_keySeq = keySeq;
			// The parameter is named _keyName like the field, so this. is required; without it the
			// parameter would be assigned to itself and the field would stay null.
			this._keyName = _keyName;
			_catalogName = catalogName;
			_schemaName = schemaName;
			_tableName = tableName;
			_columnName = columnName;
			_extraInfo = extraInfo;
		}

    public short GetKeySeq() => _keySeq;

    public string GetKeyName() => _keyName;

    public string GetCatalogName() => _catalogName;

    public string GetSchemaName() => _schemaName;

    public string GetTableName() => _tableName;

    public string GetColumnName() => _columnName;

    public string GetExtraInfo(string infoName) => InfoUtilities.GetExtraInfo(_extraInfo, infoName);

    public string[] ListExtraInfoNames() => InfoUtilities.ListExtraInfoNames(_extraInfo);

    /// <summary>
    /// Replaces every identifying value with the arguments and keeps only baseInfo's extra-info
    /// list.
    /// </summary>
    public static PrimaryKeyInfo CreateFrom(
      PrimaryKeyInfo baseInfo,
      short keySeq,
      string _keyName,
      string catalogName,
      string schemaName,
      string tableName,
      string columnName)
    {
      return new PrimaryKeyInfo(keySeq, _keyName, catalogName, schemaName, tableName, columnName, baseInfo._extraInfo);
    }

    public PrimaryKeyInfo Clone() => new PrimaryKeyInfo(_keySeq, _keyName, _catalogName, _schemaName, _tableName, _columnName, _extraInfo);
  }
}
