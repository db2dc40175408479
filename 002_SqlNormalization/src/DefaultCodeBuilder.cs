/*
 * Emits constructor-style code: NewVariable declares a numbered variable and writes "Type name = "
 * before delegating to WriteConstructorCall, which renders each argument according to its runtime
 * type.
 */
using System;
using System.Data.Common;

namespace SqlNormalization
{
	internal sealed class DefaultCodeBuilder : CodeBuilder
	{
		public override string LanguageName()
		{
			return "Default Code Builder";
		}

		public string NewVariable(string typeName, params object[] args)
		{
			// Numbering comes from the inherited DeclareVariable, so repeated declarations of one
			// base name get distinct names.
			string text = this.DeclareVariable(StringHelper.fH(typeName));
			this.buffer.Append(typeName).Append(" ").Append(text).Append(" = ");
			this.WriteConstructorCall(typeName, args);
			return text;
		}

		public CodeBuilder WriteConstructorCall(string typeName, params object[] args)
		{
			// "this" and "super" are written as plain calls, without new.
			if (!typeName.Equals("this") && !typeName.Equals("super"))
			{
				this.buffer.Append("new ");
			}
			this.buffer.Append(typeName).Append("(");
			if (args != null && args.Length > 0)
			{
				for (int i = 0; i < args.Length; i++)
				{
					if (i > 0)
					{
						this.buffer.Append(", ");
					}
					object obj = args[i];
					if (obj == null)
					{
						this.buffer.Append("null");
					}
					else if (obj is string || obj is ICodeLiteral)
					{
						string text = obj.ToString();
						// These two call texts are written raw so they stay calls; any other
						// string or code literal is quoted and escaped.
						if (text.Equals("getFileBeingParsed()") || text.Equals("getWorkingDirectory()"))
						{
							this.Write(obj.ToString());
						}
						else
						{
							this.WriteQuoted(obj.ToString());
						}
					}
					else if (obj is bool)
					{
						// bool.ToString gives True or False, so lowering yields true or false;
						// ("Foo", "x", true, null) writes new Foo("x", true, null).
						this.Write(obj.ToString().ToLower());
					}
					else if (obj is CodeFragment)
					{
						this.Write(((CodeFragment)obj).r);
					}
					else
					{
						this.buffer.Append(obj);
					}
				}
			}
			this.buffer.Append(")");
			return this;
		}
	}
}
