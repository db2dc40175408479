/*
 * Accumulates generated source text in a buffer that subclasses append to as well, with each
 * subclass supplying only the language name used in error messages. Indent, Outdent and NewLine
 * share an indent counter, and NewLine replays it as two spaces per level after appending
 * StringHelper.bfn. The Write methods return the builder so calls can be chained. Variable names
 * are numbered per base name: DeclareVariable raises a counter, GetVariableName appends it when
 * above zero, and ReleaseVariable lowers it, so declare and release calls must pair up in nested
 * order.
 */
using System;
using System.Data.Common;

namespace SqlNormalization
{
	internal abstract class CodeBuilder
	{
		protected internal SqlTextBuilder buffer = new SqlTextBuilder();

		private int indentLevel = 0;

		/// <summary>
		/// Per base name, how many extra declarations are live: 0 means the bare name is in use, -1
		/// means none is.
		/// </summary>
		private KeyedMap<string, int> variableCounts = new KeyedMap<string, int>();

		private IPropertyBag properties = null;

		public CodeBuilder()
		{
			try
			{
				// Makes the bare "ctx" the outermost context, so the first DeclareContext yields
				// "ctx1"; a CodedException here is ignored.
				this.DeclareVariable("ctx");
			}
			catch (CodedException)
			{
			}
		}

		public override string ToString()
		{
			return this.buffer.ToString();
		}

		public CodeBuilder Indent()
		{
			// Indent writes two spaces at once, besides raising the level that later NewLine calls
			// replay.
			this.indentLevel++;
			this.buffer.Append("  ");
			return this;
		}

		public CodeBuilder Outdent()
		{
			// Clamping at zero means unmatched Outdent calls cannot leave a debt that later Indent
			// calls would have to repay.
			this.indentLevel--;
			if (this.indentLevel < 0)
			{
				this.indentLevel = 0;
			}
			if (this.buffer.P() >= "  ".Length && "  ".Equals(StringSlicer.u(this.buffer, this.buffer.P() - "  ".Length)))
			{
				this.buffer.W(this.buffer.P() - "  ".Length);
			}
			return this;
		}

		public CodeBuilder NewLine()
		{
			this.buffer.Append(StringHelper.bfn);
			int num = this.indentLevel;
			while (num > 0)
			{
				this.buffer.Append("  ");
				num--;
			}
			return this;
		}

		public CodeBuilder EndStatement()
		{
			// Writes the terminator, then starts a new line indented at the current level.
			CodeBuilder result = this.Write(";").NewLine();
			return result;
		}

		public CodeBuilder Write(string text)
		{
			if (text != null)
			{
				this.buffer.Append(text);
			}
			return this;
		}

		public CodeBuilder WriteLineComment(string text)
		{
			// With "//" as both prefix and continuation, each embedded newline starts a fresh
			// comment line on the next indented line; nothing closes the text.
			this.WriteEscaped(text, "//", "//", "");
			return this;
		}

		public CodeBuilder WriteNodeComment(NodeInfo node)
		{
            return this.WriteLineComment(node.djt.H(node.g, node.T));
		}

		public CodeBuilder WriteFormat(string format, params string[] args)
		{
			this.buffer.Append(StringHelper.FormatString(format, args));
			return this;
		}

		public CodeBuilder WriteQuoted(string text)
		{
			// Each embedded newline closes the literal and continues it with  + " on the next
			// indented line, so "a\nb" becomes "a\n" followed by a line holding  + "b".
			return this.WriteEscaped(text, "\"", "  + \"", "\"");
		}

		public CodeBuilder Backspace(int count)
		{
			this.buffer.W(this.buffer.P() - count);
			return this;
		}

		public string GetVariableName(string name)
		{
			// Throws for an empty name, a name never declared, or one whose declarations have all
			// been released (count -1).
			if (StringHelper.IsNullOrEmpty(name) || !this.variableCounts.ContainsKey(name) || this.variableCounts.v(name) < 0)
			{
				throw new CodedException("rsb:compile", "Cannot find variable named: " + name + ".");
			}
			int num = this.variableCounts.v(name);
			if (num > 0)
			{
				// Example: a count of 2 for "row" yields "row2", while a count of 0 yields plain
				// "row".
				name += num;
			}
			return name;
		}

		public string DeclareVariable(string name)
		{
			if (StringHelper.IsNullOrEmpty(name))
			{
				throw new CodedException("rsb:compile", "The basename should not be empty.");
			}
			// An unseen name starts at -1, so its first declaration stores 0 and returns the bare
			// name; declaring "row" twice gives "row", then "row1".
			int num = -1;
			if (this.variableCounts.ContainsKey(name))
			{
				num = this.variableCounts.v(name);
			}
			this.variableCounts.v(name, num + 1);
			return this.GetVariableName(name);
		}

		public string ReleaseVariable(string name)
		{
			if (StringHelper.IsNullOrEmpty(name))
			{
				throw new CodedException("rsb:compile", "The basename should not be empty.");
			}
			// The name is read before the decrement, so releasing the second "row" returns "row1"
			// and leaves the count at 0; releasing past the first makes later lookups throw.
			string result = this.GetVariableName(name);
			this.variableCounts.v(name, this.variableCounts.v(name) - 1);
			return result;
		}

		public string DeclareContext()
		{
			return this.DeclareVariable("ctx");
		}

		public string CurrentContextName()
		{
			return this.GetVariableName("ctx");
		}

        public string ReleaseContext()
		{
			return this.ReleaseVariable("ctx");
		}

		public CodeBuilder WriteCurrentContext()
		{
			return this.Write(this.CurrentContextName());
		}

		protected internal CodeBuilder WriteEscaped(string text, string prefix, string continuation, string suffix)
		{
			if (text == null)
			{
				// Null is written as a bare null literal, without prefix or suffix.
				return this.Write("null");
			}
			this.buffer.Append(prefix);
			// Backslash and double quote get a leading backslash; \b, \f, \r and \t become
			// two-character escapes; every other character except newline passes through
			// unchanged.
			for (int i = 0; i < text.Length; i++)
			{
				char c = text[i];
				switch (c)
				{
				case '\b':
					this.buffer.Append("\\b");
					break;
				default:
					switch (c)
					{
					case '"':
					case '\\':
						this.buffer.Append('\\').Append(c);
						break;
					default:
						switch (c)
						{
						// A newline is escaped, the suffix closes the current piece, and the text
						// resumes on a new indented line after the continuation.
						case '\n':
							this.buffer.Append("\\n").Append(suffix);
							this.NewLine();
							this.buffer.Append(continuation);
							break;
						case '\f':
							this.buffer.Append("\\f");
							break;
						case '\r':
							this.buffer.Append("\\r");
							break;
						default:
							switch (c)
							{
							case '\t':
								this.buffer.Append("\\t");
								break;
							default:
								this.buffer.Append(c);
								break;
							}
							break;
						}
						break;
					}
					break;
				}
			}
			this.buffer.Append(suffix);
			return this;
		}

		protected internal static string ToIdentifier(string name)
		{
			name = StringHelper.Qy(name, ".", "_");
			name = StringHelper.Qy(name, ":", "_");
			name = StringHelper.Qy(name, "-", "_");
			return name;
		}

		public void Unsupported(string feature)
		{
			// Always throws; the message names the subclass's language through LanguageName.
			throw new CodedException("rsb:compile", feature + " is not supported in " + this.LanguageName() + ".");
		}

		public abstract string LanguageName();

		public static string ToPackageName(string path)
		{
			return CodeBuilder.ToPackagePath(path, false);
		}

		public static string ToPackagePath(string path, bool lowerCase)
		{
			path = StringHelper.Qy(path, "/", "\\");
			string[] array = StringHelper.Qt(path, true, "\\");
			DataTypeList parts = new DataTypeList();
			if (lowerCase)
			{
                	// A fixed root segment always leads the path, lower-cased only when requested.
                	parts.Add("melmetro");
            }
			else
			{
            	parts.Add("MelmeTro");
            }
			// The loop stops before the final element, which ToClassName takes instead, so only
			// the directory segments feed the package path.
			for (int i = 0; i < array.Length - 1; i++)
			{
				// A ".." segment drops the most recent part, which can be the root itself; "~"
				// segments are skipped.
				if (array[i].Equals(".."))
				{
					if (parts.A() > 0)
					{
						parts.c(parts.A() - 1);
					}
				}
				else if (!array[i].Equals("~"))
				{
					parts.Add(CodeBuilder.ToIdentifier(array[i]));
				}
			}
			return StringHelper.um(".", (string[])parts.ToArray(typeof(string)));
		}

		public static string ToClassName(string path)
		{
			path = StringHelper.Qy(path, "/", "\\");
			string[] array = StringHelper.Qt(path, true, "\\");
			// Throws when the array is empty, since there is no final segment to name the class.
			if (array.Length <= 0)
			{
				throw new CodedException("", "Cannot get class name from filename: " + path);
			}
			return CodeBuilder.ToIdentifier(array[array.Length - 1]);
		}
	}
}
