using System;

using EvdeFen.Sql;

namespace SqlNormalization {
  /// <summary>
  /// Converts column values, turning the codes 16 and 23 into text through the upper-bound
  /// converter and handing every other code straight to the lower-bound one.
  /// </summary>
  internal class ColumnValueConverter : ColumnBinderBase {

    public static ColumnValueConverter Create(ConnectionBase conn, ColumnInfo someColumnAttributes) {
      // A null connection is rejected here because both bounds and the nullable option are read
      // from it.
      if (conn == null) throw new ArgumentException("Parameter conn is null");

      var tc = ColumnBinderBase.ReadUpper(conn);
      var nati = ColumnBinderBase.ReadLower(conn);

      var reader = new ColumnValueConverter();
      // The nullable flag follows the UseRSBTime option, which defaults to false when unset.
      reader.SetNullable(conn.GetDbOptionBool(DbOptions.UseRSBTime, false));
      reader.Bind(someColumnAttributes, tc, nati);
      return reader;
    }

    public override object ConvertValue(object value, int src, int dest) {
      if (src == 16 || src == 23) {
        // If unsigned data type, get the unsigned data type because ConvertToObject
        // for data readers takes in the unsigned data type instead of the underlying one.
        int type = Column.GetDataType();
        // A missing IsUnsigned entry counts as false.
        bool unsignedDataType = StringHelper.ToBool(Column.GetExtraInfo("IsUnsigned"), false);
        if (unsignedDataType) {
          type = EvdeFen.Sql.UnsignedDataTypes.ConvertToUnsignedDataType(type);
        }
        // A value whose column type is already 16 or 23 comes back unchanged.
        if (type == 16 || type == 23) {
          return value;
        }
        if (type == 1) {
          return value;
        }
        var scale = dest;
        // A dest of -1 means the column's own scale is used.
        if (dest == -1) {
          scale = Column.GetScale();
        }
        var obj = LowerBound.ConvertToObject(value, type, scale);
        // we do this to make sure data gets converted to string according to our preferences.
        return UpperBound.ConvertToString(obj);

      } else {
        return LowerBound.ConvertToObject(value, src, dest);
      }
    }
  }

}
