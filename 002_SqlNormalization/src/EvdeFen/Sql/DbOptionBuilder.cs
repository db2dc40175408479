using System;
using System.Linq.Expressions;

using SqlNormalization;

namespace EvdeFen.Sql {
	/// <summary>
	///   Collects option values keyed by <see cref="DbOptions"/>; a <see cref="DbOption"/> reads
	///   the options it needs from this builder.
	/// </summary>
	/// <seealso cref="DbOption"/>
	public
	class DbOptionBuilder {
		/// <summary>
		///   Set a flag value for a feature name, unless a value was already set for it. It is up to the
		///   Statement or Connection implementation to query for the options they allow, and adhere to
		///   the settings of those options.
		/// </summary>
		/// <param name="option">
		///   The feature name.
		/// </param>
		/// <param name="val">
		///   The value set for the option.
		/// </param>
		public
		DbOptionBuilder Config(DbOptions option, object val) {
			// The first value set for an option wins; later Config calls for the same option are
			// ignored, since SetOption only adds absent keys.
			SetOption(option, val);
			return this;
		}
		/// <summary>
		///   Used internally to query for an option and convert it to a string.
		/// </summary>
		/// <param name="configName">
		///   The name of the feature flag.
		/// </param>
		/// <returns>
		///   The string representation of the value for this option.
		/// </returns>
		public
		string GetConfigAsString(DbOptions configName) {
			// A missing option, or one that is neither a string nor a string array, comes back as
			// an empty string.
			return GetConfigAsString(configName, "");
		}
		/// <summary>
		///   Used internally to query for an option and convert it into a string. The
		///   nullValue is used if the option does not exist.
		/// </summary>
		/// <param name="configName">
		///   The name of the feature flag.
		/// </param>
		/// <param name="nullValue">
		///   The value to return if the option does not exist.
		/// </param>
		/// <returns>
		///   The value as a string or the nullValue if the value does not exist.
		/// </returns>
		public
		string GetConfigAsString(DbOptions configName, string nullValue) {
			object obj = GetOption(configName);
			// A string array is joined with commas; values of any other type fall back to
			// nullValue.
			return obj is string str? str:
				obj is string[] arr? StringHelper.Join(",", arr, true):
				nullValue;
		}
		/// <summary>
		///   Used internally to query for an option and convert it to a string[].
		/// </summary>
		/// <param name="configName">
		///   The name of the option.
		/// </param>
		/// <returns>
		///   The value as a string[] or an empty array if the value does not exist.
		/// </returns>
		public
		string[] GetConfigAsStringArray(DbOptions configName) {
			// A new empty array is made on each call, so callers may keep it without sharing it.
			return GetConfigAsStringArray(configName, new string[0]);
		}
		/// <summary>
		///   Used internally to query for an option and convert it into a string[]. The
		///   nullValue is used if the option does not exist.
		/// </summary>
		/// <param name="configName">
		///   The name of the option.
		/// </param>
		/// <param name="nullValue">
		///   The value to return if the option does not exist.
		/// </param>
		/// <returns>
		///   The value as a string[] or the nullValue if the value does not exist.
		/// </returns>
		public
		string[] GetConfigAsStringArray(DbOptions configName, string[] nullValue) {
			object obj = GetOption(configName);
			// There is no conversion; a single string stored for the option gives nullValue, not a
			// one-element array.
			return obj is string[] arr? arr: nullValue;
		}
		/// <summary>
		///   Used internally to query for an option and convert it to a boolean.
		/// </summary>
		/// <param name="configName">
		///   The name of the option.
		/// </param>
		/// <returns>
		///   The value as a boolean. Defaults to false, if not specified.
		/// </returns>
		public
		bool GetConfigAsBoolean(DbOptions configName) {
			return GetConfigAsBoolean(configName, false);
		}
		/// <summary>
		///   Used internally to query for an option and convert it into a boolean. The
		///   nullValue is used if the option does not exist.
		/// </summary>
		/// <param name="configName">
		///   The name of the option.
		/// </param>
		/// <param name="nullValue">
		///   The value to return if the option does not exist.
		/// </param>
		/// <returns>
		///   The value as a boolean or the nullValue if the value does not exit.
		/// </returns>
		public
		bool GetConfigAsBoolean(DbOptions configName, bool nullValue) {
			object obj = GetOption(configName);
			// Only a stored bool counts; a string such as "true" gives nullValue.
			return obj is bool b? b: nullValue;
		}
		/// <summary>
		///   Used internally to query for an option and convert it to a int.
		/// </summary>
		/// <param name="configName">
		///   The name of the option.
		/// </param>
		/// <returns>
		///   The value as an integer or -1 if the option does not exist.
		/// </returns>
		public
		int GetConfigAsInteger(DbOptions configName) {
			// The -1 default means "not set", so a real value of -1 cannot be told apart from a
			// missing option.
			return GetConfigAsInteger(configName, -1);
		}
		/// <summary>
		///   Used internally to query for an option and convert it into an integer. The
		///   nullValue is used if the option does not exist.
		/// </summary>
		/// <param name="configName">
		///   The name of the option.
		/// </param>
		/// <param name="nullValue">
		///   The value to return if the option does not exist.
		/// </param>
		/// <returns>
		///   The value as an integer or the nullValue if the value does not exist.
		/// </returns>
		public
		int GetConfigAsInteger(DbOptions configName, int nullValue) {
			object obj = GetOption(configName);
			// Only a boxed int matches; a long or a string falls back to nullValue.
			return obj is int e? e: nullValue;
		}
		/// <summary>
		///   Used internally to query for an option and convert it to an object.
		/// </summary>
		/// <param name="configName">
		///   The name of the options.
		/// </param>
		/// <returns>
		///   The value as an Object or null if they do not exist.
		/// </returns>
		public
		object? GetConfigAsObject(DbOptions configName) {
			return GetOption(configName);
		}
		/// <summary>
		///   Used internally to query for an option and convert it to an object. The
		///   nullValue is used if the option does not exist.
		/// </summary>
		/// <param name="configName">
		///   The name of the option.
		/// </param>
		/// <param name="nullValue">
		///   The value to return if the option does not exist.
		/// </param>
		/// <returns>
		///   The value as an Object or the nullValue if the value does not exist.
		/// </returns>
		public
		object GetConfigAsObject(DbOptions configName, object nullValue) {
			object obj = GetOption(configName);
			// A stored null and a missing option both give nullValue.
			return obj == null? nullValue: obj;
		}
		/// <summary>
		///   Used internally to clear instance
		/// </summary>
		public
		void Clear() {
			_options.Clear();
		}
		/// <summary>
		///   Copies every option of the given builder into this one.
		/// </summary>
		public
		void Copy(DbOptionBuilder obj) {
			// Options are copied through Put, not SetOption, so values from the source replace any
			// this builder already holds for the same option.
			IValueHolder e = StringHelper.GetKeys<DbOptions, object>(obj._options);
			while (e.HasMoreElements()) {
				DbOptions name = (DbOptions)e.NextElement();
				_options.Put(name, obj._options.Get(name)!);
			}
		}

		void SetOption(DbOptions configName, object configValue) {
			// The check on the key alone keeps the first value, even a null one, from being
			// replaced.
			bool contains = _options.ContainsKey(configName);
			if (!contains) {
				_options.Put(configName, configValue);
			}
		}

		object? GetOption(DbOptions configName) {
			// The key check separates a missing option from a stored value before the Get call.
			return _options.ContainsKey(configName) ? _options.Get(configName)! : null;
		}
		private readonly
		KeyedMap<DbOptions, object> _options = new KeyedMap<DbOptions, object>();
	} // DbOptionBuilder
}
