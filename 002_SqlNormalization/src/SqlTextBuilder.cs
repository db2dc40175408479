using System.Text;

namespace SqlNormalization
{
    /// <summary>
    /// Chained text builder.
    /// </summary>
    public class SqlTextBuilder
    {
        private readonly StringBuilder text = new StringBuilder();

        public SqlTextBuilder Ug(string value)
        {
            text.Append(value);
            return this;
        }

        public SqlTextBuilder Append(string value)
        {
            return Ug(value);
        }

        public override string ToString()
        {
            return text.ToString();
        }
    }
}
