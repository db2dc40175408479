/*
 * Chooses a per-value caster from the numeric type codes of a source column and a target column.
 * For targets 0x10 or 0x17, the source code alone decides: 6 gives TimestampCaster, 5 DateCaster,
 * 0x11 TimeCaster, 9 UuidCaster, and 3 or the codes 7, 8, 10, 11, 12, 14, 15 and 0x15 give
 * NumberCaster. Source 3 or one of those eight codes also gets a NumericCaster when the target is
 * a different one of the eight. Every other pair yields null, meaning no conversion object.
 */
namespace SqlNormalization
{
    using EvdeFen.Sql;

    internal sealed class ColumnCasterFactory
    {
        public ColumnCasterFactory()
        {
        }

        /// <summary>
        /// Only the two columns' codes and the converter affect the result; the converter goes to
        /// the NumberCaster or UuidCaster built here. Example: source 3 with target 11 fails the
        /// 0x10/0x17 test and the equality test, matches the list and returns NumericCaster(11).
        /// </summary>
        public static ValueConverter CreateCaster(ColumnInfo sourceColumn, ColumnInfo targetColumn, LoadOptions options, ValueConverter2 converter)
        {
            int data_type = sourceColumn.GetDataType();
            int key_type = targetColumn.GetDataType();
            switch (data_type)
            {
                case 6:
                    if ((key_type == 0x10) || (key_type == 0x17))
                    {
                        return new TimestampCaster();
                    }
                    return null;

                case 11:
                case 8:
                case 10:
                case 7:
                case 12:
                case 14:
                case 15:
                case 0x15:
                    if ((key_type == 0x10) || (key_type == 0x17))
                    {
                        return new NumberCaster(converter);
                    }
                    // Equal codes need no conversion, so null is returned before the list test;
                    // source 8 with target 8 gives null rather than NumericCaster(8).
                    if (data_type == key_type)
                    {
                        return null;
                    }
                    if (((key_type == 11) || (key_type == 12)) || (((key_type == 14) || (key_type == 10)) || (((key_type == 15) || (key_type == 8)) || (key_type == 7))) || (key_type == 0x15))
                    {
                        return new NumericCaster(key_type);
                    }
                    return null;

                case 9:
                    if ((key_type == 0x10) || (key_type == 0x17))
                    {
                        return new UuidCaster(converter);
                    }
                    return null;

                case 5:
                    if ((key_type == 0x10) || (key_type == 0x17))
                    {
                        return new DateCaster();
                    }
                    return null;

                case 3:
                    if ((key_type == 0x10) || (key_type == 0x17))
                    {
                        return new NumberCaster(converter);
                    }
                    if (data_type == key_type)
                    {
                        return null;
                    }
                    if (((key_type == 11) || (key_type == 12)) || (((key_type == 14) || (key_type == 10)) || (((key_type == 15) || (key_type == 8)) || (key_type == 7))) || (key_type == 0x15))
                    {
                        return new NumericCaster(key_type);
                    }
                    return null;

                case 0x11:
                    if ((key_type == 0x10) || (key_type == 0x17))
                    {
                        return new TimeCaster();
                    }
                    return null;
            }
            return null;
        }
    }
}
