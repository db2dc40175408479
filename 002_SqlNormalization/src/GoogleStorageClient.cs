/*
 * Storage client that authenticates through an OAuth session set up with Google's auth and token
 * endpoints and the cloud-platform scope. The constructor passes 2 to the base and builds its own
 * pending, ready and done queues. It keeps the owner when that object implements IGoogleClient, so
 * SetFlags can forward to it. The access token is held locally as well as in the base;
 * ResetCredentials clears it, and WriteBytes fetches one from the OAuth session when the local
 * copy is empty. Config lookups are checked here before falling back to the base.
 */
using System.Security;
using System.Security.Cryptography;

using EvdeFen.Sql;

namespace SqlNormalization {
	internal class GoogleStorageClient : ClientBase<RequestArgs, ResponseArgs, ItemArgs> {
		public GoogleStorageClient(object owner, object settings)
			: base(owner, settings, 2)
		{
			this.pendingQueue = new AttributeList();
			this.readyQueue = new AttributeList();
			this.doneQueue = new AttributeList();
			this.accessToken = new ItemList();
			this.googleClient = null;
			// The OAuth session receives this client as its third argument. Its endpoints and
			// scope are set immediately, so it is configured before any config value is applied.
			this.oauth = new OAuthSession(null, settings, this);
			this.oauth.K("https://accounts.google.com/o/oauth2/auth", "https://accounts.google.com/o/oauth2/token", "https://www.googleapis.com/auth/cloud-platform");
			this.oauth.W().NR( 1 );
			bool isClient = owner is IGoogleClient;
			if (isClient)
			{
				this.googleClient = (IGoogleClient)owner;
			}
		}
		protected internal override RequestArgs NewRequestArgs()
		{
			return new RequestArgs();
		}
		protected internal override ResponseArgs NewResponseArgs()
		{
			return new ResponseArgs();
		}
		protected internal override ItemArgs NewItemArgs()
		{
			return new ItemArgs();
		}
		protected internal override AttributeList GetPendingQueue()
		{
			return this.pendingQueue;
		}
		protected internal override AttributeList GetReadyQueue()
		{
			return this.readyQueue;
		}
		protected internal override AttributeList GetDoneQueue()
		{
			return this.doneQueue;
		}
		public override void SetAccessToken(string token)
		{
			// Stored locally first so GetAuthToken and the token check in WriteBytes see the same
			// value the base was given.
			this.accessToken.m(token);
			base.SetAccessToken(token);
		}
		public override string GetAuthToken()
		{
			return this.accessToken.u();
		}
		public OAuthProfile GetAuthorizer()
		{
			return this.oauth.W();
		}
		/// <summary>
		/// The base reset runs first and the local token is cleared after it. The endpoints are set
		/// again only when elc is true, repeating the constructor's setup.
		/// </summary>
		public override void ResetCredentials()
		{
			base.ResetCredentials();
			this.accessToken.O();
			bool reinitialize = this.elc;
			if (reinitialize)
			{
				this.oauth.K("https://accounts.google.com/o/oauth2/auth", "https://accounts.google.com/o/oauth2/token", "https://www.googleapis.com/auth/cloud-platform");
				this.oauth.W().NR( 1 );
			}
		}
		protected internal override string GetConfigValue(ParameterReader item)
		{
			string value;
			// AccessKey and SecretKey go through this class's own getters and setters. On a write,
			// L() is false, the value from d() is stored and "" is returned.
			bool matches = item.H("AccessKey");
			if (matches)
			{
				bool readAccess = item.L();
				if (readAccess)
				{
					value = this.f();
				}
				else
				{
					this.e(item.d());
					value = "";
				}
			}
			else
			{
				matches = item.H("SecretKey");
				if (matches)
				{
					bool readSecret = item.L();
					if (readSecret)
					{
						value = this.fW();
					}
					else
					{
						this.Hf(item.d());
						value = "";
					}
				}
				else
				{
					// These property names are rejected with error 202 here and never reach the
					// base.
					matches = item.H("CopyPartRange") || item.H("EnableTransferAcceleration") || item.H("ProductToken") || item.H("ResponseCacheControl") || item.H("ResponseContentDisposition") || item.H("ResponseContentEncoding") || item.H("ResponseContentLanguage") || item.H("ResponseContentType") || item.H("ResponseExpires") || item.H("SessionToken") || item.H("UserToken") || item.H("UseServerSideEncryption") || item.H("UseTransferAcceleration");
					if (matches)
					{
						throw new AuthMechanismException(202, "Unknown config property name \"" + item.W() + "\".");
					}
					// Items the OAuth session claims through e() are answered by its L() and never
					// reach the base.
					bool handled = this.oauth != null && this.oauth.e(item);
					if (handled)
					{
						value = this.oauth.L(item);
					}
					else
					{
						matches = item.H("LogLevel");
						if (matches)
						{
							bool readLevel = item.L();
							if (readLevel)
							{
								value = base.GetConfigValue(item);
							}
							else
							{
								// On a LogLevel write the value goes to the OAuth session as well,
								// and then to the base.
								this.oauth.L(item);
								value = base.GetConfigValue(item);
							}
						}
						else
						{
							value = base.GetConfigValue(item);
						}
					}
				}
			}
			return value;
		}
		public void RefreshToken()
		{
			// Passes true, while WriteBytes passes false and does so only when e() is true. Either
			// way, the base then gets the token from oauth.L().
			this.oauth.K(true);
			base.SetAccessToken(this.oauth.L());
		}
		protected internal override void WriteBytes(string target, int position, byte[] buffer, int count, bool flush)
		{
			// A token is pulled from the OAuth session only when oauth.K() holds and
			// accessToken.d() is 0. The call below is base.SetAccessToken, not the override, so
			// accessToken here is not updated by this step.
			bool needsToken = this.oauth.K() && this.accessToken.d() == 0;
			if (needsToken)
			{
				bool expired = this.oauth.e();
				if (expired)
				{
					this.oauth.K(false);
				}
				base.SetAccessToken(this.oauth.L());
			}
			base.WriteBytes(target, position, buffer, count, flush);
		}
		public override void SetFlags(int kind, int value, bool[] flags)
		{
			// Flags are dropped when the owner was not an IGoogleClient.
			bool hasClient = this.googleClient != null;
			if (hasClient)
			{
				this.googleClient.qN(kind, value, flags);
			}
		}
		private ItemList accessToken;
		private OAuthSession oauth;
		private AttributeList pendingQueue;
		private AttributeList readyQueue;
		private AttributeList doneQueue;
		private IGoogleClient googleClient;
	}
}
