/*
 * Another concrete code builder that only supplies the language name Unsupported reports.
 */
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class JspCodeBuilder : CodeBuilder
	{
		public override string LanguageName()
		{
			return "JSP Code Builder";
		}
	}
}
