/*
 * Copies option values out of a DbOptionBuilder into public fields once, when it is constructed.
 * Later Config calls on that builder do not change an existing DbOption. The getters return those
 * fields as they stand.
 */
namespace EvdeFen.Sql {
	/// <summary>
	/// A configuration of behavior flags that impact other methods in Statement or Conenction
	/// implementations.
	/// </summary>
	/// <seealso cref="DbOptionBuilder"/>
	public sealed
	class DbOption {
		public bool SourceResolvesAliases;
		public bool SupportsAccessMultipleIdSelect;
		public string[] PreferredDateFormats;
		public string[] PreferredTimeFormats;
		public string[] ServerSideFunctions;
		public bool HasDynamicProperty;
		public bool SourceResolvesConstantColumns;

		public bool AllowMultipleConnections;
		public string[] SqlCap;
		public bool SupportTransaction;

		public
		DbOption(DbOptionBuilder builder) {
			// Each boolean option that is absent, or not stored as a bool, reads as false, because
			// GetConfigAsBoolean falls back to false.
			SourceResolvesAliases = builder.GetConfigAsBoolean(DbOptions.SourceResolvesAliases);
			SupportsAccessMultipleIdSelect = builder.GetConfigAsBoolean(DbOptions.SupportsAccessMultipleIdSelect);
			// A missing format list, or one stored as something other than a string[], falls back
			// to an empty array, so these fields are not null after construction.
			PreferredDateFormats = builder.GetConfigAsStringArray(DbOptions.PreferredDateFormats, new string[0]);
			PreferredTimeFormats = builder.GetConfigAsStringArray(DbOptions.PreferredTimeFormats, new string[0]);
			// The one-argument overload also defaults to an empty array.
			ServerSideFunctions = builder.GetConfigAsStringArray(DbOptions.ServerSideFunctions);
			HasDynamicProperty = builder.GetConfigAsBoolean(DbOptions.HasDynamicProperty);
			SourceResolvesConstantColumns = builder.GetConfigAsBoolean(DbOptions.SourceResolvesConstantColumns);
			SupportTransaction = builder.GetConfigAsBoolean(DbOptions.SupportTransaction);
			// These two are not read from the builder: AllowMultipleConnections is always true and
			// SqlCap is always null once construction ends.
			AllowMultipleConnections = true;
			SqlCap = null;
		}
		public
		bool GetSourceResolvesAliases() {
			return SourceResolvesAliases;
		}
		public
		bool GetSupportsAccessMultipleIdSelect() {
			return SupportsAccessMultipleIdSelect;
		}
		public
		string[] GetPreferredDateFormats() {
			// Returns the array instance the builder held, so edits to its elements also show up
			// in the builder.
			return PreferredDateFormats;
		}
		public
		string[] GetPreferredTimeFormats() {
			return PreferredTimeFormats;
		}
		public
		string[] GetServerSideFunctions() {
			return ServerSideFunctions;
		}
		public
		bool GetHasDynamicProperty() {
			return HasDynamicProperty;
		}
		public
		bool GetSourceResolvesConstantColumns() {
			return SourceResolvesConstantColumns;
		}
	}
}
