/*
 * Answers connection property lookups from two sources: names starting with an underscore go to
 * the wrapped connection, and other names pass through StringHelper.fH and are looked up in the
 * local map, giving null when absent. The boolean and integer getters build on that lookup.
 * Setting a property always writes to the connection and discards any exception it throws.
 */
namespace SqlNormalization {
	using System;
	internal class ConnectionPropertyProvider : EvdeFen.Sql.IConnectionProperties {
		private EvdeFen.Sql.IDataConnection connection;

		private KeyedMap<string, string> properties;

		public string GetConnectionProperty(string propertyName) {
			bool isMeta = propertyName.StartsWith("_");
			if (isMeta == false) {
				string key = StringHelper.fH(propertyName);
				bool found = properties.ContainsKey(key);
				if (found) {
					return properties.v(key);
				} else return null;
			}
			return connection.GetConnectionProperty(propertyName);
		}

		public bool GetConnectionPropertyAsBoolean(string propertyName, bool defaultValue) {
			return StringHelper.QD(GetConnectionProperty(propertyName), defaultValue);
		}

		public int GetConnectionPropertyAsInt(string propertyName, int defaultValue) {
			try {
				// Any exception raised while parsing falls back to defaultValue.
				return StringHelper.ParseInt(GetConnectionProperty(propertyName), defaultValue);
			} catch (Exception) {
				return defaultValue;
			}
		}

		public void SetConnectionProperty(string propertyName, string value) {
			try {
				connection.SetConnectionProperty(propertyName, value);
			} catch (Exception) {
			}
		}

		public EvdeFen.Sql.IDataConnection Connection() {
			return connection;
		}
	}
}
