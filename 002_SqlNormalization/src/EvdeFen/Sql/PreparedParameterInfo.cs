/*
 * Holds an immutable description of one prepared-statement parameter: name, mode, type code, size,
 * precision, scale, nullability and signedness. The shorter constructors chain into the full one,
 * filling in the fields they leave out.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;

namespace EvdeFen.Sql
{
	public sealed class PreparedParameterInfo
	{
		public readonly string Name;
		public readonly int Mode;
		public readonly int Type;
		public readonly int Size;
		public readonly int Precision;
		public readonly int Scale;
		public readonly bool IsNullable;
		public readonly bool IsSigned;
		
		/// <summary>
		/// Chains with mode 1, then with isNullable and isSigned false, then with -1 for size,
		/// precision and scale.
		/// </summary>
		public PreparedParameterInfo( string name, int type ) : this( name, 1, type )
		{
		}
		
		public PreparedParameterInfo( string name, int mode, int type ) : this( name, mode, type, false, false )
		{
		}
		
		public PreparedParameterInfo( string name, int mode, int type, bool isNullable, bool isSigned ) : this( name, mode, type, -1, -1, -1, isNullable, isSigned )
		{
		}
		
		public PreparedParameterInfo( string name, int mode, int type, int size, int precision, int scale, bool isNullable, bool isSigned )
		{
			Name = name;
			Mode = mode;
			Type = type;
			Size = size;
			Precision = precision;
			Scale = scale;
			IsNullable = isNullable;
			IsSigned = isSigned;
		}
	}
}
