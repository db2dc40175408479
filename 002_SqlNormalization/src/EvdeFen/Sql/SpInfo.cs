/*
 * Immutable description of one stored procedure: catalog, schema, procedure and specific name,
 * type, hidden flag, description and extra info. The shorter constructors copy procedureName into
 * the specific name, and the first also sets isHidden to false. CreateFrom either builds a changed
 * copy that keeps baseInfo's extra-info list, or keeps every other field and rebuilds the extra
 * info from a Hashtable.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
	public sealed class SpInfo : IExtraInfo
	{
		private readonly string _catalogName;
		private readonly string _schemaName;
		private readonly string _procedureName;
		private readonly string _specificName;
		private readonly string _procedureType;
		private readonly string _description;
		private readonly bool _isHidden;
		private readonly IList<string> _extraInfo;

		public SpInfo(string catalogName, string schemaName, string procedureName, string procedureType, string description, IList<string> extraInfo) : this(catalogName, schemaName, procedureName, procedureName, procedureType, false, description, extraInfo)
		{
		}

		public SpInfo(string catalogName, string schemaName, string procedureName, string procedureType, bool isHidden, string description, IList<string> extraInfo) : this(catalogName, schemaName, procedureName, procedureName, procedureType, isHidden, description, extraInfo)
		{
		}


		public SpInfo(string catalogName, string schemaName, string procedureName, string specificName, string procedureType, bool isHidden, string description, IList<string> extraInfo)
		{
			_catalogName = catalogName;
			_schemaName = schemaName;
			_procedureName = procedureName;
			_specificName = specificName;
			_procedureType = procedureType;
			_description = description;
			_isHidden = isHidden;
			_extraInfo = extraInfo;
		}

    /// <summary>
    /// The specific name comes from baseInfo, not from procedureName, so renaming a procedure here
    /// leaves its specific name unchanged.
    /// </summary>
    public static SpInfo CreateFrom(
      SpInfo baseInfo,
      string catalogName,
      string schemaName,
      string procedureName,
      string procedureType,
      bool isHidden,
      string description)
    {
      return new SpInfo(catalogName, schemaName, procedureName, baseInfo._specificName, procedureType, isHidden, description, baseInfo._extraInfo);
    }

    public static SpInfo CreateFrom(
      SpInfo baseInfo,
      string catalogName,
      string schemaName,
      string procedureName,
      string specificName,
      string procedureType,
      bool isHidden,
      string description)
    {
      return new SpInfo(catalogName, schemaName, procedureName, specificName, procedureType, isHidden, description, baseInfo._extraInfo);
    }

    /// <summary>
    /// Every field comes from baseInfo; only the extra-info list is new.
    /// </summary>
    public static SpInfo CreateFrom(SpInfo baseInfo, Hashtable extraInfo) => new SpInfo(baseInfo._catalogName, baseInfo._schemaName, baseInfo._procedureName, baseInfo._specificName, baseInfo._procedureType, baseInfo._isHidden, baseInfo._description, InfoUtilities.CreateExtraInfo(baseInfo._extraInfo, extraInfo));

    public string GetCatalogName() => _catalogName;

    public string GetSchemaName() => _schemaName;

    public string GetProcedureName() => _procedureName;

    public string GetSpecificName() => _specificName;

    public string GetProcedureType() => _procedureType;

    public bool GetIsHidden() => _isHidden;

    public string GetDescription() => _description;

    public string GetExtraInfo(string infoName) => InfoUtilities.GetExtraInfo(_extraInfo, infoName);

    public string[] ListExtraInfoNames() => InfoUtilities.ListExtraInfoNames(_extraInfo);

    /// <summary>
    /// The copy shares the extra-info list with this instance.
    /// </summary>
    public SpInfo Clone() => new SpInfo(_catalogName, _schemaName, _procedureName, _specificName, _procedureType, _isHidden, _description, _extraInfo);

    /// <summary>
    /// This is an overload, not an override of Equals(object), so object.Equals and the default
    /// comparers used by hash-based collections ignore it. It calls Equals on this instance's
    /// fields, so a null field here or a null argument throws NullReferenceException. The
    /// extra-info lists are compared with the list's own Equals.
    /// </summary>
    public bool Equals(SpInfo spInfo) => _catalogName.Equals(spInfo.GetCatalogName()) && _schemaName.Equals(spInfo.GetSchemaName()) && _procedureName.Equals(spInfo.GetProcedureName()) && _specificName.Equals(spInfo.GetSpecificName()) && _procedureType.Equals(spInfo.GetProcedureType()) && _isHidden == spInfo.GetIsHidden() && _description.Equals(spInfo.GetDescription()) && _extraInfo.Equals(spInfo._extraInfo);
	}
}
