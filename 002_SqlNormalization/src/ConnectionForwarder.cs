/*
 * Adapts a data connection to the ProviderHost type-resolution hooks. SetConnection wraps the
 * given connection in a ConnectionAdapter and keeps it in c, and each override then forwards its
 * arguments to one method on c. Until SetConnection has run, c is null and each override returns a
 * neutral value instead: null for the ResultDataType methods and 0 for the int ones. The forwarded
 * method does not always share the override's name, so the pairings below are the ones the code
 * uses.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
    class ConnectionForwarder : ProviderHost, ISupportConnection
    {
        public ConnectionForwarder()
        {
        }

        /// <summary>
        /// The argument is cast to DataConnection, so any other IDataConnection implementation
        /// throws InvalidCastException here. A later call replaces the adapter.
        /// </summary>
        public void SetConnection(IDataConnection connection)
        {
            c = new ConnectionAdapter((DataConnection)connection);
        }

        /// <summary>
        /// Returns null even after SetConnection has run; the wrapped connection is reachable only
        /// through c.
        /// </summary>
        public IDataConnection GetConnection()
        {
            return null;
        }

        /// <summary>
        /// Forwards to GetDataType. With no adapter the caller gets null, so callers must treat
        /// null as unresolved.
        /// </summary>
        public override ResultDataType ResolveResultType(int nativeType, object param1, object param2, object param3)
        {
            ResultDataType result;
            if (c != null)
            {
                result = c.GetDataType(nativeType, param1, param2, param3);
            }
            else
            {
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Works like ResolveResultType but passes prec_unknown through to ResolveDataType.
        /// </summary>
        public override ResultDataType ResolveResultTypeStrict(int nativeType, object param1, object param2, object param3, bool prec_unknown)
        {
            ResultDataType result;
            if (c != null)
            {
                result = c.ResolveDataType(nativeType, param1, param2, param3, prec_unknown);
            }
            else
            {
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Integer-argument counterpart of ResolveResultType, forwarding to GetDataType.
        /// </summary>
        public override ResultDataType ResolveResultTypeNumeric(int nativeType, int param1, int param2, int param3)
        {
            ResultDataType result;
            if (c != null)
            {
                result = c.GetDataType(nativeType, param1, param2, param3);
            }
            else
            {
                result = null;
            }

            return result;
        }

        public override ResultDataType ResolveResultTypeNumericStrict(int nativeType, int param1, int param2, int param3, bool prec_unknown)
        {
            ResultDataType result;
            if (c != null)
            {
                result = c.ResolveDataType(nativeType, param1, param2, param3, prec_unknown);
            }
            else
            {
                result = null;
            }

            return result;
        }

        /// <summary>
        /// Forwards to ResolveSizedDataType, passing dataType first and the three type parts and
        /// prec_unknown unchanged.
        /// </summary>
        public override ResultDataType ResolveNumericType(int dataType, object iType, object iSub_type, object iLengthOrPrecision, bool prec_unknown)
        {
            ResultDataType result;
            if (c != null)
            {
                result = c.ResolveSizedDataType(dataType, iType, iSub_type, iLengthOrPrecision, prec_unknown);
            }
            else
            {
                result = null;
            }

            return result;
        }

        /// <summary>
        /// The result comes from c.bo, and 0 is returned when no adapter is set.
        /// </summary>
        public override int GetResultPrecision(int type, int param1, int param2, string param3, bool prec_unknown)
        {
            int result;
            if (c != null)
            {
                result = c.bo(type, param1, param2, param3, prec_unknown);
            }
            else
            {
                result = 0;
            }

            return result;
        }

        /// <summary>
        /// column_count is passed to GetPrecisionLimit.
        /// </summary>
        public override int GetColumnSize(int column_count)
        {
            int result;
            if (c != null)
            {
                result = c.GetPrecisionLimit(column_count);
            }
            else
            {
                result = 0;
            }

            return result;
        }

        /// <summary>
        /// Returns the adapter's GetColumnSize for the given position.
        /// </summary>
        public override int GetDecimalDigits(int column_position)
        {
            int result;
            if (c != null)
            {
                result = c.GetColumnSize(column_position);
            }
            else
            {
                result = 0;
            }

            return result;
        }

        /// <summary>
        /// Returns the adapter's GetPrecision for the given position.
        /// </summary>
        public override int GetRadix(int column_position)
        {
            int result;
            if (c != null)
            {
                result = c.GetPrecision(column_position);
            }
            else
            {
                result = 0;
            }

            return result;
        }

        /// <summary>
        /// Returns the adapter's GetScale for the given position, or 0 without an adapter.
        /// </summary>
        public override int GetNullable(int column_position)
        {
            int result;
            if (c != null)
            {
                result = c.GetScale(column_position);
            }
            else
            {
                result = 0;
            }

            return result;
        }

        /// <summary>
        /// Returns the adapter's GetDefaultColumnSize for the given position.
        /// </summary>
        public override int GetSqlType(int column_position)
        {
            int result;
            if (c != null)
            {
                result = c.GetDefaultColumnSize(column_position);
            }
            else
            {
                result = 0;
            }

            return result;
        }

        /// <summary>
        /// Null until SetConnection runs, and each override checks it before forwarding.
        /// </summary>
        private SqlTypeMapper c;
    }

}
