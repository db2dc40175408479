/*
 * Holds one relationship entry and converts between its text form and its fields. ToString writes
 * "*" when Depth is 0, "@" when IsAlias is set, then Name(Owner.Member). Parse walks the elements
 * StringHelper.Qt returns for "|" and reads that same layout back, setting Depth 0 from a leading
 * star and IsAlias from an "@" after it.
 */
using System;
using System.Windows.Forms;
using EvdeFen.Sql;

namespace SqlNormalization
{
    internal sealed class RelationshipToken
    {
        public string RelationName = "";
        public string Notes = "";
        public string Owner = "";
        public string Member = "";
        public int Depth;
        public bool IsAlias;
        public override string ToString()
        {
            SqlTextBuilder sb = new SqlTextBuilder();
            // Example: Depth 0, IsAlias true, RelationName Orders, Owner c and Member id give
            // *@Orders(c.id).
            if (Depth == 0)
            {
                sb.Append("*");
            }
            if (IsAlias)
            {
                sb.Append("@");
            }
            sb.Append(RelationName).Append("(");
            sb.Append(Owner).Append(".").Append(Member);
            sb.Append(")");
            return sb.ToString();
        }

        static public ItemList2<RelationshipToken> Parse(string text0)
        {
            if (StringHelper.IsNullOrEmpty(text0))
            {
                // Empty input throws, whereas an empty or null array below returns null instead of
                // an empty list.
                throw new CodedException("Parse", "The relationship can not be empty");
            }
            string[] array = StringHelper.Qt(text0, true, "|");
            if (array == null || array.Length <= 0)
            {
                return null;
            }
            ItemList2<RelationshipToken> tokens = new ItemList2<RelationshipToken>();
            foreach (string v in array)
            {
                string text = v;
                int num = text.IndexOf("(");
                int num2 = text.IndexOf(")");
                // An entry needs an opening parenthesis after its first character and a closing
                // one after that; any other entry is dropped without error.
                if (num > 0 && num2 > num)
                {
                    RelationshipToken token = new RelationshipToken();
                    string text2 = "";
                    if (text.StartsWith("*"))
                    {
                        // A leading star marks depth 0; every other entry gets depth 1.
                        token.Depth = 0;
                        text2 = StringSlicer.n(text, 1, num);
                    }
                    else
                    {
                        token.Depth = 1;
                        text2 = StringSlicer.n(text, 0, num);
                    }
                    if (text2.StartsWith("@"))
                    {
                        token.IsAlias = true;
                        text2 = StringSlicer.n(text2, 1);
                    }
                    token.RelationName = text2;
                    text = StringSlicer.n(text, num + 1, num2);
                    if (!StringHelper.IsNullOrEmpty(text))
                    {
                        string[] array2 = StringHelper.Qt(text, true, ".");
                        // Owner and Member are set only when the parenthesized part yields exactly
                        // two pieces; otherwise they keep their empty-string defaults.
                        if (array2.Length == 2)
                        {
                            token.Owner = array2[0];
                            token.Member = array2[1];
                        }
                    }
                    tokens.Add(token);
                }
            }
            return tokens;
        }
    }
}
