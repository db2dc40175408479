/*
 * Holds the settings of one command parameter (name, value, DbType, direction, size, source column
 * and row version) on top of ParameterBase. Each constructor first runs the private name-only
 * constructor to set defaults, then overwrites the fields its arguments cover. The public
 * properties store nothing themselves and pass every read and write to ParameterBase helpers.
 * Clone builds a new instance from the same name and copies fields across.
 */
using System.Data;
using System.Data.Common;
using System;
using System.Data.CData.PowerBIXMLA;
using SqlNormalization;

namespace System.Data.CData.PowerBIXMLA {
  public class PowerBIXMLAParameter : ParameterBase, ICloneable {
    #region Constructors

    /// <summary>
    /// Passes a null name, so the parameter starts unnamed with only the defaults.
    /// </summary>
    public PowerBIXMLAParameter()
      : this(null) {
    }

    public PowerBIXMLAParameter(string name, System.Data.DbType dbType)
      : this(name) {
      this.dbType = dbType;
      // The field is written directly, so the DbType setter does not run; every overload that
      // takes a DbType also sets inferType.
      inferType = true;
    }

    public PowerBIXMLAParameter(string name, object value)
      : this(name) {
      // Uses the Value property, so the value is stored through ParameterBase.SetValue rather than
      // written to the field.
      this.Value = value;
    }

    public PowerBIXMLAParameter(string name, int value) : this(name) {
      this.Value = value;
    }

    public PowerBIXMLAParameter(string name, object value, System.Data.DbType dbType)
      : this(name) {
      // The type is assigned before Value, so it is already in place when SetValue runs.
      this.dbType = dbType;
      inferType = true;
      this.Value = value;
    }

    public PowerBIXMLAParameter(string name, System.Data.DbType dbType, int size)
      : this(name) {
      this.dbType = dbType;
      inferType = true;
      this.size = size;
    }

    public PowerBIXMLAParameter(string name, System.Data.DbType dbType, int size, string sourceColumn)
      : this(name) {
      this.dbType = dbType;
      inferType = true;
      this.size = size;
      this.sourceColumn = sourceColumn;
    }

    public PowerBIXMLAParameter(string name, System.Data.DbType dbType, string sourceColumn)
      : this(name) {
      this.dbType = dbType;
      inferType = true;
      this.sourceColumn = sourceColumn;
    }

    /// <summary>
    /// All public constructors chain here first; the defaults are Input direction, nullable,
    /// current row version, DbType.Object, size -1 and inferType false.
    /// </summary>
    private PowerBIXMLAParameter(string name)
      : base() {
      this.parameterName = name;

      this.value = null;
      this.sourceColumn = null;
      this.isNullable = true;
      this.sourceVersion = DataRowVersion.Current;
      this.direction = ParameterDirection.Input;
      this.dbType = System.Data.DbType.Object;
      this.inferType = false;
      this.size = -1;
    }
    #endregion

    #region Methods

    public static bool IsParam(string name) {
      return ParameterBase.IsParameterName(name);
    }

    /// <summary>
    /// Copies the listed fields directly onto the new instance without going through the property
    /// setters.
    /// </summary>
    public virtual PowerBIXMLAParameter Clone() {
      PowerBIXMLAParameter clone = new PowerBIXMLAParameter(this.parameterName);
      clone.value = this.value;
      clone.sourceColumn = this.sourceColumn;
      clone.isNullable = this.isNullable;
      clone.sourceVersion = this.sourceVersion;
      clone.direction = this.direction;
      clone.dbType = this.dbType;
      clone.inferType = this.inferType;
      clone.size = this.size;
      return clone;
    }

    object ICloneable.Clone() {
      return Clone();
    }

    #endregion

    #region Properties

    /// <summary>
    /// These overrides only forward to the matching ParameterBase get and set helpers.
    /// </summary>
    public override System.Data.DbType DbType {
      get { return this.GetDbType(); }
      set { this.SetDbType(value); }
    }

    public override ParameterDirection Direction {
      get { return this.GetDirection(); }
      set { this.SetDirection(value); }
    }

    public override bool IsNullable {
      get { return this.GetIsNullable(); }
      set { this.SetIsNullable(value); }
    }

    public override string ParameterName {
      get { return this.GetParameterName(); }
      set { this.SetParameterName(value); }
    }

    public override int Size {
      get { return this.GetSize(); }
      set { this.SetSize(value); }
    }

    public override string SourceColumn {
      get { return this.GetSourceColumn(); }
      set { this.SetSourceColumn(value); }
    }

    public override bool SourceColumnNullMapping {
      get { return this.GetSourceColumnNullMapping(); }
      set { this.SetSourceColumnNullMapping(value); }
    }

    public override DataRowVersion SourceVersion {
      get { return this.GetSourceVersion(); }
      set { this.SetSourceVersion(value); }
    }

    public override object Value {
      get { return this.GetValue(); }
      set { this.SetValue(value); }
    }
    #endregion
  }
}
