/*
 * Splits a connection string into key/value entries, one per ReadNextEntry call, with a character
 * state machine that keeps its place in position and reuses one buffer. Each call skips leading
 * separators and whitespace, reads a key up to '=', then reads a value that is bare, quoted, or
 * braced when allowBraces is set. It leaves position just past the separator, so the next call
 * resumes on the following entry. Syntax errors throw a driver exception naming the current index,
 * and null comes back once the text is used up.
 */
namespace SqlNormalization {
	using System;
	internal class ConnectionStringParser {
		private string text;

		private int position;

		private SqlTextBuilder buffer;

		/// <summary>
		/// When true, a key with no '=' becomes an entry with a null value instead of an error; the
		/// key may be ended by a separator or by the end of the text.
		/// </summary>
		private bool strictMode = false;

		private char separator = ';';

		private bool allowBraces = false;

		public ConnectionStringParser(string connectionString) {
			bool isNull = connectionString == null;
			if (isNull) {
				throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "The connection string is invalid.", new object[0]);
			}
			text = connectionString;
			position = 0;
			buffer = new SqlTextBuilder();
		}

		public void SetStrictMode(bool strict) {
			strictMode = strict;
		}

		public void SetKeySeparator(char keySeparator) {
			separator = keySeparator;
		}

		public ConnectionStringEntry ReadNextEntry() {
			if (position >= text.Length) {
				return null;
			}
			ConnectionStringEntry entry = new ConnectionStringEntry();
			buffer.W(0);
			// States: 1 before a key, 2 in a key, 3 just after '=', 4 start of value, 5 bare
			// value, 6/7 in/after double quotes, 8/9 in/after single quotes, 13/14 in/after
			// braces, 15 a leading '}', 10 value closed, 11 only nulls or whitespace may follow,
			// 12 strict key-only entry.
			int state = 1;
			int length = text.Length;
			char current = '\0';
			while (position < length) {
				current = text[position];
				switch (state) {
				case 1:
					{
						bool skip = separator == current || char.IsWhiteSpace(current);
						if (!skip) {
							if (current == '\0') {
								state = 11;
							} else if ('=' == current) {
								state = 3;
							} else {
								state = 2;
								buffer.Append(current);
							}
						}
						break;
					}
				case 2:
					{
						if ('=' == current) {
							state = 3;
						} else if (strictMode && separator == current) {
							state = 12;
							entry.Y = TrimKey(buffer);
							entry.p = StringHelper.fH(entry.Y);
						} else {
							buffer.Append(current);
						}
						break;
					}
				case 3:
					{
						// A doubled '=' stands for a literal '=' in the key, so "a==b=1" yields
						// key "a=b" and value "1".
						if ('=' == current) {
							state = 2;
							buffer.Append('=');
						} else {
							entry.Y = TrimKey(buffer);
							entry.p = StringHelper.fH(entry.Y);
							bool emptyKey = entry.p == null || entry.p.Length == 0;
							if (emptyKey) {
								throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
							}
							bool validKey = IsValidKeyName(entry.p, separator);
							if (validKey == false) {
								throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string key name [{0}]", new object[] { entry.p });
							}
							buffer.W(0);
							state = 4;
						}
						break;
					}
				case 4:
				case 5:
				case 10:
					{
						break;
					}
				case 6:
					{
						if ('"' == current) {
							state = 7;
						} else {
							if ('\0' == current) {
								throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
							}
							buffer.Append(current);
						}
						break;
					}
				case 7:
					{
						// Two adjacent quotes add one literal quote and reopen the value. Any
						// other character closes it, and the state-10 check below then judges that
						// character.
						if ('"' == current) {
							state = 6;
							buffer.Append(current);
						} else {
							entry.C = ExtractValue(buffer, false);
							state = 10;
						}
						break;
					}
				case 8:
					{
						if ('\'' == current) {
							state = 9;
						} else {
							if ('\0' == current) {
								throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
							}
							buffer.Append(current);
						}
						break;
					}
				case 9:
					{
						// Example: 'it''s' goes 8, 9, back to 8 with one quote appended, and ends
						// as it's.
						if ('\'' == current) {
							state = 8;
							buffer.Append(current);
						} else {
							entry.C = ExtractValue(buffer, false);
							state = 10;
						}
						break;
					}
				case 13:
					{
						if ('}' == current) {
							state = 14;
						} else {
							if ('\0' == current) {
								throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
							}
							buffer.Append(current);
						}
						break;
					}
				case 15:
					{
						if ('}' == current) {
							state = 13;
						} else {
							buffer.Append('}');
							state = 5;
						}
						break;
					}
				case 14:
					{
						if ('}' == current) {
							state = 13;
							buffer.Append(current);
						} else {
							entry.C = ExtractValue(buffer, false);
							state = 10;
						}
						break;
					}
				case 11:
					{
						bool ignorable = current == 0 || char.IsWhiteSpace(current);
						if (!ignorable) {
							throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
						}
						break;
					}
				default:
					{
						throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
					}
				}
				if (state == 5) {
					if (separator == current) {
						break;
					}
					buffer.Append(current);
				} else if (state == 4) {
					if ('\'' == current) {
						state = 8;
					} else if ('"' == current) {
						state = 6;
					} else if (allowBraces && '{' == current) {
						state = 13;
					} else if (allowBraces && '}' == current) {
						state = 15;
					} else if (separator != current && current != 0) {
						state = 5;
						buffer.Append(current);
					} else {
						break;
					}
				} else if (state == 10 || state == 12) {
					if (!char.IsWhiteSpace(current)) {
						if (separator == current) {
							break;
						}
						if (current == '\0') {
							state = 11;
						} else {
							throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
						}
					}
				}
				position++;
			}
			switch (state) {
			// A call that meets only whitespace after the last separator ends in state 1 and
			// returns an entry with no key set rather than null; state 4 keeps the key with no
			// value assigned.
			case 1:
			case 4:
			case 11:
				{
					break;
				}
			case 2:
				{
					if (strictMode) {
						entry.Y = TrimKey(buffer);
						entry.p = StringHelper.fH(entry.Y);
						entry.C = null;
					} else {
						throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
					}
					break;
				}
			case 6:
			case 8:
			case 13:
				{
					throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
				}
			// Text ended right after '=', so the key is finalized here and no value is assigned.
			case 3:
				{
					entry.Y = TrimKey(buffer);
					entry.p = StringHelper.fH(entry.Y);
					bool hasKey = entry.p != null && entry.p.Length > 0;
					if (hasKey == false) {
						throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
					}
					break;
				}
			// A bare value is trimmed on both sides and must not end in a quote character.
			case 5:
				{
					entry.C = ExtractValue(buffer, true);
					char last = entry.C[entry.C.Length - 1];
					bool unquoted = '\'' != last && '"' != last;
					if (unquoted == false) {
						throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
					}
					break;
				}
			// For 10 the value was already taken; extracting again from the unchanged buffer gives
			// the same text.
			case 7:
			case 9:
			case 10:
			case 14:
				{
					entry.C = ExtractValue(buffer, false);
					break;
				}
			case 12:
				{
					entry.C = null;
					break;
				}
			default:
				{
					throw DriverExceptionFactory.CreateDriverException(global::EvdeFen.Sql.ErrorSource.CORE, "Invalid connection string syntax at index [{0}]", new object[] { position });
				}
			}
			// Steps over the separator only when the loop stopped on it; when the text ran out,
			// position already equals the length.
			bool atSeparator = separator == current && position < text.Length;
			if (atSeparator) {
				position++;
			}
			return entry;
		}

		static string TrimKey(SqlTextBuilder source) {
			int end = source.P();
			while (0 < end && char.IsWhiteSpace(source.S(end - 1))) {
				end--;
			}
			return StringSlicer.u(source, 0, end);
		}

		static string ExtractValue(SqlTextBuilder source, bool trim) {
			int end = source.P();
			int start = 0;
			if (trim) {
				while (start < end && char.IsWhiteSpace(source.S(start))) {
					start++;
				}
				while (0 < end && char.IsWhiteSpace(source.S(end - 1))) {
					end--;
				}
			}
			return StringSlicer.u(source, start, end);
		}

		/// <summary>
		/// Applied to the normalized key: it must be non-empty, must not start with the separator
		/// or whitespace, and must not contain a null character.
		/// </summary>
		static bool IsValidKeyName(string key, char keySeparator) {
			return key != null && 0 < key.Length && keySeparator != key[0] && !char.IsWhiteSpace(key[0]) && -1 == key.IndexOf('\u0000');
		}
	}
}
