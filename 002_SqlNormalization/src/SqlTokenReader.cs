using System;
using System.Data.Design;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Globalization;
namespace SqlNormalization
{
	/// <summary>
	/// Tokenizes SQL Statements into SqlTokens.
	/// </summary>
	internal class SqlTokenReader : EvdeFen.Sql.ISqlTokenizer
	{
		public SqlTokenReader(string text)
		{
			m_text = text;
			m_pos = 0;
			m_tokenStart = 0;
			m_start = 0;
			currentToken = EvdeFen.Sql.SqlToken.None;
			m_ESCScaper ='\\';
			m_buffer=new SqlTextBuilder();
			m_identifierParser = new SqlNameCache();
		}

        [Obsolete]
		public SqlTokenReader(string text, char escape)
		{
			m_text = text;
			m_pos = 0;
			m_tokenStart = 0;
			m_start = 0;
			currentToken = EvdeFen.Sql.SqlToken.None;
			m_ESCScaper = escape;
			m_buffer=new SqlTextBuilder();
			m_identifierParser = new SqlNameCache();
		}

		public SqlTokenReader(string text, EvdeFen.Sql.TokenizerExtension tokenizerExtension)
		{			
			m_text = text;
			m_pos = 0;
			m_tokenStart = 0;
			m_start = 0;
			currentToken = EvdeFen.Sql.SqlToken.None;

			m_globalexpr = tokenizerExtension;
			m_ESCScaper = tokenizerExtension.GetEscapeChar();

		    string[] literalPrefix = tokenizerExtension.GetLiteralStrPrefix();
		    if (literalPrefix != null && literalPrefix.Length > 0)
		    {
                m_literalPrefix = literalPrefix;
		    }

		    string[] parameterPrefix = tokenizerExtension.GetParameterPrefix();
		    if (parameterPrefix != null && parameterPrefix.Length > 0)
		    {
                m_parameterPrefix = parameterPrefix;
		    }

            string operatorchar = tokenizerExtension.GetOperatorChar();
            if (operatorchar != null && operatorchar.Length > 0)
            {
                m_operatorchars = operatorchar;
            }

			m_buffer=new SqlTextBuilder();
			m_identifierParser = new SqlNameCache();
		}

		/// <summary>
		/// Return the last token encountered.
		/// </summary>
		/// <returns>SqlToken last read from this tokenizer.</returns>
		public EvdeFen.Sql.SqlToken GetCurrentToken() {
			return currentToken;
		}

		/// <summary>
		/// Returns the original SQL string provided to this tokenizer.
		/// </summary>
		/// <returns></returns>
		public string GetText() {
			return m_text;
		}

		/// <summary>
		/// Returns the piece of the input string that beings at the last marker and ends at the current position.
		/// </summary>
		/// <returns>Part of the input string.</returns>
		public string GetTokenText()
		{
            int end = m_pos;
            if (end > m_text.Length)
                end--;
            String ret = StringSlicer.n(m_text, m_start, end);
			ret = ret.Trim(new char[] {' ', '\t', '\r', '\n', ';'});
            return ret;
		}

        /// <summary>
        /// Sets the current position as the new marker begin position (for GetTokenText).
        /// </summary>
        public void BeginToken()
        {
            Advance();
            m_start = m_pos;
        }

		public int CurrentPosition() {

			return m_pos;
		}

		public int GetTokenStart() {
			return m_tokenStart;
		}

		public EvdeFen.Sql.SqlToken ReadIdentifier() {

            EvdeFen.Sql.SqlToken token = NextToken();
			if (token.IsEmpty() || token.Kind == EvdeFen.Sql.TokenKind.Identifier) {
				return token;
			}
			throw CreateParseException(ResourceText.S("Expected identifier but found {0} with value '{1}' instead at position {2}.", 
				new object[] { token.Kind, token.Value, CurrentPosition() }));
		}
		
		/// <summary>
		/// Checks that the next token (and consumes it) is a the specified keyword. Throws otherwise.
		/// </summary>
		/// <param name="keyword"></param>
		public void ExpectKeyword(string keyword) {

			EvdeFen.Sql.SqlToken token = NextToken();

			if (token.IsEmpty()) {

				throw CreateParseException(ResourceText.S("Expected {0} but statement ended prematurely.", new object[] { keyword }));
			}
			if (!token.IsKeyword(keyword)) {

				throw CreateParseException(ResourceText.S("Expected identifier but found {0} with value '{1}' instead at position {2}.", 
					new object[] { token.Kind, token.Value, CurrentPosition() }));
			}
		}

        /// <summary>
        /// Check that the next token (and consumes it) equals the one passed.
        /// </summary>
        /// <param name="token">Token text to test.</param>
        public void ExpectToken(string token) {

			EvdeFen.Sql.SqlToken nextToken = NextToken();

			if (nextToken.IsEmpty()) {

				throw CreateParseException(ResourceText.S("Expected {0} but statement ended prematurely.", new object[] { token }));
			}

			if (!nextToken.Equals(token)) {

				throw CreateParseException(ResourceText.S("Expected token '{0}' but found {1} with value '{2}' instead at position {3}.", 
					new object[] { token, nextToken.Kind, nextToken.Value, CurrentPosition() }));
			}
		}

		/// <summary>
		/// Retrieves the next token of type SqlToken from the input text. Advances the internal cursor to the position after the end of the returned SqlToken. Returns EvdeFen.Sql.SqlToken.None when end of text is reached.
		/// </summary>
		public virtual EvdeFen.Sql.SqlToken NextToken() {

			Advance();
			char c;
         if (EOF()) {
				//'End of Input Text' was reached. Either there is no token or there is only whitespace.
				currentToken = EvdeFen.Sql.SqlToken.None;
				lastTokenQuoted = false;
            return EvdeFen.Sql.SqlToken.None;
         }

			m_tokenStart = m_pos;

         c = CurrentChar();

			currentToken = EvdeFen.Sql.SqlToken.None;
			lastTokenQuoted = false;
			//Literal String
			foreach (string prefix in m_literalPrefix) {
				int p = m_pos;
				int i = 0;
				int len = prefix.Length;
				do {
					if (EOF())
						break;
					c = NextChar();
					if (c != prefix[i])
						break;
				} while (++i < len);

				// On a match, c is reset to the quote so that the string branch below reads the
				// literal and the prefix itself is dropped from the token.
				if (i == len && !EOF() && '\'' == CurrentChar()) {
					c = CurrentChar();
					break;
				} else {
					m_pos = p;
				}
			}

			// The '?' test must come before the parameter-prefix test, because '?' is also in the
			// default parameter prefixes and would otherwise be read as a named parameter.
			if (c == '?') {

				NextChar();
				//Anonymous Parameter
				currentToken = EvdeFen.Sql.SqlToken.AnonParam;

			} else if (StringHelper.QW(m_parameterPrefix, c+"", true)) {

				m_buffer.W(0);
				m_buffer.Append(c);
				NextChar();
				//Named Parameters
				while (!EOF()) {

					c = NextChar();
					if (!IsValidParamChar(c)) {
						// Steps back so the character that ended the name is read again as the
						// start of the next token.
						Rewind();
						break;
					} else {
						m_buffer.Append(c);
					}
				}
				currentToken = new EvdeFen.Sql.SqlToken(m_buffer.ToString(), EvdeFen.Sql.TokenKind.Parameter);

			} else if (IsIdentifierFirstChar(c)) {
				//Identifier
				currentToken = ParseIdentifier(m_buffer);

			} else if (IsStringFirstChar(c)) {
				//String
				currentToken = ParseString(m_buffer);

			} else if (char.IsDigit(c) || (c=='-' && char.IsDigit(PeekChar())) || IsValidNumberFirstChar(c)) {
				
				
				//Number
				currentToken = ReadNumber();


			} else if (c == '/' && PeekChar() == '*') {
				//Comment
				NextChar();
				NextChar();
				currentToken = ParseMultiLineComment(m_buffer);
				//Comments are skipped, the token that follows is returned instead.
				currentToken = NextToken();

			} else if ((c == '-' && PeekChar() == '-') || (c == '/' && PeekChar() == '/')) {  
				//Line Comment
				NextChar();
				NextChar();
				currentToken = ParseLineComment(m_buffer);

				currentToken = NextToken();
			}

			else if (IsOperator(c)) {

				currentToken = ParseOperator();

			} else if (c == '(') {
				//Open Brace
				NextChar();
				currentToken = EvdeFen.Sql.SqlToken.Open;

			} else if (c == ')') {
				//Close Brace
				NextChar();
				currentToken = EvdeFen.Sql.SqlToken.Close;

			} else if (c == '.') {
				//Dot
				NextChar();
				currentToken = EvdeFen.Sql.SqlToken.Dot;

			} else if (c == ';') {
				//End of statement
				NextChar();
            //There is no token representing the end of statement
				//the caller will have to check for it using EOF()
				currentToken = EvdeFen.Sql.SqlToken.None;

			}  else if (c == '{') {
				//ESC Start
				NextChar();
				currentToken = EvdeFen.Sql.SqlToken.ESCInitiator;

			}  else if (c == '}') {
				//ESC End
				NextChar();
				currentToken = EvdeFen.Sql.SqlToken.ESCTerminator;

			} else {
				throw CreateParseException(ResourceText.S("Unknown token {0} encountered during parsing at position {1}", 
					new object[] { c, m_pos }));
			}

         return currentToken;
		}

		private bool IsValidNumberFirstChar(char c) {
			// PeekChar reads one character past the current one, so the caller must make sure that
			// position exists. For example, a trailing "." at the end of the text makes
			// CurrentChar throw an index exception.
			bool first = c == '.' && char.IsDigit(PeekChar());
            bool second = c == '-' && PeekChar() == '.' && char.IsDigit(PeekAhead(2));
            return first || second; 
		}

		/// <summary>
		/// Retrieves the next token without advancing the input stream.
		/// </summary>
		public EvdeFen.Sql.SqlToken PeekToken()
		{
			// Only the cursor, the token start and the current token are restored. lastTokenQuoted
			// and the shared buffer keep the changes made by the peeked read.
			int start = m_pos;
			EvdeFen.Sql.SqlToken last = currentToken;
			int new_start = m_tokenStart;		//Modified by NextToken to remove whitespace.

			EvdeFen.Sql.SqlToken ret = NextToken();

			m_pos = start;
			m_tokenStart = new_start;
			currentToken = last;

			return ret;
		}

		/// <summary>
		/// Return up to the next N tokens starting at the current position without advancing the input stream.
		/// Returns less if the end of input is encountered.
		/// </summary>
		public EvdeFen.Sql.SqlToken[] PeekTokens(int N)
		{
			int start = m_pos;
			int new_start = m_tokenStart;
			EvdeFen.Sql.SqlToken last = currentToken;
			
			// Slots after the end of input hold None, not null, because NextToken keeps returning
			// None once the text is exhausted.
			EvdeFen.Sql.SqlToken[] ret = new EvdeFen.Sql.SqlToken[N];
			int i=0;

			while (N-- > 0) {
				ret[i++] = NextToken();
			}

			//Restore old state.
			m_pos = start;
			m_tokenStart = new_start;
			currentToken = last;

			return ret;
		}

		public static string FormatValue(EvdeFen.Sql.SqlValue token, EvdeFen.Sql.RebuildOptions option) {

			if (token != null) {

				if (token.GetValueType() == EvdeFen.Sql.SqlValueType.DATETIME) {
					// DATETIME values are wrapped in quotes without escaping, unlike STRING
					// values.
					return "'" + token.GetValueAsString(null) + "'";
				} else if (token.GetValueType() == EvdeFen.Sql.SqlValueType.STRING) {
					string value = token.GetValueAsString("");
					SqlTextBuilder tb = new SqlTextBuilder("'");
					for (int i=0;i<value.Length;i++) {
						char c = value[i];
						// Backslashes and single quotes are doubled. For example, it's becomes
						// 'it''s' and a\b becomes 'a\\b'.
						if (c == '\\') {
							tb.Append('\\');
						} else if (c == '\'') {
							tb.Append('\'');
						}
						tb.Append(c);           
					}
					tb.Append("'");
					return tb.ToString();
				} else {
					return token.GetValueAsString("");
				}

			} else {
				return null;
			}

		}

		/// <summary>
		/// Every kind not listed here, including parameters, operators and keywords, is emitted as
		/// a quoted string literal.
		/// </summary>
		public static string FormatToken(EvdeFen.Sql.SqlToken token, EvdeFen.Sql.RebuildOptions option) {
			switch (token.Kind) {
				case EvdeFen.Sql.TokenKind.Identifier :
					return SqlTokenReader.QuoteIdentifier(token.Value, option);
				case EvdeFen.Sql.TokenKind.UnquotedStr :
				case EvdeFen.Sql.TokenKind.Number :
				case EvdeFen.Sql.TokenKind.Bool :
				case EvdeFen.Sql.TokenKind.Null :
					return token.Value;
				default :
					string value = token.Value;
					SqlTextBuilder tb = new SqlTextBuilder("'");
					for (int i=0;i<value.Length;i++) {
						char c = value[i];
						if (c == '\\') {
							tb.Append('\\');
						} else if (c == '\'') {
							tb.Append('\'');
						}
						tb.Append(c);           
					}
					tb.Append("'");
					return tb.ToString();
			}
		}

		internal static string QuoteIdentifier(string s, EvdeFen.Sql.RebuildOptions option) {
			string tmp = s.Trim();
			string ret;
			// A bare "*" stays unquoted so that SELECT * does not become a quoted column name.
			if (!"*".Equals(tmp)) {
				ret = option.QuoteIdentifier(tmp);
			} else {
				ret = tmp;
			}
			return ret;
		}

		/// <summary>
		/// Advances the cursor to the first position that is not a whitespace.
		/// </summary>
		private void Advance() {
			while (!EOF()) {
				char c = NextChar();
				// '\0' is skipped the same way as whitespace.
				if (!char.IsWhiteSpace(c) && c != '\0') {
					//A non-whitespace char was found, step the cursor back onto it.
					Rewind();
					break;
				}
			}
		}

		/// <summary>
		/// This is called once we are on the first character of the identifier.
		/// </summary>
		private EvdeFen.Sql.SqlToken ParseIdentifier(SqlTextBuilder buffer) {
			char c = CurrentChar();

			EvdeFen.Sql.SqlToken token = null;
			
			if (c == '[') {

				// ReadQuotedName decides the closing character from the opening one, so '[' is
				// closed by ']'.
				token = new EvdeFen.Sql.SqlToken(ReadQuotedName(buffer), true, "[", "]", EvdeFen.Sql.TokenKind.Identifier);

			} else if (c=='"') {

				token = new EvdeFen.Sql.SqlToken(ReadDoubleQuotedName(buffer), true, "\"", "\"", EvdeFen.Sql.TokenKind.Identifier);

			} else if (c=='`') {

				token = new EvdeFen.Sql.SqlToken(ReadBacktickName(buffer), true, "`", "`", EvdeFen.Sql.TokenKind.Identifier);

			} else if (c=='*') {
				
				// A lone '*' becomes an identifier here, which means IsOperator never sees a '*'
				// that starts a token.
				token = new EvdeFen.Sql.SqlToken(NextChar()+"", EvdeFen.Sql.TokenKind.Identifier);

			} else {
				buffer.W(0);
				while (!EOF()) {

					c = NextChar();
					if (char.IsWhiteSpace(c)) {

						Rewind();
						break;

					} else if (c == '.') {

						Rewind();
						break;

					} else if (!IsValidParamChar(c) || (c==':' && CurrentChar()==':' && buffer.P() > 0)){

						Rewind();
						break;


					} else {
						buffer.Append(c);
					}
				}

				// The None assigned here is overwritten on the next line, so an empty name still
				// reaches IdentifierToKeyword.
				if (buffer.P() <= 0) {
					token = EvdeFen.Sql.SqlToken.None;
				}

				string id = m_identifierParser.GetCachedText(buffer);
				// Keyword matching uses the upper-cased text, but the token keeps the original
				// case.
				token = new EvdeFen.Sql.SqlToken(id, IdentifierToKeyword(id.ToUpper()));
			}

			return token;
		}
		
		/// <summary>
		/// This is called once we are on the first quote character.
		/// </summary>
		private EvdeFen.Sql.SqlToken ParseString(SqlTextBuilder buffer) {
			char c = CurrentChar();
			
			if (c=='\'') {
			
				// Single- and double-quoted strings share the quoted reader, so a doubled quote
				// stands for one quote character.
				return new EvdeFen.Sql.SqlToken(ReadQuotedName(buffer), true, "'", "'", EvdeFen.Sql.TokenKind.Str);

			} else if (c=='\"') {

				return new EvdeFen.Sql.SqlToken(ReadQuotedName(buffer), true, "\"", "\"", EvdeFen.Sql.TokenKind.Str);

			} else {

				buffer.W(0);
				while (!EOF()) {

					c = NextChar();
					// The whitespace that ends the word is consumed here, but any other delimiter
					// is pushed back.
					if (char.IsWhiteSpace(c)) {
						break;
					} else if (IsNotIdentifierChar(c)) {
						Rewind();
						break;
					}
					buffer.Append(c);
            }

				return buffer.P() > 0 ? new EvdeFen.Sql.SqlToken(buffer.ToString(), EvdeFen.Sql.TokenKind.Str) : EvdeFen.Sql.SqlToken.None;
			}
		}
        
		/// <summary>
		/// This is called once we are on the first character of the first digit of the number.
		/// </summary>
		public virtual EvdeFen.Sql.SqlToken ReadNumber() {
			
			EvdeFen.Sql.SqlToken ret = EvdeFen.Sql.SqlToken.None;
			m_buffer.W(0);
			bool hexdetectable = true;
			bool isExponential = false;
			char c = CurrentChar();
		    bool hasHexPrefix = false;
		    // The hex prefix is only recognised with a lowercase 'x' right after '0'.
		    if (c == '0' && HasNextChar() && 'x' == PeekChar()) {
		        hasHexPrefix = true;
		    }

            while (!EOF()) {
				c = NextChar();

				// 'E' or 'e' counts as an exponent only while every earlier character was a digit
				// or '.'. For example, "1e5" is an exponent, but in "1a5" the 'a' ends the number
				// first.
				if (m_buffer.P() > 0 && hexdetectable && ( c == 'E' || c == 'e')) {
					isExponential = true;
				}

				if (!char.IsDigit(c) && c != '.' && m_buffer.P() > 0) {
					hexdetectable = false;
				}

				bool exp_plus_minux = isExponential && (c == '+' || c == '-');
				// The number ends at a delimiter, at a non-alphanumeric character other than '.'
				// or an exponent sign, at a non-hex character after "0x", or at any letter outside
				// hex and exponent mode. For example, "12abc" yields "12" and leaves "abc" as the
				// next token.
				if (c == ',' || c == ')' || c == '=' || c == ';' || (m_buffer.P() > 0 && c != '.' && !char.IsLetterOrDigit(c) && !exp_plus_minux)
                    || (hasHexPrefix && m_buffer.P() >= 2 && "0123456789ABCDEFabcdef".IndexOf(c) == -1) 
                    || (!hasHexPrefix && !isExponential && char.IsLetter(c))) {
					Rewind();
					break;
				} else if (!char.IsWhiteSpace(c)) {
                    m_buffer.Append(c);
				} else {
					break;
				}
			}

			if (m_buffer.P() > 0) {

				string s = m_buffer.ToString();
				
				double d = 0;
				try {
					if (s.StartsWith("0x")) {
						if (FHex(StringSlicer.n(s,2))) {
							ret = new EvdeFen.Sql.SqlToken(m_buffer.ToString(), EvdeFen.Sql.TokenKind.Number);
						} else {
							ret = new EvdeFen.Sql.SqlToken(m_buffer.ToString(), EvdeFen.Sql.TokenKind.Str);
						}
					} else {
						// A string that does not parse falls to the catch block and becomes a Str
						// token, not a Number.
						d = StringHelper.v(s, 0d, LastNumber);

						// Leading-dot forms are rewritten to their invariant-culture form, so
						// "-.5" becomes "-0.5". A value equal to zero keeps its original text.
						if (s.StartsWith("-.") || s.StartsWith(".")) {
							if (d != 0)
								ret = new EvdeFen.Sql.SqlToken(d.ToString((string)null, LastNumber.NumberFormat), EvdeFen.Sql.TokenKind.Number);
							else
								ret = new EvdeFen.Sql.SqlToken(s, EvdeFen.Sql.TokenKind.Number);
						} else {
							ret = new EvdeFen.Sql.SqlToken(s, EvdeFen.Sql.TokenKind.Number);
						}
					}
				} catch (Exception) {
					ret = new EvdeFen.Sql.SqlToken(m_buffer.ToString(), EvdeFen.Sql.TokenKind.Str);
				}
			}

			return ret;
		}

		/// <summary>
		/// This is called once we are on the opening /* of a comment and attempts to read until it finds the closing */.
		/// The cursor is advanced to the position after the closing */.
		/// </summary>
		private EvdeFen.Sql.SqlToken ParseMultiLineComment(SqlTextBuilder buffer) {
			
			EvdeFen.Sql.SqlToken ret = EvdeFen.Sql.SqlToken.None;
			buffer.W(0);
			while (!EOF()) {

				char c = NextChar();
                if (c == '*' && CurrentChar() == '/') {
					NextChar();
					break;
				}
                buffer.Append(c);
			}

			if (buffer.P() > 0) {
				ret = new EvdeFen.Sql.SqlToken(buffer.ToString(), EvdeFen.Sql.TokenKind.Comment);
			}

			return ret;
		}

		/// <summary>
		/// This is called once we are on the first opening / of a comment and attempts to read a line, returning when the end of the line is reached.
		/// The cursor is advanced to the position after the closing EOL.
		/// </summary>
		private EvdeFen.Sql.SqlToken ParseLineComment(SqlTextBuilder buffer) {
			
			EvdeFen.Sql.SqlToken ret = EvdeFen.Sql.SqlToken.None;
			buffer.W(0);
			while (!EOF()) {

				char c = NextChar();
				// "\r\n" counts as one line ending, and both characters are consumed.
				if (c == '\r' && CurrentChar() == '\n') {
					NextChar();
					break;
				}
                if (c == '\n' || c == '\r') {
					break;
				}
                buffer.Append(c);
			}

			if (buffer.P() > 0) {
				ret = new EvdeFen.Sql.SqlToken(buffer.ToString(), EvdeFen.Sql.TokenKind.Comment);
			}

			return ret;
		}

		/// <summary>
		/// This is called once we are on the first character of the operator and attempts to read until it finds the last operator character.
		/// The cursor is advance to the position after the last operator character.
		/// </summary>
		private EvdeFen.Sql.SqlToken ParseOperator(){

			if (m_globalexpr != null) {
				// The extension is consulted first and may consume its own operators. Returning
				// None falls back to the built-in operators.
				EvdeFen.Sql.SqlToken token = m_globalexpr.ReadOperator(this);

				if (!token.Equals(EvdeFen.Sql.SqlToken.None)) {
					return (token);
				}
			}

			if (EOF()) {
				return EvdeFen.Sql.SqlToken.None;
			} else {
				
				char c = NextChar();
				if (c == '!') {

					if (EOF()) {
						return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_NOT;
					} else {
						char l = NextChar();
						if (l == '=') {
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_NOT_EQUAL;			//!=
						} else {
							Rewind();
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_NOT;				//!
						}
					}

				} else if (c == '<') {

					if (EOF()) {
						return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_SMALLER;
					} else {
						char l = NextChar();
						if (l == '>') {
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_SMALLER_BIGGER;	//<>
						} else if (l == '=') {

							// NextChar throws if the text ends right after "<=".
							char u = NextChar();
							if (u == '>') {
								return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_SMALLER_EQUAL_BIGGER;			//<=>
							} else {
								Rewind();
								return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_SMALLER_EQUAL;	//<=
							}

						} else {
							Rewind();
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_SMALLER;			//<
						}
					}

				} else if (c == '>') {

					if (EOF()) {
						return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_BIGGER;
					} else {
						char l = NextChar();
						if (l == '=') {
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_BIGGER_EQUAL;		//>=
						} else {
							Rewind();
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_BIGGER;			//>
						}
					}

				} else if (c == '=') {

					if (EOF()) {
						return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_EQUAL;
					} else {
						char l = NextChar();
						if (l == '=') {
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_EQUAL_EQUAL;		//==
						} else {
							Rewind();
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_EQUAL;			//=
						}
					}

				} else if (c == '|') {

					if (EOF()) {
						return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_BAR;
					} else {
						char l = NextChar();
						if (l == '|') {
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_OR;				//||
						} else {
							Rewind();
							return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_BAR;				//|
						}
					}

				} else if (c == '+') {

					return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_PLUS;
				} else if (c == '-') {

					return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_MINUS;
				} else if (c == '*') {

					return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_MULTIPLY;

				} else if (c == '/') {

					return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_DIVIDE;

				} else if (c == '%') {

					return EvdeFen.Sql.SqlToken.TOKEN_OPERATOR_MODULUS;

				}


				// Operator characters that have no dedicated token, such as ',' and '&', are
				// returned as generic Operator tokens.
				return new EvdeFen.Sql.SqlToken(c+"", EvdeFen.Sql.TokenKind.Operator);
			}
		}

		/// <summary>
		/// This is called once we are on on any of the quote characters and reads the entire name returning the name (without the quotes) as String. The cursor is advanced past the closing quote.
		/// </summary>
		private string ReadDoubleQuotedName(SqlTextBuilder buffer) {
			
		char c = NextChar();
            char end = '"';
			lastTokenQuoted = true;
			return ReadQuotedText(end, buffer);
		}

		/// <summary>
		/// This is called once we are on on any of the quote characters and reads the entire name returning the name (without the quotes) as String. The cursor is advanced past the closing quote.
		/// </summary>
		private string ReadBacktickName(SqlTextBuilder buffer) {
			
		char c = NextChar();
      char end = '`';
		lastTokenQuoted = true;
		return ReadQuotedText(end, buffer);
		}

		/// <summary>
		/// This is called once we are on on any of the quote characters and reads the entire name returning the name (without the quotes) as String. The cursor is advanced past the closing quote.
		/// </summary>
		private string ReadQuotedName(SqlTextBuilder buffer) {
			
			char c = NextChar();
         char end = ']';
			if (c == '\"' || c == '\'') {
				end = c;
			}
			lastTokenQuoted = true;
			return ReadQuotedText(end, buffer);
		}

		/// <summary>
		/// This is called once the first quote character has been consumed and therefor expects the very next char to be part of the token.
		/// </summary>
		/// <param name="end">The ending quote character to identify once the token has ended.</param>
		private string ReadQuotedText(char end, SqlTextBuilder buffer) {
			
            // The reported position is that of the opening quote, which the caller has already
            // consumed.
            int start = m_pos - 1;
			
			bool fe = false;
            bool esc = false;
            bool sq = false;

			//Check that the current position is a valid token start.
			buffer.W(0);
			while (!EOF()) {

				char c = NextChar();

            if (esc) {
                    //Handle the escaped character.
					buffer.Append(c);
                    esc = false;
            } else if (c == end) {				
					//keep track how often its occured

					if (!EOF() && (CurrentChar() == end || sq)) {
						if (!sq) {
							buffer.Append(c);
						}
						sq = !sq;
                continue;
					}
					fe = true;
					break;
			} else if (c == m_ESCScaper) {

					esc = true;

				} else {
					buffer.Append(c);
				}
			}

			// Running out of input before the closing character raises a parse error.
			if (!fe) {
				throw CreateParseException(ResourceText.S("Could not find expected closing quote character {0} matching the one found at position {1}", new object[] { end , start }));
			}

			return m_identifierParser.GetCachedText(buffer);
		}

		private char CurrentChar() {
			return m_text[m_pos];
		}

		private bool FHex(string s) {
			if (StringHelper.IsNullOrEmpty(s)) {
				return false;
			}

			char[] charArray = s.ToCharArray();
			for (int index = 0; index < charArray.Length; index++) {
				char c = charArray[index];
				if (!StringHelper.nl(c))
					return false;
			}

			return true;
		}

		private bool IsNotIdentifierChar(char c) {
			if (char.IsLetterOrDigit(c))
				return false;
			else if (IsStringFirstChar(c))
				return false;
			return true;
		}

		private bool IsValidParamChar(char c){
			if (char.IsLetterOrDigit(c))
				return true;
			return "$@:#_".IndexOf(c) >= 0;
		}

		private bool IsIdentifierFirstChar(char c) {
			//Checking identifiers
			if (char.IsLetter(c)) {
				return true;
			}
			
			if (c=='\"') return true;
			return "#$@:_[*`".IndexOf(c) >= 0;
		}

		private bool IsStringFirstChar(char c) {
			if (char.IsLetter(c)) {
				return true;
			}
			
			if (c=='#') return true;
			return (c=='\'' || c =='\"');
		}

		private bool IsOperator(char c) {

			return m_operatorchars.IndexOf(c) >= 0;

		}
		
		/// <summary>
		/// Returns if we have encountered the end of the char array of the input text.
		/// </summary>
		public bool EOF() {
			return m_pos >= m_text.Length;
		}

		/// <summary>
		/// Return the next char without advancing the cursor.
		/// </summary>
		private char PeekChar() {
			// PeekChar reads the character after the current one, not the current one. It throws
			// if the current character is the last.
			char l = NextChar();
			l = CurrentChar();
			Rewind();
         return l;
		}
		
		private bool HasNextChar() {
			NextChar();
			if (EOF()) {
				Rewind();
				return false;
			}
			Rewind();
			return true;
		}

		private char PeekAhead(int cnt) {
			char c = (char)0;
			for (int i=0;i<cnt;i++) {
				NextChar();
				c = CurrentChar();
			}
			// PeekAhead throws if fewer than cnt characters follow the current position.
			m_pos-=cnt;
			return c;
		}

		public char NextChar()  {
			if (EOF())
				throw CreateParseException(ResourceText.S("End of input text was reached.", new object[0]));
			return m_text[m_pos++];
		}

		/// <summary>
		/// Steps the cursor back by one.
		/// </summary>
		protected internal void Rewind() {
			m_pos--;
		}

		public void Backtrack(int pos)
        {
			m_pos = pos;
			
        }

		public Exception CreateParseException(string s) {

			// This method throws instead of returning, so "throw CreateParseException(...)" at
			// each call site never reaches its own throw.
			throw ResourceText.x("Malformed SQL Statement: {0}\r\nStatement:{1}", new object[] { s, this.m_text });
		}

		/// <summary>
		/// Given an identifier (case-insensitive) checks if it is actually a SQL keyword and if so returns the kind of keyword as a TokenKind.
		/// </summary>
		private static EvdeFen.Sql.TokenKind IdentifierToKeyword(string s) {
			// s must be non-empty. An empty identifier makes this index throw.
			char c = s[0];
			
			switch (c) {
				// Names starting with '@' are typed as parameters even when they are read by the
				// identifier path.
				case '@': return EvdeFen.Sql.TokenKind.Parameter;
				case 'A' :
					if ("ASC".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'C' :
					if ("CROSS".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("COLLATE".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("CURRENT_DATE".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("CURRENT_TIMESTAMP".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("CURRENT_TIME".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'D' :
					if ("DISTINCT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("DESC".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'E' :
					if ("EXCEPT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("EXISTS".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'F' :
					if ("FROM".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("FALSE".Equals(s)) return EvdeFen.Sql.TokenKind.Bool; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'G' :
					if ("GROUP".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'H' :
					if ("HAVING".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'I' :
					if ("INNER".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("INTERSECT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("IS".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("INTO".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("INTERVAL".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'J' :
					if ("JOIN".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'L' :
					if ("LIMIT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("LIKE".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("LOCALTIME".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("LOCALTIMESTAMP".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'M' :
					if ("MINUS".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'N' :
					if ("NOT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("NATURAL".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("NULL".Equals(s)) return EvdeFen.Sql.TokenKind.Null; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'O' :
					if ("ON".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("OFFSET".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("ORDER".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'S' :
					if ("SELECT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("SET".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'P' :
					if ("PIVOT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("PERCENT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'T' :
					if ("TRUE".Equals(s)) return EvdeFen.Sql.TokenKind.Bool; else
					if ("TABLESAMPLE".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'U' :
					if ("UNION".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("USING".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					if ("UNPIVOT".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				case 'W' :
					if ("WHERE".Equals(s)) return EvdeFen.Sql.TokenKind.Keyword; else
					return EvdeFen.Sql.TokenKind.Identifier;
				default :
					return EvdeFen.Sql.TokenKind.Identifier;
					
			}

		}

		private string[] m_literalPrefix = { "_latin1", "_utf8", "N" };
		private string[] m_parameterPrefix = { "?", "@" };
		private string m_operatorchars = "!<=>*,+-%/|&";

		//---- Members of the Tokenizer.
		private string m_text;
		private int m_pos;
		private int m_start;
		protected internal EvdeFen.Sql.SqlToken currentToken;
		private int m_tokenStart;
		protected internal bool lastTokenQuoted;

		private readonly char m_ESCScaper;
		private SqlTextBuilder m_buffer;
		private static string[] Operators = new String[] { "+", "-", "*", "/", ">", "<", "==", ">=", "<=", "!=" };
		private SqlNameCache m_identifierParser;
        private EvdeFen.Sql.TokenizerExtension m_globalexpr;
        private static CultureInfo LastNumber = CultureInfo.InvariantCulture;
	}
}
