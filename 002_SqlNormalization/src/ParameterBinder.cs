/*
 * Writes parameter values directly into SQL text as literals. BindParameters walks the statement's
 * tokens; for each parameter marker it finds the matching QueryParameter by name or position with
 * FindParameter, and puts FormatValue's text in place of the marker. Anonymous "?" markers take
 * positions in order, while named markers are looked up by name first. The text between markers
 * comes from the tokenizer's pending statement text, which MarkStart restarts after each
 * replacement.
 */
using System;
using System.Globalization;
using EvdeFen.Sql;

namespace SqlNormalization
{

    class ParameterBinder
    {
        public virtual string BindParameters(string sql, QueryParameterCollection parameters)
        {
            SqlTokenizer tokenizer = new SqlTokenizer(sql);
            SqlTextBuilder result = new SqlTextBuilder();
            // Positions start at 1 and advance only on "?" markers. In "a=? and b=@x and c=?", the
            // first ? binds to position 1, @x binds by name, and the second ? binds to position 2.
            int position = 1;
            if (parameters != null && parameters.Size() > 0)
            {
                while (!tokenizer.EOF())
                {
                    try
                    {
                        SqlToken token = tokenizer.NextToken();
                        if (token.IsParameter())
                        {
                            String name = token.Value;
                            QueryParameter parameter = FindParameter(position, name, parameters);
                            if (StringHelper.IsKeyMatch("?", name))
                            {
                                position++;
                            }
                            int tokenLength = token.Value.Length;
                            String text = tokenizer.GetStatementText();
                            // Drops the last tokenLength characters, the marker, from the pending
                            // text and keeps what came before it.
                            result.Append(StringSlicer.n(text, 0, text.Length - tokenLength));
                            result.Append(FormatValue(parameter));
                            // If whitespace follows the marker in the original SQL, a space is
                            // added after the value.
                            if (result.P() > 0 && tokenizer.CurrentPosition() < sql.Length && char.IsWhiteSpace(sql[tokenizer.CurrentPosition()]))
                            {
                                result.Append(" ");
                            }
                            // Restarts the pending text so the next slice begins after this
                            // marker.
                            tokenizer.MarkStart();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure, including a missing parameter, is rethrown as a driver
                        // exception with the CORE source.
                        throw DriverErrors.ToOmExceptionFromSource(ex, ErrorSource.CORE);
                    }
                }
                // Appends whatever text follows the last marker.
                result.Append(tokenizer.GetStatementText());
                return result.ToString();
            }
            return sql;
        }
        /// <summary>
        /// A null value becomes the bare word NULL. Values whose type is listed in IsNumericType
        /// are always quoted; other values stay bare only if they parse as a number or equal
        /// true/false. Quoting doubles embedded single quotes, so O'Brien becomes 'O''Brien'.
        /// </summary>
        protected internal virtual string FormatValue(QueryParameter parameter)
        {
            string value = parameter.GetValueAsString();
            if (value == null)
            {
                return "NULL";
            }
            if (IsNumericType(parameter.GetDataType()) || !IsPlainLiteral(value))
            {
                SqlTextBuilder quoted = new SqlTextBuilder(value.Length + 2);
                quoted.Append("'");
                quoted.Append(value.Replace("'", "''"));
                quoted.Append("'");
                return quoted.ToString();
            }
            return value;
        }
        /// <summary>
        /// Parsing uses the invariant culture, so "1.5" and "1e3" count as plain, while "1,5" does
        /// not and gets quoted.
        /// </summary>
        private static bool IsPlainLiteral(string value)
        {
            double number;
            if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
            {
                return true;
            }
            return string.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
                || string.Equals(value, "false", StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// The type codes listed here make FormatValue quote the value.
        /// </summary>
        protected internal bool IsNumericType(int dataType)
        {
            switch (dataType)
            {
                case 5:
                case 6:
                case 9:
                case 16:
                case 17:
                case 23:
                    return true;
            }
            return false;
        }
        public static QueryParameter FindParameter(
            int position, string name, QueryParameterCollection parameters)
        {
            if (name != null)
            {
                foreach(var parameter in parameters)
                {
                    string parameterName = parameter.GetName();
                    int nameStart = name.StartsWith("@") ? 1 : 0;
                    int parameterStart = parameterName.StartsWith("@") ? 1 : 0;
                    if (StringHelper.W(name, nameStart, parameterName, parameterStart))
                    {
                        return parameter;
                    }
                }
            }
            foreach (var parameter in parameters)
            {
                string parameterName = parameter.GetName();
                int parameterStart = parameterName.StartsWith("@") ? 1 : 0;
                if (StringHelper.W(parameterName, parameterStart, position.ToString(), 0))
                {
                    return parameter;
                }
            }
            throw DriverExceptionFactory.CreateDriverException((ErrorSource)12, "Parameter {0} was not found in the parameter collection.",new object[1] { position});
        }
    }
}
