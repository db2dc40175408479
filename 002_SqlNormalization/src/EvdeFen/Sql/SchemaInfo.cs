/*
 * Immutable catalog-and-schema record with extra info read through InfoUtilities. One CreateFrom
 * replaces the names and keeps the base's extra-info list. The other keeps the names and builds a
 * new list from the base list and a Hashtable through InfoUtilities.CreateExtraInfo. Clone reuses
 * the same list reference.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
	public sealed class SchemaInfo : IExtraInfo
	{
		/// <summary>
		/// These fields are public and read-only, and they are also exposed through the getters
		/// below.
		/// </summary>
		public readonly string _catalogName;
		public readonly string _schemaName;
		public readonly IList<string> _extraInfo;

		public SchemaInfo( string catalogName, string schemaName, IList<string> extraInfo )
		{
			_catalogName = catalogName;
			_schemaName = schemaName;
			_extraInfo = extraInfo;
		}

    public static SchemaInfo CreateFrom(
      SchemaInfo baseInfo,
      string catalogName,
      string schemaName)
    {
      return new SchemaInfo(catalogName, schemaName, baseInfo._extraInfo);
    }

    public static SchemaInfo CreateFrom(SchemaInfo baseInfo, Hashtable extraInfo) => new SchemaInfo(baseInfo._catalogName, baseInfo._schemaName, InfoUtilities.CreateExtraInfo(baseInfo._extraInfo, extraInfo));

    public string GetCatalogName() => _catalogName;

    public string GetSchemaName() => _schemaName;

    public string GetExtraInfo(string infoName) => InfoUtilities.GetExtraInfo(_extraInfo, infoName);

    public string[] ListExtraInfoNames() => InfoUtilities.ListExtraInfoNames(_extraInfo);

    public SchemaInfo Clone() => new SchemaInfo(_catalogName, _schemaName, _extraInfo);
  }
}
