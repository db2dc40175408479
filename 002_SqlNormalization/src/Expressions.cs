/*
 * Evaluates parsed SQL expression nodes against the current row of a result set and works out the
 * type each node produces. Column references read a positional index that is resolved once.
 * Literals convert their original value through a converter. Comparisons use three-valued logic,
 * returning true, false, or null when the outcome hinges on an unknown value. Formula columns take
 * their type from source metadata, or else combine operand types through a fixed lookup table.
 * Most type lookups are stored in instance fields on first use, and later calls reuse them
 * whatever context they receive.
 */
using System;
using EvdeFen.Sql;

namespace SqlNormalization {
    /// <summary>
    /// Reads one referenced column's value from the current row and reports its type from the
    /// context's column metadata.
    /// </summary>
    internal class ColumnExpression : ColumnFormulaBase {
        protected internal readonly EvdeFen.Sql.SqlColumn Column;
        /// <summary>
        /// -1 means not yet resolved; GetColumnIndex sets it once and nothing resets it afterwards.
        /// </summary>
        private int columnIndex;
        /// <summary>
        /// Stays null until a GetResultType call finishes without taking the unsigned branch.
        /// </summary>
        protected internal EvdeFen.Sql.ResultDataType CachedResultType;
        private string lowerColumnName;
        public ColumnExpression(EvdeFen.Sql.SqlColumn column) {
            Column = column;
            columnIndex = -1;
        }
        public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet) {
            // The index is resolved from the result set's metadata on the first call only, then
            // used as a position into the row.
            return resultSet.GetValue(GetColumnIndex(resultSet.GetMetadata()));
        }
        public override EvdeFen.Sql.ResultDataType GetResultType(EvdeFen.Sql.FormulaEvaluationContext context) {
            if (this.CachedResultType == null) { 
            EvdeFen.Sql.ColumnInfo info = context.GetMetadata(Column);
            if (info == null)
            {
                throw DriverExceptionFactory.CreateDriverException(ErrorSource.Driver,"The column '{0}' was not found.",Column.HasAlias()?Column.GetColumnName():Column.GetAlias());
            }
            // The column's "IsUnsigned" extra-info entry decides whether an unsigned variant of
            // its type is looked up.
            var isUnsigned = StringHelper.QD(info.GetExtraInfo("IsUnsigned"), false);
            if (isUnsigned)
            {
                var dataType = info.GetDataType();
                var unsignedType = global::EvdeFen.Sql.UnsignedDataTypes.ConvertToUnsignedDataType(dataType);
                // A provider type is built only when the unsigned mapping changes the type code;
                // that result is returned directly without being stored in CachedResultType, so it
                // is rebuilt on every call.
                if (unsignedType != dataType)
                {
                    // The connection's own metadata provider is used when it is a DataConnection;
                    // other connections fall back to SqlTypeMapper.DefaultTypes.
                    ProviderHost provider = SqlTypeMapper.DefaultTypes;
                    var connection = context.GetConnection();
                    if (connection is DataConnection)
                    {
                        provider = ((DataConnection)connection).GetMetadataProvider();
                    }
                    return provider.GetDataType(unsignedType, -1, -1, -1);
                }
            }
            
                this.CachedResultType = new EvdeFen.Sql.ResultDataType(info.GetDataType(), info.GetColumnSize(), info.GetPrecision(), info.GetScale());
            }
            return this.CachedResultType;
        }
        public string ColumnName() {
			if (this.lowerColumnName == null) 
			{
				this.lowerColumnName = Column.GetColumnName().ToLower();
			}
			return this.lowerColumnName;
        }
		/// <summary>
		/// Finds the position of Column among the result set's columns and keeps it, so later calls
		/// never look at the metadata again. One instance therefore assumes every result set it
		/// sees has the same column layout.
		/// </summary>
		private int GetColumnIndex(EvdeFen.Sql.ColumnInfo[] columns) {
			if (columnIndex == -1)
			{
				if (columns != null)
				{
                    var table = Column.GetTable();
                    // Entries are matched on the column alias, through StringHelper.IsKeyMatch
                    // against each entry's column alias.
                    string key = Column.GetAlias();
                    for (int i = 0; i < columns.Length; i++)
                    {
                        ColumnInfo localDictionaryColumn = columns[i];
                        // An entry is skipped only when both table aliases are known and differ;
                        // if either is null, the column alias alone decides. For t1.x against
                        // entries (t2,x) and (t1,x), the first is skipped and the index becomes 1.
                        if (table != null)
                        {
                            var talias = table.GetAlias();
                            if (talias != null && localDictionaryColumn.GetTableAlias() != null && !StringHelper.IsKeyMatch(talias, localDictionaryColumn.GetTableAlias()))
                            {
                                continue;
                            }
                        } 
                        if (StringHelper.IsKeyMatch(key, localDictionaryColumn.GetColumnAlias()))
                        {
                            columnIndex = i;
                            // The first match wins, so duplicate aliases resolve to the lowest
                            // position.
                            break;
                        }
					}
				}
				// Reached with -1 when columns is null or nothing matched; nothing is stored, so a
				// later call searches again.
				if (columnIndex == -1)
				{
                    throw DriverExceptionFactory.CreateDriverException(ErrorSource.Driver, "Unable to find the '{0}' column in the ResultSet.", Column.HasAlias() ? Column.GetAlias() : Column.GetColumnName());
				}
			}
			return columnIndex;
		}
	}
	internal sealed class ComparisonExpression : ColumnFormulaBase {
		private readonly ColumnMapping left;
		private readonly ColumnMapping right;
		private readonly EvdeFen.Sql.ComparisonType comparisonType;
		/// <summary>
		/// leftItems and rightRows are set only by the list constructor; the scalar constructor
		/// leaves both null and sets left and right instead.
		/// </summary>
		private readonly ItemCollection<ColumnMapping> leftItems;
        private readonly ItemCollection<ItemCollection<ColumnMapping>> rightRows;
        public ComparisonExpression(ColumnMapping leftOperand, EvdeFen.Sql.ComparisonType comparison, ColumnMapping rightOperand) {
			this.left = leftOperand;
			comparisonType = comparison;
			right = rightOperand;
			leftItems = null;
			rightRows = null;
		}
        public ComparisonExpression(ItemCollection<ColumnMapping> leftList, EvdeFen.Sql.ComparisonType comparison, ItemCollection<ItemCollection<ColumnMapping>> rightList) {
			this.left = null;
			right = null;
			comparisonType = comparison;
			leftItems = leftList;
			rightRows = rightList;
		}
		public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet) {
			// The list handling applies only when both lists exist and the comparison is a
			// DISTINCT or IN kind; every other case goes to the scalar comparison further down.
			if (leftItems != null && rightRows != null) {
				if (comparisonType == EvdeFen.Sql.ComparisonType.DISTINCT_FROM || comparisonType == EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM) {
					// Left values are computed once, before any right row is visited, so each left
					// operand is evaluated once per call.
					object[] values = new object[leftItems.GetCount()];
					for (int i = 0; i < leftItems.GetCount(); i++) {
						values[i] = leftItems.ItemAt(i).ComputeValue(context, resultSet);
					}
                    // A single left value is compared against the items of the first right row
                    // only, through CompareValueDistinct.
                    if (leftItems.GetCount() == 1 && rightRows != null)
                    {
                        return this.CompareValueDistinct(context, resultSet, values);
                    }
                    return this.CompareRowsDistinct(context, resultSet, values);
				} else if (comparisonType == EvdeFen.Sql.ComparisonType.IN || comparisonType == EvdeFen.Sql.ComparisonType.NOT_IN) {
					object[] values = new object[leftItems.GetCount()];
					for (int i = 0; i < leftItems.GetCount(); i++) {
						values[i] = leftItems.ItemAt(i).ComputeValue(context, resultSet);
					}
					if (leftItems.GetCount() == 1) {
						object single = values[0];
						// A null single left value makes IN and NOT IN return null at once,
						// without evaluating any right item.
						if (single == null) {
							return null;
						}
						return CompareValueIn(context, resultSet, single);
					}
					return CompareRowsIn(context, resultSet, values);
				}
			}
			object leftValue = this.left.ComputeValue(context, resultSet);
			object rightValue = right.ComputeValue(context, resultSet);
			// The scalar form leaves all null handling and the comparison itself to the context's
			// comparer.
			return context.GetComparer().Compare(leftValue, rightValue, comparisonType);
		}
		public override EvdeFen.Sql.ResultDataType GetResultType(EvdeFen.Sql.FormulaEvaluationContext context) {
			// Reported as BOOLEAN even though ComputeValue can also return null.
			return EvdeFen.Sql.ResultDataType.BOOLEAN;
		}
		public override bool IsSpecified() {
			// In the list form, every left item and every item of every right row must be
			// specified; the scalar fields are not consulted.
			if (leftItems != null) {
				for (int i = 0; i < leftItems.GetCount(); i++) {
					if (!leftItems.ItemAt(i).IsSpecified()) {
						return false;
					}
				}
				if (rightRows != null) {
					for (int i = 0; i < rightRows.GetCount(); i++) {
						ItemCollection<ColumnMapping> row = rightRows.ItemAt(i);
						for (int j = 0; j < row.GetCount(); j++) {
							if (!row.ItemAt(j).IsSpecified()) {
								return false;
							}
						}
					}
				}
				return true;
			}
			if (this.left != null && !this.left.IsSpecified()) {
				return false;
			}
			if (right != null && !right.IsSpecified()) {
				return false;
			}
			return true;
		}
        private object CompareRowsDistinct(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet, object[] values) {
			bool hasNull = false;
			// DISTINCT_FROM returns false on the first row that is not distinct. With no such row,
			// it returns null if any row comparison was null, otherwise true. An empty right list
			// gives true.
			if (comparisonType == EvdeFen.Sql.ComparisonType.DISTINCT_FROM) {
				for (int i = 0; i < rightRows.GetCount(); i++) {
					object match = RowNotDistinct(context, resultSet, values, rightRows.ItemAt(i));
					if (match == null) {
						hasNull = true;
					} else {
						if ((bool)match) {
							return false;
						}
					}
				}
				if (hasNull) {
					return null;
				} else return true;
			} else {
				// NOT_DISTINCT_FROM mirrors this: true on the first matching row, then null or
				// false.
				for (int i = 0; i < rightRows.GetCount(); i++) {
					object match = RowNotDistinct(context, resultSet, values, rightRows.ItemAt(i));
					if (match == null) {
						hasNull = true;
					} else {
						if ((bool)match) {
							return true;
						}
					}
				}
				if (hasNull) {
					return null;
				} else return false;
			}
		}
        /// <summary>
        /// Row-wise IN and NOT IN. For (1,2) IN ((1,3),(1,NULL)), the first row gives false because
        /// 2 and 3 differ. The second gives null if the comparer returns null for 2 against NULL,
        /// so the result is null rather than false.
        /// </summary>
        private object CompareRowsIn(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet, object[] values) {
			bool hasNull = false;
			if (comparisonType == EvdeFen.Sql.ComparisonType.IN) {
				for (int i = 0; i < rightRows.GetCount(); i++) {
					object match = RowEquals(context, resultSet, values, rightRows.ItemAt(i));
					if (match == null) {
						hasNull = true;
					} else {
						if ((bool)match) {
							return true;
						}
					}
				}
				if (hasNull) {
					return null;
				} else return false;
			} else {
				// NOT IN returns false on the first equal row; an empty list gives true.
				for (int i = 0; i < rightRows.GetCount(); i++) {
					object match = RowEquals(context, resultSet, values, rightRows.ItemAt(i));
					if (match == null) {
						hasNull = true;
					} else {
						if ((bool)match) {
							return false;
						}
					}
				}
				if (hasNull) {
					return null;
				} else return true;
			}
		}
        /// <summary>
        /// The right side is flattened: every item of every row is compared with EQUAL, so x IN
        /// ((1,2),(3)) checks 1, 2 and 3.
        /// </summary>
        private object CompareValueIn(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet, object value) {
			bool hasNull = false;
			for (int i = 0; i < rightRows.GetCount(); i++) {
				ItemCollection<ColumnMapping> row = rightRows.ItemAt(i);
				for (int j = 0; j < row.GetCount(); j++) {
					object match = context.GetComparer().Compare(value, row.ItemAt(j).ComputeValue(context, resultSet), EvdeFen.Sql.ComparisonType.EQUAL);
					if (match == null) {
						hasNull = true;
					} else if ((bool)match) {
						// The first equal item ends the search: IN yields true, NOT IN yields
						// false.
						if (comparisonType == EvdeFen.Sql.ComparisonType.IN) {
							return true;
						}
						return false;
					}
				}
			}
			if (hasNull) {
				return null;
			}
			// With no match and no null comparison, IN yields false and NOT IN yields true; an
			// empty list behaves the same way.
			return comparisonType == EvdeFen.Sql.ComparisonType.IN ? false : true;
		}
        /// <summary>
        /// Only the first right row is read, and its items are compared one by one with the single
        /// left value.
        /// </summary>
        private object CompareValueDistinct(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet, object[] values) {
			bool hasNull = false;
            object value = values[0];
            if (comparisonType == EvdeFen.Sql.ComparisonType.DISTINCT_FROM)
            {
                var row = rightRows.ItemAt(0);
                for (int i = 0; i < row.GetCount(); i++)
                {
                    // Under DISTINCT_FROM, the value must be distinct from every item: any false
                    // result returns false immediately.
                    object match = context.GetComparer().Compare(value, row.ItemAt(i).ComputeValue(context, resultSet), EvdeFen.Sql.ComparisonType.DISTINCT_FROM);
                    if (match == null)
                    {
                        hasNull = true;
                    }
                    else if (((bool)match) == false)
                    {
                        return false;
                    }
                }
                if (hasNull)
                {
                    return null;
                }
                else return true;

            }
            else {

                var row = rightRows.ItemAt(0);
                for (int i = 0; i < row.GetCount(); i++)
                {
                    // Under NOT_DISTINCT_FROM, any true result returns true immediately.
                    object match = context.GetComparer().Compare(value, row.ItemAt(i).ComputeValue(context, resultSet), EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM);
                    if (match == null)
                    {
                        hasNull = true;
                    }
                    else if (((bool)match))
                    {
                        return true;
                    }
                }
                if (hasNull)
                {
                    return null;
                }
                else return false;

            }
		}
        /// <summary>
        /// A null row or a row of a different width counts as false, not null. The loop stops at
        /// the first false, so later right items are not evaluated.
        /// </summary>
        private object RowNotDistinct(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet, object[] values, ItemCollection<ColumnMapping> row) {
            if (row == null || row.GetCount() != values.Length) return false;
            bool hasNull = false;
            for (int i=0; i < values.Length; i++)
			{
				object leftValue = values[i];
				object rightValue = row.ItemAt(i).ComputeValue(context, resultSet);
				//compare each item with IS NOT DISTINCT FROM
				object match = context.GetComparer().Compare(leftValue, rightValue, EvdeFen.Sql.ComparisonType.NOT_DISTINCT_FROM);
				if (match == null) {
					hasNull = true;
				} else if ((bool)match == false) {
					return false;
				}
			}
			if (hasNull) {
				return null;
			}
			return true;
		}
        /// <summary>
        /// Same shape as RowNotDistinct but using EQUAL. (1,NULL) against (2,NULL) is false without
        /// evaluating the second pair. (1,NULL) against (1,NULL) is null if the comparer returns
        /// null for the NULL pair.
        /// </summary>
        private object RowEquals(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet, object[] values, ItemCollection<ColumnMapping> row) {
            if (row == null || row.GetCount() != values.Length) return false;
            bool hasNull = false;
			for (int i=0; i < values.Length; i++)
			{
				object leftValue = values[i];
				object rightValue = row.ItemAt(i).ComputeValue(context, resultSet);
				object match = context.GetComparer().Compare(leftValue, rightValue, EvdeFen.Sql.ComparisonType.EQUAL);
				if (match == null) {
					hasNull = true;
				} else if ((bool)match == false) {
					return false;
				}
			}
			if (hasNull) {
				return null;
			}
			return true;
		}
	}
	/// <summary>
	/// A literal value whose type comes from the literal itself or is derived from its text or
	/// decimal digits.
	/// </summary>
	internal sealed class ValueExpression : ColumnFormulaBase {
        private readonly EvdeFen.Sql.SqlValue sqlValue;
        private EvdeFen.Sql.ResultDataType resultType;
        /// <summary>
        /// Created lazily on the first numeric conversion and reused by this instance afterwards.
        /// </summary>
        private EvdeFen.Sql.IValueConverter numberConverter;
        public ValueExpression(EvdeFen.Sql.SqlValue value) {
			sqlValue = value;
		}
        public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet) {
			if (sqlValue==null){
				return null;
			}
			EvdeFen.Sql.SqlValueType valueType=sqlValue.GetValueType();
			// A missing value and an SQL NULL literal both yield null before any type work is
			// done.
			if (EvdeFen.Sql.SqlValueType.NULL==valueType){
				return null;
			}
			EvdeFen.Sql.ResultDataType type=GetResultType(context);
            EvdeFen.Sql.IValueConverter converter;
            // Numeric literals use this instance's own converter; every other kind uses the
            // context's client converter.
            if (valueType == EvdeFen.Sql.SqlValueType.NUMBER)
            {
                if (numberConverter == null)
                {
                    numberConverter = new ValueConverter3();
                }
                converter = numberConverter;
            }
			else {
				converter=context.GetClientConverter();
			}
			return converter.GetValueAsObject(sqlValue.GetOriginalValue(),type.DataType,-1,null);
		}
        public override EvdeFen.Sql.ResultDataType GetResultType(EvdeFen.Sql.FormulaEvaluationContext context) {
			if (resultType==null){
				// An explicit result type carried by the literal takes precedence over anything
				// derived here.
				if (sqlValue.GetResultDataType() != null)
				{
					resultType = sqlValue.GetResultDataType();
				}
				else
				{
					int dataType=sqlValue.GetDataType();
					string prec=null;
					string scale=null;
					// Only Decimal literals get a derived precision and scale; every other type
					// passes null for both.
					if (dataType==(int)EvdeFen.Sql.ExtendedDataType.Decimal) {
						if (sqlValue.GetOriginalValue() is String) {
							string text=(string)sqlValue.GetOriginalValue();
							// Text is parsed with the client converter. Precision and scale are
							// derived only when the value has more than 15 digits, e.g.
							// "12345678901234567.5" gives 18 digits and scale 1; shorter text
							// leaves both null.
							if (!StringHelper.IsNullOrEmpty(text)) {
								decimal number=context.GetClientConverter().GetValueAsDecimal(text,0);
								int digits=GetDecimalPrecision(number);
								if (digits > 15) {
									int fractionDigits=GetDecimalScale(number);
									// Raises precision to at least the scale: for 0.001 the
									// unscaled integer 1 has one digit and the scale is 3, so
									// precision becomes 3.
									if (digits < fractionDigits) digits = fractionDigits;
                                    prec = StringHelper.nQ(digits);
                                    scale = StringHelper.nQ(fractionDigits);
								}
							}
						} else if (sqlValue.GetOriginalValue() is decimal) {
							decimal number=(decimal)sqlValue.GetOriginalValue();
							int digits=GetDecimalPrecision(number);
							int fractionDigits=GetDecimalScale(number);
							if (digits < fractionDigits) digits = fractionDigits;
                            prec = StringHelper.nQ(digits);
                            scale = StringHelper.nQ(fractionDigits);
						}
					}
					int[] sizes=ColumnFactory.v(context.GetConnection(),dataType,null,prec,scale,false);
					// The first three entries of sizes fill the size, precision and scale
					// positions of the type.
					resultType=new EvdeFen.Sql.ResultDataType(dataType,sizes[0],sizes[1],sizes[2]);
				}
			}
			return resultType;
		}
		public override bool IsSpecified() {
			return true;
		}
		private static int GetDecimalScale(decimal number){
			// Bits 16 to 23 of the decimal's flags word hold its scale.
			return ((decimal.GetBits(number)[3]) >> 16) & 0xff;
		}
		private static int GetDecimalPrecision(decimal number){
			// Viewing the words as unsigned keeps the high-order words non-negative when they are
			// widened to decimal.
			uint[] bits = (uint[])(object)decimal.GetBits(number);
			//Ignore bit[3] since I am only using precision here.
			decimal magnitude = (((decimal) bits[2])*(1L << 32)*(1L << 32)+((decimal) bits[1])*(1L << 32)+bits[0]);
			int len = 0;
			if (number!=0){
				// Counts divisions by ten until the value drops below one: 123.45 has unscaled
				// 12345, which passes through 1234.5, 123.45, 12.345, 1.2345 and 0.12345, giving
				// 5.
				for (;magnitude>=1;len++){
					magnitude/=10;
				}
			} else {
				// Zero is reported as one digit.
				len=1;
			}
			return len;
		}
        /// <summary>
        /// A single shared instance, so its stored result type and converter are shared by every
        /// user.
        /// </summary>
        public static ValueExpression TrueValue = new ValueExpression(EvdeFen.Sql.SqlValue.GetTrueValueInstance());
    }
    internal sealed class FormulaColumnExpression : FunctionColumn {
        private EvdeFen.Sql.ResultDataType resultType;
        /// <summary>
        /// The base function column is created with the name "EXPR".
        /// </summary>
        public FormulaColumnExpression(EvdeFen.Sql.SqlFormulaColumn column, ItemCollection<ColumnMapping> arguments) : base(column, "EXPR", arguments) { }
        public override EvdeFen.Sql.ResultDataType GetResultType(EvdeFen.Sql.FormulaEvaluationContext context) {
            if (resultType == null)
            {
                var connection = context.GetConnection();
                // This initial code remains when there is no metadata and the argument count is
                // neither 3 nor 1.
                var dataType = -99;
                int? prec, scale, srcsize;
                prec = null;
                scale = null;
                srcsize = null;
                // Source column metadata, when present, supplies the type, size, precision and
                // scale directly.
                EvdeFen.Sql.ColumnInfo info = context.GetMetadata(sourceColumn);
                if (info != null) {
					dataType=info.GetDataType();
                    srcsize = info.GetColumnSize();
                    prec = info.GetPrecision();
                    scale = info.GetScale();
                } else {
					int argumentCount=ArgumentCount();
					if (argumentCount == 3) {
						EvdeFen.Sql.ResultDataType leftType;
						// Argument 0 is computed with a null result set, so it has to be evaluable
						// without a row; its string is parsed as the operation.
						var opType = SqlOperationParser.H((string)GetArgument(0).ComputeValue(context, null));
						if (opType == EvdeFen.Sql.SqlOperationType.CONCAT) {
							// Concatenation yields NVarchar whatever the operand types, and
							// precision and scale stay null.
							dataType = (int)EvdeFen.Sql.ExtendedDataType.NVarchar;
						} else {
							leftType=GetArgument(1).GetResultType(context);
							EvdeFen.Sql.ResultDataType rightType=GetArgument(2).GetResultType(context);
							dataType = DataTypeCombiner.CombineDataTypes(leftType.DataType, rightType.DataType);
							// Precision and scale are chosen only when the combined type passes
							// either ColumnFactory check.
							if (ColumnFactory.t(dataType) || ColumnFactory.P(dataType)) {
								bool leftNumeric = (ColumnFactory.t(leftType.DataType) || ColumnFactory.P(leftType.DataType));
								bool rightNumeric = (ColumnFactory.t(rightType.DataType) || ColumnFactory.P(rightType.DataType));
								// When both operands pass, the larger precision and the larger
								// scale are taken: (10,2) and (18,4) give (18,4). Otherwise they
								// come from the left operand if it passes, else from the right.
								if (leftNumeric && rightNumeric) {
                                    prec = leftType.Precision > rightType.Precision ? leftType.Precision : rightType.Precision;
                                    scale = leftType.Scale > rightType.Scale ? leftType.Scale : rightType.Scale;
                                } else {
                                    if (leftNumeric) {
										prec = leftType.Precision;
										scale = leftType.Scale;
									} else {
										prec = rightType.Precision;
										scale = rightType.Scale;
									}
								}
								if (connection is DataConnection) {
                                    var provider = ((DataConnection)connection).GetMetadataProvider();
                                    var maxPrec = provider.GetPrecision(dataType);
                                    var maxScale = provider.GetScale(dataType);
                                    // A comparison with a null int? is false, so a null precision
                                    // or scale takes the provider's value. Otherwise the larger
                                    // value is kept: 18 against a provider 38 gives 38.
                                    prec = prec > maxPrec ? prec : maxPrec;
                                    scale = scale > maxScale ? scale : maxScale;
								}
							}
						}
					} else if (argumentCount == 1) {
						// A single argument lends only its data type; precision and scale stay
						// null.
						dataType = GetArgument(0).GetResultType(context).DataType;
					}
				}
                if (connection is DataConnection)
                {
                    resultType = ((DataConnection)connection).GetMetadataProvider().GetDataType(dataType, srcsize, prec, scale);
                }
                else
                {
                    // Without a DataConnection, the sizes are looked up with null precision and
                    // scale, so the values worked out above are not used.
                    int[] sizes = ColumnFactory.v(context.GetConnection(), dataType, null, null, null, false);
                    resultType = new EvdeFen.Sql.ResultDataType(dataType, sizes[0], sizes[1], sizes[2]);
                }
            }
            return resultType;
        }
        public override object ComputeValue(EvdeFen.Sql.FormulaEvaluationContext context, EvdeFen.Sql.IResultSet resultSet) {
            object value = base.ComputeValue(context, resultSet);
            EvdeFen.Sql.ResultDataType type = GetResultType(context);
            // The base function's value is converted with the context's converter using this
            // node's data type and scale.
            return context.GetConverter().GetValueAsObject(value, type.DataType, type.Scale, null);
        }
    }
	internal sealed class DataTypeCombiner {
		/// <summary>
		/// Indexed as [left][right] by GetTypeIndex. The table is symmetric, so operand order never
		/// changes the result. Row and column 13 hold 8 throughout, as do row and column 8.
		/// </summary>
		private static readonly int[][] CombinationTable = {
			new[] { 16, 14, 10, 11, 12, 21,  7, 15,  8,  2, 18, 19, 20, 8 },
			new[] { 14, 14, 10, 11, 12, 21,  7, 15,  8,  2, 18, 19, 20, 8 },
			new[] { 10, 10, 10, 11, 12, 21,  7, 15,  8, 10, 18, 19, 20, 8 },
			new[] { 11, 11, 11, 11, 12, 21,  7, 15,  8, 11, 11, 19, 20, 8 },
			new[] { 12, 12, 12, 12, 12, 21,  7, 15,  8, 12, 12, 12, 20, 8 },
			new[] { 21, 21, 21, 21, 21, 21,  7, 15,  8, 21, 21, 21, 21, 8 },
			new[] { 7 ,  7,  7,  7,  7,  7,  7, 15,  8,  7,  7,  7,  7, 8 },
			new[] { 15, 15, 15, 15, 15, 15, 15, 15,  8, 15, 15, 15, 15, 8 },
			new[] { 8 ,  8,  8,  8,  8,  8,  8,  8,  8,  8,  8,  8,  8, 8 },
			new[] { 2 ,  2, 10, 11, 12, 21,  7, 15,  8,  2, 18, 19, 20, 8 },
			new[] { 18, 18, 18, 11, 12, 21,  7, 15,  8, 18, 18, 19, 20, 8 },
			new[] { 19, 19, 19, 19, 12, 21,  7, 15,  8, 19, 19, 19, 20, 8 },
			new[] { 20, 20, 20, 20, 20, 21,  7, 15,  8, 20, 20, 20, 20, 8 },
			new[] { 8 ,  8,  8,  8,  8,  8,  8,  8,  8,  8,  8,  8,  8, 8 }
		};
		/// <summary>
		/// For example, Integer with BigInt reads position [2][3], which holds 11.
		/// </summary>
		public static int CombineDataTypes(int leftType, int rightType) {
			return CombinationTable[GetTypeIndex(leftType)][GetTypeIndex(rightType)];
		}
		private static int GetTypeIndex(int dataType) {
			switch (dataType) {
				case (int)EvdeFen.Sql.ExtendedDataType.NVarchar:
					return 0;
				case 14:
					return 1;
				case (int)EvdeFen.Sql.ExtendedDataType.Integer:
					return 2;
				case (int)EvdeFen.Sql.ExtendedDataType.BigInt:
					return 3;
				case (int)EvdeFen.Sql.ExtendedDataType.Float:
                    return 4;
                case (int)EvdeFen.Sql.ExtendedDataType.Double:
                    return 5;
				case (int)ExtendedDataType.Decimal:
					return 6;
				case (int)EvdeFen.Sql.ExtendedDataType.Boolean:
					return 7;
				case (int)EvdeFen.Sql.ExtendedDataType.VarBinary:
					return 8;
				case 2:
					return 9;
                case (int)EvdeFen.Sql.ExtendedDataType.Char:
                    return 10;
                case (int)EvdeFen.Sql.ExtendedDataType.VarChar:
                    return 11;
                case (int)EvdeFen.Sql.ExtendedDataType.LongVarChar:
                    return 12;
                // Any type code not listed here falls into index 13.
                default:
                    return 13;
			}
		}
	}
}
