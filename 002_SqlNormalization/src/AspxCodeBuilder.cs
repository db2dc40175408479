/*
 * Concrete code builder whose only addition is the language name that Unsupported reports.
 */
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class AspxCodeBuilder : CodeBuilder
	{
		public override string LanguageName()
		{
			return "ASPX Code Builder";
		}
	}
}
