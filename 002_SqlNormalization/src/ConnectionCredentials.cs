/*
 * Holds one set of connection credentials: nine string values (user name, password, auth source,
 * mechanism properties, database, service, host, replica set and application name), each kept in
 * its own ItemList field, plus an integer auth mechanism. Each string getter returns what its
 * list's u gives back, and each setter hands the value to that list's m. ClearAll calls O on all
 * nine lists and sets the mechanism back to 0. SetAuthMechanism rejects codes outside 0 to 5, and
 * Clone gives a copy whose lists are separate objects.
 */
using System;
namespace SqlNormalization {
	internal sealed class ConnectionCredentials : ICloneable {
		/// <summary>
		/// Kept within 0 to 5 by SetAuthMechanism; 0 is both the starting value and the value
		/// ClearAll restores.
		/// </summary>
		private int authMechanism;
		/// <summary>
		/// Clear all credential properties.
		/// </summary>
		public
		void
		ClearAll
		(
		)
		{
			userName.O();
			password.O();
			authSource.O();
			authMechanismProperties.O();
			authMechanism = 0;
			databaseName.O();
			serviceName.O();
			hostName.O();
			replicaSetName.O();
			applicationName.O();
		}
		public
		string
		GetUserName
		(
		)
		{
			return userName.u();
		}
		public
		void
		SetUserName
		(
		string value
		)
		{
			userName.m(value);
		}
		public
		string
		GetPassword
		(
		)
		{
			return password.u();
		}
		public
		void
		SetPassword
		(
		string value
		)
		{
			password.m(value);
		}
		public
		string
		GetAuthSource
		(
		)
		{
			return authSource.u();
		}
		public
		void
		SetAuthSource
		(
		string value
		)
		{
			authSource.m(value);
		}
		public
		string
		GetAuthMechanismProperties
		(
		)
		{
			return authMechanismProperties.u();
		}
		public
		void
		SetAuthMechanismProperties
		(
		string value
		)
		{
			authMechanismProperties.m(value);
		}
		public
		int
		GetAuthMechanism
		(
		)
		{
			return authMechanism;
		}
		public
		void
		SetAuthMechanism
		(
		int value
		)
		{
			// Both ends are inclusive, so 0 and 5 pass while -1 or 6 throw with code 202, and the
			// stored value then stays unchanged.
			bool flag = value >= 0 && value <= 5;
			if ( !flag) {
				throw (new AuthMechanismException(202, "Invalid AuthMechanism, must be 0, 1, 2, 3, 4, or 5."));
			}
			authMechanism = value;
		}
		public
		string
		GetDatabaseName
		(
		)
		{
			return databaseName.u();
		}
		public
		void
		SetDatabaseName
		(
		string value
		)
		{
			databaseName.m(value);
		}
		public
		string
		GetServiceName
		(
		)
		{
			return serviceName.u();
		}
		public
		void
		SetServiceName
		(
		string value
		)
		{
			serviceName.m(value);
		}
		public
		string
		GetHostName
		(
		)
		{
			return hostName.u();
		}
		public
		void
		SetHostName
		(
		string value
		)
		{
			hostName.m(value);
		}
		public
		string
		GetReplicaSetName
		(
		)
		{
			return replicaSetName.u();
		}
		public
		void
		SetReplicaSetName
		(
		string value
		)
		{
			replicaSetName.m(value);
		}
		public
		string
		GetApplicationName
		(
		)
		{
			return applicationName.u();
		}
		public
		void
		SetApplicationName
		(
		string value
		)
		{
			applicationName.m(value);
		}
		// Implement ICloneable.
		
		public
		object
		Clone
		(
		)
		
		{
			// MemberwiseClone copies each ItemList field as a reference, so each one is replaced
			// below with a new ItemList holding the same value. Calling a setter or ClearAll on
			// one object is therefore not seen through the other.
			ConnectionCredentials obj = (ConnectionCredentials)MemberwiseClone();
			// authMechanism needs no step here because MemberwiseClone already copied the int by
			// value.
			obj.userName = CopyList(userName);
			obj.password = CopyList(password);
			obj.authSource = CopyList(authSource);
			obj.authMechanismProperties = CopyList(authMechanismProperties);
			obj.databaseName = CopyList(databaseName);
			obj.serviceName = CopyList(serviceName);
			obj.hostName = CopyList(hostName);
			obj.replicaSetName = CopyList(replicaSetName);
			obj.applicationName = CopyList(applicationName);
			return obj;
		}
		/// <summary>
		/// Makes a new ItemList and gives it the value read from source through u, so the copy and
		/// the source are separate objects.
		/// </summary>
		private static ItemList CopyList(ItemList source)
		{
			ItemList copy = new ItemList();
			copy.m(source.u());
			return copy;
		}
		/// <summary>
		/// Every list field is created when the object is built, so the getters, setters and
		/// ClearAll can call into it at once without a null check.
		/// </summary>
		private
		ItemList
		userName  = 
		(
		new
		ItemList
		(
		)
		)
		;
		private ItemList password = (new ItemList());
		private ItemList authSource = (new ItemList());
		private ItemList authMechanismProperties = (new ItemList());
		private ItemList databaseName = (new ItemList());
		private ItemList serviceName = (new ItemList());
		private ItemList hostName = (new ItemList());
		private ItemList replicaSetName = (new ItemList());
		private ItemList applicationName = (new ItemList());
	}
}
