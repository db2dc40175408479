/*
 * Code builder that adds nothing but the name Unsupported puts into its error messages.
 */
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class AspxCodeBuilder : CodeBuilder
	{
		public override string LanguageName()
		{
			string result = "ASPX Code Builder";
			return result;
		}
	}
}
