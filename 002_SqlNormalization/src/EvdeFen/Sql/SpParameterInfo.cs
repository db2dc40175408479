/*
 * Immutable description of one stored-procedure parameter: its position, id, owning catalog,
 * schema, procedure and specific name, role code, data type code and name, size, precision, scale,
 * nullability, required and sensitive flags, description and extra info. The constructors chain
 * from short to full, filling the specific name from the procedure name and the sensitive flag
 * with false when they are not given. CreateFrom either builds changed copies that keep baseInfo's
 * extra-info list, or keeps every field and rebuilds only the extra info.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;
using System.Collections;
using System.Collections.Generic;

namespace EvdeFen.Sql
{
	public sealed class SpParameterInfo : IExtraInfo
	{
		/// <summary>
		/// Role codes for a parameter; the class stores _paramType as a plain int and never checks
		/// it against them.
		/// </summary>
		public const int PROC_PARAM_TYPE_UNKNOWN = 0;
  		public const int PROC_PARAM_TYPE_IN = 1;
  		public const int PROC_PARAM_TYPE_INOUT = 2;
  		public const int PROC_PARAM_TYPE_RESULT_COLUMN = 3;
  		public const int PROC_PARAM_TYPE_OUT = 4;
  		public const int PROC_PARAM_TYPE_RETURN = 5;

  		private readonly int _ordinal;
  		private readonly string _id;
  		private readonly string _catalogName;
  		private readonly string _schemaName;
  		private readonly string _procedureName;
  		private readonly string _specificName;
  		private readonly string _parameterName;
  		private readonly int _paramType;
  		private readonly int _dataType;
  		/// <summary>
  		/// Column size, precision and scale are stored as given; unlike PreparedParameterInfo, no
  		/// -1 default is applied.
  		/// </summary>
  		private readonly int _columnSize;
  		private readonly int _precision;
  		private readonly int _scale;
  		private readonly bool _isNullable;
  		private readonly bool _isRequired;
		private readonly bool _isSensitive;
  		private readonly string _dataTypeName;
  		private readonly string _description;
  		private readonly IList<string> _extraInfo;

		/// <summary>
		/// Passes procedureName twice, once as the procedure name and once as the specific name,
		/// and relies on the next overload to set isSensitive to false.
		/// </summary>
		public SpParameterInfo( int ordinal, string id, string catalogName, string schemaName, string procedureName, string parameterName, int paramType, int dataType, int columnSize, int precision, int scale, bool isNullable, bool isRequired, string dataTypeName, string description, IList<string> extraInfo ) : this( ordinal, id, catalogName, schemaName, procedureName, procedureName, parameterName, paramType, dataType, columnSize, precision, scale, isNullable, isRequired, dataTypeName, description, extraInfo )
		{
		}

		public SpParameterInfo( int ordinal, string id, string catalogName, string schemaName, string procedureName, string specificName, string parameterName, int paramType, int dataType, int columnSize, int precision, int scale, bool isNullable, bool isRequired, string dataTypeName, string description, IList<string> extraInfo ) : this( ordinal, id, catalogName, schemaName, procedureName, specificName, parameterName, paramType, dataType, columnSize, precision, scale, isNullable, isRequired, dataTypeName, description, false, extraInfo )
		{
		}

		/// <summary>
		/// All overloads end here. Arguments are stored unchanged with no checks, including null
		/// strings and negative sizes.
		/// </summary>
		public SpParameterInfo( int ordinal, string id, string catalogName, string schemaName, string procedureName, string specificName, string parameterName, int paramType, int dataType, int columnSize, int precision, int scale, bool isNullable, bool isRequired, string dataTypeName, string description, bool isSensitive, IList<string> extraInfo )
		{
			_ordinal = ordinal;
			_id = id;
			_catalogName = catalogName;
			_schemaName = schemaName;
			_procedureName = procedureName;
			_specificName = specificName;
			_parameterName = parameterName;
			_paramType = paramType;
			_dataType = dataType;
			_columnSize = columnSize;
			_precision = precision;
			_scale = scale;
			_isNullable = isNullable;
			_isRequired = isRequired;
			_dataTypeName = dataTypeName;
			_description = description;
			_isSensitive = isSensitive;
			_extraInfo = extraInfo;
		}

    /// <summary>
    /// Takes the specific name and extra info from baseInfo; isSensitive is false in the result,
    /// whatever baseInfo held.
    /// </summary>
    public static SpParameterInfo CreateFrom(
      SpParameterInfo baseInfo,
      int ordinal,
      string id,
      string catalogName,
      string schemaName,
      string procedureName,
      string parameterName,
      int paramType,
      int dataType,
      int columnSize,
      int precision,
      int scale,
      bool isNullable,
      bool isRequired,
      string dataTypeName,
      string description)
    {
      return new SpParameterInfo(ordinal, id, catalogName, schemaName, procedureName, baseInfo._specificName, parameterName, paramType, dataType, columnSize, precision, scale, isNullable, isRequired, dataTypeName, description, baseInfo._extraInfo);
    }

    /// <summary>
    /// Works like the previous overload but with an explicit specific name; isSensitive is again
    /// reset to false rather than copied from baseInfo.
    /// </summary>
    public static SpParameterInfo CreateFrom(
      SpParameterInfo baseInfo,
      int ordinal,
      string id,
      string catalogName,
      string schemaName,
      string procedureName,
      string specificName,
      string parameterName,
      int paramType,
      int dataType,
      int columnSize,
      int precision,
      int scale,
      bool isNullable,
      bool isRequired,
      string dataTypeName,
      string description)
    {
      return new SpParameterInfo(ordinal, id, catalogName, schemaName, procedureName, specificName, parameterName, paramType, dataType, columnSize, precision, scale, isNullable, isRequired, dataTypeName, description, baseInfo._extraInfo);
    }

    /// <summary>
    /// The only field-replacing overload that sets isSensitive; only the extra-info list comes from
    /// baseInfo.
    /// </summary>
    public static SpParameterInfo CreateFrom(
      SpParameterInfo baseInfo,
      int ordinal,
      string id,
      string catalogName,
      string schemaName,
      string procedureName,
      string specificName,
      string parameterName,
      int paramType,
      int dataType,
      int columnSize,
      int precision,
      int scale,
      bool isNullable,
      bool isRequired,
      string dataTypeName,
      string description,
      bool isSensitive)
    {
      return new SpParameterInfo(ordinal, id, catalogName, schemaName, procedureName, specificName, parameterName, paramType, dataType, columnSize, precision, scale, isNullable, isRequired, dataTypeName, description, isSensitive, baseInfo._extraInfo);
    }

    /// <summary>
    /// Copies every field from baseInfo, including isSensitive, and replaces only the extra-info
    /// list with one built by InfoUtilities.CreateExtraInfo from the base list and the Hashtable.
    /// </summary>
    public static SpParameterInfo CreateFrom(SpParameterInfo baseInfo, Hashtable extraInfo) => new SpParameterInfo(baseInfo._ordinal, baseInfo._id, baseInfo._catalogName, baseInfo._schemaName, baseInfo._procedureName, baseInfo._specificName, baseInfo._parameterName, baseInfo._paramType, baseInfo._dataType, baseInfo._columnSize, baseInfo._precision, baseInfo._scale, baseInfo._isNullable, baseInfo._isRequired, baseInfo._dataTypeName, baseInfo._description, baseInfo._isSensitive, InfoUtilities.CreateExtraInfo(baseInfo._extraInfo, extraInfo));

    public int GetOrdinal() => _ordinal;

    public string GetId() => _id;

    public string GetCatalogName() => _catalogName;

    public string GetSchemaName() => _schemaName;

    public string GetProcedureName() => _procedureName;

    public string GetSpecificName() => _specificName;

    public string GetParameterName() => _parameterName;

    public int GetParamType() => _paramType;

    public int GetDataType() => _dataType;

    public int GetColumnSize() => _columnSize;

    public int GetPrecision() => _precision;

    public int GetScale() => _scale;

    public bool GetIsNullable() => _isNullable;

    public bool GetIsRequired() => _isRequired;

    public string GetDataTypeName() => _dataTypeName;

    public string GetDescription() => _description;

    public bool GetIsSensitive() => _isSensitive;

    /// <summary>
    /// Lookups go through InfoUtilities on the stored list reference, so instances made by Clone or
    /// the field-replacing CreateFrom overloads see the same entries.
    /// </summary>
    public string GetExtraInfo(string infoName) => InfoUtilities.GetExtraInfo(_extraInfo, infoName);

    public string[] ListExtraInfoNames() => InfoUtilities.ListExtraInfoNames(_extraInfo);

    /// <summary>
    /// A shallow copy: every field is carried over, and the extra-info list is the same reference.
    /// </summary>
    public SpParameterInfo Clone() => new SpParameterInfo(_ordinal, _id, _catalogName, _schemaName, _procedureName, _specificName, _parameterName, _paramType, _dataType, _columnSize, _precision, _scale, _isNullable, _isRequired, _dataTypeName, _description, _isSensitive, _extraInfo);
 }
}
