/*
 * Defines a log destination that passes each written line to a CustomLogSink, and the abstract
 * logger core that filters, formats and forwards messages. BaseCoreLogger decides each call
 * through IsEnabled, which combines a verbosity threshold, a destination check supplied by the
 * subclass, and the module table built by SetModules. Each Log overload then builds text and
 * passes it to SendToDestination. Until SetModules has run, or while its table is empty, every
 * module is allowed. The byte-array overload and the exception overload both end in the string
 * overload, so all output goes through one formatting path.
 */
using System;
using System.Text;
using EvdeFen.Sql;

namespace SqlNormalization
{
	/// <summary>
	/// Open and Close do nothing, so this destination holds no resource of its own. The n flag
	/// passed to Write is ignored.
	/// </summary>
	sealed class CallbackDestination : LogDestination
	{
		private CustomLogSink sink;

		public CallbackDestination(string name, string target, DataTypeList types, CustomLogSink inForward) : base(name, target, types)
		{
			sink = inForward;
		}

		protected internal override void Write(int level, string s, bool n)
		{
			// When the constructor was given no sink, each write is dropped.
			if (sink != null)
			{
				sink.Dk(level, s);
			}
		}

		protected internal override void Close()
		{}

		protected internal override void Open()
		{}
	}
}
namespace EvdeFen.Sql{
	using SqlNormalization;

	public abstract class BaseCoreLogger : ILogger{
		public BaseCoreLogger(string connId){
			_connId = connId;
		}
		/// <summary>
		/// This is the highest level that passes IsEnabled; a call is rejected when its level is
		/// greater than this value.
		/// </summary>
		protected int _verbosity;
		/// <summary>
		/// Enabled modules are stored under the key StringHelper.fc gives for their name. IsEnabled
		/// looks them up by LookupName, so the two forms must agree.
		/// </summary>
		protected EvdeFenJavaHashtable<string,string> _modules;
		protected readonly string _connId;
		/// <summary>
		/// When this is set and non-empty, SetModules matches against these names instead of
		/// LogModule.GetAllNames().
		/// </summary>
		protected string[] _defaultModules;

		public const string NO_CONNECTION_ID = "NO_ID";

		/// <summary>
		/// Each part is trimmed. A leading '-' marks an exclusion, a leading '+' is stripped, and a
		/// part that QN matches with DEFAULT pulls in every available name. Included names are
		/// expanded by MatchedModulesByModule, exclusions are expanded the same way and removed,
		/// and then the table is rebuilt from scratch. Example: "-X" on its own includes nothing,
		/// so defaults are switched on and the result is every available name except those matched
		/// for X.
		/// </summary>
		public virtual void SetModules(string modules){
			string[] parts = StringHelper.QN(modules, true, ';');
			ItemCollection<string> included = new ItemCollection<string>();
			ItemCollection<string> excluded = new ItemCollection<string>();
			bool useDefaults = false;
			for (int i = 0; i < parts.Length; i++)
			{
				string text = parts[i].Trim();
				if (text.StartsWith("-"))
				{
					text = StringSlicer.n(text, 1);
					if (text.Length > 0)
					{
						excluded.Add(text);
					}
				}
				else
				{
					if (text.StartsWith("+"))
					{
						text = StringSlicer.n(text, 1);
					}
					if (StringHelper.QN(text, "DEFAULT"))
					{
						useDefaults = true;
					}
					else if (text.Length > 0)
					{
						included.Add(text);
					}
				}
			}
			// Exclusions with no inclusions mean 'everything except these', so defaults are
			// switched on.
			if (included.GetCount() == 0 && excluded.GetCount() > 0)
			{
				useDefaults = true;
			}
			string[] available = ((_defaultModules != null && _defaultModules.Length > 0) ? _defaultModules : LogModule.GetAllNames());
			if (useDefaults)
			{
				foreach (string name in available)
				{
					included.Add(name);
				}
			}
			else
			{
				ItemCollection<string> matched = new ItemCollection<string>();
				ItemEnumerator<string> includedEnumerator = included.GetItemEnumerator();
				while (includedEnumerator.MoveNext())
				{
					string module = includedEnumerator.Current;
					foreach (string name in MatchedModulesByModule(module, available))
					{
						matched.Add(name);
					}
				}
				included = matched;
			}
			ItemCollection<string> excludedMatched = new ItemCollection<string>();
			ItemEnumerator<string> excludedEnumerator = excluded.GetItemEnumerator();
			while (excludedEnumerator.MoveNext())
			{
				string module = excludedEnumerator.Current;
				foreach (string name in MatchedModulesByModule(module, available))
				{
					excludedMatched.Add(name);
				}
			}
			ItemCollection<string> remaining = new ItemCollection<string>();
			ItemEnumerator<string> candidateEnumerator = included.GetItemEnumerator();
			while (candidateEnumerator.MoveNext())
			{
				string candidate = candidateEnumerator.Current;
				bool isExcluded = false;
				ItemEnumerator<string> exclusionEnumerator = excludedMatched.GetItemEnumerator();
				while (exclusionEnumerator.MoveNext())
				{
					string exclusion = exclusionEnumerator.Current;
					if (StringHelper.QN(candidate, exclusion))
					{
						isExcluded = true;
						break;
					}
				}
				if (!isExcluded)
				{
					remaining.Add(candidate);
				}
			}
			included = remaining;
			_modules = new EvdeFenJavaHashtable<string, string>();
			ItemEnumerator<string> resultEnumerator = included.GetItemEnumerator();
			while (resultEnumerator.MoveNext())
			{
				string module = resultEnumerator.Current;
				_modules.Put(StringHelper.fc(module), module);
			}
		}
		/// <summary>
		/// A name containing a dot is returned unchanged, without checking it against the list. Any
		/// other name yields each available name that QL accepts for it, which may be none at all.
		/// </summary>
		private static string[] MatchedModulesByModule(string module, string[] defaultModules)
		{
			if (StringHelper.IsNullOrEmpty(module))
			{
				return new string[0];
			}
			if (module.IndexOf(".") != -1)
			{
				return new string[1] { module };
			}
			ItemCollection<string> matches = new ItemCollection<string>();
			foreach (string text in defaultModules)
			{
				if (StringHelper.QL(text, module, true))
				{
					matches.Add(text);
				}
			}
			return matches.ToArrayOf(typeof(string));
		}

		public virtual int GetVerbosity(){
			return _verbosity;
		}

		/// <summary>
		/// A null module passes as soon as the level and destination checks pass.
		/// </summary>
		public virtual bool IsEnabled(int level, ILogModule module){
			if (level > _verbosity)
			{
				return false;
			}
			if (!HasDestination())
			{
				return false;
			}
			if (module == null)
			{
				return true;
			}
			bool flag = false;
			// A null or empty table enables every module.
			if (_modules == null || _modules.Size() == 0)
			{
				flag = true;
			}
			else
			{
				flag = _modules.ContainsKey((object)module.LookupName());
			}
			return flag;
		}
		protected abstract bool HasDestination();
		/// <summary>
		/// The message is formatted only when args has at least one element; otherwise it is
		/// appended verbatim. Any exception raised while building or sending is caught and dropped,
		/// so it does not reach the caller.
		/// </summary>
		public virtual void Log(int level, ILogModule module, string message, params object[] args){
			if (!IsEnabled(level, module))
			{
				return;
			}
			try
			{
				bool hasModule = module != null;
				bool hasArgs = args != null && args.Length > 0;
				StringBuilder stringBuilder = new StringBuilder();
				AppendPrefix(stringBuilder);
				if (hasModule)
				{
					module = AddLogModuleContext(module);
					module.Build(stringBuilder);
				}
				if (hasArgs)
				{
					stringBuilder.Append(StringHelper.Format(message, true, args));
				}
				else
				{
					stringBuilder.Append(message);
				}
				SendToDestination(level, stringBuilder.ToString());
			}
			catch (Exception)
			{
			}
		}

		protected abstract void SendToDestination(int level, string message);
		/// <summary>
		/// Writes the bytes as hex, two digits and a space per byte, with a line break after every
		/// 16th byte. Output is sent in chunks of at most MAX_MESSAGE_HEX_BYTES bytes, each through
		/// the string overload. Example: 5000 bytes starting at index 0 give one chunk of 4096
		/// bytes (256 lines) and one of 904.
		/// </summary>
		public virtual void Log(int level, ILogModule module, byte[] message, int offset, int length){
			if (!IsEnabled(level, module))
			{
				return;
			}
			try
			{
				StringBuilder stringBuilder = new StringBuilder();
				AppendPrefix(stringBuilder);
				stringBuilder.Append("\r\n");
				bool first = true;
				int index = offset;
				while (index < length)
				{
					int count = 1;
					while (index < length && count <= MAX_MESSAGE_HEX_BYTES)
					{
						int value = message[index] & 0xFF;
						stringBuilder.Append(HEX[value >> 4 & 0xF]);
						stringBuilder.Append(HEX[value & 0xF]);
						stringBuilder.Append(" ");
						if (count % 16 == 0)
						{
							stringBuilder.Append("\r\n");
						}
						index++;
						count++;
					}
					Log(level, module, stringBuilder.ToString());
					stringBuilder.Length = 0;
					stringBuilder.Append("\r\n");
					// Only the first chunk keeps the module's own code. The ' (Continued)' suffix
					// is added once, and all later chunks carry it.
					if (first && module != null)
					{
						module = module.WithCode(module.Code() + " (Continued)");
					}
					first = false;
				}
			}
			catch (Exception)
			{
			}
		}
		protected const int MAX_MESSAGE_HEX_BYTES = 4096;
		/// <summary>
		/// Nibble-to-digit table: value &gt;&gt; 4 selects the high digit and value &amp; 0xF
		/// selects the low one.
		/// </summary>
		protected static char[] HEX = new char[16] {
			'0', '1', '2', '3', '4', '5', '6', '7', '8', '9',
			'A', 'B', 'C', 'D', 'E', 'F'
		};

		public virtual void Log(int level, ILogModule module, Exception ex){
			// Level 0 skips the enabled check only here; the string overload it calls runs
			// IsEnabled again.
			if (level != 0 && !IsEnabled(level, module))
			{
				return;
			}
			if (ex == null)
			{
				return;
			}
			// The exception is handed to its own Log method together with this logger and the
			// module.
			if (ex is DriverException)
			{
				((DriverException)ex).Log(this, module);
				return;
			}
			try
			{
				string fullName = ex.GetType().FullName;
				Log(level, module, StringHelper.GetMessage(ex) + "\r\n" + fullName + "\r\n" + GetStackTrace(ex));
			}
			catch (Exception)
			{
			}
		}
		/// <summary>
		/// Adds this logger's connection ID only when the module carries none and the ID is not
		/// NO_CONNECTION_ID. Otherwise the same module is returned.
		/// </summary>
		protected virtual ILogModule AddLogModuleContext(ILogModule module)
		{
			ILogModule result = module;
			if (module.ConnId() == null && !_connId.Equals(NO_CONNECTION_ID))
			{
				result = module.WithConnId(_connId);
			}
			return result;
		}
		protected virtual void AppendPrefix(StringBuilder builder){
		}

		/// <summary>
		/// Walks the InnerException chain from the outermost exception inward, adding each
		/// StackTrace to one builder.
		/// </summary>
		protected string GetStackTrace(Exception ex){
			SqlTextBuilder builder = new SqlTextBuilder();
			while (ex != null)
			{
				builder.MV(0, builder.P() == 0 ? ex.StackTrace : ex.StackTrace + "\r\n");
				ex = ex.InnerException;
			}
			return builder.ToString();
		}
	}
}
