/*
 * Turns a stream of JSON tokens into SchemaNode trees. The base parser calls OnPropertyName,
 * OnArrayElement and OnEndToken, and the reader maps each token to a kind code with GetKind and
 * then routes it. Before a schema starts, StartSchema watches for a root keyword or a path that
 * matches repeatPath. Inside a schema, HandleSchemaName opens SchemaFrame entries for container
 * keywords and creates a pending currentNode for each named child. HandleSchemaEnd writes values
 * onto that node or the frame's node and attaches finished nodes to a frame. ReadArguments must
 * run first, because it sets repeatPath and fills the keyword lists.
 */
#pragma warning disable CS0219, CS0168, CS8473, CS8601, CS0103, CS8618, CS8632, CS8602, CS8603, CS9051, CS8625, CS8604

namespace SqlNormalization
{
	using System;
	using System.Data;
	using System.Data.Common;
	using System.Runtime.CompilerServices;

	/// @RIVATE
	#pragma warning restore 1591

	internal class JsonSchemaReader : SchemaReaderBase
	{
		/// <summary>
		/// Kind codes compared against GetKind results; GetKind returns the literal numbers 0 to 19
		/// and StartSchema assigns 0 directly, so these values must stay in step with those
		/// literals.
		/// </summary>
		private static int KindRoot = 0;// 0
		private static int KindProperties = 1;// 1
		private static int KindId = 2;// 2
		private static int KindType = 3;// 3
		private static int KindChildren = 4;// 4
		private static int KindDefs = 5;// 5
		private static int KindContains = 6;// 6
		private static int KindItems = 7;// 7
		private static int KindDependentSchemas = 8;// 8
		private static int KindDependentRequired = 9;// 9
		private static int KindRef = 10;// 10
		private static int KindAllOf = 11;// 11
		private static int KindAnyOf = 12;// 12
		private static int KindOneOf = 13;// 13
		private static int KindTitle = 14;// 14
		private static int KindDescription = 15;// 15
		private static int KindRequired = 16;// 16
		private static int KindSchema = 17;// 17
		private static int KindOpenBrace = 18;// 18
		private static int KindCloseBrace = 19;// 19
		/// <summary>
		/// Node under construction for the child currently being read; it is null when no child is
		/// pending, and it is cleared whenever a frame or parent takes it over.
		/// </summary>
		private SchemaNode currentNode = null;
		/// <summary>
		/// Finished top-level schemas, appended when the root keyword closes or when a new schema
		/// starts while a node is still pending.
		/// </summary>
		private ItemList2<SchemaNode> schemas = new ItemList2<SchemaNode>();
		/// <summary>
		/// Keyword names that are not stored as a node's u, unless the token sits inside a nested
		/// properties level where such words can be real property names.
		/// </summary>
		private ItemList2<string> nonNameKeywords = new ItemList2<string>();
		/// <summary>
		/// Tokens stored as simple key/value constraints; membership also makes HandleSchemaName
		/// derive the node path from the parent rather than the keyword's own path.
		/// </summary>
		private ItemList2<string> constraintKeywords = new ItemList2<string>();
		/// <summary>
		/// Elements gathered from the current JSON array; created lazily and reset to null by
		/// whichever handler consumes them (type, required, pattern values or a dependentRequired
		/// entry).
		/// </summary>
		private ItemList2<string> arrayValues = null;
		/// <summary>
		/// Result of GetState, computed from the token seen before the latest end token;
		/// HandleSchemaName uses it to let combinator children start after a closed brace.
		/// </summary>
		private int lastState;
		/// <summary>
		/// SchemaFrame entries for container keywords that are open; each holds the keyword name
		/// and the node that collects children.
		/// </summary>
		private NodeStack<SchemaFrame> frames = new NodeStack<SchemaFrame>();
		/// <summary>
		/// Collects dependentRequired entries (property name to its array values); it is handed to
		/// a frame when that object closes and then replaced, so the frame keeps its own map.
		/// </summary>
		private KeyedMap<string, ItemList2<string>> dependencies = new KeyedMap<string, ItemList2<string>>();
		/// <summary>
		/// repeatPath is the path where schemas begin; currentKeyword is the container keyword in
		/// force, reset to "root" at each schema start; lastToken holds the previous token for
		/// lookbehind checks.
		/// </summary>
		private string repeatPath = "", currentKeyword = "", lastToken = "", currentPath;
		/// <summary>
		/// True between a schema's start and the close of its root keyword; outside that span, end
		/// tokens are ignored.
		/// </summary>
		private bool inSchema = false;
		/// <summary>
		/// tokenKind classifies the token being handled; keywordKind classifies currentKeyword.
		/// Both are -1 for unrecognised text.
		/// </summary>
		private int tokenKind = -1, keywordKind = -1;
		/// <summary>
		/// Recomputed by UpdateNested at the start of every HandleSchemaName and HandleSchemaEnd
		/// call; HandleSchemaName may also set it within a call.
		/// </summary>
		private bool isNested = false;
		/// <summary>
		/// Brace depth; it starts at -1, so the first "{" brings it to 0.
		/// </summary>
		private int depth = -1;
		/// <summary>
		/// Depths at which a properties or dependentSchemas block was entered, recorded as one
		/// deeper than the keyword; entries deeper than the current depth are trimmed when braces
		/// close.
		/// </summary>
		private ItemList2<int> nestedDepths = new ItemList2<int>();
		/// <summary>
		/// Maps a path to the nesting level recorded for it; IsNestedAt looks up the longest
		/// registered prefix of the current path.
		/// </summary>
		private KeyedMap<string, int> nestedPaths = new KeyedMap<string, int>();
		
		/// @PRIVATE
		#pragma warning restore 1591

		public JsonSchemaReader(): base(new SchemaOptionsFactory().A()){}


		/// @RIVATE
		#pragma warning restore 1591

		public override void ReadArguments(ItemCollection<string> arguments)
		{
			// Base arguments are processed before the repeat path is chosen.
			base.ReadArguments(arguments);

			// With no arguments, schemas are expected under the default path "/json/$jsonSchema".
			if (arguments.GetCount() == 0)
			{
				repeatPath = "/json/$jsonSchema";
			}
			else if (arguments.GetCount() > 1)
			{
				// A second repeat path cannot be honoured, so more than one argument fails at once
				// with a data-source error.
				throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord(EvdeFen.Sql.ErrorSource.DATA_SOURCE, "Only 1 repeat xPath supported!"));
			}
			else
			{
				repeatPath = arguments.ItemAt(0);
			}
			// Runs on every call, so repeated calls append the keywords again; the Contains checks
			// still give the same answers.
			InitKeywords();
		}


		/// @RIVATE
		#pragma warning restore 1591

		public override void OnPropertyName(string token)
		{
			base.OnPropertyName(token);

			// The path is read after the base handler has run, and every later path comparison
			// uses this copy.
			this.currentPath = this.u.ToString();

			this.tokenKind = GetKind(token);

			// Only "{" and "}" change depth, so ordinary property names leave it unchanged.
			TrackDepth(tokenKind);

			// Until a schema has started, names serve only to detect its start.
			if (!inSchema)
			{
				StartSchema(token);
			}
			else
			{
				HandleSchemaName(token);
			}

			// Updated last so the handlers above still see the previous token.
			this.lastToken = token;
		}


		/// @RIVATE
		#pragma warning restore 1591

		public override void OnArrayElement(string token)
		{
			base.OnArrayElement(token);

			// Array elements outside a schema are ignored.
			if (inSchema) {
				// Values are collected only when apl.Pk(apl.L() - 1) equals "[".
				if (apl.Pk(apl.L() - 1).Equals("[")) {
					if (arrayValues == null)
					{
						arrayValues = new ItemList2<string>();
					}
					// The value is appended, and it stays there until a consumer such as
					// SetAttribute or the dependentRequired branch takes the list and resets it.
					arrayValues.Add(this.aoz);
				}
			}
		}


		/// @RIVATE
		#pragma warning restore 1591
		public override void OnEndToken(string token)
		{
			// Same preparation as OnPropertyName: refresh the path, classify the token, adjust
			// depth.
			this.currentPath = this.u.ToString();

			this.tokenKind = GetKind(token);

			TrackDepth(tokenKind);

			// Outside a schema the end token is dropped entirely, and the base handler is not
			// called either.
			if (inSchema)
			{
				// Schema handling runs before the base handler, so it sees the path as it was
				// before base.OnEndToken.
				HandleSchemaEnd(token);
				
				base.OnEndToken(token);

				// GetState reads lastToken before it is overwritten, so lastState describes the
				// token that preceded this one.
				this.lastState = GetState();
				this.lastToken = token;
			}
		}

		/// @PRIVATE
		#pragma warning restore 1591

		private int GetState()
		{
			// Maps the previous token to a state: "}" gives aoa, "]" gives aob, anything else
			// gives v.
			if (IsCloseBrace(lastToken))
			{
				return SqlNormalization.StateTable<ParseState>.aoa;
			}
			else if (StringHelper.IsKeyMatch(lastToken, "]"))
			{
				return SqlNormalization.StateTable<ParseState>.aob;
			}
			else
			{
				return SqlNormalization.StateTable<ParseState>.v;
			}
		}

		/// @PRIVATE
		#pragma warning restore 1591

		protected internal override void OnReset()
		{}

		/// @PRIVATE
		#pragma warning restore 1591

		private void HandleSchemaName(string token)
		{
			// The nested flag must reflect the current depth before any branch below reads it.
			this.UpdateNested();

			// A container keyword (properties or a subschema keyword) outside a nested level opens
			// a new container level.
			if ((this.tokenKind == KindProperties || this.IsSubschemaKind(tokenKind)) && !isNested)
			{
				// The first time a properties or dependentSchemas block is entered at this depth,
				// the level one deeper is recorded. For example, properties read at depth 1
				// registers depth 2 for the current path.
				if (this.IsContainerKind() && !this.nestedDepths.Contains(depth))
				{
					this.isNested = true;
					this.nestedDepths.Add(depth + 1);
					this.RegisterNestedPath(depth + 1);
				}
				// A new frame is pushed when the stack is empty or the frame's name differs from
				// the keyword in force. It takes over the pending node, or a fresh node if none is
				// pending, and currentNode is cleared.
				if (frames.c() == 0 || !frames.Q().GetName().Equals(this.currentKeyword))
				{
					frames.m(new SchemaFrame(currentKeyword, currentNode == null ? new SchemaNode() : currentNode));
					currentNode = null;
				}
				// handle edge case for oneOf, anyOf, allOf, etc.
				else if (frames.Q().GetName().Equals(this.currentKeyword) && (this.tokenKind == KindProperties || this.IsSubschemaKind(tokenKind)) && currentNode != null)
				{
					frames.m(new SchemaFrame(currentKeyword, currentNode));
					currentNode = null;
				}
				// The new keyword becomes the container that later names and end tokens are
				// checked against.
				this.currentKeyword = token;
				this.keywordKind = GetKind(currentKeyword);
			}
			else if (this.currentPath.EndsWith(this.currentKeyword + "/" + (StringHelper.IsNullOrEmpty(token) ? "~empty~" : token)) && !IsNestedAt(depth - 1))
			{
				// For a constraint keyword outside a nested level, nodePath is derived from
				// currentPath and the position of the last "/" + token; otherwise it is
				// currentPath itself.
				string nodePath = this.constraintKeywords.Contains(token) && !isNested ? StringSlicer.n(this.currentPath, 0, this.currentPath.LastIndexOf("/" + token)) : this.currentPath;
				// isCurrent detects that the frame from frames.Q() already owns a node at this
				// path, which prevents a duplicate node when frames.W() is false.
				bool isCurrent = !frames.W() && frames.Q().Node != null && StringHelper.IsKeyMatch(frames.Q().Node.O, nodePath);
				// Under allOf, anyOf or oneOf, a child node is created only right after an opening
				// brace or after a state derived from "}", so that keys inside one element do not
				// each start a node.
				if (this.currentNode == null && !isCurrent && (!IsCombinatorKind(keywordKind) || (IsOpenBrace(lastToken) || lastState == StateTable<ParseState>.aoa)))
				{
					currentNode = new SchemaNode();
					currentNode.O = nodePath;
					// Keywords such as "type" or "title" are not recorded as the node's u unless
					// inside a nested level, where they are genuine property names.
					if (!this.nonNameKeywords.Contains(token) || isNested)
					{
						currentNode.u = token;
					}
				}
			}
			else if (this.tokenKind == KindDependentRequired)
			{
				currentKeyword = token;
				keywordKind = GetKind(currentKeyword);
			}
		}

		/// @PRIVATE
		#pragma warning restore 1591

		private void HandleSchemaEnd(string token)
		{
			// Refreshes isNested for the current depth before the end token is routed.
			UpdateNested();

			if (this.keywordKind == KindProperties || this.IsSubschemaKind(keywordKind))
			{
				// The container keyword itself is closing: the node is attached, and
				// currentKeyword falls back to the name of the frame returned by frames.Q().
				if (keywordKind == this.tokenKind && !isNested)
				{
					this.AttachNode(token);

					if (keywordKind == this.tokenKind)
					{
						currentKeyword = frames.Q().GetName();
						keywordKind = GetKind(currentKeyword);
					}
				}
				else if ((this.currentPath.EndsWith(this.currentKeyword + "/" + (StringHelper.IsNullOrEmpty(token) ? "~empty~" : token)) && !this.IsSubschemaKind(this.tokenKind) && !(IsValueKey(token) && !IsCloseBrace(lastToken))) || isNested)
				{
					// A $ref is resolved against the schema's base path before the node is
					// attached.
					if(this.tokenKind == KindRef)
					{
						currentNode.a = ResolveRef();
					}
					this.AttachNode(token);
					currentNode = null;
				}
				else if (IsCombinatorKind(keywordKind))
				{
					// Inside a combinator, a pending node at this exact path is attached. If
					// instead a combinator frame's node sits at this path, AttachNode is called
					// with currentKeyword so that frame can close; anything else is treated as an
					// attribute.
					if (this.currentNode != null && this.currentNode.O.Equals(this.currentPath))
					{
						this.AttachNode(token);
					}
					else if (frames.c() > 0 && IsCombinatorKind(GetKind(frames.Q().ResolvedName)) && frames.Q().Node.O.Equals(currentPath)) 
					{
						this.AttachNode(currentKeyword);
					}
					else
					{
						this.SetAttribute(token);
					}
				}
				else
				{
					this.SetAttribute(token);
				}
			}
			else if (keywordKind == KindDependentRequired)
			{
				// The dependentRequired object itself is closing: its collected map goes to the
				// frame and a fresh map replaces it, so later entries do not touch the stored one.
				if (this.tokenKind == keywordKind)
				{
					frames.Q().SetDefinitions(this.dependencies);
					this.dependencies = new KeyedMap<string, ItemList2<string>>();
					currentKeyword = frames.Q().GetName();
					keywordKind = GetKind(currentKeyword);
				}
				else if (this.currentPath.EndsWith(this.currentKeyword + "/" + token))
				{
					// One entry ends: the gathered array is stored under the property name, and
					// the array buffer is cleared for the next entry.
					this.dependencies.v(token, this.arrayValues);
					this.arrayValues = null;
				}
			}
			else
			{
				// The root keyword closing finishes the schema; its frame node is stored and
				// popped.
				if (this.tokenKind == KindRoot)
				{
					// If reading or popping the frame throws, the pending currentNode is stored
					// instead, and the schema is still ended.
					try
					{
						this.schemas.Add(frames.Q().GetNode());
						frames.e();
						this.inSchema = false;
					}
					catch (System.Exception e)
					{
						this.schemas.Add(this.currentNode);
						this.inSchema = false;
					}
				}
				else if (this.tokenKind == KindRef)
				{
					this.SetAttribute(token);
				}
				else
				{
					this.SetAttribute(token);
				}
			}
		}


		/// @PRIVATE
		#pragma warning restore 1591

		private void AttachNode(string token)
		{
			// First case: the frame from frames.Q() is itself finishing. Its resolved name matches
			// the token, or the node is unnamed and the path ends in "~empty~"; its node lies at
			// the current path; and no child is pending.
			if (((frames.Q().GetName().Equals(currentKeyword) && frames.Q().ResolvedName.Equals(token)) || (frames.Q().ResolvedName.Equals(frames.Q().Name) && currentPath.EndsWith("~empty~"))) && 
				frames.Q().Node.O.Equals(currentPath) && currentNode == null)
			{
				// The frame's node is taken, frames.e() is called, and the node is added through
				// whichever frame frames.Q() then returns, using the add method chosen by
				// keywordKind.
				SchemaNode node = frames.Q().GetNode();
				frames.e();
				if (keywordKind == KindProperties)
				{
					frames.Q().AddItems(node);
				}
				else if (keywordKind == KindItems)
				{
					frames.Q().AddProperty(node);
				}
				else if (keywordKind == KindDefs)
				{
					frames.Q().AddDefinition(this.currentPath, node);
				}
				else if (keywordKind == KindDependentSchemas)
				{
					frames.Q().AddAllOf(node);
				}
				else if (keywordKind == KindAllOf)
				{
					frames.Q().AddAnyOf(node);
				}
				else if (keywordKind == KindAnyOf)
				{
					frames.Q().AddOneOf(node);
				}
				else if (keywordKind == KindOneOf)
				{
					frames.Q().AddDependent(node);
				}
				else if (keywordKind == KindChildren)
				{
					frames.Q().AddNot(node);
				}
				else if (keywordKind == KindContains)
				{
					frames.Q().AddEvaluatedItem(node);
				}
			}
			else if (this.currentNode != null)
			{
				if (keywordKind == KindProperties)
				{
					frames.Q().AddItems(this.currentNode);
				}
				else if (keywordKind == KindItems)
				{
					frames.Q().AddProperty(this.currentNode);
				}
				else if (keywordKind == KindDefs)
				{
					frames.Q().AddDefinition(this.currentPath, this.currentNode);
				}
				else if (keywordKind == KindDependentSchemas)
				{
					frames.Q().AddAllOf(this.currentNode);
				}
				else if (keywordKind == KindAllOf)
				{
					frames.Q().AddAnyOf(this.currentNode);
				}
				else if (keywordKind == KindAnyOf)
				{
					frames.Q().AddOneOf(this.currentNode);
				}
				else if (keywordKind == KindOneOf)
				{
					frames.Q().AddDependent(this.currentNode);
				}
				else if (keywordKind == KindChildren)
				{
					frames.Q().AddNot(this.currentNode);
				}
				else if (keywordKind == KindContains)
				{
					frames.Q().AddEvaluatedItem(this.currentNode);
				}
				this.currentNode = null;
			}

		}


		/// @PRIVATE
		#pragma warning restore 1591

		private void SetAttribute(string token)
		{
			// Attributes go to the pending child if there is one, otherwise to the frame's node;
			// with neither, the value is dropped.
			if (currentNode != null)
			{
				// An empty aoz means type was given as an array, so the collected elements are
				// taken (or null if none) and the buffer is reset; otherwise the scalar is
				// appended to the existing list.
				if (this.tokenKind == KindType)
				{
					if (StringHelper.IsNullOrEmpty(aoz))
					{
						this.currentNode.aoh = arrayValues != null && arrayValues.K() > 0 ? arrayValues : null;
						arrayValues = null;
					}
					else
					{
						this.currentNode.aoh.Add(aoz);
					}
				}
				else if (this.tokenKind == KindTitle)
				{
					this.currentNode.n = aoz;
				}
				else if (this.tokenKind == KindDescription)
				{
					this.currentNode.w = aoz;
				}
				else if (this.tokenKind == KindId)
				{
					this.currentNode.v = aoz;
				}
				else if (this.tokenKind == KindSchema)
				{
					this.currentNode.g = aoz;
				}
				else if (this.tokenKind == KindRequired)
				{
					// required is always an array; an empty collection is stored as null.
					this.currentNode.aoi = arrayValues != null && arrayValues.K() > 0 ? arrayValues : null;
					arrayValues = null;
				}
				else if (this.tokenKind == KindRef)
				{
					this.currentNode.a = ResolveRef();
				}
				
				else if (IsConstraint(token))
				{
					this.currentNode.Y.v(token, this.aoz);
				}
				else if (IsPattern(token))
				{
					this.currentNode.aom.v(token, this.GetValue());
					arrayValues = null;
				}
			}
			else if (frames.c() > 0)
			{
				if (this.tokenKind == KindType)
				{
					if (StringHelper.IsNullOrEmpty(aoz))
					{
						this.frames.Q().Node.aoh = arrayValues != null && arrayValues.K() > 0 ? arrayValues : null;
						this.arrayValues = null;
					}
					else
					{
						this.frames.Q().Node.aoh.Add(aoz);
					}
				}
				else if (this.tokenKind == KindTitle)
				{
					this.frames.Q().Node.n = aoz;
				}
				else if (this.tokenKind == KindDescription)
				{
					this.frames.Q().Node.w = aoz;
				}
				else if (this.tokenKind == KindId)
				{
					this.frames.Q().Node.v = aoz;
				}
				else if (this.tokenKind == KindSchema)
				{
					this.frames.Q().Node.g = aoz;
				}
				else if (this.tokenKind == KindRequired)
				{
					this.frames.Q().Node.aoi = arrayValues != null && arrayValues.K() > 0 ? arrayValues : null;
					arrayValues = null;
				}
				else if (this.tokenKind == KindRef)
				{
					this.frames.Q().Node.a = ResolveRef();
				}
				
				else if (this.IsConstraint(token))
				{
					this.frames.Q().AddStringConstraint(token, this.aoz);
				}
				else if (IsPattern(token))
				{
					this.frames.Q().AddPatternConstraint(token, this.GetValue());
					arrayValues = null;
				}
			}
		}


		/// @PRIVATE
		#pragma warning restore 1591

		private void StartSchema(string token)
		{
			// A root keyword, or reaching repeatPath itself, starts an unnamed schema. Any node
			// still pending from a previous schema is saved first, and the nesting state is
			// cleared.
			if (this.tokenKind == KindRoot || repeatPath.Equals(currentPath))
			{
				if (currentNode != null)
				{
					schemas.Add(currentNode);
				}
				currentNode = new SchemaNode();
				currentNode.O = currentPath;
				this.inSchema = true;

				this.currentKeyword = "root";
				this.keywordKind = 0;
				nestedDepths = new ItemList2<int>();
				this.nestedPaths = new KeyedMap<string, int>();
			}
			else if ((repeatPath + "/" + token).Equals(currentPath) && this.tokenKind != KindRef)
			{
				if (currentNode != null)
				{
					schemas.Add(currentNode);
				}
				currentNode = new SchemaNode();
				currentNode.O = currentPath;
				this.inSchema = true;
				if (!nonNameKeywords.Contains(token))
				{
					currentNode.u = token;
				}
				currentKeyword = "root";
				keywordKind = 0;
				nestedDepths = new ItemList2<int>();
				this.nestedPaths = new KeyedMap<string, int>();
			}
		}

		/// @PRIVATE
		#pragma warning restore 1591


		private string ResolveRef()
		{
			// Every "#" in aoz is replaced by a base path: currentNode's O when no frames exist,
			// otherwise the O of the node in frames.S(0). For example, "#/$defs/addr" with base
			// "/s" becomes "/s/$defs/addr".
			return this.aoz.Replace("#", this.frames.c() == 0 ? this.currentNode.O : this.frames.S(0).Node.O);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		private void RegisterNestedPath(int level)
		{
			// The first level registered for a path is kept; later registrations are ignored.
			if (this.nestedPaths.ContainsKey(this.currentPath))
			{
				return;
			}
			this.nestedPaths.v(this.currentPath, level);
		}


		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsNestedAt(int level)
		{
			// The level counts only if it is recorded. The longest registered path that prefixes
			// currentPath must also carry exactly this level. For example, with "/a/properties" at
			// 2 and "/a/properties/b/properties" at 4, currentPath "/a/properties/b/properties/c"
			// matches level 4 but not level 2.
			if (this.nestedDepths.Contains(level))
			{
				string longest = null;
				IValueHolder keys = this.nestedPaths.f();
				while (keys.pr())
				{
					string key = (string)keys.pE();
					if (StringHelper.StartsWithPrefix(this.currentPath, key, true))
					{
						if (longest == null || longest.Length < key.Length)
						{
							longest = key;
						}
					}
				}
				return longest != null && level == this.nestedPaths.v(longest);
			}
			return false;
		}

		/// @PRIVATE
		#pragma warning restore 1591

		private void TrackDepth(int kind)
		{
			// Only brace tokens move depth; closing a brace also discards nesting entries that are
			// now too deep.
			if (kind == KindOpenBrace)
			{
				this.depth++;
			}
			else if (kind == KindCloseBrace)
			{
				this.depth--;
				this.TrimNestedDepths();
			}
		}


		/// @PRIVATE
		#pragma warning restore 1591

		private void TrimNestedDepths()
		{
			// Scans from the end for the last depth not deeper than the current one. For example,
			// [2, 4] with depth 3 stops at index 0, so nestedDepths.v is called with 1; if every
			// entry fits, nothing is changed.
			int count = nestedDepths.K();
			int index = count - 1;
			while (index >= 0)
			{
				if (nestedDepths.d(index) <= depth)
				{
					break;
				}
				index--;
			}
			int next = index + 1;
			if (next != count)
			{
				nestedDepths.v(index + 1);
			}
		}

		/// @PRIVATE
		#pragma warning restore 1591

		private void UpdateNested()
		{
			// Nested only when this exact depth was recorded, the keyword in force is properties,
			// and the longest matching path confirms this level.
			if (this.nestedDepths.Contains(depth) && keywordKind == KindProperties && IsNestedAt(depth))
			{
				isNested = true;
			}
			else
			{
				isNested = false;
			}
		}



		/// @PRIVATE
		#pragma warning restore 1591

		private string GetValue()
		{
			// Returns the scalar when present, otherwise the string form of the collected array,
			// otherwise "". It does not reset arrayValues; callers do that.
			return StringHelper.IsNullOrEmpty(aoz) ? arrayValues != null && arrayValues.K() > 0 ? arrayValues.ToString() : "" : aoz;
		}



		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsContainerKind()
		{
			// Only these two keywords register nested levels in HandleSchemaName.
			return tokenKind == KindProperties || tokenKind == KindDependentSchemas;
		}

		/// @PRIVATE
		#pragma warning restore 1591

		private int GetKind(string token)
		{
			// Matching is exact and case-sensitive, with aliases grouped per code. "json" counts
			// as root only when repeatPath is exactly "/json", and unrecognised text yields -1.
			if (token.Equals("$jsonSchema") || token.Equals("schema") || token.Equals("jsonSchema") || token.Equals("root"))
			{
				return 0;
			}
			else if (token.Equals("properties"))
			{
				return 1;
			}
			else if (token.Equals("id") || token.Equals("$id"))
			{
				return 2;
			}
			else if (token.Equals("type") || token.Equals("bsonType"))
			{
				return 3;
			}
			else if (token.Equals("children"))
			{
				return 4;
			}
			else if (token.Equals("$defs") || token.Equals("definitions"))
			{
				return 5;
			}
			else if (token.Equals("contains"))
			{
				return 6;
			}
			else if (token.Equals("items") || token.Equals("prefixItems"))
			{
				return 7;
			}
			else if (token.Equals("dependentSchemas"))
			{
				return 8;
			}
			else if (token.Equals("dependentRequired"))
			{
				return 9;
			}
			else if (token.Equals("$ref") || token.Equals("$recursiveRef"))
			{
				return 10;
			}
			else if (token.Equals("allOf"))
			{
				return 11;
			}
			else if (token.Equals("anyOf"))
			{
				return 12;
			}
			else if (token.Equals("oneOf"))
			{
				return 13;
			}
			else if (token.Equals("title"))
			{
				return 14;
			}
			else if (token.Equals("description"))
			{
				return 15;
			}
			else if (token.Equals("required"))
			{
				return 16;
			}
			else if (token.Equals("$schema"))
			{
				return 17;
			}
			else if (token.Equals("json") && repeatPath.Equals("/json"))
			{
				return 0;
			}
			else if (token.Equals("{"))
			{
				return 18;
			}
			else if (token.Equals("}"))
			{
				return 19;
			}
			return -1;
		}



		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsSubschemaKind(int kind)
		{
			// Keywords whose values are subschemas that open frames; properties is checked
			// separately by callers.
			return kind == KindDependentSchemas || kind == KindDefs || kind == KindItems || kind == KindAllOf || 
				kind == KindAnyOf || kind == KindOneOf || kind == KindChildren || kind == KindContains;
		}



		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsCombinatorKind(int kind)
		{
			// The keywords whose array elements each hold a separate subschema.
			return kind == KindAllOf || kind == KindAnyOf || kind == KindOneOf;
		}


		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsCloseBrace(string token)
		{
			return token.Equals("}");
		}


		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsOpenBrace(string token)
		{
			return token.Equals("{");
		}



		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsConstraint(string token)
		{
			return constraintKeywords.Contains(token);
		}



		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsPattern(string token)
		{
			// True for any token other than "}", "]", "" or "$ref" (as tested by StringHelper.QW),
			// provided the previous token was not "}".
			return !IsCloseBrace(token)&& !StringHelper.QW(new String[]{"]", "", "$ref"}, token, true) && !IsCloseBrace(this.lastToken);
		}


		/// @PRIVATE
		#pragma warning restore 1591

		private bool IsValueKey(string token)
		{
			// Used to keep direct value keys from being treated as the end of a child node.
			return IsConstraint(token) || IsPattern(token);
		}


		/// @RIVATE
		#pragma warning restore 1591

		private void InitKeywords()
		{
			// Some names appear in both lists (for example title, type, required), and which rule
			// applies depends on the branch that checks them.
			this.nonNameKeywords.Add("unevaluatedItems");
			this.nonNameKeywords.Add("$schema");
			this.nonNameKeywords.Add("$id");
			this.nonNameKeywords.Add("id");
			this.nonNameKeywords.Add("$recursiveAnchor");
			this.nonNameKeywords.Add("$jsonSchema");
			this.nonNameKeywords.Add("title");
			this.nonNameKeywords.Add("required");
			this.nonNameKeywords.Add("description");
			this.nonNameKeywords.Add("properties");
			this.nonNameKeywords.Add("dependentRequired");
			this.nonNameKeywords.Add("type");
			this.nonNameKeywords.Add("bsonType");
			this.nonNameKeywords.Add("unevaluatedProperties");
			this.nonNameKeywords.Add("exclusiveMinimum");
			this.nonNameKeywords.Add("exclusiveMaximum");
			this.nonNameKeywords.Add("minimum");
			this.nonNameKeywords.Add("maximum");
			this.nonNameKeywords.Add("minLength");
			this.nonNameKeywords.Add("maxLength");
			this.nonNameKeywords.Add("$defs");
			this.nonNameKeywords.Add("definitions");
			this.nonNameKeywords.Add("additionalProperties");
			this.nonNameKeywords.Add("$comment");
			this.nonNameKeywords.Add("readOnly");
			this.nonNameKeywords.Add("writeOnly");
			this.nonNameKeywords.Add("$anchor");
			this.nonNameKeywords.Add("maxContains");
			this.nonNameKeywords.Add("minContains");
			this.nonNameKeywords.Add("maxProperties");
			this.nonNameKeywords.Add("minProperties");
			this.nonNameKeywords.Add("contentEncoding");
			this.nonNameKeywords.Add("contentMediaType");
			this.nonNameKeywords.Add("deprecated");
			this.nonNameKeywords.Add("items");

			this.constraintKeywords.Add("maximum");
			this.constraintKeywords.Add("minimum");
			this.constraintKeywords.Add("exclusiveMaximum");
			this.constraintKeywords.Add("exclusiveMinimum");
			this.constraintKeywords.Add("multipleOf");
			this.constraintKeywords.Add("maxLength");
			this.constraintKeywords.Add("minLength");
			this.constraintKeywords.Add("pattern");
			this.constraintKeywords.Add("format");
			this.constraintKeywords.Add("maxItems");
			this.constraintKeywords.Add("minItems");
			this.constraintKeywords.Add("uniqueItems");
			this.constraintKeywords.Add("maxProperties");
			this.constraintKeywords.Add("minProperties");
			this.constraintKeywords.Add("title");
			this.constraintKeywords.Add("description");
			this.constraintKeywords.Add("$comment");
			this.constraintKeywords.Add("readOnly");
			this.constraintKeywords.Add("writeOnly");
			this.constraintKeywords.Add("type");
			this.constraintKeywords.Add("bsonType");
			this.constraintKeywords.Add("id");
			this.constraintKeywords.Add("$id");
			this.constraintKeywords.Add("required");
			this.constraintKeywords.Add("unevaluatedItems");
			this.constraintKeywords.Add("additionalProperties");
		}
	}
	
	/// @PRIVATE
	#pragma warning restore 1591

	internal sealed class SchemaFrame
	{
		/// <summary>
		/// Name is the keyword that opened the frame; ResolvedName is the node's u, or Name when u
		/// is empty. For example, an unnamed node under "properties" resolves to "properties".
		/// </summary>
		internal string Name, ResolvedName;
		internal SchemaNode Node;

		/// @PRIVATE
		#pragma warning restore 1591

		internal SchemaFrame(string name, SchemaNode node)
		{
			Name = name;
			Node = node;
			ResolvedName = node.u.Equals("") ? name : node.u;
		}
		
		/// @PRIVATE
		#pragma warning restore 1591

		public void AddItems(SchemaNode node)
		{
			// Each add method appends the given node to one collection of Node and never replaces
			// it.
			Node.aoj.Add(node);
		}
		
		/// @PRIVATE
		#pragma warning restore 1591

		public void AddProperty(SchemaNode node)
		{
			Node.p.Add(node);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void AddDefinition(string path, SchemaNode node)
		{
			// Definitions are keyed by the path at which they ended.
			Node.L.v(path, node);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void AddAllOf(SchemaNode node)
		{
			Node.C.Add(node);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void AddAnyOf(SchemaNode node)
		{
			Node.o.Add(node);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void AddOneOf(SchemaNode node)
		{
			Node.aol.Add(node);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void AddNot(SchemaNode node)
		{
			Node.e.Add(node);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void AddDependent(SchemaNode node)
		{
			Node.h.Add(node);
		}
		
		/// @PRIVATE
		#pragma warning restore 1591

		public void AddEvaluatedItem(SchemaNode node)
		{
			Node.aok.Add(node);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void SetDefinitions(KeyedMap<string, ItemList2<string>> definitions)
		{
			// Replaces the whole dependency map rather than merging with an earlier one.
			Node.q = definitions;
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public void AddStringConstraint(string key, string value)
		{
			Node.Y.v(key, value);
		}
		
		/// @PRIVATE
		#pragma warning restore 1591

		public void AddPatternConstraint(string key, string value)
		{
			Node.aom.v(key, value);
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public string GetName()
		{
			return Name;
		}

		/// @PRIVATE
		#pragma warning restore 1591

		public SchemaNode GetNode()
		{
			return Node;
		}
	}


	/// @PRIVATE
	#pragma warning restore 1591

	internal class SchemaKeywordTables
	{
		/// <summary>
		/// Same four names that GetKind maps to the root code, apart from its "json" special case.
		/// </summary>
		private static String[] RootNames =
		{
			"$jsonSchema",
			"schema",
			"jsonSchema",
			"root"
		};

		/// <summary>
		/// Every entry also appears in JsonSchemaReader's constraintKeywords, which holds further
		/// names such as type and title; editing one list does not change the other.
		/// </summary>
		private static String[] ConstraintNames =
		{
			"maximum",
			"minimum",
			"exclusiveMaximum",
			"exclusiveMinimum",
			"multipleOf",
			"maxLength",
			"minLength",
			"pattern",
			"format",
			"maxItems",
			"minItems",
			"uniqueItems",
			"maxProperties",
			"minProperties",
			"$comment",
			"additionalProperties",
			"unevaluatedItems"
		};
	}
}
