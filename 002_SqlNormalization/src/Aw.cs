/*
 * Splits expression text into tokens, checks whether text starts like a long date or a time for a
 * culture, reads several streams back to back as one, and holds an int stack, a lock-guarded
 * key/value cache and tagged log-line prefixes. The tokenizer keeps its cursor and its last token
 * kind between calls, so callers loop on HasMoreTokens and NextToken and read GetTokenKind after
 * each token; a lone '=' is reported as an ExpressionException that carries a position. The date
 * and time parsers read their culture's names and the quoted literals of its patterns once, in the
 * constructor. IsMatch then looks only at the opening characters of the input. LogModule keeps a
 * static list of names that its static module fields fill as they are created, and its With
 * methods hand out copies so per-query details stay off the shared modules.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace SqlNormalization
{
    /// <summary>
    /// Splits text into tokens, one per call. Bit 1 of flags turns on quote handling: text between
    /// ' or " becomes one token, and a backslash makes the next character literal. Outside quotes,
    /// whitespace is skipped and never ends a token, so '1 2' comes back as the single token '12'.
    /// </summary>
    internal sealed class ExpressionTokenizer
    {
        /// <summary>
        /// Kinds reported by GetTokenKind; -1 means no character has classified the token yet.
        /// </summary>
        private const int OperatorToken = 1;
        private const int ValueToken = 2;
        private const int StringToken = 3;

        private String text;
        private int position;
        /// <summary>
        /// Kind of the token being built or last returned; reset to -1 at the start of every
        /// NextToken call and set by the first character that decides it.
        /// </summary>
        private int tokenKind;

        /// <summary>
        /// Only bit 1 (value 1) is read; it switches on the quoted-string states in NextToken.
        /// </summary>
        private int flags = 0;

        public ExpressionTokenizer(String text, int flags)
        {
            // The text passes through StringHelper.nM before use; the kind stays -1 until the
            // first NextToken.
            this.text = StringHelper.nM(text);
            this.position = 0;
            this.tokenKind = -1;
            this.flags = flags;
        }

        public bool HasMoreTokens()
        {
            // False both for an empty text and once the cursor is past the last character.
            // Trailing whitespace still counts, so a final NextToken can return a token whose kind
            // stays -1.
            return !StringHelper.IsNullOrEmpty(text) && position < text.Length;
        }

        public String NextToken()
        {
            if (!HasMoreTokens())
            {
                // Null, not an empty string, signals that the text is used up.
                return null;
            }

            tokenKind = -1;
            SqlTextBuilder buf = new SqlTextBuilder();

            // Quote state: 0 outside quotes, 1 inside single quotes, 2 inside double quotes, 3 and
            // 4 just after a backslash inside single or double quotes. Only flag bit 1 lets it
            // leave 0.
            int state = 0;
            while (position < text.Length)
            {
                char c = text[position];

                if ((flags & 1) != 0)
                {
                    // An opening quote is swallowed and only switches state, and whatever the
                    // buffer already holds stays. With quoting on, ab'cd' therefore returns abcd
                    // as one token of kind ValueToken.
                    if (state == 0)
                    {
                        if (c == '\'')
                        {
                            state = 1;
                        }
                        else if (c == '"')
                        {
                            state = 2;
                        }
                        if (state != 0)
                        {
                            ++position; // Move on
                            continue;
                        }
                    }
                    else
                    {
                        // A backslash is dropped and only marks the next character. The checks on
                        // 3 and 4 make a backslash right after another one literal, so two
                        // backslashes in a row inside quotes yield one.
                        if (c == '\\' && state != 3 && state != 4)
                        {
                            if (state == 1)
                            {
                                state = 3;
                            }
                            else if (state == 2)
                            {
                                state = 4;
                            }
                            ++position; // Move on
                            continue;
                        }
                        else if ((state == 1 && c == '\'') || (state == 2 && c == '"'))
                        {
                            ++position; // Move on
                            if (tokenKind == -1)
                            {
                                tokenKind = StringToken;
                            }
                            state = 0;
                            return buf.ToString();
                        }
                        else if (state == 3)
                        {
                            state = 1;
                        }
                        else if (state == 4)
                        {
                            state = 2;
                        }

                        // Inside quotes every character, whitespace included, is taken as it is.
                        buf.Append(c);
                        ++position; // Move on
                        continue;
                    }
                }

                if (Char.IsWhiteSpace(c))
                {
                    ++position; // Move on
                    continue;
                }

                // Digits, '.' and '@' start or continue a value token.
                if (Char.IsDigit(c) || c == '.' || c == '@')
                {
                    if (tokenKind == -1)
                    {
                        tokenKind = ValueToken;
                    }

                    if (tokenKind == ValueToken)
                    {
                        // A '0' is written ahead of a '.' when buf.P() returns 0; with that result
                        // '.5' becomes '0.5'.
                        if (c == '.' && buf.P() == 0)
                        {
                            buf.Append('0');
                        }
                        buf.Append(c);
                    }
                    else if (tokenKind == OperatorToken)
                    {
                        return buf.ToString();
                    }
                }
                else if (Char.IsLetter(c))
                {
                    if (tokenKind == -1)
                    {
                        tokenKind = ValueToken;
                    }

                    // The true/false check runs only when buf.P() is 0, so a word can turn into 1
                    // or 0 only at its first letter, and 'xtrue' stays as written.
                    if (buf.P() > 0)
                    {
                        buf.Append(c);
                    }
                    else
                    {
                        // MatchWord ignores case and compares only the word's length, so 'TRUE'
                        // gives '1', and 'trueish' gives '1' followed by a separate token 'ish'.
                        // The cursor has already moved past the word, which is why this path
                        // returns before the ++position at the end of the loop.
                        if (MatchWord("true"))
                        {
                            return "1";
                        }
                        else if (MatchWord("false"))
                        {
                            return "0";
                        }
                        buf.Append(c);
                    }
                }
                else
                {
                    // Any other character starts an operator or ends the value being built.
                    if (tokenKind == -1)
                    {
                        tokenKind = OperatorToken;
                    }

                    if (tokenKind == OperatorToken)
                    {
                        buf.Append(c);
                        // Two-character operators are formed by peeking one character ahead,
                        // giving ** <= >= == =~ =# != && ||. Every other character, such as + or
                        // (, is a one-character token.
                        switch (c)
                        {
                            // Only single-character operators, except for the ones extended by TryConsume below.
                            case '*':
                                this.TryConsume(buf, '*');
                                break;
                            case '<':
                                this.TryConsume(buf, '=');
                                break;
                            case '>':
                                this.TryConsume(buf, '=');
                                break;
                            case '=':
                                // '=' must be followed by '=', '~' or '#'; the three TryConsume
                                // calls run in order and stop at the first hit. A lone '=' throws
                                // with position + 1, the one-based column of the '=': for 'a = b'
                                // that is 3.
                                if (!TryConsume(buf, '=') && !TryConsume(buf, '~') && !TryConsume(buf, '#'))
                                {
                                    throw new ExpressionException(position + 1, "Unknown operator.");
                                }
                                break;
                            case '!':
                                this.TryConsume(buf, '=');
                                break;
                            case '&':
                                this.TryConsume(buf, '&');
                                break;
                            case '|':
                                this.TryConsume(buf, '|');
                                break;
                            default:
                                break;
                        }
                        // Steps past the operator's last character; when TryConsume matched, it
                        // has already moved the cursor onto the second character.
                        ++position; // Move on
                        return buf.ToString();
                    }
                    else if (tokenKind == ValueToken)
                    {
                        // The operator character is left unread so the next NextToken starts with
                        // it: 'x+1' gives 'x', then '+', then '1'.
                        return buf.ToString();
                    }
                }

                // Reached only after a value character was taken.
                ++position; // Move on
            }
            // At the end of the text, returns whatever was collected. An unclosed quote also ends
            // here: the quoted text read so far is returned, and the kind stays -1 unless an
            // earlier character set it.
            return buf.ToString();
        }

        /// <summary>
        /// Index of the next character to read; right after a token it points just past that token.
        /// </summary>
        public int GetPosition()
        {
            return position;
        }

        public int GetTokenKind()
        {
            return tokenKind;
        }

        /// <summary>
        /// Compares the next word.Length characters, taken through StringSlicer.n and lowered with
        /// ToLower, with word. On a match the cursor moves past them; otherwise it stays where it
        /// is.
        /// </summary>
        private bool MatchWord(String word)
        {
            int len = word.Length;

            if (text.Length >= position + len && StringSlicer.n(text, position, position + len).ToLower().Equals(word.ToLower()))
            {
                position += len;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Checks the character after the current one. On a match it appends that character and
        /// moves the cursor onto it, leaving the ++position in NextToken to step past both.
        /// </summary>
        private bool TryConsume(SqlTextBuilder buf, char ec)
        {
            if (position + 1 < text.Length && text[position + 1] == ec)
            {
                buf.Append(ec);
                ++position; // consume next
                return true;
            }
            return false;
        }
    }



    /// <summary>
    /// Tokenizing error that carries a position next to the message; the position can be changed
    /// after construction, and ToString prints it, as in 'Evaluation error at position 3: Unknown
    /// operator.'
    /// </summary>
    internal class ExpressionException : System.Exception
    {
        private int position;

        public ExpressionException(int pos, String reason) : base(reason)
        {
            position = pos;
        }

        public ExpressionException(int pos, String reason, Exception e) : base(reason, e)
        {
            position = pos;
        }

        public int GetErrorPosition()
        {
            return position;
        }

        public void SetErrorPosition(int val)
        {
            position = val;
        }

        public override String ToString()
        {
            return "Evaluation error at position " + position + ": " + base.Message;
        }
    }
    /// <summary>
    /// Answers whether a string starts like a long date for one culture. It uses the culture's full
    /// and abbreviated month and day names plus the quoted literal text in its LongDatePattern.
    /// Only the first characters after leading whitespace decide the result.
    /// </summary>
    internal class LongDateParser : ParserBase
    {
        private string[] monthNames;
        private string[] abbreviatedMonthNames;
        private string[] dayNames;
        private string[] abbreviatedDayNames;
        /// <summary>
        /// Trimmed texts found between single quotes in LongDatePattern, filled once by
        /// ParseLiterals.
        /// </summary>
        private ItemCollection<string> literals;

        public LongDateParser(System.Globalization.CultureInfo culture)
        {
            if (culture == null)
            {
                // A null culture falls back to the invariant one.
                culture = System.Globalization.CultureInfo.InvariantCulture;
            }
            System.Globalization.DateTimeFormatInfo dtf = culture.DateTimeFormat;

            monthNames = dtf.MonthNames;
            abbreviatedMonthNames = dtf.AbbreviatedMonthNames;
            dayNames = dtf.DayNames;
            abbreviatedDayNames = dtf.AbbreviatedDayNames;

            String format = dtf.LongDatePattern;
            // literals is still null here, so ParseLiterals builds the list and returns that same
            // field.
            this.literals = ParseLiterals(format);
        }

        public bool IsMatch(String data)
        {
            int len = data.Length;
            // State 0 skips leading whitespace and reads the first name or digit run; states 2, 3,
            // 4 and 5 follow a run of 8, 4, 2 or 1 digits and decide on the character after it.
            int state = 0;
            int i = 0;
            while (i < len)
            {
                char c = data[i];
                switch (state)
                {
                    case 0:
                        if (Char.IsWhiteSpace(c))
                        {
                            ++i;
                            break;
                        }
                        // A month or day name at the start is enough, and names are tried before
                        // digits.
                        if (MatchesMonthName(data, i))
                        {
                            return true;
                        }
                        if (this.MatchesDayName(data, i))
                        {
                            return true;
                        }
                        // Longer runs are tried first, so '12345678T' reaches state 2 instead of
                        // being taken as a 4-digit run. A run of 5 to 7 digits takes the 4-digit
                        // branch and then fails on the next digit unless a literal starts there.
                        if (HasDigits(data, i, 8))
                        {
                            i += 8;
                            state = 2;
                            break;
                        }
                        if (HasDigits(data, i, 4))
                        {
                            i += 4;
                            state = 3;
                            break;
                        }
                        if (HasDigits(data, i, 2))
                        {
                            i += 2;
                            state = 4;
                            break;
                        }
                        if (Char.IsDigit(c))
                        {
                            ++i;
                            state = 5;
                            break;
                        }
                        return false;

                    // A run of eight digits must be followed directly by 'T'; a ninth digit fails.
                    case 2:
                        return (c == 'T');

                    case 3:
                        return (c == '-' || c == '/' || MatchesLiteral(data, i));

                    // After two digits, one of the separators '-', '/', ':' or '.' is enough.
                    // Spaces are skipped, and after them a month name or a literal must follow, so
                    // '12 ' followed by a month name matches.
                    case 4:
                        if (c == '-' || c == '/' || c == ':' || c == '.')
                        {
                            return true;
                        }
                        if (c == ' ')
                        {
                            ++i;
                            break;
                        }
                        return (MatchesMonthName(data, i) || MatchesLiteral(data, i));

                    case 5:
                        return (c == '-' || c == '/' || MatchesLiteral(data, i));
                }
            }

            // Input that ends right after a digit run, holds only whitespace or is empty never
            // reaches a deciding character and gives false; '1234' alone fails.
            return false;
        }

        private bool MatchesMonthName(string data, int idx)
        {
            // Full names are tried before abbreviated ones. Empty entries, such as the thirteenth
            // MonthNames entry of a twelve-month calendar, are skipped before StringHelper.f is
            // called.
            foreach (string item in monthNames)
            {
                if (!StringHelper.IsNullOrEmpty(item) && StringHelper.f(data, idx, item, 0, item.Length))
                {
                    return true;
                }
            }
            foreach (string item in abbreviatedMonthNames)
            {
                if (!StringHelper.IsNullOrEmpty(item) && StringHelper.f(data, idx, item, 0, item.Length))
                {
                    return true;
                }
            }
            return false;
        }

        private bool MatchesDayName(string data, int idx)
        {
            foreach (string item in this.dayNames)
            {
                if (!StringHelper.IsNullOrEmpty(item) && StringHelper.f(data, idx, item, 0, item.Length))
                {
                    return true;
                }
            }
            foreach (string item in this.abbreviatedDayNames)
            {
                if (!StringHelper.IsNullOrEmpty(item) && StringHelper.f(data, idx, item, 0, item.Length))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// False when fewer than num characters remain from idx, so a run cut off by the end of the
        /// string doesn't count.
        /// </summary>
        private bool HasDigits(string data, int idx, int num)
        {
            int end = idx + num;
            if (data.Length < end)
            {
                return false;
            }
            for (int i = idx; i < end; ++i)
            {
                if (!Char.IsDigit(data[i]))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Tests the pattern literals the same way the names are tested; the states after a digit
        /// run rely on it.
        /// </summary>
        private bool MatchesLiteral(String s, int idx)
        {
            using (ItemEnumerator<string> items = this.literals.GetItemEnumerator())
            {
                while (items.MoveNext())
                {
                    String item = items.Current;
                    if (!StringHelper.IsNullOrEmpty(item) && StringHelper.f(s, idx, item, 0, item.Length))
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Collects the text between pairs of single quotes, trimmed: the pattern d 'de' MMMM
        /// yields the single literal 'de'. Two quotes in a row add an empty entry, which the
        /// matchers skip, and text after an unclosed quote is never added.
        /// </summary>
        private ItemCollection<string> ParseLiterals(string format)
        {
            if (literals == null)
            {
                literals = new ItemCollection<string>();
                int pos = 0;
                int state = 0;
                SqlTextBuilder sb = new SqlTextBuilder();
                while (pos < format.Length)
                {
                    char c = format[pos];
                    switch (state)
                    {
                        // look for '
                        case 0:
                            if (c == '\'')
                            {
                                state = 1;
                            }
                            break;

                        // retrieve until ' is found
                        case 1:
                            if (c == '\'')
                            {
                                state = 0;
                                this.literals.Add(sb.ToString().Trim());
                                sb.W(0);
                            }
                            else
                            {
                                sb.Append(c);
                            }
                            break;

                        default:
                            break;
                    }
                    ++pos;
                }
            }
            return literals;
        }
    }
    /// <summary>
    /// Answers whether a string starts like a time for one culture. It accepts one or two digits
    /// followed by ':' and a digit, a digit run followed by a quoted literal from LongTimePattern,
    /// or an AM/PM designator at the start.
    /// </summary>
    internal class TimeParser : ParserBase
    {
        private ItemCollection<string> literals;
        /// <summary>
        /// The culture's AM and PM designators; an empty one is skipped by MatchesDesignator.
        /// </summary>
        private string[] designators;

        public TimeParser(System.Globalization.CultureInfo culture)
        {
            if (culture == null)
            {
                culture = System.Globalization.CultureInfo.InvariantCulture;
            }
            System.Globalization.DateTimeFormatInfo dtf = culture.DateTimeFormat;

            // for i18n find localized designators:
            this.designators = new string[] { dtf.AMDesignator, dtf.PMDesignator };

            String format = dtf.LongTimePattern;
            literals = ParseLiterals(format);
        }

        public bool IsMatch(String inv)
        {
            int len = inv.Length;
            // States: 0 before the first digit, 1 after one digit, 2 after two digits, 3 after the
            // ':' that follows them.
            int state = 0;

            int i = 0;
            while (i < len)
            {
                char c = inv[i];
                switch (state)
                {
                    // PM or AM or also could be only numbers for military time
                    case 0:
                        if (Char.IsWhiteSpace(c))
                        {
                            ++i;
                        }
                        else if (Char.IsDigit(c))
                        {
                            ++i;
                            state = 1;
                        }
                        else if (MatchesDesignator(inv, i))
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                        break;

                    // After one digit, a second digit, a ':' or a literal may follow. Designators
                    // are not checked here, so '9PM' fails unless a literal begins at 'P'.
                    case 1:
                        if (Char.IsDigit(c))
                        {
                            ++i;
                            state = 2;
                        }
                        else if (c == ':')
                        {
                            ++i;
                            state = 3;
                        }
                        else if (MatchesLiteral(inv, i))
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                        break;

                    // A third digit in a row fails, so '930' is rejected, while '9:30' and '09:30'
                    // pass at the digit after ':'.
                    case 2:
                        if (c == ':')
                        {
                            ++i;
                            state = 3;
                        }
                        else if (MatchesLiteral(inv, i))
                        {
                            return true;
                        }
                        else
                        {
                            return false;
                        }
                        break;

                    case 3:
                        // Only the character right after ':' is checked; '9:' alone ends the loop
                        // and returns false.
                        return (Char.IsDigit(c));
                }
            }
            return false;
        }

        private bool MatchesLiteral(string s, int idx)
        {
            using (ItemEnumerator<string> items = this.literals.GetItemEnumerator())
            {
                while (items.MoveNext())
                {
                    string item = items.Current;
                    if (!StringHelper.IsNullOrEmpty(item) && StringHelper.f(s, idx, item, 0, item.Length))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        private bool MatchesDesignator(string s, int idx)
        {
            foreach (string item in this.designators)
            {
                if (!StringHelper.IsNullOrEmpty(item) && StringHelper.f(s, idx, item, 0, item.Length))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Same quote scan as LongDateParser.ParseLiterals, with states 4 and 5 standing for
        /// outside and inside quotes.
        /// </summary>
        private ItemCollection<string> ParseLiterals(string format)
        {
            if (literals == null)
            {
                literals = new ItemCollection<string>();
                int pos = 0;
                int state = 4;
                SqlTextBuilder sb = new SqlTextBuilder();
                while (pos < format.Length)
                {
                    char c = format[pos];
                    switch (state)
                    {
                        case 4:
                            if (c == '\'')
                            {
                                state = 5;
                            }

                            break;

                        case 5:
                            if (c == '\'')
                            {
                                state = 4;
                                this.literals.Add(sb.ToString().Trim());
                                sb.W(0);
                            }
                            else
                            {
                                sb.Append(c);
                            }

                            break;
                    }

                    ++pos;
                }
            }

            return literals;
        }
    }
    /// <summary>
    /// Has no members and a private constructor, so no other class can create one.
    /// </summary>
    internal class ParserUtils
    {
		private ParserUtils(){} // Never instantiated.
    }
    /// <summary>
    /// Reads a sequence of streams back to back as one. current is the index of the stream being
    /// read and only moves forward, each time that stream's Read returns 0.
    /// </summary>
    internal class ConcatenatedStream : StreamBase
    {
        private readonly Stream[] streams;
        private int current;

        /// <summary>
        /// Copies from the current stream into buf and moves to the next stream whenever a read
        /// returns 0, until len bytes are copied or the streams run out. Example: with a 3-byte and
        /// a 5-byte stream at their starts, Read(buf, 0, 6) can take 3 bytes, get 0, step to the
        /// second stream and take 3 more, returning 6.
        /// </summary>
        public override int Read(byte[] buf, int off, int len)
        {
            if (buf == null)
            {
                throw new NullReferenceException();
            }
            if (off < 0 || len < 0 || len > buf.Length - off)
            {
                throw new Exception();
            }
            // A zero-length request returns 0 before any stream is touched, so the -1 below comes
            // only from an actual read attempt.
            if (len == 0)
            {
                return 0;
            }

            int start = off;
            while (current < streams.Length && len > 0)
            {
                // A null entry stops the read with an exception, even if bytes were already copied
                // during this call.
                if (streams[current] == null)
                {
                    throw new InvalidOperationException("Encountered invalid stream!");
                }

                int read = streams[current].Read(buf, off, len);
                if (read == 0)
                {
                    ++current;
                }
                else
                {
                    off += read;
                    len -= read;
                }
            }

            // Returns -1 when nothing was copied because every stream is used up; otherwise
            // returns the number of bytes copied.
            return (start == off) ? -1 : (off - start);

        }

        /// <summary>
        /// Sum of all the streams' lengths, so every stream must support Length.
        /// </summary>
        public override long Length
        {
            get
            {
                long total = 0;
                for (int i = 0; i < streams.Length; ++i)
                {
                    total += streams[i].Length;
                }
                return total;
            }
        }

        public override long Position
        {
            // Adds the full length of each finished stream and the position within the current
            // one: with lengths 3 and 5 and the second stream at position 2, the result is 5. A
            // finished stream whose Position is still below its Length throws.
            get
            {
                long total = 0;
                for (int i = 0; i < current; ++i)
                {
                    long length = streams[i].Length;
                    if (length > streams[i].Position)
                    {
                        throw new InvalidOperationException("A stream was left in an invalid state.");
                    }
                    total += length;
                }

                // Add the position within the current stream, if any.
                if (current < streams.Length)
                {
                    total += streams[current].Position;
                }
                return total;
            }
        }
    }
    /// <summary>
    /// A scope object with no effect: IsOpen always returns false, Dispose and LogException do
    /// nothing, and the private constructor does not keep the parent it is given. Create is the
    /// only way to get an instance from outside the class.
    /// </summary>
    internal class NoOpScope : System.IDisposable
    {
        public bool IsOpen()
        {
            return false;
        }

        private NoOpScope(NoOpScope parent) { }

        public static NoOpScope Create()
        {
            return new NoOpScope(null);
        }

        public static void LogException(System.Exception e) { }

        /// <summary>
        /// Always throws e after calling LogException, so code after a call to it is never reached.
        /// </summary>
        public static void LogAndRethrow(System.Exception e)
        {
            LogException(e);
            throw e;
        }


        public void Dispose() { }
    }
    /// <summary>
    /// Growable stack of ints held in an array; count is both the number of items and the index of
    /// the next free slot.
    /// </summary>
    internal class IntStack
    {
        private int[] buffer;
        private int capacity;
        private int count;

        /// <summary>
        /// Starts with room for 64 items.
        /// </summary>
        public IntStack() : this(64) { }

        public IntStack(int cap)
        {
            buffer = new int[cap];
            capacity = cap;
            count = 0;
        }

        /// <summary>
        /// Doubles the capacity: the 65th Push on a default stack grows it from 64 to 128 slots.
        /// </summary>
        private void Grow()
        {
            int[] newBuf = new int[capacity * 2];
            Clock.L(buffer, 0, newBuf, 0, count);
            buffer = newBuf;
            capacity *= 2;
        }

        public void Push(int val)
        {
            if (count == capacity)
            {
                Grow();
            }
            buffer[count] = val;
            count++;
        }

        /// <summary>
        /// Expects at least one item; on an empty stack the index becomes -1 and the array access
        /// throws IndexOutOfRangeException.
        /// </summary>
        public int Pop()
        {
            count--;
            return buffer[count];
        }

        public int Size()
        {
            return count;
        }

        public bool IsEmpty()
        {
            return count == 0;
        }

        /// <summary>
        /// Only resets the count; the old values stay in the array until later pushes overwrite
        /// them.
        /// </summary>
        public void Clear()
        {
            count = 0;
        }
    }
    internal class EmptyHolder2
    {
        public EmptyHolder2() { }
    }
    /// <summary>
    /// Queue&lt;T&gt; with nothing added beyond a parameterless constructor.
    /// </summary>
    internal class ItemQueue<T> : Queue<T>
    {
        public ItemQueue() { }
    }
    /// <summary>
    /// Describes one log source and builds the bracketed prefix of a log line from it. The static
    /// fields at the end are the fixed modules, and each registers its lookup name when it is
    /// created. The With methods return copies that carry query, connection, thread, extra and code
    /// details without changing the static module.
    /// </summary>
    internal class LogModule : global::EvdeFen.Sql.ILogModule
    {
        protected internal readonly String tag;
        protected internal readonly String subTag;
        protected internal string queryId;
        protected internal string connId;
        protected internal string threadId;
        protected internal string modExtra;
        protected internal string code;
        /// <summary>
        /// True for instances made by Copy; later With calls change such an instance in place
        /// instead of copying it again.
        /// </summary>
        private bool isCopy;
        /// <summary>
        /// Built from mod and sub, each passed through StringHelper.BytesEqual and then
        /// StringHelper.fc, and joined by '.' when sub is given.
        /// </summary>
        private String lookupName;

        private LogModule(String mod) : this(mod, null)
        { }

        private LogModule(String mod, String sub) : this(mod, sub, true)
        { }

        /// <summary>
        /// keep decides whether the lookup name joins registeredNames. The chained constructors
        /// pass true and Copy passes false, so only modules built directly are listed.
        /// </summary>
        private LogModule(String mod, String sub, bool keep)
        {
            this.tag = mod;
            this.subTag = sub;
            this.isCopy = false;
            this.lookupName = StringHelper.fc(StringHelper.BytesEqual(mod)) + (sub != null ? "." + StringHelper.fc(StringHelper.BytesEqual(sub)) : "");

            if (keep)
            {
                registeredNames.Add(lookupName);
            }
        }

        public String LookupName()
        {
            return lookupName;
        }

        /// <summary>
        /// Names of all registered modules, taken from registeredNames through StringHelper.pj.
        /// </summary>
        public static String[] GetAllNames()
        {
            return StringHelper.pj(registeredNames);
        }


        /// <summary>
        /// Returns a module that differs only in the query id. A chain such as
        /// WithQryId(...).WithConnId(...) makes one copy and then fills it in place.
        /// </summary>
        public global::EvdeFen.Sql.ILogModule WithQryId(string qry_id)
        {
            LogModule copy = this.Copy();
            copy.queryId = qry_id;
            return copy;
        }

        public global::EvdeFen.Sql.ILogModule WithConnId(string conn_id)
        {
            LogModule copy = this.Copy();
            copy.connId = conn_id;
            return copy;
        }

        /// <summary>
        /// The thread id is stored as text, converted by StringHelper.nf.
        /// </summary>
        public global::EvdeFen.Sql.ILogModule WithThreadId(long t_id)
        {
            LogModule copy = this.Copy();
            copy.threadId = StringHelper.nf(t_id);
            return copy;
        }


        public global::EvdeFen.Sql.ILogModule WithModExtra(String extra)
        {
            LogModule copy = this.Copy();
            copy.modExtra = extra;
            return copy;
        }

        public global::EvdeFen.Sql.ILogModule WithCode(String code)
        {
            LogModule copy = this.Copy();
            copy.code = code;
            return copy;
        }

        public String QryId()
        {
            return queryId;
        }

        public String ConnId()
        {
            return connId;
        }

        public String ThreadId()
        {
            return threadId;
        }

        public String Sub()
        {
            return subTag;
        }

        public String Name()
        {
            return tag;
        }

        public String Code()
        {
            return code;
        }

        public String Build()
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            this.Build(sb);
            return sb.ToString();
        }

        /// <summary>
        /// Writes '[conn|query|thread]' and a tab, then the module part, then the code followed by
        /// a space; a null sb gets nothing.
        /// </summary>
        public void Build(System.Text.StringBuilder sb)
        {
            if (sb != null)
            {
                // Pad spacing for the log columns
                if (queryId == null || queryId.Length == 0)
                {
                    queryId = "0";
                }
                if (connId == null || connId.Length == 0)
                {
                    connId = " ";
                }
                if (threadId == null || threadId.Length == 0)
                {
                    threadId = "T-Id";
                }

                // The results of StringHelper.Qb are assigned back to the fields. This instance
                // keeps them for later Build calls and for QryId(), ConnId() and ThreadId(), and
                // on one of the static modules every user sees the change.
                connId = StringHelper.Qb(connId, 5, true);
                queryId = StringHelper.Qb(queryId, 5, true);
                threadId = StringHelper.Qb(threadId, 5, true);

                sb.Append("[").Append(connId).Append("|").Append(queryId).Append("|").Append(threadId).Append("]\t");

                // With a sub-tag the part is '[tag|sub] ', or '[tag|sub: extra] ', where the
                // sub-tag is trimmed only in the second form. ExecPage therefore gives '[EXEC|Page
                // ] ', but with extra 'x' it gives '[EXEC|Page: x] '. Without a sub-tag the part
                // is '[tag] ' or '[tag: extra] ', and with no tag nothing is written.
                if (tag != null && subTag != null)
                {
                    sb.Append("[").Append(tag).Append("|");
                    if (modExtra != null)
                    {
                        sb.Append(subTag.Trim()).Append(": ").Append(modExtra);
                    }
                    else
                    {
                        sb.Append(subTag);
                    }
                    sb.Append("] ");
                }
                else if (tag != null)
                {
                    sb.Append("[").Append(tag);
                    if (modExtra != null)
                    {
                        sb.Append(": ").Append(modExtra);
                    }
                    sb.Append("] ");
                }

                if (code != null)
                {
                    sb.Append(code).Append(" ");
                }
            }
        }

        /// <summary>
        /// Returns this for an instance that is already a copy, so only the first With call on a
        /// static module allocates. The copy is built with keep false, so it is not added to
        /// registeredNames.
        /// </summary>
        private LogModule Copy()
        {
            if (isCopy)
            { return this; }

            LogModule cp = new LogModule(tag, subTag, false);
            cp.queryId = queryId;
            cp.connId = connId;
            cp.modExtra = modExtra;
            cp.code = code;
            cp.isCopy = true;
            return cp;
        }
        /// <summary>
        /// Must stay above the module fields: static initializers run in textual order, and each
        /// module constructor adds to this list.
        /// </summary>
        private static ItemCollection<String> registeredNames = new ItemCollection<String>();

        /// <summary>
        /// The fixed modules. Most tags are four characters and most sub-tags six, padded with
        /// spaces where shorter, which keeps the prefix columns aligned.
        /// </summary>
        public static LogModule InfoGeneral = new LogModule("INFO");
        public static LogModule InfoConnect = new LogModule("INFO", "Connec");
        public static LogModule InfoMessage = new LogModule("INFO", "Messag");
        public static LogModule ExecGeneral = new LogModule("EXEC");
        public static LogModule ExecMessage = new LogModule("EXEC", "Messag");
        public static LogModule ExecNormalize = new LogModule("EXEC", "Normlz");
        public static LogModule ExecOrigin = new LogModule("EXEC", "Origin");
        public static LogModule ExecPage = new LogModule("EXEC", "Page  ");
        public static LogModule ExecParsed = new LogModule("EXEC", "Parsed");
        public static LogModule HttpGeneral = new LogModule("HTTP");
        public static LogModule HttpKerberos = new LogModule("HTTP", "KERB  ");
        public static LogModule HttpMessage = new LogModule("HTTP", "Messag");
        public static LogModule HttpUnpack = new LogModule("HTTP", "Unpack");
        public static LogModule HttpResponse = new LogModule("HTTP", "Res   ");
        public static LogModule HttpRequest = new LogModule("HTTP", "Req   ");
        public static LogModule Wsdl = new LogModule("WSDL");
        public static LogModule Ssl = new LogModule("SSL ");
        public static LogModule SslCertificate = new LogModule("SSL ", "Certif");
        public static LogModule Auth = new LogModule("AUTH");
        public static LogModule AuthMessage = new LogModule("AUTH", "Messag");
        public static LogModule AuthOAuth = new LogModule("AUTH", "OAUTH ");
        public static LogModule AuthKerberos = new LogModule("AUTH", "KRBROS");
        public static LogModule Sql = new LogModule("SQL ");
        public static LogModule SqlBulk = new LogModule("SQL ", "Bulk  ");
        public static LogModule SqlCache = new LogModule("SQL ", "Cache ");
        public static LogModule SqlMessage = new LogModule("SQL ", "Messag");
        public static LogModule SqlResultSet = new LogModule("SQL ", "ResSet");
        public static LogModule SqlTransaction = new LogModule("SQL ", "Transc");
        public static LogModule Meta = new LogModule("META");
        public static LogModule MetaCache = new LogModule("META", "Cache ");
        public static LogModule MetaSchema = new LogModule("META", "Schema");
        public static LogModule MetaMemoryStore = new LogModule("META", "MemSto");
        public static LogModule MetaStorage = new LogModule("META", "Storag");
        public static LogModule Func = new LogModule("FUNC");
        public static LogModule FuncErrorMessage = new LogModule("FUNC", "Errmsg");
        public static LogModule Tcp = new LogModule("TCP ");
        public static LogModule TcpSend = new LogModule("TCP ", "Send  ");
        public static LogModule TcpReceive = new LogModule("TCP ", "Receiv");
        public static LogModule Ftp = new LogModule("FTP ");
        public static LogModule FtpInfo = new LogModule("FTP ", "Info");
        public static LogModule FtpClient = new LogModule("FTP ", "Client");
        public static LogModule FtpServer = new LogModule("FTP ", "Server");
        public static LogModule Sftp = new LogModule("SFTP");
        public static LogModule SftpInfo = new LogModule("SFTP", "INFO");
        public static LogModule SftpToServer = new LogModule("SFTP", "TO_SERVER");
        public static LogModule SftpFromServer = new LogModule("SFTP", "FROM_SERVER");
        public static LogModule PopGeneral = new LogModule("POP ");
        public static LogModule PopClient = new LogModule("POP ", "Client");
        public static LogModule PopServer = new LogModule("POP ", "Server");
        public static LogModule PopStatus = new LogModule("POP ", "Status");
        public static LogModule Smtp = new LogModule("SMTP ");
        public static LogModule SmtpClient = new LogModule("SMTP ", "Client");
        public static LogModule SmtpServer = new LogModule("SMTP ", "Server");
        public static LogModule SmtpStatus = new LogModule("SMTP ", "Status");
        public static LogModule Odbc = new LogModule("ODBC");
        public static LogModule OdbcDebug = new LogModule("ODBC", "DEBUG");
        public static LogModule Core = new LogModule("CORE");
        public static LogModule CoreTlClient = new LogModule("CORE", "TLCLNT");
        public static LogModule Daemon = new LogModule("DEMN");
        public static LogModule Storage = new LogModule("STRG");
        public static LogModule ClusterJob = new LogModule("CLJB");
        public static LogModule ClusterCommit = new LogModule("CLJB", "COMMIT");
        public static LogModule Source = new LogModule("SRCE");
        public static LogModule Kafka = new LogModule("KFKA");
        public static LogModule Transfer = new LogModule("TRFT");
        public static LogModule Drda = new LogModule("DRDA");
        public static LogModule Mongo = new LogModule("MNGO");
        public static LogModule Cbas = new LogModule("CBAS");
        public static LogModule Imap = new LogModule("IMAP");
        public static LogModule Hive = new LogModule("HIVE");
        public static LogModule Real = new LogModule("REAL");
        public static LogModule Zokp = new LogModule("ZOKP");
        public static LogModule Ssis = new LogModule("SSIS");
        public static LogModule SsisLookup = new LogModule("SSIS", "LOOKUP");
        public static LogModule SsisSource = new LogModule("SSIS", "SOURCE");
        public static LogModule SsisDestination = new LogModule("SSIS", "DESTNA");
        public static LogModule SsisExecute = new LogModule("SSIS", "EXECUT");
        public static LogModule Tpje = new LogModule("TPJE");
        public static LogModule TpjeTrace = new LogModule("TPJE", "TRACE ");
    }
    /// <summary>
    /// Bounded key/value store kept in two parallel lists, with every method locking on keys. Each
    /// change is applied to keys and values at the same index, so the pair at index i always
    /// belongs together.
    /// </summary>
    internal class LruCache<TKey, TValue>
    {
        private int capacity;
        private ItemList2<TKey> keys;
        private ItemList2<TValue> values;

        /// <summary>
        /// Default capacity is 20 entries.
        /// </summary>
        public LruCache() : this(20) { }

        public LruCache(int cap)
        {
            this.capacity = cap;
            keys = new ItemList2<TKey>(cap);
            values = new ItemList2<TValue>(cap);
        }

        public bool ContainsKey(TKey key)
        {
            lock (keys)
            {
                return keys.Contains(key);
            }
        }

        /// <summary>
        /// Throws CodedException for a missing key. On a hit, t is called with the found index and
        /// v with index 0 on both lists, in the same order, which keeps the two lists aligned.
        /// </summary>
        public TValue Get(TKey key)
        {
            lock (keys)
            {
                int i = keys.IndexOf(key);
                if (i < 0)
                {
                    throw new CodedException("LRUCache", "Invalid key.");
                }
                TValue val = values.d(i);
                keys.t(i);
                values.t(i);
                keys.v(key, 0);
                values.v(val, 0);
                return val;
            }
        }

        /// <summary>
        /// An existing key is first passed to t at its own index. A new key that arrives when K()
        /// equals capacity instead causes t at index K() - 1. In both cases v is then called with
        /// the key and the value at index 0.
        /// </summary>
        public void Put(TKey key, TValue val)
        {
            lock (keys)
            {
                int i = keys.IndexOf(key);
                if (i >= 0)
                {
                    keys.t(i);
                    values.t(i);
                }
                else if (keys.K() == capacity)
                {
                    keys.t(keys.K() - 1);
                    values.t(values.K() - 1);
                }

                keys.v(key, 0);
                values.v(val, 0);
            }
        }

        /// <summary>
        /// val is a one-slot holder for the result, and a null or empty array throws
        /// CodedException. The first ContainsKey check runs outside the lock to return false
        /// quickly. The key is checked again under the lock because another thread can change the
        /// cache in between. The lock is reentrant, so the nested locks taken by ContainsKey and
        /// Get don't block the thread that already holds it, and a hit goes through Get like any
        /// other lookup.
        /// </summary>
        public bool TryGet(TKey key, TValue[] val)
        {
            if (val == null || val.Length < 1)
            {
                throw new CodedException("LRUCache", "No space to return value.");
            }

            if (!ContainsKey(key))
            {
                return false;
            }

            lock (keys)
            {
                if (!ContainsKey(key))
                {
                    return false;
                }
                val[0] = Get(key);
            }
            return true;
        }
    }

}
