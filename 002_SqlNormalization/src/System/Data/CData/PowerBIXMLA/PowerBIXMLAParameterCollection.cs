/*
 * Stores parameters in a KeyedCollection keyed by ParameterName, so index access, name lookup and
 * ordering all come from that one list. Adding a second parameter with a name already present
 * throws ArgumentException from KeyedCollection. The Add overloads build a parameter through the
 * matching PowerBIXMLAParameter constructor and funnel into Add(object); a value of another type
 * fails the cast there, as it does in Insert, Remove and IndexOf(object).
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;
using SqlNormalization;

namespace System.Data.CData.PowerBIXMLA {
  public class PowerBIXMLAParameterCollection : ParameterCollectionBase {
    private KeyedCollection<string, PowerBIXMLAParameter> _parameters = new MyCollection();

    /// <summary>
    /// The key is read from ParameterName when an item is inserted.
    /// </summary>
    private sealed class MyCollection : KeyedCollection<string, PowerBIXMLAParameter> {
      protected override string GetKeyForItem(PowerBIXMLAParameter item) {
        return item.ParameterName;
      }
    }

    #region Properties

    public override int Count {
      get { return _parameters.Count; }
    }

    public override bool IsFixedSize {
      get { return false; }
    }

    public override bool IsReadOnly {
      get { return false; }
    }

    public override bool IsSynchronized {
      get { return false; }
    }

    public override object SyncRoot {
      get { return null; }
    }

    /// <summary>
    /// Name lookup goes through the keyed collection, which throws KeyNotFoundException for an
    /// absent name; the setter replaces by name through SetParameter.
    /// </summary>
    public new PowerBIXMLAParameter this[string name] {
      get { return (PowerBIXMLAParameter)GetParameter(name); }
      set { this.SetParameter(name, value); }
    }

    public new PowerBIXMLAParameter this[int index] {
      get { return (PowerBIXMLAParameter)GetParameter(index); }
      set { this.SetParameter(index, value); }
    }
    #endregion

    #region Methods

    /// <summary>
    /// Add appends, so Count - 1 is the new item's index: with three parameters already present it
    /// returns 3.
    /// </summary>
    public override int Add(object powerbixmlaParameter) {
      PowerBIXMLAParameter parameter = (PowerBIXMLAParameter)powerbixmlaParameter;
      _parameters.Add(parameter);
      return this.Count - 1;
    }

    /// <summary>
    /// null binds to the object-value constructor, since neither the int nor the DbType overload
    /// accepts null.
    /// </summary>
    public new PowerBIXMLAParameter Add(string name) {
      PowerBIXMLAParameter parameter = new PowerBIXMLAParameter(name, null);
      this.Add(parameter);
      return parameter;
    }

    public new PowerBIXMLAParameter Add(string name, string sourceColumn) {
      PowerBIXMLAParameter parameter = new PowerBIXMLAParameter(name, DbType.Object, sourceColumn);
      this.Add(parameter);
      return parameter;
    }

    public new PowerBIXMLAParameter Add(string name, object value) {
      PowerBIXMLAParameter parameter = new PowerBIXMLAParameter(name, value);
      this.Add(parameter);
      return parameter;
    }

    public new PowerBIXMLAParameter AddWithValue(string name, object value) {
      PowerBIXMLAParameter parameter = new PowerBIXMLAParameter(name, value);
      this.Add(parameter);
      return parameter;
    }

    public new PowerBIXMLAParameter Add(string name, DbType dbType) {
      PowerBIXMLAParameter parameter = new PowerBIXMLAParameter(name, dbType);
      this.Add(parameter);
      return parameter;
    }

    public new PowerBIXMLAParameter Add(string name, DbType dbType, int size) {
      PowerBIXMLAParameter parameter = new PowerBIXMLAParameter(name, dbType, size);
      this.Add(parameter);
      return parameter;
    }

    public new PowerBIXMLAParameter Add(string name, DbType dbType, int size, string sourceColumn) {
      PowerBIXMLAParameter parameter = new PowerBIXMLAParameter(name, dbType, size, sourceColumn);
      this.Add(parameter);
      return parameter;
    }

    /// <summary>
    /// Each element is cast and added in turn, so a bad element or duplicate name throws after the
    /// earlier elements are already in.
    /// </summary>
    public override void AddRange(Array values) {
      foreach (PowerBIXMLAParameter value in values)
        _parameters.Add(value);
    }

    public override void Clear() {
      _parameters.Clear();
    }

    public override bool Contains(string value) {
      return _parameters.Contains(value);
    }

    /// <summary>
    /// Compares by reference, so an equal but distinct parameter object is not found.
    /// </summary>
    public override bool Contains(object value) {
      foreach (object parameter in _parameters) {
        if (value == parameter)
          return true;
      }

      return false;
    }

    /// <summary>
    /// Copies no more than fits after index: with 5 parameters, a 4-slot array and index 1, it
    /// copies the first three into slots 1 to 3.
    /// </summary>
    public override void CopyTo(Array array, int index) {
      for (int i = 0; i < this.Count && i < array.Length - index; i++) {
        array.SetValue(this[i], i + index);
      }
    }

    public override IEnumerator GetEnumerator() {
      return _parameters.GetEnumerator();
    }

    protected override DbParameter GetParameter(string parameterName) {
      return _parameters[parameterName];
    }

    protected override DbParameter GetParameter(int index) {
      return _parameters[index];
    }

    /// <summary>
    /// Linear scan with case-sensitive ordinal Equals; a null name returns -1.
    /// </summary>
    public override int IndexOf(string parameterName) {
      for (int i = 0; i < this.Count; i++) {
        if (parameterName != null && parameterName.Equals(_parameters[i].ParameterName))
          return i;
      }

      return -1;
    }

    public override int IndexOf(object value) {
      return _parameters.IndexOf((PowerBIXMLAParameter)value);
    }

    public override void Insert(int index, object value) {
      _parameters.Insert(index, (PowerBIXMLAParameter)value);
    }

    public override void Remove(object value) {
      _parameters.Remove((PowerBIXMLAParameter)value);
    }

    /// <summary>
    /// An absent name gives -1, which RemoveAt rejects with ArgumentOutOfRangeException.
    /// </summary>
    public override void RemoveAt(string parameterName) {
      _parameters.RemoveAt(this.IndexOf(parameterName));
    }

    public override void RemoveAt(int index) {
      _parameters.RemoveAt(index);
    }

    /// <summary>
    /// Replaces in place: removing first lets the new item take the old one's position. The name
    /// must already be present, otherwise Insert receives -1 and throws.
    /// </summary>
    protected override void SetParameter(string parameterName, DbParameter value) {
      int index = this.IndexOf(parameterName);
      if (index >= 0) {
        _parameters.RemoveAt(index);
      }

      this.Insert(index, value);
    }

    /// <summary>
    /// Keyed collection replacement at the index, which also rekeys the slot by the new parameter's
    /// name.
    /// </summary>
    protected override void SetParameter(int index, DbParameter value) {
      _parameters[index] = (PowerBIXMLAParameter)value;
    }
    #endregion
  }
}
