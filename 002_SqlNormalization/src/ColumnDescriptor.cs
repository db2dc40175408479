/*
 * Holds a column's type name, size and provider type code, set once by the constructor.
 */
namespace SqlNormalization {
	internal class ColumnDescriptor
    {
		public string TypeName;
		public int Size;
		public int ProviderType;

		public ColumnDescriptor(string typeName, int size, int providerType)
        {
			TypeName = typeName;
			Size = size;
			ProviderType = providerType;
		}
	}
}
