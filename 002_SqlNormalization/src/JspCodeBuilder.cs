/*
 * Code builder that adds nothing but the name Unsupported puts into its error messages.
 */
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class JspCodeBuilder : CodeBuilder
	{
		public override string LanguageName()
		{
			string result = "JSP Code Builder";
			return result;
		}
	}
}
