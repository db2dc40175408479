using System;
using System.Data;
using System.Data.Common;

namespace SqlNormalization
{
    /// <summary>
    /// Base of the provider's parameter: holds the values that the typed parameter's properties
    /// read and set. A parameter given no DbType reports the type of its value.
    /// </summary>
    public abstract class ParameterBase : DbParameter
    {
        protected internal string parameterName;
        protected internal object value;
        protected internal string sourceColumn;
        protected internal bool sourceColumnNullMapping;
        protected internal bool isNullable;
        protected internal DataRowVersion sourceVersion;
        protected internal ParameterDirection direction;
        protected internal DbType dbType;
        protected internal bool inferType;
        protected internal int size;

        /// <summary>
        /// Parameters are named "@Name" in the SQL text.
        /// </summary>
        public static bool IsParameterName(string name)
        {
            return name != null && name.Length > 1 && name[0] == '@';
        }

        protected DbType GetDbType()
        {
            if (inferType || value == null || value == DBNull.Value) return dbType;
            switch (Type.GetTypeCode(value.GetType()))
            {
                case TypeCode.Boolean: return DbType.Boolean;
                case TypeCode.Byte: return DbType.Byte;
                case TypeCode.SByte: return DbType.SByte;
                case TypeCode.Int16: return DbType.Int16;
                case TypeCode.Int32: return DbType.Int32;
                case TypeCode.Int64: return DbType.Int64;
                case TypeCode.UInt16: return DbType.UInt16;
                case TypeCode.UInt32: return DbType.UInt32;
                case TypeCode.UInt64: return DbType.UInt64;
                case TypeCode.Single: return DbType.Single;
                case TypeCode.Double: return DbType.Double;
                case TypeCode.Decimal: return DbType.Decimal;
                case TypeCode.DateTime: return DbType.DateTime;
                case TypeCode.Char:
                case TypeCode.String: return DbType.String;
            }
            if (value is Guid) return DbType.Guid;
            if (value is byte[]) return DbType.Binary;
            return dbType;
        }

        protected void SetDbType(DbType type) { dbType = type; inferType = true; }

        public override void ResetDbType() { dbType = DbType.Object; inferType = false; }

        protected ParameterDirection GetDirection() { return direction; }
        protected void SetDirection(ParameterDirection value) { direction = value; }
        protected bool GetIsNullable() { return isNullable; }
        protected void SetIsNullable(bool value) { isNullable = value; }
        protected string GetParameterName() { return parameterName; }
        protected void SetParameterName(string value) { parameterName = value; }
        protected int GetSize() { return size; }
        protected void SetSize(int value) { size = value; }
        protected string GetSourceColumn() { return sourceColumn; }
        protected void SetSourceColumn(string value) { sourceColumn = value; }
        protected bool GetSourceColumnNullMapping() { return sourceColumnNullMapping; }
        protected void SetSourceColumnNullMapping(bool value) { sourceColumnNullMapping = value; }
        protected DataRowVersion GetSourceVersion() { return sourceVersion; }
        protected void SetSourceVersion(DataRowVersion value) { sourceVersion = value; }
        protected object GetValue() { return value; }
        protected void SetValue(object newValue) { value = newValue; }
    }

    /// <summary>
    /// Base of the provider's parameter collection.
    /// </summary>
    public abstract class ParameterCollectionBase : DbParameterCollection
    {
    }
}
