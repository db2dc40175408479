/*
 * Translates EDI documents between raw EDI text and XML or JSON. It also writes XSD schemas and
 * sample XML instances from the loaded transaction schemas. A caller sets the formats, an input
 * (stream, file path or literal text) and an output target, then calls Translate, which resets the
 * parser and writer, picks input and output dialects in PrepareTranslation and feeds characters to
 * the parser. The parser calls back into the On... handlers; these track open structures in a
 * shared bit mask, raise events on the optional sink and pass segments, renamed by the renaming
 * rules, to the writer. The writer returns encoded bytes through WriteOutputBytes, which sends
 * them to the output stream or to accumulated text.
 */
using System;
using SqlNormalization;
namespace SqlNormalization
{
	internal class EdiTranslator : EdiComponentBase, IEdiConfigurable, IEdiComponent
	{
		private bool overwrite;
		/// <summary>
		/// Internal input code: 0 is raw EDI, 1 is XML and 2 is JSON, as PrepareTranslation shows
		/// by the dialect it casts for each value. When isNativeSyntax is true, the public
		/// InputFormat methods use a different numbering.
		/// </summary>
		private int inputFormat;
		/// <summary>
		/// Internal output code, with the same meaning as inputFormat: 0 raw EDI, 1 XML, 2 JSON.
		/// </summary>
		private int outputFormat;
		private bool includeFooters;
		private bool closeStreamAfterTranslate;
		private bool crossFieldValidation;
		private bool fieldDatatypeValidation;
		private bool expandQualifierValues;
		/// <summary>
		/// Selected renaming rule. It is -1 when there are no rules, and CurrentRuleIndex clamps it
		/// into the list's range whenever it is read.
		/// </summary>
		private int currentRuleIndex;
		/// <summary>
		/// Picks the EDI dialect used for default delimiters, schema headers and dialect set-up: 0
		/// EDIFACT, 1 X12, 2 to 4 the other dialect classes. The value 5 is only handled in
		/// PrepareTranslation.
		/// </summary>
		private int componentType;
		private int controlNumberStyle;
		/// <summary>
		/// Bit mask of open structures: 1 for an interchange, 2 for a functional group, 4 for a
		/// transaction. Start handlers set the bits, end handlers clear them, and VerifyComplete
		/// fails if any bit is still set after parsing.
		/// </summary>
		private int openStructures;
		private string isaDelimiter;
		private bool useSchemaId;
		private bool preserveWhitespace;
		private bool allowShortIsa;
		private bool alwaysOutputFunctionalGroup;
		private bool outputDelimitersAttr;
		private bool includeMeta;
		private bool includeNullAttr;
		/// <summary>
		/// Set while Translate, WriteSchemaFile or SaveRenamingRules runs. EnsureNotBusy refuses to
		/// start another of them while it is set.
		/// </summary>
		private bool busy;
		private SegmentParser parser;
		private EdiWriter writer;
		/// <summary>
		/// The last segment handed to a parser callback. GetFieldValue reads from it, so it
		/// reflects whichever segment the parser reported most recently.
		/// </summary>
		private EdiSegment currentSegment;
		private IEdiEventSink eventSink;
		/// <summary>
		/// When true, the public format accessors convert between the public numbering and the
		/// internal codes; when false, they store and return the value unchanged.
		/// </summary>
		protected internal bool isNativeSyntax;
		/// <summary>
		/// Literal document text that Translate parses when neither an input stream nor an input
		/// file is set. InputPath reads and writes it.
		/// </summary>
		private string inputData = "";
		/// <summary>
		/// Path of a file that Translate opens and parses when no input stream is set. InputContent
		/// reads and writes it.
		/// </summary>
		private string inputFile = "";
		/// <summary>
		/// Receives the decoded output when no output stream is set. Translate empties it at the
		/// start of each run.
		/// </summary>
		private ItemList outputText = new ItemList();
		private string outputFile = "";
		/// <summary>
		/// Null means the dialect's defaults apply and delimiters are taken from the parsed input.
		/// Once a delimiter setting is written, this holds a full set that PrepareTranslation
		/// forces onto both the parser and the writer; SetComponentType drops it when the type
		/// changes.
		/// </summary>
		private DelimiterSet delimiters = null;
		/// <summary>
		/// Copy of the delimiters the parser found in the last interchange header, kept for the
		/// ParsedDelimiters query. ResetParser clears it before each run.
		/// </summary>
		private DelimiterSet parsedDelimiters = null;
		/// <summary>
		/// Rule text kept in memory. SaveRenamingRules fills it when given an empty file name,
		/// LoadRenamingRules reads it back in the same case, and the RenamingRulesData setting
		/// reads or writes it directly.
		/// </summary>
		private string renamingRulesData = "";
		private string encoding = "ASCII";
		private string outputEncoding = "";
		private string interchangeMetaXml = "";
		private string groupMetaXml = "";
		private string transactionMetaXml = "";
		private string xmlNamespace = "http://www.edi-translator.example";
		/// <summary>
		/// Stack of the loop names that are open right now. OnLoopStart pushes a name, OnLoopEnd
		/// pops one, and BuildLoopPath joins them into a path.
		/// </summary>
		private AttributeList loopPath = new AttributeList();
		/// <summary>
		/// renameFrom and renameTo are parallel lists: the entries at the same index form one rule,
		/// so every add, replace or clear must touch both.
		/// </summary>
		private AttributeList renameFrom = new AttributeList();
		private AttributeList renameTo = new AttributeList();
		private AttributeList dataTypes = new AttributeList();
		/// <summary>
		/// declaredTypes, typeDefinitions and dataTypes are scratch state for one schema build.
		/// They record which named types have been emitted and hold their text until BuildSchema
		/// appends it. BuildSchema clears all three first.
		/// </summary>
		private AttributeList declaredTypes = new AttributeList();
		private ItemList typeDefinitions = new ItemList();
		/// <summary>
		/// When set, the input stream takes precedence over the input file and the literal text in
		/// Translate.
		/// </summary>
		private EdiStream inputStream = null;
		private EdiStream outputStream = null;

		public EdiTranslator(object sink, object owner) : base(owner) {
			Initialize(sink);
		}

		/// <summary>
		/// Keeps the sink only if it implements IEdiEventSink; otherwise every event forwarder
		/// below does nothing. The parser and writer are created before ResetState runs, because
		/// ResetState calls their Reset methods.
		/// </summary>
		private void Initialize(object sink) {
			if (sink != null && sink is IEdiEventSink) {
				eventSink = (IEdiEventSink)sink;
			}
			parser = new SegmentParser(this);
			parser.SetHandler((IParserHandler)this);
			this.writer = new EdiWriter(this, new object());
			currentSegment = null;
			closeStreamAfterTranslate = true;
			crossFieldValidation = false;
			fieldDatatypeValidation = false;
			includeFooters = true;
			encoding = "ASCII";
			xmlNamespace = "http://www.edi-translator.example";
			isNativeSyntax = true;
			outputDelimitersAttr = true;
			includeMeta = true;
			includeNullAttr = true;
			expandQualifierValues = false;
			delimiters = null;
			parsedDelimiters = new DelimiterSet();
			// Runs last so that per-job fields start from the same values that ResetSettings
			// restores later.
			this.ResetState();
		}

		/// <summary>
		/// Resets formats, input, output, renaming rules and schema-building state, and resets the
		/// parser and writer. Encoding, footer, validation, delimiter and XML output flags set in
		/// Initialize are left as they are.
		/// </summary>
		private void ResetState() {
			overwrite = false;
			inputFormat = 0;
			outputFormat = 1;
			inputData = "";
			inputFile = "";
			outputText.Reset();
			outputFile = "";
			inputStream = null;
			this.outputStream = null;
			currentRuleIndex = -1;
			componentType = 1;
			controlNumberStyle = 3;
			openStructures = 0;
			useSchemaId = false;
			preserveWhitespace = false;
			allowShortIsa = false;
			isaDelimiter = "";
			alwaysOutputFunctionalGroup = false;
			busy = false;
			currentSegment = null;
			loopPath.Clear();
			renameFrom.Clear();
			this.renameTo.Clear();
			declaredTypes.Clear();
			parser.Reset();
			this.writer.Reset();
			dataTypes.Clear();
			typeDefinitions.Reset();
		}

		/// <summary>
		/// Despite its name, this reads inputData, the literal text that Translate parses when no
		/// stream or file is given.
		/// </summary>
		public string InputPath() {
			return inputData;
		}

		public void InputPath(string value) {
			inputData = value;
		}

		/// <summary>
		/// Reads inputFile, the path that Translate opens with ParseFile when no stream is given.
		/// </summary>
		public string InputContent() {
			return inputFile;
		}

		public void InputContent(string value) {
			inputFile = value;
		}

		public string OutputText() {
			return outputText.Text();
		}

		/// <summary>
		/// Replaces the accumulated output text. Translate resets it before writing, so a value set
		/// here does not survive a run.
		/// </summary>
		public void OutputText(string value) {
			outputText.SetText(value);
		}

		public string OutputPath() {
			return outputFile;
		}

		public void OutputPath(string value) {
			outputFile = value;
		}

		public string Encoding() {
			return encoding;
		}

		public void Encoding(string value) {
			encoding = value;
		}

		public string OutputEncoding() {
			return outputEncoding;
		}

		public void OutputEncoding(string value) {
			outputEncoding = value;
		}

		public int GetComponentType() {
			return componentType;
		}

		/// <summary>
		/// Dropping the pinned delimiters only on an actual change means that setting the same type
		/// again keeps any delimiters the caller has set. After a change, the new dialect's
		/// defaults apply.
		/// </summary>
		public void SetComponentType(int value) {
			if (componentType != value) {
				componentType = value;
				delimiters = null;
			}
		}

		/// <summary>
		/// Maps the internal code to the public numbering. Internal 1 (XML) becomes 0 and internal
		/// 2 (JSON) becomes 1. Internal 0 (raw EDI) becomes 2 to 6 depending on componentType; for
		/// example, componentType 2 gives 4. Any other internal value, or a componentType outside 0
		/// to 4, gives 3.
		/// </summary>
		public int InputFormat() {
			int format;
			if (isNativeSyntax) {
				if (inputFormat == 1) {
					format = 0;
				}
				else if (inputFormat == 2) {
					format = 1;
				}
				else {
					format = 3;
					if (inputFormat == 0) {
						if (componentType == 0) {
							format = 2;
						}
						else if (componentType == 1) {
							format = 3;
						}
						else if (componentType == 2) {
							format = 4;
						}
						else if (componentType == 3) {
							format = 5;
						}
						else if (componentType == 4) {
							format = 6;
						}
					}
				}
			}
			else {
				format = inputFormat;
			}
			return format;
		}

		/// <summary>
		/// Inverse of the getter. A public value from 2 to 6 selects componentType 0 to 4 and sets
		/// raw EDI input; for example, 5 gives componentType 3. A value of 0 selects XML, and every
		/// other value selects JSON. Because componentType is shared, this also changes the EDI
		/// dialect used for output.
		/// </summary>
		public void InputFormat(int format) {
			if (isNativeSyntax) {
				if (format == 2) {
					SetComponentType(0);
					inputFormat = 0;
				}
				else if (format == 3) {
					SetComponentType(1);
					inputFormat = 0;
				}
				else if (format == 4) {
					SetComponentType(2);
					inputFormat = 0;
				}
				else if (format == 5) {
					SetComponentType(3);
					inputFormat = 0;
				}
				else if (format == 6) {
					SetComponentType(4);
					inputFormat = 0;
				}
				else if (format == 0) {
					inputFormat = 1;
				}
				else {
					inputFormat = 2;
				}
			}
			else {
				inputFormat = format;
			}
		}

		/// <summary>
		/// Same mapping as InputFormat, except that an unknown internal code or an unknown
		/// componentType falls back to 0 rather than 3. The default internal value 1 is reported as
		/// 0.
		/// </summary>
		public int OutputFormat() {
			int format;
			if (isNativeSyntax) {
				if (outputFormat == 1) {
					format = 0;
				}
				else if (outputFormat == 2) {
					format = 1;
				}
				else {
					format = 0;
					if (outputFormat == 0) {
						if (componentType == 0) {
							format = 2;
						}
						else if (componentType == 1) {
							format = 3;
						}
						else if (componentType == 2) {
							format = 4;
						}
						else if (componentType == 3) {
							format = 5;
						}
						else if (componentType == 4) {
							format = 6;
						}
					}
				}
			}
			else {
				format = outputFormat;
			}
			return format;
		}

		/// <summary>
		/// Mirrors the InputFormat setter. Calling OutputFormat(4) after InputFormat(3) moves
		/// componentType from 1 to 2, so the last EDI format set wins for both directions.
		/// </summary>
		public void OutputFormat(int format) {
			if (isNativeSyntax) {
				if (format == 2) {
					SetComponentType(0);
					outputFormat = 0;
				}
				else if (format == 3) {
					SetComponentType(1);
					outputFormat = 0;
				}
				else if (format == 4) {
					SetComponentType(2);
					outputFormat = 0;
				}
				else if (format == 5) {
					SetComponentType(3);
					outputFormat = 0;
				}
				else if (format == 6) {
					SetComponentType(4);
					outputFormat = 0;
				}
				else if (format == 0) {
					outputFormat = 1;
				}
				else {
					outputFormat = 2;
				}
			}
			else {
				outputFormat = format;
			}
		}

		public int RenamingRuleCount() {
			return renameFrom.Count;
		}

		/// <summary>
		/// Clamps the stored index into range and keeps the clamped value. With 3 rules, a stored 7
		/// becomes 2 and a stored -1 becomes 0; with no rules it becomes -1.
		/// </summary>
		public int CurrentRuleIndex() {
			int index;
			if (RenamingRuleCount() == 0) {
				currentRuleIndex = -1;
			}
			else {
				if (currentRuleIndex >= RenamingRuleCount()) {
					currentRuleIndex = RenamingRuleCount() - 1;
				}
				else if (currentRuleIndex < 0) {
					currentRuleIndex = 0;
				}
			}
			index = currentRuleIndex;
			return index;
		}

		/// <summary>
		/// Stored unchecked. Out-of-range values are corrected the next time CurrentRuleIndex is
		/// read.
		/// </summary>
		public void SetCurrentRuleIndex(int index) {
			currentRuleIndex = index;
		}

		/// <summary>
		/// Returns the selected rule as "from:to", or an empty string when there are no rules. The
		/// colon form matches what ParseRenamingRule accepts.
		/// </summary>
		public string CurrentRuleText() {
			int index;
			string text;
			if (RenamingRuleCount() == 0) {
				text = "";
			}
			else {
				index = CurrentRuleIndex();
				text = string.Concat((string)renameFrom[index], ':', (string)this.renameTo[index]);
			}
			return text;
		}

		/// <summary>
		/// Replaces the selected rule in place. Nothing happens when there are no rules, when the
		/// text is empty, or when ParseRenamingRule rejects the text, so this never adds a rule.
		/// </summary>
		public void UpdateRenamingRule(string rule) {
			int index;
			string[] from = new string[1];
			string[] to = new string[1];
			if (RenamingRuleCount() != 0 && !StringHelper.IsEmpty(rule)) {
				index = CurrentRuleIndex();
				if (ParseRenamingRule(rule, from, to)) {
					renameFrom.SetAt(from[0], index);
					this.renameTo.SetAt(to[0], index);
				}
			}
		}

		public bool Overwrite() {
			return overwrite;
		}

		public void Overwrite(bool value) {
			overwrite = value;
		}

		public bool UseSchemaId() {
			return useSchemaId;
		}

		public void UseSchemaId(bool value) {
			useSchemaId = value;
		}

		/// <summary>
		/// Maps a dialect code to a componentType: 0 gives 1, 1 gives 0, 3 gives 2, 4 gives 3, 5
		/// gives 4. Other codes, such as 2 and 6 used for XML and JSON, keep the current type.
		/// Afterwards, if GetDialect returns an XML dialect, it receives the meta XML, description
		/// style and whitespace settings before it is given to the parser.
		/// </summary>
		public override void OnSegmentStarted(int dialectCode) {
			int type = componentType;
			switch (dialectCode) {
				case 0:
					type = 1;
					break;
				case 1:
					type = 0;
					break;
				case 3:
					type = 2;
					break;
				case 4:
					type = 3;
					break;
				case 5:
					type = 4;
					break;
			}
			SetComponentType(type);
			base.OnSegmentStarted(dialectCode);
			EdiDialect dialect = GetDialect();
			if (dialect.DialectType() == 2) {
				XmlDialect xmlDialect = (XmlDialect)dialect;
				xmlDialect.SetInterchangeMetaXml(interchangeMetaXml);
				xmlDialect.SetGroupMetaXml(groupMetaXml);
				xmlDialect.SetTransactionMetaXml(transactionMetaXml);
				xmlDialect.SetDescriptionStyle(base.DescriptionStyle());
				xmlDialect.SetPreserveWhitespace(preserveWhitespace);
			}
			parser.SetDialect(dialect);
		}

		public int ControlNumberStyle() {
			return controlNumberStyle;
		}

		/// <summary>
		/// Also pushed to the writer right away. PrepareTranslation pushes it again before each
		/// run, because ResetParser resets the writer.
		/// </summary>
		public void ControlNumberStyle(int value) {
			controlNumberStyle = value;
			this.writer.SetControlNumberStyle(value);
		}

		public bool ExpandQualifierValues() {
			return expandQualifierValues;
		}

		public void ExpandQualifierValues(bool value) {
			expandQualifierValues = value;
		}

		/// <summary>
		/// Runs one translation. The format checks come before any state changes, so a rejected
		/// call leaves the previous output untouched.
		/// </summary>
		public void Translate() {
			this.EnsureNotBusy();
			// Internal pairs (1,2) and (2,1) are XML-to-JSON and JSON-to-XML; only conversions to
			// or from raw EDI are allowed.
			if ((inputFormat == 1 && outputFormat == 2) || (inputFormat == 2 && outputFormat == 1)) {
				throw new AuthMechanismException(1105, "Translation between JSON and XML is not supported.");
			}
			// With native syntax, equal internal codes (for example EDI to EDI) are rejected.
			// Without it, the check is skipped.
			if (isNativeSyntax && inputFormat == outputFormat) {
				throw new AuthMechanismException(1105, "InputFormat and OutputFormat must be different.");
			}
			// The reset must come before PrepareTranslation, because the reset clears writer state
			// that PrepareTranslation then configures.
			ResetParser();
			this.PrepareTranslation();
			outputText.Reset();
			busy = true;
			// An output file opened here is always closed afterwards. A stream the caller supplied
			// is closed only when CloseStreamAfterTranslate is true, and it is then cleared, so
			// the next run needs a new stream.
			bool closeOutput = closeStreamAfterTranslate;
			try {
				if (this.outputStream == null && !StringHelper.IsEmpty(outputFile)) {
					closeOutput = true;
					this.outputStream = CreateOutputFile(outputFile);
				}
				// Input precedence: the stream first, then the file path, and otherwise the
				// literal text, which may be empty.
				if (inputStream != null) {
					this.ParseStream(inputStream);
				}
				else {
					if (!StringHelper.IsEmpty(inputFile)) {
						this.ParseFile(inputFile);
					}
					else {
						ParseText(inputData);
					}
				}
				// Runs only after parsing finishes normally, so truncated input fails even though
				// every complete segment has already been written.
				this.VerifyComplete();
			}
			finally {
				// Cleared even when parsing throws, so a failed run does not leave the component
				// permanently busy.
				busy = false;
				if (closeOutput && this.outputStream != null) {
					try {
						this.outputStream.CloseStream();
						this.outputStream = null;
					}
					catch (System.IO.IOException) {
					}
				}
			}
		}

		/// <summary>
		/// Writes an XSD for the transactions in the loaded schema to a new file. The file is
		/// created first, so an existing file with Overwrite false fails before any schema work
		/// starts.
		/// </summary>
		public void WriteSchemaFile(string fileName) {
			this.EnsureNotBusy();
			busy = true;
			EdiStream output = null;
			try {
				output = CreateOutputFile(fileName);
				ResetParser();
				this.PrepareTranslation();
				SchemaRoot schema = GetSchema();
				AttributeList transactions = schema.Transactions();
				// With no transaction schemas there is nothing to describe, so error 1005 is
				// raised. The file has already been created by this point.
				if (transactions.Count == 0) {
					throw new AuthMechanismException(1005, "No schema.");
				}
				System.Text.StringBuilder builder = new System.Text.StringBuilder();
				BuildSchema(builder, transactions);
				try {
					// The schema text is always written as UTF-8, whatever Encoding or
					// OutputEncoding is set to.
					output.WriteBytes(CryptoUtil.GetUtf8Bytes(builder.ToString()));
					output.FlushStream();
				}
				catch (System.Exception ex) {
					throw new AuthMechanismException(304, "Failed to write bytes to output stream (" + AuthMechanismException.Describe(ex) + ").");
				}
			}
			finally {
				busy = false;
				if (output != null) {
					try {
						output.CloseStream();
						output = null;
					}
					catch (System.IO.IOException) {
					}
				}
			}
		}

		/// <summary>
		/// Restores the meta XML fragments and namespace in addition to everything ResetState
		/// clears. Encoding, delimiters and the validation flags are still kept.
		/// </summary>
		public virtual void ResetSettings() {
			interchangeMetaXml = "";
			groupMetaXml = "";
			transactionMetaXml = "";
			xmlNamespace = "http://www.edi-translator.example";
			this.ResetState();
		}

		/// <summary>
		/// Appends one rule. Text that ParseRenamingRule rejects (no colon, or nothing on either
		/// side) is ignored silently.
		/// </summary>
		public void AddRenamingPair(string rule) {
			string[] from = new string[1];
			string[] to = new string[1];
			if (ParseRenamingRule(rule, from, to)) {
				renameFrom.Add((object)from[0]);
				this.renameTo.Add((object)to[0]);
			}
		}

		/// <summary>
		/// Keeps the writer's schema format and input name in step with the base class, so
		/// schema-driven output matches what the parser uses.
		/// </summary>
		public override void OnInputNameSet(string name) {
			base.OnInputNameSet(name);
			this.writer.SetSchemaFormat(base.SchemaFormat());
			this.writer.OnInputNameSet(name);
		}

		public override void OnSchemaLoaded(SchemaRoot schema) {
			base.OnSchemaLoaded(schema);
			this.writer.OnSchemaLoaded(schema);
		}

		/// <summary>
		/// Replaces all rules with those read from a file, or from renamingRulesData when fileName
		/// is empty and that text is not empty. The lists are cleared first, so a read failure
		/// leaves an empty or partial rule set and raises error 305.
		/// </summary>
		public void LoadRenamingRules(string fileName) {
			renameFrom.Clear();
			this.renameTo.Clear();
			int lineStart = 0;
			int position = 0;
			EdiStream input = null;
			try {
				byte[] data = new byte[0];
				string line;
				if (StringHelper.IsEmpty(fileName) && renamingRulesData.Length > 0) {
					data = CryptoUtil.GetBytes(renamingRulesData);
				}
				else {
					input = new PathStream(fileName);
					data = new byte[input.GetLength()];
					input.ReadBytes(data, 0, data.Length);
				}
				// Splits the bytes on CR or LF and skips empty lines. For example,
				// "A:B\r\n\r\nC:D" adds the two rules A to B and C to D.
				while (position < data.Length) {
					if (data[position] == 13 || data[position] == 10) {
						if (position - lineStart > 0) {
							line = CryptoUtil.DecodeRange(data, lineStart, position - lineStart);
							AddRenamingPair(line);
							position++;
							lineStart = position;
						}
						else {
							position++;
							lineStart = position;
						}
					}
					else {
						position++;
					}
				}
				// Handles a last line that has no line break after it.
				if (position - lineStart > 0) {
					line = CryptoUtil.DecodeRange(data, lineStart, position - lineStart);
					AddRenamingPair(line);
				}
			}
			catch (System.Exception ex) {
				throw new AuthMechanismException(305, "Failed to read renaming rules (" + AuthMechanismException.Describe(ex) + ").");
			}
			finally {
				if (input != null) {
					try {
						input.CloseStream();
					}
					catch (System.IO.IOException) {
					}
				}
			}
		}

		/// <summary>
		/// Writes each rule as "from:to" followed by CRLF. With an empty fileName the rules go to
		/// memory and end up in renamingRulesData, so LoadRenamingRules with an empty name reads
		/// them back.
		/// </summary>
		public void SaveRenamingRules(string fileName) {
			this.EnsureNotBusy();
			busy = true;
			EdiStream output = null;
			try {
				if (StringHelper.IsEmpty(fileName)) {
					output = new MemoryOutputStream();
				}
				else {
					output = CreateOutputFile(fileName);
				}
			}
			catch (System.Exception ex) {
				busy = false;
				throw new AuthMechanismException(ex);
			}
			try {
				int count = renameFrom.Count;
				int index = 0;
				while (index < count) {
					string from = (string)renameFrom[index];
					string to = (string)this.renameTo[index];
					output.WriteBytes(CryptoUtil.GetBytes(from + ":" + to + "\r\n"));
					output.FlushStream();
					index++;
				}
			}
			catch (System.Exception ex) {
				throw new AuthMechanismException(304, "Failed to save renaming rules (" + AuthMechanismException.Describe(ex) + ").");
			}
			finally {
				busy = false;
				// Captures the memory buffer before it is closed. With no rules, renamingRulesData
				// becomes an empty string.
				if (StringHelper.IsEmpty(fileName)) {
					renamingRulesData = CryptoUtil.GetString(((MemoryOutputStream)output).ToArray());
				}
				if (output != null) {
					try {
						output.CloseStream();
						output = null;
					}
					catch (System.IO.IOException) {
					}
				}
			}
		}

		public void SetInputStream(EdiStream stream) {
			inputStream = stream;
		}

		public void SetOutputStream(EdiStream stream) {
			this.outputStream = stream;
		}

		/// <summary>
		/// After a new input stream is attached, the writer is given the base's current schema
		/// format and schema, so both sides agree.
		/// </summary>
		public override void OnInputStreamSet(EdiStream stream) {
			base.OnInputStreamSet(stream);
			this.writer.SetSchemaFormat(base.SchemaFormat());
			this.writer.OnSchemaLoaded(GetSchema());
		}

		/// <summary>
		/// Handles named settings: writes when the setting is not a query, and returns the value as
		/// text when it is. Writes return an empty string. Unknown names go to the base class.
		/// </summary>
		protected internal override string GetSetting(ParameterReader setting) {
			if (setting.Is("Encoding")) {
				if (!setting.IsQuery()) {
					Encoding(setting.Value());
				}
				else {
					return this.Encoding();
				}
			}
			if (setting.Is("OutputEncoding")) {
				if (!setting.IsQuery()) {
					OutputEncoding(setting.Value());
				}
				else {
					return OutputEncoding();
				}
			}
			else if (setting.Is("CrossFieldValidationEnabled")) {
				if (!setting.IsQuery()) {
					crossFieldValidation = setting.BoolValue();
				}
				else {
					return string.Concat(crossFieldValidation);
				}
			}
			else if (setting.Is("FieldDatatypeValidationEnabled")) {
				if (!setting.IsQuery()) {
					fieldDatatypeValidation = setting.BoolValue();
				}
				else {
					return string.Concat(fieldDatatypeValidation);
				}
			}
			else if (setting.Is("RenamingRulesData")) {
				if (!setting.IsQuery()) {
					renamingRulesData = setting.Value();
				}
				else {
					return renamingRulesData;
				}
			}
			else if (setting.Is("CloseStreamAfterTranslate")) {
				if (!setting.IsQuery()) {
					closeStreamAfterTranslate = setting.BoolValue();
				}
				else {
					return string.Concat(closeStreamAfterTranslate);
				}
			}
			else if (setting.Is("ComponentType")) {
				if (!setting.IsQuery()) {
					SetComponentType(setting.IntValue());
				}
				else {
					return string.Concat(GetComponentType());
				}
			}
			else if (setting.Is("IXMetaXML")) {
				if (!setting.IsQuery()) {
					interchangeMetaXml = setting.Value();
				}
				else {
					return interchangeMetaXml;
				}
			}
			else if (setting.Is("GSMetaXML")) {
				if (!setting.IsQuery()) {
					groupMetaXml = setting.Value();
				}
				else {
					return groupMetaXml;
				}
			}
			else if (setting.Is("TXMetaXML")) {
				if (!setting.IsQuery()) {
					transactionMetaXml = setting.Value();
				}
				else {
					return transactionMetaXml;
				}
			}
			else if (setting.Is("XsdLoopIdentifier") || setting.Is("XsdRootElement") || setting.Is("SchemaDictionaryFile") || setting.Is("UseXMLComments")) {
				this.writer.GetSetting(setting);
				return base.GetSetting(setting);
			}
			else if (setting.Is("IncludeFooters")) {
				if (!setting.IsQuery()) {
					includeFooters = setting.BoolValue();
				}
				else {
					return string.Concat(includeFooters);
				}
			}
			else if (setting.Is("AllowShortISA")) {
				if (!setting.IsQuery()) {
					allowShortIsa = setting.BoolValue();
				}
				else {
					return string.Concat(allowShortIsa);
				}
			}
			else if (setting.Is("ISADelimiter")) {
				if (!setting.IsQuery()) {
					isaDelimiter = setting.Value();
				}
				else {
					return isaDelimiter ?? "";
				}
			}
			else if (setting.Is("AllowTrailingSeparator")) {
				if (!setting.IsQuery()) {
					parser.SetAllowTrailingSeparator(setting.BoolValue());
				}
				else {
					return string.Concat(parser.AllowTrailingSeparator());
				}
			}
			else if (setting.IsQuery() && setting.Is("EDIStandardVersion")) {
				return this.EdiStandardVersion();
			}
			else if (setting.Is("ParsedDelimiters") && setting.IsQuery()) {
				return string.Concat(
					parsedDelimiters.SegmentDelimiter(),
					parsedDelimiters.ElementDelimiter(),
					parsedDelimiters.ComponentDelimiter(),
					parsedDelimiters.SubComponentDelimiter(),
					parsedDelimiters.RepetitionChar(),
					parsedDelimiters.ReleaseChar(),
					parsedDelimiters.SegmentSuffix());
			}
			else if (setting.Is("ElementDelimiter")) {
				// The first write copies the current defaults into delimiters and then changes one
				// character. From then on the whole set is pinned for parser and writer until
				// componentType changes.
				if (!setting.IsQuery()) {
					delimiters = this.CurrentDelimiters();
					delimiters.SetElementDelimiter(ReadCharSetting(setting));
				}
				else {
					return string.Concat(this.CurrentDelimiters().ElementDelimiter());
				}
			}
			else if (setting.Is("SegmentDelimiter")) {
				if (!setting.IsQuery()) {
					delimiters = this.CurrentDelimiters();
					delimiters.SetSegmentDelimiter(ReadDelimiterSetting(setting, true));
				}
				else {
					return string.Concat(this.CurrentDelimiters().SegmentDelimiter());
				}
			}
			else if (setting.Is("ComponentDelimiter")) {
				if (!setting.IsQuery()) {
					delimiters = this.CurrentDelimiters();
					delimiters.SetComponentDelimiter(ReadCharSetting(setting));
				}
				else {
					return string.Concat(this.CurrentDelimiters().ComponentDelimiter());
				}
			}
			else if (setting.Is("ReleaseChar")) {
				if (!setting.IsQuery()) {
					delimiters = this.CurrentDelimiters();
					delimiters.SetReleaseChar(ReadCharSetting(setting));
				}
				else {
					return string.Concat(this.CurrentDelimiters().ReleaseChar());
				}
			}
			else if (setting.Is("RepetitionChar")) {
				if (!setting.IsQuery()) {
					delimiters = this.CurrentDelimiters();
					delimiters.SetRepetitionChar(ReadDelimiterSetting(setting, true));
				}
				else {
					return string.Concat(this.CurrentDelimiters().RepetitionChar());
				}
			}
			else if (setting.Is("ExpandQualifierValues")) {
				if (!setting.IsQuery()) {
					// The writer is updated as well, because it uses the flag when producing
					// output.
					ExpandQualifierValues(setting.BoolValue());
					this.writer.SetExpandQualifierValues(this.ExpandQualifierValues());
				}
				else {
					return string.Concat(this.ExpandQualifierValues());
				}
			}
			else if (setting.Is("IncludeUNA") || setting.Is("IncludeEmptyElements")) {
				// These are owned by the writer, which does both reading and writing for them.
				return this.writer.GetSetting(setting);
			}
			else if (setting.Is("Namespace")) {
				if (!setting.IsQuery()) {
					xmlNamespace = setting.Value();
				}
				else {
					return xmlNamespace;
				}
			}
			else if (setting.Is("UseSchemaId")) {
				if (!setting.IsQuery()) {
					useSchemaId = setting.BoolValue();
				}
				else {
					return string.Concat(useSchemaId);
				}
			}
			else if (setting.Is("PreserveWhitespace")) {
				if (!setting.IsQuery()) {
					preserveWhitespace = setting.BoolValue();
				}
				else {
					return string.Concat(preserveWhitespace);
				}
			}
			else if (setting.Is("GenerateXMLEDI") && setting.IsQuery()) {
				return this.GenerateXmlEdi();
			}
			else if (setting.Is("GenerateXMLEDIIncludeMeta")) {
				if (!setting.IsQuery()) {
					includeMeta = setting.BoolValue();
				}
				else {
					return string.Concat(includeMeta);
				}
			}
			else if (setting.Is("GenerateXMLEDIIncludeNullAttr")) {
				if (!setting.IsQuery()) {
					includeNullAttr = setting.BoolValue();
				}
				else {
					return string.Concat(includeNullAttr);
				}
			}
			else if (setting.Is("GetFieldValue") && setting.IsQuery()) {
				return GetFieldValue(setting.Argument());
			}
			else if (setting.Is("AlwaysOutputFunctionalGroup")) {
				if (!setting.IsQuery()) {
					alwaysOutputFunctionalGroup = setting.BoolValue();
				}
				else {
					return string.Concat(alwaysOutputFunctionalGroup);
				}
			}
			else if (setting.Is("OutputDelimitersAttrInXML")) {
				if (!setting.IsQuery()) {
					outputDelimitersAttr = setting.BoolValue();
				}
				else {
					return string.Concat(outputDelimitersAttr);
				}
			}
			else if (setting.Is("LastIXControlNumber")) {
				// Read-only: a write to this setting does nothing and returns an empty string.
				if (setting.IsQuery()) {
					return parser.LastInterchangeControlNumber() ?? "";
				}
			}
			else if (setting.Is("LastTransactionControlNumber")) {
				if (setting.IsQuery()) {
					return parser.LastTransactionControlNumber() ?? "";
				}
			}
			else {
				return base.GetSetting(setting);
			}
			return "";
		}

		/// <summary>
		/// Splits at the first colon: "A:B:C" gives "A" and "B:C", ":X" gives "" and "X", and text
		/// without a colon gives two empty strings. The rule is accepted when either side is
		/// non-empty; a rule such as "X:" renames X to nothing, which drops X from output and
		/// schemas.
		/// </summary>
		private bool ParseRenamingRule(string rule, string[] from, string[] to) {
			int separator = rule.IndexOf(":", System.StringComparison.Ordinal);
			bool result;
			if (separator >= 0) {
				from[0] = CryptoUtil.Substring(rule, 0, separator);
				to[0] = CryptoUtil.SubstringFrom(rule, separator + 1);
			}
			else {
				from[0] = "";
				to[0] = "";
			}
			result = from[0].Length > 0 || to[0].Length > 0;
			return result;
		}

		/// <summary>
		/// When no delimiters are pinned, a new default set is built on every call, so a query
		/// never pins anything.
		/// </summary>
		private DelimiterSet CurrentDelimiters() {
			DelimiterSet result;
			if (delimiters == null) {
				result = this.DefaultDelimiters();
			}
			else {
				result = delimiters;
			}
			return result;
		}

		/// <summary>
		/// Fills a set with the defaults of the dialect for componentType. For 5 or any unlisted
		/// type, the set is returned unchanged from its constructor.
		/// </summary>
		private DelimiterSet DefaultDelimiters() {
			DelimiterSet result = new DelimiterSet();
			if (componentType == 0) {
				EdifactDialect edifact = new EdifactDialect();
				edifact.ApplyDefaultDelimiters(result);
			}
			else if (componentType == 1) {
				X12Dialect x12 = new X12Dialect();
				x12.ApplyDefaultDelimiters(result);
			}
			else if (componentType == 2) {
				EdiDialectType2 dialect = new EdiDialectType2();
				dialect.ApplyDefaultDelimiters(result);
			}
			else if (componentType == 3) {
				EdiDialectType3 dialect = new EdiDialectType3();
				dialect.ApplyDefaultDelimiters(result);
			}
			else if (componentType == 4) {
				EdiDialectType4 dialect = new EdiDialectType4();
				dialect.ApplyDefaultDelimiters(result);
			}
			return result;
		}

		/// <summary>
		/// Reads the first element of a trailer as a count: a trailer whose first element is "12"
		/// gives 12, and a segment with no elements gives 0. The result is passed to the
		/// end-of-group and end-of-transaction events.
		/// </summary>
		private int ReadCount(EdiSegment segment) {
			int count;
			if (segment.ElementCount() <= 0) {
				count = 0;
			}
			else {
				EdiElement element = segment.Element(0);
				count = StringHelper.ParseInt(element.Value());
			}
			return count;
		}

		private void EnsureNotBusy() {
			if (busy) {
				throw new AuthMechanismException(1100, "Component is busy.");
			}
		}

		/// <summary>
		/// Every run follows the same protocol: BeginParse, one Feed per character, then EndParse.
		/// The parser callbacks fire during Feed and EndParse.
		/// </summary>
		private void ParseText(string text) {
			parser.BeginParse();
			int index = 0;
			while (index < text.Length) {
				parser.Feed(text[index]);
				index++;
			}
			parser.EndParse();
		}

		/// <summary>
		/// Decodes the stream with the configured input encoding in chunks of 10000 characters and
		/// reports progress after each chunk. The reader is not closed here, so the stream's owner
		/// decides when it closes.
		/// </summary>
		private void ParseStream(EdiStream stream) {
			System.IO.StreamReader reader = null;
			try {
				reader = new System.IO.StreamReader((System.IO.Stream)stream, System.Text.Encoding.GetEncoding(encoding));
				char[] buffer = new char[10000];
				int read = 0;
				parser.BeginParse();
				while ((read = reader.Read(buffer, 0, buffer.Length)) > 0) {
					int index = 0;
					while (index < read) {
						parser.Feed(buffer[index]);
						index++;
					}
					ReportProgress(0);
				}
				parser.EndParse();
			}
			catch (System.IO.IOException ex) {
				throw new AuthMechanismException((System.Exception)ex, 303, AuthMechanismException.Describe(ex));
			}
		}

		/// <summary>
		/// Same feed loop as ParseStream, but without progress reports. The file reader is closed
		/// in every case, including failure.
		/// </summary>
		private void ParseFile(string fileName) {
			System.IO.TextReader reader = null;
			try {
				reader = CollectionHelper.CreateReader((EdiStream)new PathStream(fileName), encoding);
				char[] buffer = new char[10000];
				int read = 0;
				parser.BeginParse();
				while ((read = reader.Read(buffer, 0, buffer.Length)) > 0) {
					int index = 0;
					while (index < read) {
						parser.Feed(buffer[index]);
						index++;
					}
				}
				parser.EndParse();
			}
			catch (System.IO.IOException ex) {
				throw new AuthMechanismException((System.Exception)ex, 303, "Could not parse EDI file: " + AuthMechanismException.Describe(ex));
			}
			finally {
				if (reader != null) {
					try {
						reader.Close();
						reader = null;
					}
					catch (System.IO.IOException) {
					}
				}
			}
		}

		/// <summary>
		/// Reports the innermost problem first: leftover text that was never terminated, then an
		/// open transaction, then an open group, then an open interchange. For example, a document
		/// that stops after a transaction header fails on the transaction bit even though the
		/// interchange is also open.
		/// </summary>
		private void VerifyComplete() {
			string pending = parser.PendingText().Trim();
			if (pending.Length > 0) {
				throw new AuthMechanismException(1014, "Invalid input: Document contains incomplete segments.");
			}
			if ((openStructures & 4) != 0) {
				throw new AuthMechanismException(1015, "Invalid input: Document contains an open transaction set.");
			}
			if ((openStructures & 2) != 0) {
				throw new AuthMechanismException(1015, "Invalid input: Document contains an open functional group.");
			}
			if ((openStructures & 1) != 0) {
				throw new AuthMechanismException(1015, "Invalid input: Document contains an open interchange.");
			}
		}

		/// <summary>
		/// Configures the input dialect (through OnSegmentStarted) and the writer's dialect for
		/// this run, then copies the current options to the writer and the parser. It must run
		/// after ResetParser and before any input is fed.
		/// </summary>
		private void PrepareTranslation() {
			string encodingName;
			// Output is encoded with OutputEncoding when that is set, and otherwise with the input
			// Encoding.
			if (outputEncoding.Length > 0) {
				encodingName = OutputEncoding();
			}
			else {
				encodingName = this.Encoding();
			}
			this.writer.SetEncoding(encodingName);
			this.writer.SetProcessingFlags(ProcessingFlags());
			this.writer.SetStandardVersion(base.StandardVersion());
			// Each componentType has its own dialect code: 0 uses 1, 1 uses 0, 5 uses 7, 2 uses 3,
			// 3 uses 4, 4 uses 5. For raw EDI input that code goes to the parser, and the writer
			// gets 6 for JSON or 2 for XML, with the source dialect recorded. For XML (2) or JSON
			// (6) input, the EDI code goes to the writer.
			if (componentType == 0) {
				if (inputFormat == 0) {
					OnSegmentStarted(1);
					if (outputFormat == 2) {
						this.writer.OnSegmentStarted(6);
						JsonDialect jsonDialect = (JsonDialect)this.writer.GetDialect();
						jsonDialect.SetSourceDialect(1);
					}
					else if (outputFormat == 1) {
						this.writer.OnSegmentStarted(2);
						XmlDialect xmlDialect = (XmlDialect)this.writer.GetDialect();
						xmlDialect.SetSourceDialect(1);
						xmlDialect.SetNamespace(xmlNamespace);
						xmlDialect.SetOutputDelimitersAttribute(outputDelimitersAttr);
					}
				}
				else if (inputFormat == 1) {
					OnSegmentStarted(2);
					this.writer.OnSegmentStarted(1);
				}
				else if (inputFormat == 2) {
					OnSegmentStarted(6);
					JsonDialect jsonDialect = (JsonDialect)GetDialect();
					jsonDialect.SetSourceDialect(1);
					this.writer.OnSegmentStarted(1);
				}
			}
			else if (componentType == 1) {
				if (inputFormat == 0) {
					OnSegmentStarted(0);
					if (outputFormat == 2) {
						this.writer.OnSegmentStarted(6);
						JsonDialect jsonDialect = (JsonDialect)this.writer.GetDialect();
						jsonDialect.SetSourceDialect(0);
					}
					else if (outputFormat == 1) {
						this.writer.OnSegmentStarted(2);
						XmlDialect xmlDialect = (XmlDialect)this.writer.GetDialect();
						xmlDialect.SetSourceDialect(0);
						xmlDialect.SetNamespace(xmlNamespace);
						xmlDialect.SetOutputDelimitersAttribute(outputDelimitersAttr);
					}
				}
				else if (inputFormat == 1) {
					OnSegmentStarted(2);
					this.writer.OnSegmentStarted(0);
				}
				else if (inputFormat == 2) {
					OnSegmentStarted(6);
					JsonDialect jsonDialect = (JsonDialect)GetDialect();
					jsonDialect.SetSourceDialect(0);
					this.writer.OnSegmentStarted(0);
				}
			}
			else if (componentType == 5) {
				if (inputFormat == 0) {
					OnSegmentStarted(7);
					if (outputFormat == 2) {
						this.writer.OnSegmentStarted(6);
						JsonDialect jsonDialect = (JsonDialect)this.writer.GetDialect();
						jsonDialect.SetSourceDialect(7);
					}
					else if (outputFormat == 1) {
						this.writer.OnSegmentStarted(2);
						XmlDialect xmlDialect = (XmlDialect)this.writer.GetDialect();
						xmlDialect.SetSourceDialect(7);
						xmlDialect.SetNamespace(xmlNamespace);
						xmlDialect.SetOutputDelimitersAttribute(outputDelimitersAttr);
					}
				}
				else if (inputFormat == 1) {
					OnSegmentStarted(2);
					this.writer.OnSegmentStarted(7);
				}
				else if (inputFormat == 2) {
					OnSegmentStarted(6);
					JsonDialect jsonDialect = (JsonDialect)GetDialect();
					jsonDialect.SetSourceDialect(7);
					this.writer.OnSegmentStarted(7);
				}
			}
			else if (componentType == 2) {
				if (inputFormat == 0) {
					OnSegmentStarted(3);
					if (outputFormat == 2) {
						this.writer.OnSegmentStarted(6);
						JsonDialect jsonDialect = (JsonDialect)this.writer.GetDialect();
						jsonDialect.SetSourceDialect(3);
					}
					else if (outputFormat == 1) {
						this.writer.OnSegmentStarted(2);
						XmlDialect xmlDialect = (XmlDialect)this.writer.GetDialect();
						xmlDialect.SetSourceDialect(3);
						xmlDialect.SetNamespace(xmlNamespace);
						xmlDialect.SetOutputDelimitersAttribute(outputDelimitersAttr);
					}
				}
				else if (inputFormat == 1) {
					OnSegmentStarted(2);
					this.writer.OnSegmentStarted(3);
				}
				else if (inputFormat == 2) {
					OnSegmentStarted(6);
					JsonDialect jsonDialect = (JsonDialect)GetDialect();
					jsonDialect.SetSourceDialect(3);
					this.writer.OnSegmentStarted(3);
				}
			}
			else if (componentType == 3) {
				if (inputFormat == 0) {
					OnSegmentStarted(4);
					if (outputFormat == 2) {
						this.writer.OnSegmentStarted(6);
						JsonDialect jsonDialect = (JsonDialect)this.writer.GetDialect();
						jsonDialect.SetSourceDialect(4);
					}
					else if (outputFormat == 1) {
						this.writer.OnSegmentStarted(2);
						XmlDialect xmlDialect = (XmlDialect)this.writer.GetDialect();
						xmlDialect.SetSourceDialect(4);
						xmlDialect.SetNamespace(xmlNamespace);
						xmlDialect.SetOutputDelimitersAttribute(outputDelimitersAttr);
					}
				}
				else if (inputFormat == 1) {
					OnSegmentStarted(2);
					this.writer.OnSegmentStarted(4);
					XmlDialect xmlDialect = (XmlDialect)GetDialect();
					xmlDialect.SetSourceDialect(4);
				}
				else if (inputFormat == 2) {
					OnSegmentStarted(6);
					JsonDialect jsonDialect = (JsonDialect)GetDialect();
					jsonDialect.SetSourceDialect(4);
					this.writer.OnSegmentStarted(4);
				}
			}
			else if (componentType == 4) {
				if (inputFormat == 0) {
					OnSegmentStarted(5);
					if (outputFormat == 2) {
						this.writer.OnSegmentStarted(6);
						JsonDialect jsonDialect = (JsonDialect)this.writer.GetDialect();
						jsonDialect.SetSourceDialect(5);
					}
					else if (outputFormat == 1) {
						this.writer.OnSegmentStarted(2);
						XmlDialect xmlDialect = (XmlDialect)this.writer.GetDialect();
						xmlDialect.SetSourceDialect(5);
						xmlDialect.SetNamespace(xmlNamespace);
						xmlDialect.SetOutputDelimitersAttribute(outputDelimitersAttr);
					}
				}
				else if (inputFormat == 1) {
					OnSegmentStarted(2);
					this.writer.OnSegmentStarted(5);
					XmlDialect xmlDialect = (XmlDialect)GetDialect();
					xmlDialect.SetSourceDialect(5);
				}
				else if (inputFormat == 2) {
					OnSegmentStarted(6);
					JsonDialect jsonDialect = (JsonDialect)GetDialect();
					jsonDialect.SetSourceDialect(5);
					this.writer.OnSegmentStarted(5);
				}
			}
			// Pinned delimiters go to both sides. Otherwise the parser takes them from the input,
			// and HandleInterchangeStart may pass them on to the writer.
			if (delimiters != null) {
				parser.SetDelimiters(delimiters);
				this.writer.SetDelimiters(delimiters);
			}
			this.writer.SetControlNumberStyle(controlNumberStyle);
			this.writer.SetUseSchemaId(useSchemaId);
			this.writer.EnableOutput(true);
			this.writer.SetDepth(0);
			// Parser options are set after the dialect, so they apply to the dialect chosen above.
			parser.SetOptions(base.ParserOptions());
			parser.SetAllowShortIsa(allowShortIsa);
			parser.SetIsaDelimiter(isaDelimiter);
			parser.SetCrossFieldValidation(crossFieldValidation);
			parser.SetFieldDatatypeValidation(fieldDatatypeValidation);
		}

		/// <summary>
		/// Clears the state of a single run (parser, writer, open structures, loop path, parsed
		/// delimiters) without touching settings. The writer's charset and line ending are
		/// reapplied because its Reset happens just before.
		/// </summary>
		private void ResetParser() {
			parser.Reset();
			this.writer.Reset();
			this.writer.SetCharsetName(CharsetName());
			this.writer.SetLineEnding(this.LineEnding());
			busy = false;
			openStructures = 0;
			loopPath.Clear();
			parsedDelimiters.Reset();
		}

		/// <summary>
		/// Returns the target of the first rule whose source equals the name exactly, and returns
		/// the name unchanged otherwise. Rules only apply to raw EDI input; for XML or JSON input,
		/// names pass through untouched.
		/// </summary>
		private string Rename(string name) {
			int count;
			int index;
			if (inputFormat == 0) {
				count = renameFrom.Count;
				index = 0;
				while (index < count) {
					if (name.Equals(renameFrom[index])) {
						return (string)this.renameTo[index];
					}
					index++;
				}
			}
			return name;
		}

		/// <summary>
		/// Joins the open loops with slashes in front of the name. With loops "L1" and "L2" open,
		/// "N1" becomes "L1/L2/N1"; with no open loop, the name is returned as it is.
		/// </summary>
		private string BuildLoopPath(string name) {
			int count = loopPath.Count;
			string path;
			string result;
			int index;
			if (count == 0) {
				result = name;
			}
			else {
				path = "";
				index = 0;
				while (index < count) {
					path = path + (string)loopPath[index] + "/";
					index++;
				}
				path += name;
				result = path;
			}
			return result;
		}

		/// <summary>
		/// Refuses an empty name (error 1000) and an existing file when Overwrite is false (error
		/// 304). Any failure while creating the stream is also reported as error 304.
		/// </summary>
		private EdiStream CreateOutputFile(string fileName) {
			EdiStream stream;
			if (StringHelper.IsEmpty(fileName)) {
				throw new AuthMechanismException(1000, "The file name cannot be empty.");
			}
			if (!overwrite && StringHelper.FileExists(fileName)) {
				throw new AuthMechanismException(304, "File exists and overwrite is set to false.");
			}
			stream = null;
			try {
				stream = new FileOutputStream(fileName);
			}
			catch (System.Exception) {
				throw new AuthMechanismException(304, "Failed to create output stream for the file '" + fileName + "'.");
			}
			return stream;
		}

		/// <summary>
		/// When the parser has found new delimiters and the writer is still waiting for them, the
		/// writer's dialect gets the parsed delimiters, unless delimiters are pinned. The writer is
		/// marked as served either way.
		/// </summary>
		private void HandleInterchangeStart(EdiSegment segment) {
			EdiDialect dialect = this.writer.GetDialect();
			if (parser.DelimitersChanged() && this.writer.IsAwaitingDelimiters()) {
				this.writer.MarkDelimitersApplied(true);
				if (delimiters == null) {
					dialect.SetDelimiters(parser.ParsedDelimiters());
				}
			}
			// Header elements are written only for output dialects that carry interchange meta
			// data.
			this.writer.StartInterchange("");
			if (dialect.WritesInterchangeMeta()) {
				WriteElements(segment);
			}
		}

		/// <summary>
		/// Writes the interchange trailer for raw EDI input when the input dialect writes footers
		/// and IncludeFooters is on, or whenever the inner EDI dialect requires that segment. It
		/// then closes the interchange in the writer.
		/// </summary>
		private void HandleInterchangeEnd(EdiSegment segment) {
			EdiDialect dialect;
			// Clearing the flag lets the next interchange's delimiters be detected as a change
			// again.
			if (parser.DelimitersChanged()) {
				parser.SetDelimitersChanged(false);
			}
			dialect = GetDialect();
			EdiDialect effective;
			if (dialect.InnerDialect() != null) {
				effective = dialect.InnerDialect();
			}
			else {
				effective = dialect;
			}
			if ((dialect.WritesInterchangeFooter() && includeFooters && inputFormat == 0) || effective.RequiresSegment(segment)) {
				this.WriteSegment(segment, true);
			}
			this.writer.EndInterchange();
			this.writer.SetInterchangeOpen(false);
		}

		/// <summary>
		/// Unlike the interchange header, the group header elements are always written.
		/// </summary>
		private void HandleGroupStart(EdiSegment segment) {
			this.writer.StartGroup();
			WriteElements(segment);
		}

		/// <summary>
		/// The group trailer follows the same rule as the interchange trailer, except that the
		/// dialect's footer flag is not consulted.
		/// </summary>
		private void HandleGroupEnd(EdiSegment segment) {
			EdiDialect dialect = GetDialect();
			EdiDialect effective;
			if (dialect.InnerDialect() != null) {
				effective = dialect.InnerDialect();
			}
			else {
				effective = dialect;
			}
			if ((includeFooters && inputFormat == 0) || effective.RequiresSegment(segment)) {
				this.WriteSegment(segment, true);
			}
			this.writer.EndGroup();
		}

		/// <summary>
		/// The input dialect's transaction details are passed to the output dialect before the
		/// transaction starts, so the writer can use them when it opens the transaction.
		/// </summary>
		private void HandleTransactionStart(EdiSegment segment) {
			EdiDialect dialect = GetDialect();
			EdiDialect outputDialect = this.writer.GetDialect();
			string transactionCode = dialect.GetTransactionCode(segment);
			outputDialect.SetTransactionInfo(dialect.TransactionInfo());
			this.writer.StartTransaction(transactionCode);
			if (outputDialect.WritesTransactionMeta()) {
				WriteElements(segment);
			}
		}

		/// <summary>
		/// The transaction trailer is written only for raw EDI input, with IncludeFooters on, and
		/// when the input dialect writes transaction footers.
		/// </summary>
		private void HandleTransactionEnd(EdiSegment segment) {
			EdiDialect dialect = GetDialect();
			if (dialect.WritesTransactionFooter() && includeFooters && inputFormat == 0) {
				this.WriteSegment(segment, true);
			}
			this.writer.EndTransaction();
		}

		private void HandleLoopStart(string name) {
			this.writer.StartLoop(name);
		}

		private void HandleLoopEnd() {
			this.writer.EndLoop();
		}

		private void HandleSegment(EdiSegment segment) {
			this.WriteSegment(segment, false);
		}

		/// <summary>
		/// Writes one segment under its loop path and then its elements. A segment renamed to an
		/// empty name is skipped entirely, elements included.
		/// </summary>
		private void WriteSegment(EdiSegment segment, bool isFooter) {
			// A segment the schema did not recognize, and which carries a parse error, stops the
			// translation with that error.
			if (segment.Schema() == null && segment.ParseError() != null) {
				throw segment.ParseError();
			}
			string name = this.Rename(segment.Name());
			if (name == null || this.TextLength(name) != 0) {
				// For raw EDI input the path uses the original tag. When a rule renamed the
				// segment, both the new name and the original are passed, so the output can record
				// both.
				if (inputFormat == 0) {
					string path = BuildLoopPath(segment.Name());
					if (CompareNames(name, segment.Name()) == 0) {
						this.writer.WriteSegment(path, null, null, isFooter);
					}
					else {
						this.writer.WriteSegment(path, name, segment.Name(), isFooter);
					}
				}
				else {
					string path = BuildLoopPath(name);
					this.writer.WriteSegment(path, null, null, isFooter);
				}
				WriteElements(segment);
				this.writer.EndSegment();
			}
		}

		/// <summary>
		/// Elements renamed to "" are omitted. An exception while writing elements is passed on,
		/// so the translation fails instead of reporting success with elements missing.
		/// </summary>
		private void WriteElements(EdiSegment segment) {
			try {
				int count = segment.ElementCount();
				int index = 0;
				while (index < count) {
					EdiElement element = segment.Element(index);
					string name = this.Rename(element.Name());
					if (name == null || this.TextLength(name) != 0) {
						this.writer.WriteElement(element, name);
					}
					index++;
				}
			}
			catch (System.Exception) {
				throw;
			}
		}

		/// <summary>
		/// Writes the whole XSD: the interchange element with its header Meta and optional trailer,
		/// then the functional group type, then the transaction types. Collected element type
		/// definitions and data types come last. The scratch lists are cleared first, so each file
		/// is self-contained.
		/// </summary>
		private void BuildSchema(System.Text.StringBuilder builder, AttributeList transactions) {
			bool isX12 = componentType == 1;
			declaredTypes.Clear();
			typeDefinitions.Reset();
			dataTypes.Clear();
			builder.Append(
				"<?xml version=\"1.0\"?>\r\n<xs:schema attributeFormDefault=\"unqualified\" \r\n  elementFormDefault=\"qualified\"\r\n  xmlns:xs=\"http://www.w3.org/2001/XMLSchema\"\r\n  targetNamespace=\"" +
				xmlNamespace +
				"\"\r\n  xmlns=\"" +
				xmlNamespace +
				"\">\r\n"
			);
			builder.Append(
				"  <xs:element name=\"Interchange\">\r\n    <xs:complexType>\r\n      <xs:sequence>\r\n        <xs:element name=\"Meta\">\r\n          <xs:complexType>\r\n            <xs:sequence>\r\n"
			);
			string indent = "              ";
			SegmentSchema interchangeHeader;
			SegmentSchema groupHeader;
			// Only componentType 1 takes its headers from the X12 dialect (ISA and GS). Every
			// other type takes UNB and UNG from EDIFACT.
			if (isX12) {
				X12Dialect x12 = new X12Dialect();
				x12.SetExpandQualifierValues(this.ExpandQualifierValues());
				x12.SetStandardVersion(base.StandardVersion());
				interchangeHeader = x12.GetSegmentSchema("ISA");
				groupHeader = x12.GetSegmentSchema("GS");
			}
			else {
				EdifactDialect edifact = new EdifactDialect();
				edifact.SetExpandQualifierValues(this.ExpandQualifierValues());
				interchangeHeader = edifact.GetSegmentSchema("UNB");
				groupHeader = edifact.GetSegmentSchema("UNG");
			}
			int index = 0;
			while (index < interchangeHeader.ElementCount()) {
				ElementSchemaBase element = interchangeHeader.Element(index);
				if (element.ElementKind() == 1) {
					AppendSimpleElement(builder, indent, (ElementSchema)element, null);
				}
				else if (element.ElementKind() == 2) {
					this.AppendCompositeElement(builder, indent, (CompositeSchema)element, null);
				}
				index++;
			}
			builder.Append(
				"            </xs:sequence>\r\n          </xs:complexType>\r\n        </xs:element>\r\n        <xs:choice>\r\n          <xs:element name=\"FunctionalGroup\" type=\"functionalgroup\" minOccurs=\"0\" maxOccurs =\"unbounded\"></xs:element>\r\n          <xs:element name=\"TransactionSet\" type=\"transactionset\" minOccurs=\"0\" maxOccurs =\"unbounded\"></xs:element>\r\n        </xs:choice>\r\n"
			);
			EdiDialect dialect = this.writer.GetDialect();
			// With raw EDI input the writer's dialect is XML or JSON, so the trailer IDs come from
			// its inner EDI dialect.
			if (inputFormat == 0) {
				dialect = dialect.InnerDialect();
			}
			if (dialect != null) {
				SegmentSchema trailer = dialect.GetSegmentSchema(dialect.InterchangeTrailerId());
				// The trailer's occurrence limits are set to optional and single on the schema
				// object itself before it is emitted.
				if (trailer != null && includeFooters) {
					indent = "        ";
					trailer.SetMinOccurs(0);
					trailer.SetMaxOccurs(1);
					AppendSegmentElement(builder, indent, trailer);
				}
			}
			builder.Append(
				"      </xs:sequence> \r\n      <xs:attribute name=\"Delimiters\" type=\"xs:string\"/>\r\n    </xs:complexType>\r\n  </xs:element>\r\n  <xs:complexType name=\"functionalgroup\">\r\n    <xs:sequence>\r\n      <xs:element name=\"Meta\">\r\n        <xs:complexType>\r\n          <xs:sequence>\r\n"
			);
			indent = "            ";
			index = 0;
			while (index < groupHeader.ElementCount()) {
				ElementSchemaBase element = groupHeader.Element(index);
				if (element.ElementKind() == 1) {
					AppendSimpleElement(builder, indent, (ElementSchema)element, null);
				}
				else if (element.ElementKind() == 2) {
					this.AppendCompositeElement(builder, indent, (CompositeSchema)element, null);
				}
				index++;
			}
			builder.Append(
				"          </xs:sequence>\r\n        </xs:complexType>\r\n      </xs:element>\r\n      <xs:element name=\"TransactionSet\" type=\"transactionset\" minOccurs=\"0\" maxOccurs =\"unbounded\"></xs:element>\r\n"
			);
			if (dialect != null) {
				SegmentSchema trailer = dialect.GetSegmentSchema(dialect.GroupTrailerId());
				if (trailer != null && includeFooters) {
					indent = "      ";
					trailer.SetMinOccurs(0);
					trailer.SetMaxOccurs(1);
					AppendSegmentElement(builder, indent, trailer);
				}
			}
			builder.Append(
				"    </xs:sequence>\r\n  </xs:complexType>\r\n"
			);
			indent = "  ";
			// The transaction types fill typeDefinitions and dataTypes as a side effect, so both
			// must be appended after this call.
			AppendTransactionSetType(builder, indent, transactions);
			builder.Append(
				typeDefinitions.Text()
			);
			index = 0;
			while (index < dataTypes.Count) {
				DataTypeDefinition definition = (DataTypeDefinition)dataTypes[index];
				definition.WriteDefinition(builder, indent);
				index++;
			}
			builder.Append("</xs:schema>");
		}

		/// <summary>
		/// Declares the "transactionset" type as a choice when there are several transactions and
		/// as a sequence when there is one. Each transaction's type is named after its element name
		/// plus "-Type", and the types are then emitted in the same order.
		/// </summary>
		private void AppendTransactionSetType(System.Text.StringBuilder builder, string indent, AttributeList transactions) {
			AttributeList typeNames = new AttributeList();
			builder.Append(indent + "<xs:complexType name=\"transactionset\">\r\n");
			if (transactions.Count > 1) {
				builder.Append(indent + "  <xs:choice>\r\n");
			}
			else {
				builder.Append(indent + "  <xs:sequence>\r\n");
			}
			int index = 0;
			while (index < transactions.Count) {
				string elementName = XmlDialect.TransactionElementName((TransactionSchema)transactions[index]);
				string typeName = elementName + "-Type";
				builder.Append(
					indent + "    <xs:element name=\"" +
					elementName +
					"\" type=\"" +
					typeName +
					"\"/>\r\n"
				);
				typeNames.Add((object)typeName);
				index++;
			}
			if (transactions.Count > 1) {
				builder.Append(indent + "  </xs:choice>\r\n");
			}
			else {
				builder.Append(indent + "  </xs:sequence>\r\n");
			}
			builder.Append(indent + "</xs:complexType>\r\n");
			index = 0;
			while (index < transactions.Count) {
				AppendTransactionType(builder, indent, (TransactionSchema)transactions[index], (string)typeNames[index]);
				index++;
			}
		}

		/// <summary>
		/// Child 0 of the transaction is its header segment and becomes the Meta element. The
		/// remaining children become loops and segments, starting at index 1.
		/// </summary>
		private void AppendTransactionType(System.Text.StringBuilder builder, string indent, TransactionSchema transaction, string typeName) {
			builder.Append(indent + "<xs:complexType name=\"" + typeName + "\">\r\n");
			builder.Append(indent + "  <xs:sequence>\r\n");
			builder.Append(indent + "    <xs:element name=\"Meta\" minOccurs=\"1\" maxOccurs=\"1\">\r\n");
			builder.Append(indent + "      <xs:complexType>\r\n");
			builder.Append(indent + "        <xs:sequence>\r\n");
			string childIndent = indent + "          ";
			SegmentSchema header = (SegmentSchema)transaction.Child(0);
			int index = 0;
			while (index < header.ElementCount()) {
				ElementSchemaBase element = header.Element(index);
				if (element.ElementKind() == 1) {
					AppendSimpleElement(builder, childIndent, (ElementSchema)element, null);
				}
				else if (element.ElementKind() == 2) {
					this.AppendCompositeElement(builder, childIndent, (CompositeSchema)element, null);
				}
				index++;
			}
			builder.Append(indent + "        </xs:sequence>\r\n");
			builder.Append(indent + "      </xs:complexType>\r\n");
			builder.Append(indent + "    </xs:element>\r\n");
			childIndent = indent + "    ";
			EdiDialect dialect = this.writer.GetDialect();
			if (inputFormat == 0) {
				dialect = dialect.InnerDialect();
			}
			int childCount = ((SchemaNode)transaction).ChildCount();
			// With IncludeFooters off, the last child is left out when its tag matches the
			// dialect's transaction trailer ID.
			if (!includeFooters && dialect != null && dialect.TransactionTrailerId().Equals(transaction.Child(childCount - 1).Tag())) {
				childCount--;
			}
			index = 1;
			while (index < childCount) {
				SchemaNode child = transaction.Child(index);
				if (child.NodeKind() == 2) {
					this.AppendLoopElement(builder, childIndent, (LoopSchema)child);
				}
				else if (child.NodeKind() == 1) {
					AppendSegmentElement(builder, childIndent, (SegmentSchema)child);
				}
				index++;
			}
			builder.Append(indent + "  </xs:sequence>\r\n");
			builder.Append(indent + "  <xs:attribute name=\"type\" type=\"xs:string\" fixed=\"TransactionSet\"/>\r\n");
			builder.Append(indent + "</xs:complexType>\r\n");
		}

		/// <summary>
		/// A loop marked as excluded is left out together with all of its children.
		/// </summary>
		private void AppendLoopElement(System.Text.StringBuilder builder, string indent, LoopSchema loop) {
			string childIndent;
			if (!loop.IsExcluded()) {
				builder.Append(
					indent +
					"<xs:element name=\"" +
					loop.Name() +
					"\" minOccurs=\"" +
					loop.MinOccurs() +
					"\" maxOccurs=\"" +
					MaxOccursText(loop) +
					"\">\r\n"
				);
				builder.Append(indent + "  <xs:complexType>\r\n");
				builder.Append(indent + "    <xs:sequence>\r\n");
				childIndent = indent + "      ";
				int index = 0;
				while (index < loop.ChildCount()) {
					SchemaNode child = loop.Child(index);
					if (child.NodeKind() == 2) {
						this.AppendLoopElement(builder, childIndent, (LoopSchema)child);
					}
					else if (child.NodeKind() == 1) {
						AppendSegmentElement(builder, childIndent, (SegmentSchema)child);
					}
					index++;
				}
				builder.Append(indent + "    </xs:sequence>\r\n");
				builder.Append(indent + "    <xs:attribute name=\"type\" type=\"xs:string\" fixed=\"Loop\"/>\r\n");
				builder.Append(indent + "  </xs:complexType>\r\n");
				builder.Append(indent + "</xs:element>\r\n");
			}
		}

		/// <summary>
		/// A maximum of -1 means no limit and becomes "unbounded"; for example, 5 stays "5".
		/// </summary>
		private string MaxOccursText(SchemaNode node) {
			string text;
			if (node.MaxOccurs() == -1) {
				text = "unbounded";
			}
			else {
				text = string.Concat(node.MaxOccurs());
			}
			return text;
		}

		private string ElementMaxOccursText(ElementSchemaBase element) {
			string text;
			if (element.MaxOccurs() == -1) {
				text = "unbounded";
			}
			else {
				text = string.Concat(element.MaxOccurs());
			}
			return text;
		}

		/// <summary>
		/// Nillable is declared only when the element is marked nillable and also requires at least
		/// one character.
		/// </summary>
		private string NillableAttribute(ElementSchema element) {
			string text;
			if (element.IsNillable() && element.MinLength() > 0) {
				text = "nillable=\"true\"";
			}
			else {
				text = "";
			}
			return text;
		}

		/// <summary>
		/// Skips excluded segments and segments renamed to an empty name. Element names that repeat
		/// are declared once; when a repeat was dropped, the elements are wrapped in an unbounded
		/// choice so repeated occurrences still validate.
		/// </summary>
		private void AppendSegmentElement(System.Text.StringBuilder builder, string indent, SegmentSchema segment) {
			string name;
			if (segment.IsExcluded()) {
				return;
			}
			name = this.Rename(segment.Tag());
			if (name != null && this.TextLength(name) == 0) {
				return;
			}
			builder.Append(
				indent +
				"<xs:element name=\"" +
				name +
				"\" minOccurs=\"" +
				segment.MinOccurs() +
				"\" maxOccurs=\"" +
				MaxOccursText(segment) +
				"\">\r\n"
			);
			builder.Append(indent + "  <xs:complexType>\r\n");
			builder.Append(indent + "    <xs:sequence>\r\n");
			string childIndent = indent + "      ";
			System.Text.StringBuilder elements = new System.Text.StringBuilder();
			System.Collections.ArrayList seen = new System.Collections.ArrayList();
			string[] elementName = new string[1];
			int index = 0;
			while (index < segment.ElementCount()) {
				ElementSchemaBase element = segment.Element(index);
				System.Text.StringBuilder elementText = new System.Text.StringBuilder();
				if (element.ElementKind() == 1) {
					AppendSimpleElement(elementText, childIndent, (ElementSchema)element, elementName);
				}
				else if (element.ElementKind() == 2) {
					this.AppendCompositeElement(elementText, childIndent, (CompositeSchema)element, elementName);
				}
				// Elements with no name record their index, so they count as seen without
				// triggering the choice. For elements named A, B and A, seen holds A and B; its
				// count of 2 is below 3, so the choice is added.
				if (elementName[0] == null || elementName[0].Length <= 0) {
					seen.Add((object)index);
				}
				else if (seen.IndexOf((object)elementName[0]) < 0) {
					elements.Append((object)elementText);
					seen.Add((object)elementName[0]);
				}
				index++;
			}
			if (seen.Count < segment.ElementCount()) {
				builder.Append(indent + "      <xs:choice maxOccurs=\"unbounded\">\r\n");
			}
			builder.Append((object)elements);
			if (seen.Count < segment.ElementCount()) {
				builder.Append(indent + "      </xs:choice>\r\n");
			}
			builder.Append(indent + "    </xs:sequence>\r\n");
			builder.Append(indent + "    <xs:attribute name=\"type\" type=\"xs:string\" fixed=\"Segment\" use=\"required\"/>\r\n");
			// A renamed segment gets a fixed SegmentName attribute carrying its original tag.
			if (CompareNames(name, segment.Tag()) != 0) {
				builder.Append(indent + "    <xs:attribute name=\"SegmentName\" type=\"xs:string\" fixed=\"" + segment.Tag() + "\" use=\"required\"/>\r\n");
			}
			builder.Append(indent + "    <xs:attribute name=\"desc\" type=\"xs:string\"/>\r\n");
			builder.Append(indent + "  </xs:complexType>\r\n");
			builder.Append(indent + "</xs:element>\r\n");
		}

		/// <summary>
		/// Uses the schema ID when UseSchemaId is on and an ID exists, and the element name
		/// otherwise. The result is renamed and made a valid XML name, and the caller receives it,
		/// even when empty, for de-duplication. The element reference is always written; its type
		/// definition is written once per name.
		/// </summary>
		private void AppendSimpleElement(System.Text.StringBuilder builder, string indent, ElementSchema element, string[] elementName) {
			string name = StringHelper.ToXmlName(this.Rename(useSchemaId && this.TextLength(element.Id()) > 0 ? element.Id() : element.Name()));
			if (elementName != null && elementName.Length > 0) {
				elementName[0] = name;
			}
			if (name.Length <= 0) {
				return;
			}
			builder.Append(
				indent +
				"<xs:element name=\"" +
				name +
				"\" type=\"" +
				name +
				"\" minOccurs=\"" +
				element.MinOccurs() +
				"\" maxOccurs=\"" +
				ElementMaxOccursText(element) +
				"\" " +
				NillableAttribute(element) +
				"/>\r\n"
			);
			if (declaredTypes.IndexOf((object)name) >= 0) {
				return;
			}
			string definition;
			// With ExpandQualifierValues on, an element that has a code list gets a mixed type
			// with a Code child and a Value child instead of simple content.
			if (this.ExpandQualifierValues() && element.HasCodeList()) {
				definition = "  <xs:complexType name=\"" +
					name +
					"\" mixed=\"true\">\r\n    <xs:sequence>\r\n      <xs:element name=\"Code\" type=\"" +
					DataTypeName(element) +
					"\" minOccurs=\"0\" maxOccurs=\"1\" />\r\n      <xs:element name=\"Value\" type=\"xs:string\" minOccurs=\"0\" maxOccurs=\"1\" />\r\n    </xs:sequence>\r\n    <xs:attribute name=\"desc\" type=\"xs:string\"/>\r\n  </xs:complexType>\r\n";
			}
			else {
				definition = "  <xs:complexType name=\"" +
					name +
					"\">\r\n    <xs:simpleContent>\r\n      <xs:extension base=\"" +
					DataTypeName(element) +
					"\">\r\n        <xs:attribute name=\"desc\" type=\"xs:string\"/>\r\n      </xs:extension>\r\n    </xs:simpleContent>\r\n  </xs:complexType>\r\n";
			}
			declaredTypes.Add((object)name);
			typeDefinitions.Append(definition);
		}

		/// <summary>
		/// Same naming and de-duplication as segments, one level down. Components go into the
		/// shared typeDefinitions with a fixed indent, because that text is later placed at the top
		/// level of the schema.
		/// </summary>
		private void AppendCompositeElement(System.Text.StringBuilder builder, string indent, CompositeSchema composite, string[] elementName) {
			string name = StringHelper.ToXmlName(this.Rename(useSchemaId && this.TextLength(composite.Id()) > 0 ? composite.Id() : ((ElementSchemaBase)composite).Name()));
			if (elementName != null && elementName.Length > 0) {
				elementName[0] = name;
			}
			if (name.Length <= 0) {
				return;
			}
			builder.Append(
				indent +
				"<xs:element name=\"" +
				name +
				"\" type=\"" +
				name +
				"\" minOccurs=\"" +
				composite.MinOccurs() +
				"\" maxOccurs=\"" +
				ElementMaxOccursText(composite) +
				"\" />\r\n"
			);
			if (declaredTypes.IndexOf((object)name) >= 0) {
				return;
			}
			System.Text.StringBuilder components = new System.Text.StringBuilder();
			System.Collections.ArrayList seen = new System.Collections.ArrayList();
			string[] componentName = new string[1];
			int index = 0;
			while (index < composite.ComponentCount()) {
				ElementSchemaBase component = composite.Component(index);
				System.Text.StringBuilder componentText = new System.Text.StringBuilder();
				if (component.IsComposite()) {
					// Nested composites recurse first, so their type definitions come before the
					// parent's in typeDefinitions.
					this.AppendCompositeElement(componentText, "      ", (CompositeSchema)component, componentName);
				}
				else {
					AppendSimpleElement(componentText, "      ", (ElementSchema)component, componentName);
				}
				if (componentName[0] == null || componentName[0].Length <= 0) {
					seen.Add((object)index);
				}
				else if (seen.IndexOf((object)componentName[0]) < 0) {
					components.Append((object)componentText);
					seen.Add((object)componentName[0]);
				}
				index++;
			}
			typeDefinitions.Append("  <xs:complexType name=\"");
			typeDefinitions.Append(name);
			typeDefinitions.Append("\">\r\n");
			typeDefinitions.Append("    <xs:sequence>\r\n");
			if (seen.Count < composite.ComponentCount()) {
				typeDefinitions.Append("      <xs:choice maxOccurs=\"unbounded\">\r\n");
			}
			typeDefinitions.Append(components.ToString());
			if (seen.Count < composite.ComponentCount()) {
				typeDefinitions.Append("      </xs:choice>\r\n");
			}
			typeDefinitions.Append("    </xs:sequence>\r\n");
			typeDefinitions.Append("    <xs:attribute name=\"");
			typeDefinitions.Append("type");
			typeDefinitions.Append("\" type=\"xs:string\" fixed=\"");
			typeDefinitions.Append("Composite");
			typeDefinitions.Append("\"/>\r\n");
			typeDefinitions.Append("    <xs:attribute name=\"");
			typeDefinitions.Append("desc");
			typeDefinitions.Append("\" type=\"xs:string\"/>\r\n");
			typeDefinitions.Append("  </xs:complexType>\r\n");
			// The name is recorded only after the full definition has been written. A composite
			// whose name already appears in declaredTypes skips its definition at the check above.
			declaredTypes.Add((object)name);
		}

		/// <summary>
		/// Elements without length limits that need their own type use xs:string. Other definitions
		/// are registered once in dataTypes; when a matching one already exists, the new
		/// definition's type name is returned without registering it again.
		/// </summary>
		private string DataTypeName(ElementSchema element) {
			DataTypeDefinition definition = new DataTypeDefinition(element.MinLength(), element.MaxLength());
			int index;
			string typeName;
			if (!definition.IsPlainString()) {
				index = 0;
				while (index < dataTypes.Count) {
					if (definition.Matches((DataTypeDefinition)dataTypes[index])) {
						return definition.TypeName();
					}
					index++;
				}
				dataTypes.Add((object)definition);
				typeName = definition.TypeName();
			}
			else {
				typeName = "xs:string";
			}
			return typeName;
		}

		/// <summary>
		/// Builds a sample XML instance of the last transaction in the loaded schema, wrapped in an
		/// interchange, with an optional functional group and Meta blocks. Element text comes from
		/// SampleValue, and known placeholders are then replaced with real IDs, counts and
		/// versions.
		/// </summary>
		private string GenerateXmlEdi() {
			SchemaRoot schema = GetSchema();
			AttributeList transactions = schema.Transactions();
			if (transactions.Count == 0) {
				throw new AuthMechanismException(1005, "No schema.");
			}
			TransactionSchema transaction = (TransactionSchema)transactions[transactions.Count - 1];
			EdiDialect dialect = GetDialect();
			dialect.SetExpandQualifierValues(expandQualifierValues);
			SegmentSchema interchangeHeader = dialect.GetSegmentSchema(dialect.InterchangeHeaderId());
			SegmentSchema groupHeader = dialect.GetSegmentSchema(dialect.GroupHeaderId());
			System.Text.StringBuilder builder = new System.Text.StringBuilder();
			string indent = "  ";
			string newLine = "\r\n";
			builder.Append("<?xml version=\"1.0\" encoding=\"utf-8\"?>");
			builder.Append(newLine);
			builder.Append("<Interchange Delimiters=\"Delimiters1\" xmlns=\"" + xmlNamespace + "\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\">");
			builder.Append(newLine);
			if (includeMeta && dialect.WritesInterchangeMeta()) {
				builder.Append(indent);
				builder.Append("<Meta>");
				builder.Append(newLine);
				AppendSampleSegment(builder, indent + indent, indent, newLine, interchangeHeader, true);
				builder.Append(indent);
				builder.Append("</Meta>");
				builder.Append(newLine);
			}
			if (alwaysOutputFunctionalGroup) {
				builder.Append(indent);
				builder.Append("<FunctionalGroup>");
				builder.Append(newLine);
				if (includeMeta) {
					builder.Append(indent + indent);
					builder.Append("<Meta>");
					builder.Append(newLine);
					AppendSampleSegment(builder, indent + indent + indent, indent, newLine, groupHeader, true);
					builder.Append(indent + indent);
					builder.Append("</Meta>");
					builder.Append(newLine);
				}
			}
			builder.Append(indent + indent);
			builder.Append("<TransactionSet>");
			builder.Append(newLine);
			AppendSampleTransaction(builder, indent + indent + indent, indent, newLine, transaction);
			builder.Append(indent + indent);
			builder.Append("</TransactionSet>");
			builder.Append(newLine);
			if (alwaysOutputFunctionalGroup) {
				builder.Append(indent);
				builder.Append("</FunctionalGroup>");
				builder.Append(newLine);
			}
			builder.Append("</Interchange>");
			// A replacement happens only when the placeholder text matches exactly, which depends
			// on the minimum and maximum lengths in the schema. The second branch covers the same
			// fields when they are written under their schema IDs.
			if (builder.ToString().IndexOf("ST01", System.StringComparison.Ordinal) > 0) {
				ReplaceAll(builder, "xxx</ST01>", transaction.TransactionId() + "</ST01>");
				ReplaceAll(builder, "xxxxXXXXX</ST02>", "0001</ST02>");
				ReplaceAll(builder, "xxxxXXXXX</SE02>", "0001</SE02>");
				ReplaceAll(builder, "xxxxx</ISA12>", transaction.Version() + "</ISA12>");
				ReplaceAll(builder, "xXXXXXXXXXXX</GS08>", transaction.Version() + "0</GS08>");
			}
			else if (builder.ToString().IndexOf("</_143>", System.StringComparison.Ordinal) > 0) {
				ReplaceAll(builder, "xxx</_143>", transaction.TransactionId() + "</_143>");
				ReplaceAll(builder, "xxxxXXXXX</_329>", "0001</_329>");
				ReplaceAll(builder, "xxxxx</ISA12>", transaction.Version() + "</ISA12>");
				ReplaceAll(builder, "xXXXXXXXXXXX</GS08>", transaction.Version() + "0</GS08>");
			}
			if (builder.ToString().IndexOf("UNH", System.StringComparison.Ordinal) > 0) {
				ReplaceAll(builder, "XXXXXXXXXXXXXX</UNH1>", "1</UNH1>");
				ReplaceAll(builder, "XXXXXXXXXXXXXX</UNT2>", "1</UNT2>");
				ReplaceAll(builder, "XXXXXX</UNH2.1>", transaction.TransactionId() + "</UNH2.1>");
				// The version is split after its first character: a version "D96A" puts "D" in
				// UNH2.2 and "96A" in UNH2.3.
				ReplaceAll(builder, "XXX</UNH2.2>", string.Concat(transaction.Version()[0], "</UNH2.2>"));
				ReplaceAll(builder, "XXX</UNH2.3>", CryptoUtil.SubstringFrom(transaction.Version(), 1) + "</UNH2.3>");
			}
			else if (builder.ToString().IndexOf("</_0062>", System.StringComparison.Ordinal) > 0) {
				ReplaceAll(builder, "XXXXXXXXXXXXXX</_0062>", "1</_0062>");
				ReplaceAll(builder, "XXXXXX</_0065>", transaction.TransactionId() + "</_0065>");
				ReplaceAll(builder, "XXX</_0052>", string.Concat(transaction.Version()[0], "</_0052>"));
				ReplaceAll(builder, "XXX</_0054>", CryptoUtil.SubstringFrom(transaction.Version(), 1) + "</_0054>");
			}
			string result;
			result = builder.ToString();
			return result;
		}

		/// <summary>
		/// Reads a value from the current segment using "element,repetition,component,subcomponent"
		/// with zero-based parts, one to four of them. For example, "1,0,2" returns component 2 of
		/// the first repetition of element 1. Any index out of range, and a missing segment, return
		/// null.
		/// </summary>
		private string GetFieldValue(string path) {
			EdiSegment segment = currentSegment;
			if (segment == null || segment.ElementCount() <= 0) {
				return null;
			}
			string[] parts = CryptoUtil.Split(path, ",", true);
			if (parts.Length <= 0 || parts.Length > 4) {
				return null;
			}
			int index = CryptoUtil.ParseInt(parts[0]);
			if (index < 0 || index >= segment.ElementCount()) {
				return null;
			}
			EdiElement element = segment.Element(index);
			if (parts.Length == 1) {
				return element.Value();
			}
			index = CryptoUtil.ParseInt(parts[1]);
			// Repetition 0 is always accepted, even when the element reports no repetitions, so
			// plain elements can be addressed with 0.
			if (index < 0 || index > 0 && index >= element.RepetitionCount()) {
				return null;
			}
			// Selecting the repetition changes the element's state, so later reads of this element
			// see the repetition chosen here.
			element.SelectRepetition(index);
			if (parts.Length == 2) {
				return element.Value();
			}
			index = CryptoUtil.ParseInt(parts[2]);
			if (index < 0 || index >= element.ComponentCount()) {
				return null;
			}
			EdiCompositeValue component = element.Component(index);
			if (parts.Length == 3) {
				return component.Value();
			}
			index = CryptoUtil.ParseInt(parts[3]);
			if (index < 0 || index >= component.SubComponentCount()) {
				return null;
			}
			return component.SubComponent(index);
		}

		/// <summary>
		/// Writes the transaction's header as Meta and then samples each child from index 1 on,
		/// with the same indentation scheme as the rest of the sample.
		/// </summary>
		private void AppendSampleTransaction(System.Text.StringBuilder builder, string indent, string indentStep, string newLine, TransactionSchema transaction) {
			builder.Append(indent);
			builder.Append(
				"<" +
				XmlDialect.TransactionElementName(transaction) +
				" " +
				TypeAttribute("TransactionSet") +
				">"
			);
			builder.Append(newLine);
			SegmentSchema header = (SegmentSchema)transaction.Child(0);
			builder.Append(indent + indentStep);
			builder.Append("<Meta>");
			builder.Append(newLine);
			AppendSampleSegment(builder, indent + indentStep + indentStep, indentStep, newLine, header, true);
			builder.Append(indent + indentStep);
			builder.Append("</Meta>");
			builder.Append(newLine);
			int index = 1;
			while (index < ((SchemaNode)transaction).ChildCount()) {
				SchemaNode child = transaction.Child(index);
				// For a child of kind 3, only its first child is sampled.
				if (child.NodeKind() == 3 && child.ChildCount() > 0) {
					child = child.Child(0);
				}
				if (child.NodeKind() == 2) {
					AppendSampleLoop(builder, indent + indentStep, indentStep, newLine, (LoopSchema)child);
				}
				else if (child.NodeKind() == 1) {
					AppendSampleSegment(builder, indent + indentStep, indentStep, newLine, (SegmentSchema)child, false);
				}
				index++;
			}
			builder.Append(indent);
			builder.Append(
				"</" +
				XmlDialect.TransactionElementName(transaction) +
				">"
			);
			builder.Append(newLine);
		}

		private void AppendSampleLoop(System.Text.StringBuilder builder, string indent, string indentStep, string newLine, LoopSchema loop) {
			int index;
			if (!loop.IsExcluded()) {
				builder.Append(indent);
				builder.Append(
					"<" +
					loop.Name() +
					" " +
					TypeAttribute("Loop") +
					">"
				);
				builder.Append(newLine);
				index = 0;
				while (index < loop.ChildCount()) {
					SchemaNode child = loop.Child(index);
					if (child.NodeKind() == 3 && child.ChildCount() > 0) {
						child = child.Child(0);
					}
					if (child.NodeKind() == 2) {
						AppendSampleLoop(builder, indent + indentStep, indentStep, newLine, (LoopSchema)child);
					}
					else if (child.NodeKind() == 1) {
						AppendSampleSegment(builder, indent + indentStep, indentStep, newLine, (SegmentSchema)child, false);
					}
					index++;
				}
				builder.Append(indent);
				builder.Append(
					"</" +
					loop.Name() +
					">"
				);
				builder.Append(newLine);
			}
		}

		/// <summary>
		/// With IncludeFooters off, trailer segments are skipped. With metaOnly set, the elements
		/// are written without the segment's own element around them, as the Meta blocks require.
		/// </summary>
		private void AppendSampleSegment(System.Text.StringBuilder builder, string indent, string indentStep, string newLine, SegmentSchema segment, bool metaOnly) {
			string elementIndent;
			int index;
			if (includeFooters || !GetDialect().IsTrailerSegment(segment.Name())) {
				elementIndent = metaOnly ? indent : indent + indentStep;
				if (!metaOnly) {
					builder.Append(indent);
					builder.Append(
						"<" +
						segment.Tag() +
						" " +
						TypeAttribute("Segment") +
						">"
					);
					builder.Append(newLine);
				}
				index = 0;
				while (index < segment.ElementCount()) {
					ElementSchemaBase element = segment.Element(index);
					if (element.ElementKind() == 1) {
						AppendSampleElement(builder, elementIndent, indentStep, newLine, (ElementSchema)element);
					}
					else if (element.ElementKind() == 2) {
						AppendSampleComposite(builder, elementIndent, indentStep, newLine, (CompositeSchema)element);
					}
					index++;
				}
				if (!metaOnly) {
					builder.Append(indent);
					builder.Append(
						"</" +
						segment.Tag() +
						">"
					);
					builder.Append(newLine);
				}
			}
		}

		private void AppendSampleElement(System.Text.StringBuilder builder, string indent, string indentStep, string newLine, ElementSchema element) {
			string name = StringHelper.ToXmlName(this.Rename(useSchemaId && this.TextLength(element.Id()) > 0 ? element.Id() : element.Name()));
			string value;
			bool writeNil;
			if (name.Length == 0) {
				return;
			}
			value = SampleValue(element);
			// xsi:nil="false" is added only when null attributes are requested, the element is
			// nillable, and the sample value is not empty.
			writeNil = includeNullAttr && NillableAttribute(element).Length > 0;
			if (value.Length > 0) {
				builder.Append(indent);
				builder.Append(
					"<" +
					name +
					(base.DescriptionStyle() == 0 ? " desc=\"\"" : "") +
					(writeNil ? " xsi:nil=\"false\"" : "") +
					">"
				);
				builder.Append(value);
				builder.Append(
					"</" +
					name +
					">"
				);
			}
			else {
				builder.Append(indent);
				builder.Append(
					"<" +
					name +
					(base.DescriptionStyle() == 0 ? " desc=\"\"" : "") +
					"/>"
				);
			}
			builder.Append(newLine);
		}

		private void AppendSampleComposite(System.Text.StringBuilder builder, string indent, string indentStep, string newLine, CompositeSchema composite) {
			string name = StringHelper.ToXmlName(this.Rename(useSchemaId && this.TextLength(composite.Id()) > 0 ? composite.Id() : ((ElementSchemaBase)composite).Name()));
			int index;
			ElementSchemaBase component;
			if (name.Length == 0) {
				return;
			}
			builder.Append(indent);
			builder.Append(
				"<" +
				name +
				" " +
				TypeAttribute("Composite") +
				(base.DescriptionStyle() == 0 ? " desc=\"\"" : "") +
				">"
			);
			builder.Append(newLine);
			index = 0;
			while (index < composite.ComponentCount()) {
				component = composite.Component(index);
				if (component.IsComposite()) {
					AppendSampleComposite(builder, indent + indentStep, indentStep, newLine, (CompositeSchema)component);
				}
				else {
					AppendSampleElement(builder, indent + indentStep, indentStep, newLine, (ElementSchema)component);
				}
				index++;
			}
			builder.Append(indent);
			builder.Append(
				"</" +
				name +
				">"
			);
			builder.Append(newLine);
		}

		private string TypeAttribute(string type) {
			return "type=\"" + type + "\"";
		}

		/// <summary>
		/// Builds one "x" per required character and one "X" per optional character: minimum 2 and
		/// maximum 5 give "xxXXX". When the optional part is 128 or more, it is shortened to
		/// sixteen X characters followed by the count in parentheses. With ExpandQualifierValues
		/// on, an element with a code list wraps the sample in Code and Value elements.
		/// </summary>
		private string SampleValue(ElementSchema element) {
			System.Text.StringBuilder sample = new System.Text.StringBuilder();
			int index = 0;
			while (index < element.MinLength()) {
				sample.Append("x");
				index++;
			}
			if (element.MaxLength() - element.MinLength() < 128) {
				index = element.MinLength();
				while (index < element.MaxLength()) {
					sample.Append("X");
					index++;
				}
			}
			else {
				sample.Append("XXXXXXXXXXXXXXXX....(").Append(element.MaxLength() - element.MinLength()).Append(")");
			}
			string result;
			if (expandQualifierValues && element.HasCodeList()) {
				result = "<Code>" +
					sample.ToString() +
					"</Code><Value/>";
			}
			else {
				result = sample.ToString();
			}
			return result;
		}

		private static void ReplaceAll(System.Text.StringBuilder builder, string oldValue, string newValue) {
			builder.Replace(oldValue, newValue);
		}

		/// <summary>
		/// Marks the interchange as open, and copies the EDIFACT syntax identifier from whichever
		/// side is EDIFACT to the XML or JSON dialect on the other side. It also saves the parsed
		/// delimiters for querying, raises the start event, and then writes the header.
		/// </summary>
		public void OnInterchangeStart(EdiSegment segment) {
			currentSegment = segment;
			openStructures |= 1;
			EdiDialect outputDialect = this.writer.GetDialect();
			EdiDialect inputDialect = GetDialect();
			if (inputDialect.DialectType() == 1) {
				EdifactDialect edifact = (EdifactDialect)inputDialect;
				if (outputDialect.DialectType() == 2) {
					XmlDialect xmlDialect = (XmlDialect)outputDialect;
					xmlDialect.SetSyntaxIdentifier(edifact.SyntaxIdentifier());
				}
				else if (outputDialect.DialectType() == 6) {
					JsonDialect jsonDialect = (JsonDialect)outputDialect;
					jsonDialect.SetSyntaxIdentifier(edifact.SyntaxIdentifier());
				}
			}
			else if (outputDialect.DialectType() == 1) {
				EdifactDialect edifact = (EdifactDialect)outputDialect;
				if (inputDialect.DialectType() == 2) {
					XmlDialect xmlDialect = (XmlDialect)inputDialect;
					edifact.SetSyntaxIdentifier(xmlDialect.SyntaxIdentifier());
				}
				else if (inputDialect.DialectType() == 6) {
					JsonDialect jsonDialect = (JsonDialect)inputDialect;
					edifact.SetSyntaxIdentifier(jsonDialect.SyntaxIdentifier());
				}
			}
			parsedDelimiters.CopyFrom(parser.ParsedDelimiters());
			string controlNumber = inputDialect.GetInterchangeControlNumber(segment);
			// The sink's start-of-interchange event comes before the writer gets the header.
			OnElementStart(segment.Tag(), controlNumber, parser.PendingText());
			HandleInterchangeStart(segment);
		}

		/// <summary>
		/// When a functional group was opened automatically and is still open, it is closed first,
		/// with empty trailer values. Clearing bit 2 (and bit 1 below) uses masks -3 and -2, which
		/// keep every other bit.
		/// </summary>
		public void OnInterchangeEnd(EdiSegment segment) {
			EdiDialect dialect = GetDialect();
			if (alwaysOutputFunctionalGroup && (openStructures & 2) != 0) {
				openStructures &= -3;
				OnGroupEnded(dialect.GroupTrailerId(), "", 0, "");
				this.writer.SetGroupOpen(false);
			}
			currentSegment = segment;
			openStructures &= -2;
			string controlNumber = "";
			// A missing trailer control number is reported as error 10, and processing continues
			// with an empty number.
			try {
				controlNumber = dialect.GetTrailerControlNumber(segment);
			}
			catch (AuthMechanismException) {
				ReportError(10, "IX End Control Number is missing.", segment.SegmentIndex(), segment.Tag(), "000", "8", "1", segment.ElementCount() + 1, segment.PositionOf(segment.ElementCount() + 1), segment.LengthOf(segment.ElementCount() + 1));
			}
			this.OnInterchangeEvent(segment.Tag(), controlNumber, parser.PendingText());
			HandleInterchangeEnd(segment);
		}

		/// <summary>
		/// Marks the group as open and raises the start-of-group event through OnElementEnd, then
		/// writes the header elements.
		/// </summary>
		public void OnGroupStart(EdiSegment segment) {
			currentSegment = segment;
			openStructures |= 2;
			EdiDialect dialect = GetDialect();
			string controlNumber = dialect.GetGroupControlNumber(segment);
			OnElementEnd(segment.Tag(), controlNumber, parser.PendingText());
			HandleGroupStart(segment);
		}

		/// <summary>
		/// Clears the group bit with mask -3 before raising the end event. The event carries the
		/// trailer's count from ReadCount.
		/// </summary>
		public void OnGroupEnd(EdiSegment segment) {
			currentSegment = segment;
			openStructures &= -3;
			EdiDialect dialect = GetDialect();
			string controlNumber = "";
			try {
				controlNumber = dialect.GetTrailerControlNumber(segment);
			}
			catch (AuthMechanismException) {
				ReportError(10, "GS End Control Number is missing.", segment.SegmentIndex(), segment.Tag(), "000", "8", "1", segment.ElementCount() + 1, segment.PositionOf(segment.ElementCount() + 1), segment.LengthOf(segment.ElementCount() + 1));
			}
			OnGroupEnded(segment.Tag(), controlNumber, this.ReadCount(segment), parser.PendingText());
			HandleGroupEnd(segment);
		}

		/// <summary>
		/// With AlwaysOutputFunctionalGroup on and no group open, a group is started here with no
		/// header data and marked open in the writer; OnInterchangeEnd closes it later.
		/// </summary>
		public void OnTransactionStart(EdiSegment segment) {
			EdiDialect dialect = GetDialect();
			if (alwaysOutputFunctionalGroup && (openStructures & 2) == 0) {
				openStructures |= 2;
				OnElementEnd(dialect.GroupHeaderId(), "", "");
				this.writer.SetGroupOpen(true);
			}
			currentSegment = segment;
			openStructures |= 4;
			// For a UNH header, the writer's standard version is cleared and then taken from the
			// fourth component of the second element, when both exist.
			if ("UNH".Equals(segment.Tag())) {
				this.writer.SetStandardVersion("");
				if (segment.ElementCount() >= 2) {
					EdiElement element = segment.Element(1);
					if (element.ComponentCount() >= 4) {
						EdiCompositeValue component = element.Component(3);
						this.writer.SetStandardVersion(component.Value());
					}
				}
			}
			string controlNumber = dialect.GetControlNumber(segment);
			string transactionCode = dialect.GetTransactionCode(segment);
			OnSegmentData(segment.Tag(), controlNumber, transactionCode, parser.PendingText());
			HandleTransactionStart(segment);
		}

		/// <summary>
		/// Clears the transaction bit with mask -5. A missing trailer control number is reported
		/// the same way as for groups and interchanges.
		/// </summary>
		public void OnTransactionEnd(EdiSegment segment) {
			currentSegment = segment;
			openStructures &= -5;
			EdiDialect dialect = GetDialect();
			string controlNumber = "";
			try {
				controlNumber = dialect.GetTrailerControlNumber(segment);
			}
			catch (AuthMechanismException) {
				ReportError(10, "TX End Control Number is missing.", segment.SegmentIndex(), segment.Tag(), "000", "8", "1", segment.ElementCount() + 1, segment.PositionOf(segment.ElementCount() + 1), segment.LengthOf(segment.ElementCount() + 1));
			}
			OnTransactionEnded(segment.Tag(), controlNumber, this.ReadCount(segment), parser.PendingText());
			HandleTransactionEnd(segment);
		}

		/// <summary>
		/// The name is pushed only after the writer starts the loop, so the loop path used for
		/// segments inside includes this loop.
		/// </summary>
		public void OnLoopStart(string name) {
			OnLoopEntered(name);
			HandleLoopStart(name);
			loopPath.Add((object)name);
		}

		/// <summary>
		/// Pops the innermost loop after the writer has closed it, which keeps loopPath in step
		/// with the parser's nesting.
		/// </summary>
		public void OnLoopEnd() {
			NotifyLoopEnd();
			this.HandleLoopEnd();
			loopPath.RemoveAt(loopPath.Count - 1);
		}

		/// <summary>
		/// The event is raised before the segment is written. Renaming affects only the writer, not
		/// what the sink receives.
		/// </summary>
		public void OnSegmentEnd(EdiSegment segment) {
			currentSegment = segment;
			OnSegmentEvent(segment.Tag(), segment.Name(), segment.Text(), parser.PendingText());
			HandleSegment(segment);
		}

		public void OnUnhandledText(string text) {
		}

		public void OnStructureEnd(EdiSegment segment) {
		}

		/// <summary>
		/// When no schema is found for the transaction ID, a warning goes to the sink, and the
		/// lookup is tried once more after the sink returns. The result, which may be null, is
		/// given to the parser.
		/// </summary>
		public void ApplyComponentNames(EdiDialect dialect, string transactionId) {
			TransactionSchema schema = FindTransactionSchema(transactionId);
			if (schema == null) {
				OnWarning(transactionId, this.EdiStandardVersion());
				schema = FindTransactionSchema(transactionId);
			}
			parser.SetTransactionSchema(schema);
		}

		/// <summary>
		/// Bytes go to the output stream when one is set. Otherwise they are decoded with the
		/// writer's charset and added to OutputText. A stream write failure becomes error 1000.
		/// </summary>
		public void WriteOutputBytes(byte[] data) {
			if (this.outputStream != null) {
				try {
					this.outputStream.WriteBytes(data);
				}
				catch (System.Exception) {
					throw new AuthMechanismException(1000, "Failed to write output data to output stream.");
				}
			}
			else {
				outputText.Append(CryptoUtil.DecodeBytes(data, this.writer.CharsetName()));
			}
		}

		/// <summary>
		/// Every forwarder from here on does nothing when no sink was given to the constructor.
		/// </summary>
		public override void OnError(int code, string message) {
			if (eventSink != null) {
				eventSink.FireError(code, message);
			}
		}

		public virtual void OnWarning(string transactionId, string version) {
			if (eventSink != null) {
				eventSink.FireWarning(transactionId, version);
			}
		}

		/// <summary>
		/// The start and end offsets are not passed on; the sink receives the other values.
		/// </summary>
		public override void OnErrorDetail(int code, string message, int segmentNumber, string segmentTag, string technicalErrorCode, string segmentErrorCode, string elementErrorCode, int elementPosition, int startOffset, int endOffset) {
			if (eventSink != null) {
				eventSink.FireValidationError(code, message, segmentNumber, segmentTag, technicalErrorCode, segmentErrorCode, elementErrorCode, elementPosition);
			}
		}

		/// <summary>
		/// Same as OnErrorDetail, with the technical error code fixed to "000".
		/// </summary>
		public virtual void OnErrorWithCode(int code, string message, int segmentNumber, string segmentTag, string segmentErrorCode, string elementErrorCode, int elementPosition) {
			if (eventSink != null) {
				eventSink.FireValidationError(code, message, segmentNumber, segmentTag, "000", segmentErrorCode, elementErrorCode, elementPosition);
			}
		}

		/// <summary>
		/// Raises the sink's start-of-interchange event. OnInterchangeStart calls it.
		/// </summary>
		public virtual void OnElementStart(string tag, string controlNumber, string fullSegment) {
			if (eventSink != null) {
				eventSink.FireStartInterchange(tag, controlNumber, fullSegment);
			}
		}

		/// <summary>
		/// Raises the sink's start-of-group event. OnGroupStart and OnTransactionStart call it.
		/// </summary>
		public virtual void OnElementEnd(string tag, string controlNumber, string fullSegment) {
			if (eventSink != null) {
				eventSink.FireStartFunctionalGroup(tag, controlNumber, fullSegment);
			}
		}

		/// <summary>
		/// Raises the sink's start-of-transaction event with the control number and transaction
		/// code.
		/// </summary>
		public virtual void OnSegmentData(string tag, string controlNumber, string transactionCode, string fullSegment) {
			if (eventSink != null) {
				eventSink.FireStartTransaction(tag, controlNumber, transactionCode, fullSegment);
			}
		}

		public virtual void OnLoopEntered(string name) {
			if (eventSink != null) {
				eventSink.FireStartLoop(name);
			}
		}

		public virtual void NotifyLoopEnd() {
			if (eventSink != null) {
				eventSink.FireEndLoop();
			}
		}

		/// <summary>
		/// The count is the value ReadCount took from the trailer's first element.
		/// </summary>
		public virtual void OnTransactionEnded(string tag, string controlNumber, int count, string fullSegment) {
			if (eventSink != null) {
				eventSink.FireEndTransaction(tag, controlNumber, count, fullSegment);
			}
		}

		/// <summary>
		/// When a group opened automatically is closed at interchange end, this is called with an
		/// empty control number and a count of 0.
		/// </summary>
		public virtual void OnGroupEnded(string tag, string controlNumber, int count, string fullSegment) {
			if (eventSink != null) {
				eventSink.FireEndFunctionalGroup(tag, controlNumber, count, fullSegment);
			}
		}

		/// <summary>
		/// Raises the sink's end-of-interchange event. OnInterchangeEnd calls it.
		/// </summary>
		public virtual void OnInterchangeEvent(string tag, string controlNumber, string fullSegment) {
			if (eventSink != null) {
				eventSink.FireEndInterchange(tag, controlNumber, fullSegment);
			}
		}

		/// <summary>
		/// OnSegmentEnd passes the segment text in the loopName position.
		/// </summary>
		public virtual void OnSegmentEvent(string tag, string name, string loopName, string fullSegment) {
			if (eventSink != null) {
				eventSink.FireSegment(tag, name, loopName, fullSegment);
			}
		}
	}
}
