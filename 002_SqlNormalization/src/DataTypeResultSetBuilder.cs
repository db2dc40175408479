/*
 * Turns column descriptors and rows into an in-memory result set for data type metadata.
 * BuildResultSet creates one MetaInfo per ColumnDescriptor, tagging each column with a
 * "SystemDataType" entry and the type name for its provider type code. It then adds every row,
 * converted to an object array, to a MetadataResultSet that uses the given converter.
 * DataTypeColumns supplies the standard ten-column layout.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal class DataTypeResultSetBuilder
    {
        public DataTypeResultSetBuilder()
        {
        }

        public static IResultSet BuildResultSet(ColumnDescriptor[] cols, DataTypeList rows, ValueConverter2 formatSettings)
        {
            MetaInfo[] metaInfos = new MetaInfo[cols.Length];
            for (int i = 0; i < cols.Length; i++)
            {
                ItemCollection<string> list = new ItemCollection<string>();
                list.Add("SystemDataType");
                list.Add(RealDbDataAccess.GetTypeName(cols[i].ProviderType));

                // TypeName is passed in two argument positions and ProviderType in one; every
                // other argument is a fixed constant, so the columns differ only by name and
                // provider type code.
                metaInfos[i] = new MetaInfo(-1, "", "", "", "", cols[i].TypeName, cols[i].TypeName, cols[i].ProviderType, 0, 2000, 0, 0, false, false, false, true, true, false, false, null, null, list);
            }
            // The MetaInfo array is passed where ColumnInfo[] is expected, which the language
            // allows only because MetaInfo converts to ColumnInfo by reference.
            MetadataResultSet ds = new MetadataResultSet(metaInfos, formatSettings);
            object[] objArray;
            foreach (object obj in rows)
            {
                // Every element of rows must itself be a DataTypeList, or the cast throws
                // InvalidCastException. Row lengths are not compared with the number of columns.
                objArray = ((DataTypeList)obj).ToArray();
                ds.AddRow(objArray);
            }
            return ds;
        }

        /// <summary>
        /// Public static and assignable, so any code can replace the array or its elements, and
        /// later BuildResultSet calls would then see the change.
        /// </summary>
        public static ColumnDescriptor[] DataTypeColumns = new ColumnDescriptor[]
        {
		    new ColumnDescriptor("TypeName", 255, 16),
		    new ColumnDescriptor("ProviderDbType", 255, 11),
		    new ColumnDescriptor("ColumnSize", 255, 11),
		    new ColumnDescriptor("CreateFormat", 255, 16),
		    new ColumnDescriptor("CreateParameters", 255, 16),
		    new ColumnDescriptor("DataType", 255, 16),
		    new ColumnDescriptor("IsFixedLength", 255, 3),
		    new ColumnDescriptor("IsFixedPrecisionScale", 255, 3),
		    new ColumnDescriptor("MaximumScale", 255, 11),
		    new ColumnDescriptor("MinimumScale", 255, 11)
        };
    }
}
