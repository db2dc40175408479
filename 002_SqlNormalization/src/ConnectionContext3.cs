using System;

namespace SqlNormalization
{
	/**
	 * Wraps a connection string builder and tracks the negotiation state of the connection.
	 */
	internal class ConnectionContext3
	{
		/** The connection string applied to this connection. */
		string connectionString;

		/** The last transfer state value applied. */
		long transferredBytes;

		int socketTimeout;

		/** True once negotiation has been marked. */
		bool negotiated;

		/** The connection string builder. */
		ConnectionStringBuilder builder;

		/** Set when POST data has been deferred after persistent authentication. */
		bool postDataDeferred = false;

		/**
		 * Creates a new context.
		 * @param p_sUrl connection string to apply
		 */
		public ConnectionContext3(string p_sUrl, int p_nSocketTimeout)
		{
			connectionString = p_sUrl;

			// Make a new builder.
			builder = new ConnectionStringBuilder((ConnectionCallbacks)null);
			socketTimeout = p_nSocketTimeout;

			// Keep the connection alive when a connection string is given.
			if (this.connectionString != null && this.connectionString.Length > 0)
			{
				builder.nS("KeepAlive=True");
				builder.nS("PreserveConnection=true");
			}

			negotiated = false;
		}

		/**
		 * Returns whether negotiation has been marked.
		 */
		public bool IsNegotiated()
		{
			return negotiated;
		}

		/**
		 * Gets the connection string.
		 */
		public string GetConnectionString()
		{
			return this.connectionString;
		}

		/**
		 * Gets the last transfer state value applied.
		 */
		public long GetTransferredBytes()
		{
			return transferredBytes;
		}

		/**
		 * Checks whether the builder is ready.
		 */
		public bool IsReady()
		{
			return builder.i() && builder.y();
		}

		/**
		 * Checks whether the builder is ready and POST data has been deferred.
		 */
		public bool IsReadyForPost()
		{
			return IsReady() && postDataDeferred;
		}

		/**
		 * Gets the user name.
		 *
		 * @return The user name.
		 */
		public string GetUserName()
		{
			return builder.gn();
		}

		/**
		 * Gets the data source.
		 */
		public string GetDataSource()
		{
			return builder.gK();
		}

		/**
		 * Gets the dialect.
		 */
		public string GetDialect()
		{
			return builder.fP();
		}

		/**
		 * Sets the connection string on the builder.
		 *
		 * @param p_sConnectionString The connection string.
		 */
		public void SetConnectionString(string p_sConnectionString)
		{
			ApplyUri(p_sConnectionString);
			builder.ng(p_sConnectionString);
		}

		/**
		 * Sets the data source.
		 *
		 * @param p_sDataSource The data source.
		 */
		public void SetDataSource(string p_sDataSource)
		{
			builder.nJ(p_sDataSource);
		}

		/**
		 * Sets the dialect.
		 *
		 * @param p_sDialect The dialect.
		 */
		public void SetDialect(string p_sDialect)
		{
			builder.DY(p_sDialect);
		}

		/**
		 * Configures the builder with the given callbacks.
		 *
		 * @param p_cCallbacks the callbacks.
		 * @return The builder.
		 */
		public ConnectionStringBuilder ConfigureBuilder(ConnectionCallbacks p_cCallbacks)
		{
			builder.H((BufferedListener)p_cCallbacks);
			return builder;
		}

		/**
		 * Applies the transfer state and resets the builder.
		 *
		 * @param p_eTimeout the value to store, ignored when negative.
		 */
		public void ApplyTransferState(long p_eTimeout)
		{
			if (p_eTimeout >= 0)
			{
				transferredBytes = p_eTimeout;
			}

			builder.H((BufferedListener)null);
			builder.nV(null);
			builder.nr(null);

			builder.nS("ResetTransferredData");

			// See if persistent authentication has been performed before.
			bool bAuthenticated = false;
			for (int i = 0; i < builder.fC(); ++i)
			{
				string sKey = builder.DJ(i);

				if (sKey.Equals("Persistent-Auth"))
				{
					string sValue = builder.DS(i);
					bAuthenticated = StringSlicer.O(sValue, "true");
				}
			}

			builder.o();
			builder.gS();

			if (bAuthenticated)
			{
				builder.nS("PostDataAfterNegotiate=false");
				postDataDeferred = true;
			}
		}

		/**
		 * Resets the builder.
		 */
		internal void Reset()
		{
			ApplyTransferState(0);
		}

		/**
		 * Marks the connection as negotiated.
		 */
		internal void MarkNegotiated()
		{
			negotiated = true;
		}

		/**
		 * Connects the builder, logging provider failures.
		 */
		internal void Connect()
		{
			try
			{
				builder.H((BufferedListener)null);
				builder.gT();
			}
			catch (ProviderException ioe)
			{
				NoOpScope.LogException(ioe);
			}
		}

		/**
		 * Populates the host and scheme using the specified url.
		 * @param p_sUrl the url for which to populate the connection parameters
		 */
		private void ApplyUri(string p_sUrl)
		{
			System.Uri cUrl = new System.Uri(p_sUrl);
			builder.nc(cUrl.Host);
			builder.nW(cUrl.Scheme);
		}
	}
}
