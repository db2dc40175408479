/*
 * Provides a client for file shares on an Azure Storage account: each public operation checks its
 * inputs, builds either a file-service URL (BuildFileServiceUrl, used with shared-key or SAS
 * access) or a management URL (BuildManagementUrl, chosen by UsesTokenAuth for share-level calls),
 * sets query values and headers, and dispatches the request. SendRequest then assembles the final
 * URL with BuildRequestUrl, adds raw headers and authorization in that order, and calls
 * ClearRequestState in a finally block so per-request state does not carry into the next call.
 * Responses are read back into shared fields (listedFiles, listedShares, rangeEntries, metadata,
 * copy fields, list markers) and reported to the owner's observer through the Notify methods.
 * Settings persist between calls until ResetClient restores the defaults in InitializeDefaults,
 * and ResolvePropertyValue exposes many of them by name.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;

namespace SqlNormalization
{
	/// <summary>
	/// Also acts as an IResponseObserver itself; its Notify methods forward to the owner when the
	/// owner implements that interface.
	/// </summary>
	class FileShareClient
		: StorageServiceBase, IResponseObserver, IPropertyReader, IFileWriter
	{
		/// <summary>
		/// The owner becomes the observer only when it implements IResponseObserver; otherwise
		/// every Notify method does nothing.
		/// </summary>
		public FileShareClient(object owner, object context)
			: base(owner, context)
		{
			if (owner is IResponseObserver)
				this.observer = (IResponseObserver)owner;
			// signer and oauth must exist before InitializeDefaults runs, because that method
			// calls into both and would fail on a null field.
			this.signer = new SharedKeySigner(context);
			this.oauth = new OAuthSession(null, context, this);
			this.oauth.K("", "", "");
			// Two JsonDocument instances keep request-body construction (BuildSharePropertiesJson)
			// and response parsing (GetShareProperties, ParseShareListJson) apart, so neither
			// disturbs the other's document.
			this.jsonWriter = new JsonDocument(owner, context);
			this.jsonReader = new JsonDocument(owner, context);
			this.InitializeDefaults();
		}

		/// <summary>
		/// Restores every setting to its default; runs from the constructor and again from
		/// ResetClient after the base reset. A maxResults of -1 means ListDirectory and ListShares
		/// send no page-size value, and a createShareQuota of 0 means CreateShare sends no quota.
		/// </summary>
		void InitializeDefaults()
		{
			this.createShareQuota = 0;
			this.deleteShareSnapshots = false;
			this.p = 0x400000;
			this.maxResults = -1;
			this.sendMetadata = false;
			this.sendMetadataOnCopy = false;
			this.useHttps = true;
			this.accessKey.O();
			this.accountName.O();
			this.signer.e();
			this.copyId.O();
			this.copyProgress.O();
			this.copyStatus.O();
			this.copyStatusDesc.O();
			// This suffix is appended after the account name and ".file" in BuildFileServiceUrl.
			this.endpointSuffix.m(".core.windows.net");
			this.metadata.Clear();
			this.listPrefix.O();
			this.queryParams.Clear();
			this.rangeEntries.Clear();
			this.listedFiles.Clear();
			this.contentBuffer.P();
			this.listMarker.O();
			this.shareName.O();
			this.sharedAccessSignature.O();
			this.listedShares.Clear();
			this.nextMarker.O();
			this.uploadUrl.O();
			this.authToken.O();
			this.rawHeaderText.O();
			this.subscriptionId.O();
			this.resourceGroupName.O();
			// "files" selects the file-service scope in RequestOAuthToken; "shares" is the only
			// other name SetOAuthProfileName accepts.
			this.oauthProfileName.m("files");
			this.tenantId.O();
			if (this.elc)
				this.oauth.K("", "", "");
		}

		public string GetAccessKey()
		{
			return this.accessKey.u();
		}

		public void SetAccessKey(string Val)
		{
			this.accessKey.m(Val);
		}

		public string GetAccountName()
		{
			return this.accountName.u();
		}

		public void SetAccountName(string Val)
		{
			this.accountName.m(Val);
		}

		public string GetEndpointSuffix()
		{
			return this.endpointSuffix.u();
		}

		/// <summary>
		/// The suffix goes straight into every file-service host name, so an empty value falls back
		/// to ".core.windows.net", and a value ending in "/" is shortened by one character because
		/// BuildFileServiceUrl adds its own '/' after the suffix. Example: ".example.net/" is
		/// stored as ".example.net".
		/// </summary>
		public void SetEndpointSuffix(string Val)
		{
			this.endpointSuffix.m(Val);
			this.endpointSuffix.y();
			if (this.endpointSuffix.d() == 0)
				this.endpointSuffix.m(".core.windows.net");
			else if (this.endpointSuffix.KE("/"))
				this.endpointSuffix.B(0, this.endpointSuffix.d()-1);
		}

		int GetMaxResults()
		{
			return this.maxResults;
		}

		/// <summary>
		/// &amp;&amp; binds tighter than ||, so the test reads (Val != -1 &amp;&amp; Val &lt; 1) ||
		/// Val &gt; 5000. Example: -1 passes (no page size sent), 0 fails the first part and
		/// throws, 1 and 5000 pass, and 5001 throws. Failures use error code 202.
		/// </summary>
		void SetMaxResults(int Val)
		{
			if (Val != -1
				&& Val < 1
				|| Val > 5000)
			{
				throw new AuthMechanismException(202, "Valid values for MaxResults are -1 or 1-5000 (inclusive).");
			}
			this.maxResults = Val;
		}

		public AttributeList GetMetadata()
		{
			return this.metadata;
		}

		public string GetRawHeaderText()
		{
			return this.rawHeaderText.u();
		}

		public void SetRawHeaderText(string Val)
		{
			this.rawHeaderText.m(Val);
		}

		public string GetListPrefix()
		{
			return this.listPrefix.u();
		}

		public void SetListPrefix(string Val)
		{
			this.listPrefix.m(Val);
		}

		public AttributeList GetQueryParams()
		{
			return this.queryParams;
		}

		/// <summary>
		/// Both range accessors work on the base class's range value, which ClearRequestState
		/// resets after each request.
		/// </summary>
		public override string GetRange()
		{
			return base.j.u();
		}

		public override void SetRange(string Val)
		{
			base.j.m(Val);
		}

		public AttributeList GetRangeEntries()
		{
			return this.rangeEntries;
		}

		public byte[] GetContentBytes()
		{
			return this.contentBuffer.x();
		}

		public void SetContentBytes(byte[] Val)
		{
			this.contentBuffer.n(Val);
		}

		public string GetListMarker()
		{
			return this.listMarker.u();
		}

		public void SetListMarker(string Val)
		{
			this.listMarker.m(Val);
		}

		public AttributeList GetListedFiles()
		{
			return this.listedFiles;
		}

		public string GetShareName()
		{
			return this.shareName.u();
		}

		/// <summary>
		/// The share name is used in every file-service and management URL; EnsureShareSet makes
		/// share-level and file-level operations throw code 604 while it is empty.
		/// </summary>
		public void SetShareName(string Val)
		{
			this.shareName.m(Val);
			this.shareName.I("/", "");
			this.shareName.P();
		}

		public string GetSharedAccessSignature()
		{
			return this.sharedAccessSignature.u();
		}

		public string GetNextMarker()
		{
			return this.nextMarker.u();
		}

		public void SetNextMarker(string Val)
		{
			this.nextMarker.m(Val);
		}

		public AttributeList GetListedShares()
		{
			return this.listedShares;
		}

		public bool IsHttpsEnabled()
		{
			return this.useHttps;
		}

		public void SetUseHttps(bool Val)
		{
			this.useHttps = Val;
		}

		public OAuthProfile GetOAuthProfile()
		{
			return this.oauth.W();
		}

		/// <summary>
		/// SasToken reads and writes authToken, not sharedAccessSignature: a value here makes
		/// UsesTokenAuth return true and is sent as the authorization value by AddAuthorization,
		/// whereas SharedAccessSignature is appended to URLs by AppendSasToUrl.
		/// </summary>
		public string GetSasToken()
		{
			return this.authToken.u();
		}

		public void SetSasToken(string Val)
		{
			this.authToken.m(Val);
		}

		/// <summary>
		/// Only "files" and "shares" are accepted, anything else throws code 202. After the name is
		/// stored, four profile values are reset to "" so that RequestOAuthToken, which fills in
		/// defaults only for values the profile does not supply, derives the scope and endpoints
		/// from the new profile name.
		/// </summary>
		void SetOAuthProfileName(string Val)
		{
			ItemList val = new ItemList();

			val.m(Val);
			if (!val.S("files") && !val.S("shares"))
				throw new AuthMechanismException(202, "Valid values for OAuthProfile.");

			this.oauthProfileName.m(Val);
			this.oauth.W().H("");
			this.oauth.W().f("");
			this.oauth.W().K("");
			this.oauth.W().R("");
		}

		public override void ResetClient()
		{
			base.ResetClient();
			this.InitializeDefaults();
		}

		/// <summary>
		/// Serves both directions for named settings: prop.L() picks the branch that returns the
		/// current value as text, and the other branch stores the incoming value. Names such as
		/// APIVersion, CopyId or LastStringToSign match only in the prop.L() case and otherwise
		/// fall through to later branches. MaxResults, Endpoint and OAuthProfile go through their
		/// setters so the same validation applies, and names nothing here matches go to the base
		/// class.
		/// </summary>
		protected internal override string ResolvePropertyValue(ParameterReader prop)
		{
			string ret_v = "";

			// Reports the same version string that AddRequestHeaders sends as x-ms-version and
			// CreateSasToken signs as sv.
			if (prop.H("APIVersion") && prop.L())
				ret_v = "2022-11-02";
			else if (prop.H("CopyId") && prop.L())
				ret_v = this.copyId.u();
			else if (prop.H("CopyProgress") && prop.L())
				ret_v = this.copyProgress.u();
			else if (prop.H("CopyStatus") && prop.L())
				ret_v = this.copyStatus.u();
			else if (prop.H("CopyStatusDesc") && prop.L())
				ret_v = this.copyStatusDesc.u();
			else if (prop.H("CreateShareQuota"))
			{
				if (prop.L())
					ret_v = "" + (this.createShareQuota);
				else
					this.createShareQuota = prop.n();
			}
			else if (prop.H("DeleteShareSnapshots"))
			{
				if (prop.L())
					ret_v = this.deleteShareSnapshots ? "True" : "False";
				else
					this.deleteShareSnapshots = prop.f();
			}
			else if (prop.H("Endpoint"))
			{
				if (prop.L())
					ret_v = this.GetEndpointSuffix();
				else
					this.SetEndpointSuffix(prop.d());
			}
			else if (prop.H("FragmentSize") && !prop.L())
				ret_v = "";
			else if (prop.H("LastStringToSign") && prop.L())
				ret_v = this.signer.c();
			else if (prop.H("MaxResults"))
			{
				if (prop.L())
					ret_v = "" + (this.GetMaxResults());
				else
					this.SetMaxResults(prop.n());
			}
			else if (prop.H("SendMetadata"))
			{
				if (prop.L())
					ret_v = this.sendMetadata ? "True" : "False";
				else
					this.sendMetadata = prop.f();
			}
			else if (prop.H("SendMetadataOnCopy"))
			{
				if (prop.L())
					ret_v = this.sendMetadataOnCopy ? "True" : "False";
				else
					this.sendMetadataOnCopy = prop.f();
			}
			else if (prop.H("SharedAccessSignature"))
			{
				if (prop.L())
					ret_v = this.sharedAccessSignature.u();
				else
					this.sharedAccessSignature.m(prop.d());
			}
			else if (prop.H("SubscriptionID"))
			{
				if (prop.L())
					ret_v = this.subscriptionId.u();
				else
					this.subscriptionId.m(prop.d());
			}
			else if (prop.H("ResourceGroupName"))
			{
				if (prop.L())
					ret_v = this.resourceGroupName.u();
				else
					this.resourceGroupName.m(prop.d());
			}
			else if (prop.H("OAuthProfile"))
			{
				if (prop.L())
					ret_v = this.oauthProfileName.u();
				else
					this.SetOAuthProfileName(prop.d());
			}
			else if (prop.H("TenantID"))
			{
				if (prop.L())
					ret_v = this.tenantId.u();
				else
					this.tenantId.m(prop.d());
			}
			else if (this.oauth != null && this.oauth.e(prop))
				ret_v = this.oauth.L(prop);
			else if (prop.H("LogLevel"))
			{
				if (prop.L())
					ret_v = base.ResolvePropertyValue(prop);
				else
				{
					// When LogLevel is set, the value goes to the OAuth session as well as to the
					// base class, and the base class's result is returned.
					this.oauth.L(prop);
					ret_v = base.ResolvePropertyValue(prop);
				}
			}
			else if (prop.H("Range"))
			{
				if (prop.L())
					ret_v = base.j.u();
				else
					base.j.m(prop.d());
			}
			else
				ret_v = base.ResolvePropertyValue(prop);

			return ret_v;
		}

		/// <summary>
		/// The share, destination path and copy id are checked before any URL is built. The request
		/// carries comp=copy and the copy id as query values plus an x-ms-copy-action header of
		/// "abort".
		/// </summary>
		public void AbortFileCopy(string destFilePath, string copyIdValue)
		{
			this.EnsureShareSet();
			this.u(destFilePath, "DestFilePath must be specified when calling this method.", true);
			this.Dc(copyIdValue, "CopyId must be specified when calling this method.");

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), destFilePath, url);
			this.t("comp", "copy");
			this.t("copyid", copyIdValue);
			this.e("x-ms-copy-action", "abort");
			this.m(url.u(), 5, "");
		}

		/// <summary>
		/// Entries are appended, so adding the same name twice produces two entries and two
		/// headers. Names are stored as given; AddMetadataHeaders adds the x-ms-meta- prefix when
		/// needed, and ReadMetadataHeaders clears the list before refilling it from a response.
		/// </summary>
		public void AddMetadata(string name, string value)
		{
			MetadataEntry entry = new MetadataEntry();
			entry.L(name);
			entry.I(value);
			this.metadata.Add(entry);
		}

		public void AddQueryParam(string name, string value)
		{
			this.R(this.queryParams, name, value, false);
		}

		/// <summary>
		/// Bounds are inclusive and both are checked before the request, each failure throwing code
		/// 202. Example: first 0 and last 511 produce an x-ms-range of "bytes=0-511"; first 10 with
		/// last 5 throws.
		/// </summary>
		public void ClearRange(string filePath, long first, long last)
		{
			this.EnsureShareSet();
			this.u(filePath, "DestFilePath must be specified when calling this method.", true);
			if (first < 0)
				throw new AuthMechanismException(202, "First must be greater than or equal to 0.");
			if (last < 0)
				throw new AuthMechanismException(202, "Last must be greater than or equal to 0.");
			if (last < first)
				throw new AuthMechanismException(202, "Last must be greater than or equal to First.");

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), filePath, url);
			this.t("comp", "range");
			this.e("x-ms-write", "clear");
			this.Y.O("bytes=%lld-%lld", first, last);
			this.e("x-ms-range", this.Y.u());
			this.m(url.u(), 5, "");
		}

		/// <summary>
		/// toShare is optional; when it is empty the copy goes to the current share. The source URL
		/// is built with BuildFileServiceUrl, so any SharedAccessSignature is included in the
		/// x-ms-copy-source value.
		/// </summary>
		public string CopyFile(string fromFilePath, string toFilePath, string toShare)
		{
			this.EnsureShareSet();
			this.u(fromFilePath, "FromFilePath must be specified when calling this method.", true);
			this.u(toFilePath, "ToFilePath must be specified when calling this method.", true);

			ItemList targetShare = new ItemList();
			targetShare.m((((EmptyBytes)this).c(toShare) > 0) ? toShare : this.shareName.u());
			targetShare.P();
			ItemList targetUrl = new ItemList();
			this.BuildFileServiceUrl(targetShare.u(), toFilePath, targetUrl);
			this.BuildFileServiceUrl(this.shareName.u(), fromFilePath, this.Y);
			this.e("x-ms-copy-source", this.Y.u());
			if (this.sendMetadataOnCopy)
				this.AddMetadataHeaders();

			this.m(targetUrl.u(), 5, "");
			// ReadCopyStatus fills the copy fields from the response headers. The copy id is
			// returned only when the status reads "pending"; in every other case the caller gets
			// "", and the status stays readable through the CopyStatus property.
			this.ReadCopyStatus();

			return this.copyStatus.S("pending") ? this.copyId.u() : "";
		}

		/// <summary>
		/// Returns the normalized path the file was created under, so "docs/a.txt" comes back with
		/// a leading '/'. A length of 0 is accepted and sent as x-ms-content-length. UploadFile
		/// calls this before writing any ranges.
		/// </summary>
		public string CreateFile(string newFilePath, long fileLength)
		{
			this.EnsureShareSet();
			this.u(newFilePath, "NewFilePath must be specified when calling this method.", true);
			if (fileLength < 0)
				throw new AuthMechanismException(202, "FileLength must be greater than or equal to 0.");

			this.NormalizePath(newFilePath, this.Y);

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), this.Y.u(), url);
			this.e("x-ms-type", "file");
			this.B("x-ms-content-length", fileLength);
			if (this.sendMetadata)
				this.AddMetadataHeaders();

			this.m(url.u(), 5, "");

			return this.Y.u();
		}

		/// <summary>
		/// Same flow as CreateFile, but restype=directory selects a directory and no length header
		/// is sent.
		/// </summary>
		public string CreateDirectory(string newFolderPath)
		{
			this.EnsureShareSet();
			this.u(newFolderPath, "NewFolderPath must be specified when calling this method.", true);

			this.NormalizePath(newFolderPath, this.Y);

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), this.Y.u(), url);
			this.t("restype", "directory");
			if (this.sendMetadata)
				this.AddMetadataHeaders();

			this.m(url.u(), 5, "");

			return this.Y.u();
		}

		/// <summary>
		/// With token authentication the share is created through the management URL, with a JSON
		/// body from BuildSharePropertiesJson carrying the quota and, when sendMetadata is set, the
		/// metadata. Otherwise the file-service URL with restype=share is used, and quota and
		/// metadata go out as headers. A quota of 0 is left out on both paths.
		/// </summary>
		public void CreateShare()
		{
			this.EnsureShareSet();

			ItemList url = new ItemList();

			if (this.UsesTokenAuth())
			{
				ItemList body = new ItemList();
				this.BuildManagementUrl(this.shareName.u(), url);
				this.t("api-version", "2023-01-01");
				this.BuildSharePropertiesJson(this.createShareQuota, body);

				this.m(url.u(), 5, body.u());
			}
			else
			{
				this.BuildFileServiceUrl(this.shareName.u(), "", url);
				this.t("restype", "share");
				if (this.createShareQuota > 0)
					this.m("x-ms-share-quota", this.createShareQuota);
				if (this.sendMetadata)
					this.AddMetadataHeaders();

				this.m(url.u(), 5, "");
			}
		}

		/// <summary>
		/// The request targets the new path, and the old path is sent in x-ms-file-rename-source.
		/// Both URLs come from BuildFileServiceUrl, so both carry any SharedAccessSignature. The
		/// replace-if-exists header is added only when ekw is set.
		/// </summary>
		public void RenameFile(string oldFilePath, string newFilePath)
		{
			this.EnsureShareSet();
			this.u(oldFilePath, "OldFilePath must be specified when calling this method.", true);
			this.u(newFilePath, "NewFilePath must be specified when calling this method.", true);

			ItemList url = new ItemList();
			ItemList sourceUrl = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), newFilePath, url);
			this.BuildFileServiceUrl(this.shareName.u(), oldFilePath, sourceUrl);
			this.t("comp", "rename");
			this.e("x-ms-file-rename-source", sourceUrl.u());
			if (this.ekw)
				this.e("x-ms-file-rename-replace-if-exists", "true");

			this.m(url.u(), 5, "");
		}

		/// <summary>
		/// Like RenameFile but with restype=directory, and no replace-if-exists header is ever
		/// added here.
		/// </summary>
		public void RenameDirectory(string oldDirPath, string newDirPath)
		{
			this.EnsureShareSet();
			this.u(oldDirPath, "oldDirPath must be specified when calling this method.", true);
			this.u(newDirPath, "newDirPath must be specified when calling this method.", true);

			ItemList url = new ItemList();
			ItemList sourceUrl = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), newDirPath, url);
			this.BuildFileServiceUrl(this.shareName.u(), oldDirPath, sourceUrl);
			this.t("comp", "rename");
			this.t("restype", "directory");
			this.e("x-ms-file-rename-source", sourceUrl.u());

			this.m(url.u(), 5, "");
		}

		public void DeleteFile(string filePath)
		{
			this.EnsureShareSet();
			this.u(filePath, "FilePath must be specified when calling this method.", true);

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), filePath, url);

			this.m(url.u(), 6, "");
		}

		/// <summary>
		/// Differs from DeleteFile only by restype=directory.
		/// </summary>
		public void DeleteDirectory(string dirPath)
		{
			this.EnsureShareSet();
			this.u(dirPath, "FilePath must be specified when calling this method.", true);

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), dirPath, url);
			this.t("restype", "directory");

			this.m(url.u(), 6, "");
		}

		/// <summary>
		/// Snapshot deletion is requested differently on the two paths: as a $include=snapshots
		/// query value on the management URL, and as an x-ms-delete-snapshots header on the
		/// file-service URL.
		/// </summary>
		public void DeleteShare()
		{
			this.EnsureShareSet();

			ItemList url = new ItemList();

			if (this.UsesTokenAuth())
			{
				this.BuildManagementUrl(this.shareName.u(), url);
				this.t("api-version", "2023-01-01");
				if (this.deleteShareSnapshots)
					this.t("$include", "snapshots");
			}
			else
			{
				this.BuildFileServiceUrl(this.shareName.u(), "", url);
				this.t("restype", "share");
				if (this.deleteShareSnapshots)
					this.e("x-ms-delete-snapshots", "include");
			}

			this.m(url.u(), 6, "");
		}

		public void DownloadFile(string filePath)
		{
			this.EnsureShareSet();
			this.u(filePath, "FilePath must be specified when calling this method.", true);

			ItemList url = new ItemList();
			ItemList range = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), filePath, url);
			// The range text comes from uE and is sent as the x-ms-range header.
			this.uE(range);
			this.I("x-ms-range", range.u());

			try
			{
				this.ub(true);
				this.uK(true);
				this.K(url.u(), 1, "", false);
			}
			catch (AuthMechanismException e)
			{
				if (e.O() == 301)
				{
					try
					{
						this.uC(this.contentBuffer);
					}
					catch (Exception)
					{
					}
				}
				throw e;
			}
			finally
			{
				this.dl();
			}

			this.S(this.contentBuffer, true);
		}

		/// <summary>
		/// Resource type 0 marks a file in FetchProperties, which also reads the copy status.
		/// </summary>
		public void GetFileProperties(string filePath)
		{
			this.EnsureShareSet();
			this.u(filePath, "FilePath must be specified when calling this method.", true);
			this.FetchProperties(filePath, 0);
		}

		/// <summary>
		/// Resource type 1 marks a directory, which adds restype=directory and skips the copy
		/// status.
		/// </summary>
		public void GetDirectoryProperties(string dirPath)
		{
			this.EnsureShareSet();
			this.u(dirPath, "FilePath must be specified when calling this method.", true);
			this.FetchProperties(dirPath, 1);
		}

		/// <summary>
		/// Builds a signed URL without sending any request. The account name and access key are
		/// required. Permissions and expiry may be left out only when queryParams holds an "si"
		/// entry with a non-empty value.
		/// </summary>
		public string CreateSasToken(string path, string permissions, string startTime, string expiryTime)
		{
			this.EnsureShareSet();
			this.Dc(this.accountName.u(), "The Account property must be set before calling this method.");
			this.Dc(this.accessKey.u(), "The AccessKey property must be set before calling this method.");

			int siIndex = this.DQ(this.queryParams, "si");
			if (siIndex < 0
				|| ((EmptyBytes)this).c(((QueryParameter2)this.queryParams[siIndex]).v()) == 0)
			{
				this.Dc(permissions, "Permissions must be specified when calling this method unless a non-empty \"si\" query parameter is present.");
				this.Dc(expiryTime, "ExpiryTime must be specified when calling this method unless a non-empty \"si\" query parameter is present.");
			}

			ItemList filePath = new ItemList();
			this.NormalizePath(path, filePath);
			// A path that normalizes to "/" is treated as no path, so sr becomes "s" and the
			// signed resource is only the share name; any other path gives sr "f" and a resource
			// of the share name followed by the normalized path.
			if (filePath.S("/"))
				filePath.O();

			this.Y.O();
			try
			{
				ItemList resource = new ItemList();
				this.t("sv", "2022-11-02");
				this.DH("sp", permissions);
				this.DH("st", startTime);
				this.DH("se", expiryTime);
				this.t("sr", (filePath.d() > 0) ? "f" : "s");
				resource.m(this.shareName.u());
				if (filePath.d() > 0)
					resource.K(filePath.u());

				// User query parameters are added before signing so they are part of what signer.B
				// covers; the signature is then added as sig.
				this.AddQueryParams(true);
				this.signer.f(this.accountName.u(), this.accessKey.u());
				this.signer.B("file", resource.u(), this.eli, this.Y);
				this.t("sig", this.Y.u());
				// resource is reused to hold the file-service URL, which BuildRequestUrl combines
				// with the collected query values into Y.
				this.BuildFileServiceUrl(this.shareName.u(), filePath.u(), resource);
				this.BuildRequestUrl(resource.u(), this.Y);
			}
			finally
			{
				// ClearRequestState runs even when signing fails, so the SAS fields set above are
				// not left behind for the next request.
				this.ClearRequestState();
			}

			return this.Y.u();
		}

		/// <summary>
		/// Sends comp=rangelist and rebuilds rangeEntries from the /Ranges elements. Entries are
		/// counted from 1, and the list is cleared only after the response arrives, so a failed
		/// request leaves the previous entries in place. An empty response gives an empty list.
		/// </summary>
		public void ListFileRanges(string filePath)
		{
			this.EnsureShareSet();
			this.u(filePath, "FilePath must be specified when calling this method.", true);

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), filePath, url);
			this.t("comp", "rangelist");
			this.m(url.u(), 1, "");
			this.G("/Ranges");
			this.rangeEntries.Clear();

			int val = this.O();
			if (val > 0)
			{
				int i;

				for (i = 1; i <= val; i++)
				{
					RangeEntry range = new RangeEntry();

					this.Q("/Ranges", i, "/Start");
					range.m(this.Pq());
					this.Q("/Ranges", i, "/End");
					range.d(this.Pq());
					this.rangeEntries.Add(range);
				}
			}
		}

		/// <summary>
		/// elj stays true while the requests run, so SendRequest skips its dj() call and dj() runs
		/// once here beforehand. The result replaces listedShares with a single entry, and
		/// NotifyEntry runs only after the finally block has reset elj.
		/// </summary>
		public void GetShareProperties()
		{
			this.EnsureShareSet();

			ListingItem share = new ListingItem();
			try
			{
				this.elj = true;
				this.dj();
				ItemList url = new ItemList();

				if (this.UsesTokenAuth())
				{
					ItemList response = new ItemList();
					this.BuildManagementUrl(this.shareName.u(), url);
					this.t("api-version", "2023-01-01");
					this.t("$expand", "stats");
					this.m(url.u(), 1, "");

					// The management response is parsed as JSON from /json/id onward, and
					// ParseShareJson walks that node and its following siblings for etag, name and
					// properties.
					this.jsonReader.YH();
					this.jsonReader.v(true);
					this.jsonReader.uv(3);
					this.ur(response);
					if (response.d() > 0)
					{
						this.jsonReader.u(response.u());
						this.jsonReader.Yf();
						this.jsonReader.L("/json/id");
						JsonNode node = this.jsonReader.L();

						this.ParseShareJson(node, share);
					}
				}
				else
				{
					// The file-service path needs two requests: the first reads quota, ETag,
					// modified time and metadata from headers, and the second adds comp=stats to
					// read ShareUsageBytes from the body.
					this.BuildFileServiceUrl(this.shareName.u(), "", url);
					this.t("restype", "share");
					this.m(url.u(), 3, "");
					this.FillSharePropertiesFromHeaders(this.shareName.u(), share);

					this.ReadMetadataHeaders();
					this.t("restype", "share");
					this.t("comp", "stats");
					this.m(url.u(), 1, "");
					this.G("/ShareStats/ShareUsageBytes");
					share.K(this.z());
				}

				this.listedShares.Clear();
				this.listedShares.Add(share);
			}
			finally
			{
				this.elj = false;
			}

			this.NotifyEntry(share.O(), share.n(), share.u(), share.d());
		}

		/// <summary>
		/// The directory path is normalized so a missing leading '/' or an extra trailing '/' gives
		/// the same URL. The previous listing is kept and new entries appended only when ekq is set
		/// and a listMarker is in use; otherwise listedFiles starts empty.
		/// </summary>
		public void ListDirectory(string dirPath)
		{
			this.EnsureShareSet();

			ItemList path = new ItemList();
			ItemList url = new ItemList();
			this.NormalizePath(dirPath, path);
			this.BuildFileServiceUrl(this.shareName.u(), path.u(), url);

			this.t("restype", "directory");
			this.t("comp", "list");
			this.t("include", "Timestamps,ETag,Attributes");
			this.DH("marker", this.listMarker.u());
			this.DH("prefix", this.listPrefix.u());
			if (this.maxResults > 0)
				this.O("maxresults", this.maxResults);

			this.m(url.u(), 1, "");

			if (!this.ekq || this.listMarker.d() == 0)
				this.listedFiles.Clear();
			this.ParseDirectoryListing(this.shareName.u(), path.u());

			// listMarker takes the response's NextMarker, or is reset when none is present, so
			// repeated calls walk the pages until listMarker is empty.
			if (!this.K("/EnumerationResults/NextMarker", this.listMarker))
				this.listMarker.O();
		}

		/// <summary>
		/// Needs no share name. On the management path nextMarker holds a complete next-page URL
		/// (stored by ParseShareListJson) and is used as the request URL; otherwise the collection
		/// URL is built with maxpagesize and with listPrefix passed as the $filter value. The
		/// file-service path uses nextMarker as the marker query value.
		/// </summary>
		public void ListShares()
		{
			ItemList url = new ItemList();

			if (this.UsesTokenAuth())
			{
				if (this.nextMarker.d() > 0)
					url.m(this.nextMarker.u());
				else
				{
					this.BuildManagementUrl("", url);
					this.t("api-version", "2023-01-01");
					if (this.maxResults > 0)
						this.O("maxpagesize", this.maxResults);
					if (this.listPrefix.d() > 0)
						this.t("$filter", this.listPrefix.u());
				}

				this.m(url.u(), 1, "");
				if (!this.ekq || this.nextMarker.d() == 0)
					this.listedShares.Clear();
				this.ParseShareListJson();
			}
			else
			{
				// Empty share and path give the account's root URL with any SharedAccessSignature
				// appended.
				this.BuildFileServiceUrl("", "", url);
				this.t("comp", "list");
				this.DH("marker", this.nextMarker.u());
				this.DH("prefix", this.listPrefix.u());
				if (this.maxResults > 0)
					this.O("maxresults", this.maxResults);

				this.m(url.u(), 1, "");
				if (!this.ekq || this.nextMarker.d() == 0)
					this.listedShares.Clear();

				this.ParseShareListXml();
				if (!this.K("/EnumerationResults/NextMarker", this.nextMarker))
					this.nextMarker.O();
			}
		}

		/// <summary>
		/// Writes contentBuffer at writeOffset; PutRange computes the inclusive end of the range
		/// from the buffer length.
		/// </summary>
		public void WriteRange(string filePath, long writeOffset)
		{
			this.EnsureShareSet();
			this.u(filePath, "FilePath must be specified when calling this method.", true);
			if (writeOffset < 0)
				throw new AuthMechanismException(202, "WriteOffset must be greater than or equal to 0.");

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), filePath, url);
			this.PutRange(url.u(), writeOffset, null);
		}

		/// <summary>
		/// comp=properties with a new x-ms-content-length; 0 is allowed.
		/// </summary>
		public void ResizeFile(string filePath, long newSize)
		{
			this.EnsureShareSet();
			this.u(filePath, "FilePath must be specified when calling this method.", true);
			if (newSize < 0)
				throw new AuthMechanismException(202, "NewSize must be greater than or equal to 0.");

			ItemList url = new ItemList();
			this.BuildFileServiceUrl(this.shareName.u(), filePath, url);
			this.t("comp", "properties");
			this.B("x-ms-content-length", newSize);

			this.m(url.u(), 5, "");
		}

		/// <summary>
		/// Quotas below 1 throw code 202. With token authentication the quota is sent in a JSON
		/// body with request code 7; otherwise as the x-ms-share-quota header.
		/// </summary>
		public void SetShareQuota(int quota)
		{
			this.EnsureShareSet();
			if (quota < 1)
				throw new AuthMechanismException(202, "Quota must be greater than or equal to 1.");

			ItemList url = new ItemList();

			if (this.UsesTokenAuth())
			{
				ItemList body = new ItemList();
				this.BuildManagementUrl(this.shareName.u(), url);
				this.t("api-version", "2023-01-01");
				this.BuildSharePropertiesJson(quota, body);
				this.m(url.u(), 7, body.u());
			}
			else
			{
				this.BuildFileServiceUrl(this.shareName.u(), "", url);
				this.t("restype", "share");
				this.t("comp", "properties");
				this.m("x-ms-share-quota", quota);

				this.m(url.u(), 5, "");
			}
		}

		/// <summary>
		/// resourceType 0 targets a file, 1 a directory and 2 the share, matching the restype
		/// values added below. Values outside 0-2 throw code 202, and types 0 and 1 need a path
		/// (code 604); for type 2 the path is ignored.
		/// </summary>
		public void SetMetadata(string path, int resourceType)
		{
			this.EnsureShareSet();
			if (resourceType < 0
				|| resourceType > 2)
			{
				throw new AuthMechanismException(202, "ResourceType must be 0, 1, or 2.");
			}
			else if (resourceType < 2
					&& (path == null
						|| ((EmptyBytes)this).c(path) == 0))
			{
				ItemList message = new ItemList();
				message.O("Path must be specified when calling this method with a ResourceType of %d.", resourceType);
				throw new AuthMechanismException(604, message.u());
			}
			else
			{
				ItemList url = new ItemList();
				if (resourceType == 2
					&& this.UsesTokenAuth())
				{
					ItemList body = new ItemList();
					this.BuildManagementUrl(this.shareName.u(), url);
					this.t("api-version", "2023-01-01");
					// sendMetadata is forced on so BuildSharePropertiesJson writes the metadata,
					// and the finally block restores the caller's setting even if building fails.
					// The quota of 0 keeps shareQuota out of the body.
					bool savedSendMetadata = this.sendMetadata;
					this.sendMetadata = true;
					try
					{
						this.BuildSharePropertiesJson(0, body);
					}
					finally
					{
						this.sendMetadata = savedSendMetadata;
					}
					this.m(url.u(), 7, body.u());
				}
				else
				{
					this.BuildFileServiceUrl(this.shareName.u(), (resourceType < 2) ? path : "", url);
					this.AddMetadataHeaders();
					this.t("comp", "metadata");
					if (resourceType == 1)
						this.t("restype", "directory");
					else if (resourceType == 2)
						this.t("restype", "share");

					this.m(url.u(), 5, "");
				}
			}
		}

		/// <summary>
		/// Despite the name, this uploads: it normalizes the path, calls UploadFile (which creates
		/// the file when ekz is 0 and writes the content), and then returns Y after Kn is applied
		/// with the path.
		/// </summary>
		public string BuildFileUrl(string newFilePath)
		{
			this.EnsureShareSet();
			this.u(newFilePath, "NewFilePath must be specified when calling this method.", true);

			ItemList path = new ItemList();
			this.NormalizePath(newFilePath, path);
			this.UploadFile(path.u());
			this.Y.Kn(path);

			return this.Y.u();
		}

		/// <summary>
		/// Each entry becomes one header; names that already start with "x-ms-meta-" are used as
		/// they are. Example: "owner" is sent as "x-ms-meta-owner". Names are not de-duplicated.
		/// </summary>
		void AddMetadataHeaders()
		{
			ItemList headerName = new ItemList();
			int i;

			for (i = 0; i < this.metadata.Count; i++)
			{
				MetadataEntry entry = (MetadataEntry)this.metadata[i];

				headerName.m(entry.e());
				if (!headerName.KK("x-ms-meta-"))
				{
					headerName.m("x-ms-meta-");
					headerName.K(entry.e());
				}
				this.e(headerName.u(), entry.v());
			}
		}

		/// <summary>
		/// Returns early for an empty list, so no empty "metadata" object is written into the body.
		/// </summary>
		void WriteMetadataJson()
		{
			if (this.metadata.Count == 0)
				return;

			this.jsonWriter.uw("metadata");
			this.jsonWriter.YL();
			int i;

			for (i = 0; i < this.metadata.Count; i++)
			{
				MetadataEntry entry = (MetadataEntry)this.metadata[i];

				this.jsonWriter.A(entry.e(), entry.v(), 2);
			}
			this.jsonWriter.Yu();
		}

		/// <summary>
		/// Produces a root object holding a "properties" object, with shareQuota only when quota is
		/// above 0 and metadata only when sendMetadata is set. The two Yu() calls close the inner
		/// and outer objects before the text is copied into json.
		/// </summary>
		void BuildSharePropertiesJson(int quota, ItemList json)
		{
			this.jsonWriter.YH();
			this.jsonWriter.YL();
			this.jsonWriter.uw("properties");
			this.jsonWriter.YL();
			if (quota > 0)
			{
				ItemList quotaText = new ItemList();

				quotaText.H(quota);
				this.jsonWriter.A("shareQuota", quotaText.u(), 3);
			}
			if (this.sendMetadata)
				this.WriteMetadataJson();

			this.jsonWriter.Yu();
			this.jsonWriter.Yu();
			json.m(this.jsonWriter.d());
		}

		void BuildFileServiceUrl(string share, string path, ItemList url)
		{
			url.m(this.useHttps ? "https://" : "http://");
			url.K(this.accountName.u());
			url.K(".file");
			url.K(this.endpointSuffix.u());
			url.P('/');

			if (((EmptyBytes)this).c(share) > 0)
			{
				url.K(share);
				if (((EmptyBytes)this).c(path) > 0)
				{
					// A '/' is added between share and path unless the path already begins with
					// one, and a '/' left at the end is removed.
					if (this.f("/", path, 1) != 0)
						url.P('/');

					SharedKeySigner.K(path, url);
					if (url.KE("/"))
						url.B(0, url.d()-1);
				}
			}

			this.AppendSasToUrl(url);
		}

		/// <summary>
		/// Uses subscriptionId, resourceGroupName and accountName; an empty share gives the shares
		/// collection URL used by ListShares. No SharedAccessSignature is added here, though the
		/// scheme still follows useHttps.
		/// </summary>
		void BuildManagementUrl(string share, ItemList url)
		{
			url.m(this.useHttps ? "https://" : "http://");
			url.K("management.azure.com/subscriptions/");
			url.K(this.subscriptionId.u());
			url.K("/resourceGroups/");
			url.K(this.resourceGroupName.u());
			url.K("/providers/Microsoft.Storage/storageAccounts/");
			url.K(this.accountName.u());
			url.K("/fileServices/default/shares");
			if (((EmptyBytes)this).c(share) > 0)
			{
				url.P('/');
				url.K(share);
			}
		}

		/// <summary>
		/// Gives the path a leading '/' and removes a trailing '/' unless the result is the single
		/// character "/". Example: "a/b/" becomes "/a/b", and "/" stays "/", which is the form
		/// CreateSasToken tests for.
		/// </summary>
		void NormalizePath(string path, ItemList result)
		{
			result.O();
			if (this.f("/", path, 1) != 0)
				result.P('/');

			result.K(path);
			if (result.d() > 1)
			{
				if (result.KE("/"))
					result.B(0, result.d()-1);
			}
		}

		/// <summary>
		/// resourceType 0 (file) or 1 (directory) decides whether restype=directory is sent and
		/// whether the copy status is read. The normalized path is kept in Y and recorded in the
		/// result. listedFiles is replaced by this single entry, and the observer is notified once.
		/// </summary>
		void FetchProperties(string path, int resourceType)
		{
			ItemList url = new ItemList();

			this.NormalizePath(path, this.Y);
			this.BuildFileServiceUrl(this.shareName.u(), this.Y.u(), url);

			if (resourceType == 1)
				this.t("restype", "directory");

			FileProperties props = new FileProperties();
			this.m(url.u(), 3, "");
			this.ReadFileHeaders(this.shareName.u(), this.Y.u(), resourceType, props);

			this.ReadMetadataHeaders();
			if (resourceType == 0)
				this.ReadCopyStatus();

			this.listedFiles.Clear();
			this.listedFiles.Add(props);
			this.NotifyFileInfo(props.P(), props.f(), props.n(), props.G(), props.d(), props.S(), props.W());
		}

		/// <summary>
		/// Copies the four copy headers of the last response into fields that ResolvePropertyValue
		/// and CopyFile read.
		/// </summary>
		void ReadCopyStatus()
		{
			this.copyId.m(this.uz("x-ms-copy-id"));
			this.copyProgress.m(this.uz("x-ms-copy-progress"));
			this.copyStatus.m(this.uz("x-ms-copy-status"));
			this.copyStatusDesc.m(this.uz("x-ms-copy-status-description"));
		}

		/// <summary>
		/// Replaces the metadata list with the response's x-ms-meta- headers, so a properties call
		/// overwrites metadata added for a later request. B(10) drops the ten characters of
		/// "x-ms-meta-", so "x-ms-meta-owner" is stored as "owner".
		/// </summary>
		void ReadMetadataHeaders()
		{
			this.metadata.Clear();
			ItemList headerName = new ItemList();

			AttributeList headers = this.nd();
			int i;

			for (i = 0; i < headers.Count; i++)
			{
				ListedItem header = (ListedItem)headers[i];

				headerName.m(header.Yj());
				if (headerName.KK("x-ms-meta-"))
				{
					headerName.B(10);
					this.AddMetadata(headerName.u(), header.YU());
				}
			}
		}

		/// <summary>
		/// The name is the text after the last '/' of path, so "/docs/a.txt" gives "a.txt". An
		/// empty Content-Length, as for directories, is recorded as 0. Attributes arrive as
		/// '|'-separated text and go through ApplyFileAttributes.
		/// </summary>
		void ReadFileHeaders(string share, string path, int resourceType, FileProperties props)
		{
			ItemList text = new ItemList();
			ItemList attributes = new ItemList();

			props.H(this.uz("Content-MD5"));
			props.K(this.uz("Content-Type"));
			props.R(this.uz("ETag"));
			props.G(this.uz("Last-Modified"));
			props.t(this.uz("x-ms-file-creation-time"));
			props.L(this.uz("x-ms-file-last-write-time"));
			props.f(this.uz("x-ms-file-change-time"));
			text.m(path);
			text.B(text.KU('/')+1);
			props.e(text.u());
			props.x(path);
			props.NH(share);

			text.m(this.uz("Content-Length"));
			props.NK((text.d() > 0) ? text.L() : 0);

			props.NR(resourceType);
			attributes.m(this.uz("x-ms-file-attributes"));
			this.ApplyFileAttributes(attributes, props);
		}

		/// <summary>
		/// Walks /EnumerationResults/Entries from index 1 and appends one FileProperties per entry
		/// without clearing listedFiles first; ListDirectory decides whether to clear. Elements
		/// named "File" get type 0 and all others type 1.
		/// </summary>
		void ParseDirectoryListing(string share, string dirPath)
		{
			this.G("/EnumerationResults/Entries");

			int val = this.O();
			int j;

			ItemList fullPath = new ItemList();
			ItemList name = new ItemList();
			ItemList lastModified = new ItemList();
			ItemList creationTime = new ItemList();
			ItemList lastAccessTime = new ItemList();
			ItemList lastWriteTime = new ItemList();
			ItemList changeTime = new ItemList();
			ItemList attributes = new ItemList();
			ItemList etag = new ItemList();
			ItemList encoded = new ItemList();

			for (j = 1; j <= val; j++)
			{
				this.e("/EnumerationResults/Entries", j);
				int entryType = (((EmptyBytes)this).S("File", this.m()) == 0) ? 0 : 1;
				// The full path is dirPath joined to the name with '/', which is not repeated when
				// dirPath is the root "/". Example: "/docs" and "a.txt" give "/docs/a.txt".
				fullPath.m(dirPath);
				if (!fullPath.S("/"))
					fullPath.P('/');
				this.Q("/EnumerationResults/Entries", j, "/Name");
				name.m(this.J());
				// Names whose Encoded attribute is "true" are passed through uu() before use.
				if (this.f(this.n(), "Encoded", encoded) && encoded.z("true"))
					name.uu();
				fullPath.K(name.u());

				this.Q("/EnumerationResults/Entries", j, "/Properties/Last-Modified");
				lastModified.m(this.J());
				this.Q("/EnumerationResults/Entries", j, "/Properties/CreationTime");
				creationTime.m(this.J());
				this.Q("/EnumerationResults/Entries", j, "/Properties/LastAccessTime");
				lastAccessTime.m(this.J());
				this.Q("/EnumerationResults/Entries", j, "/Properties/LastWriteTime");
				lastWriteTime.m(this.J());
				this.Q("/EnumerationResults/Entries", j, "/Properties/ChangeTime");
				changeTime.m(this.J());
				this.Q("/EnumerationResults/Entries", j, "/Properties/Etag");
				etag.m(this.J());
				this.Q("/EnumerationResults/Entries", j, "/Attributes");
				attributes.m(this.J());

				FileProperties props = new FileProperties();
				props.e(name.u());
				props.x(fullPath.u());
				props.NH(share);
				props.NR(entryType);

				props.G(lastModified.u());
				props.t(creationTime.u());
				props.d(lastAccessTime.u());
				props.L(lastWriteTime.u());
				props.f(changeTime.u());
				props.R(etag.u());
				this.ApplyFileAttributes(attributes, props);
				// Only file entries read Content-Length; directories keep the default size.
				if (entryType == 0)
				{
					this.Q("/EnumerationResults/Entries", j, "/Properties/Content-Length");
					props.NK(this.Pq());
				}
				this.listedFiles.Add(props);
				this.NotifyFileInfo(props.P(), props.f(), props.n(), props.G(), props.d(), props.S(), props.W());
			}
		}

		/// <summary>
		/// Usage is parsed with long.Parse and quota with int.Parse; both throw on non-numeric
		/// input.
		/// </summary>
		void ParseShareJson(JsonNode node, ListingItem share)
		{
			// Walks node and its later siblings, not just one node. A "metadata" object inside
			// properties replaces the client's metadata list, the same as ReadMetadataHeaders does
			// for headers.
			for (; node != null; node = node.n())
			{
				if (((EmptyBytes)this).S(node.J(), "etag") == 0)
					share.A(node.gd());
				else if (((EmptyBytes)this).S(node.J(), "properties") == 0)
				{
					for (JsonNode property = node.c(); property != null; property = property.n())
					{
						if (((EmptyBytes)this).S(property.J(), "lastModifiedTime") == 0)
							share.J(property.gd());
						else if (((EmptyBytes)this).S(property.J(), "shareUsageBytes") == 0)
							share.K(long.Parse(property.gd()));
						else if (((EmptyBytes)this).S(property.J(), "shareQuota") == 0)
							share.d(int.Parse(property.gd()));
						else if (((EmptyBytes)this).S(property.J(), "metadata") == 0)
						{
							this.metadata.Clear();
							for (JsonNode entry = property.c(); entry != null; entry = entry.n())
								this.AddMetadata(entry.J(), entry.gd());
						}
					}
				}
				else if (((EmptyBytes)this).S(node.J(), "name") == 0)
					share.f(node.gd());
			}
		}

		/// <summary>
		/// Used only on the file-service path; the share name is taken from the argument because
		/// the response headers do not supply one here.
		/// </summary>
		void FillSharePropertiesFromHeaders(string name, ListingItem share)
		{
			ItemList quota = new ItemList();

			share.A(this.uz("ETag"));
			share.J(this.uz("Last-Modified"));
			share.f(name);

			quota.m(this.uz("x-ms-share-quota"));
			share.d(quota.Q());
		}

		/// <summary>
		/// Returns as soon as the response is empty, before anything is added. Each element of
		/// /json/value is handed to ParseShareJson starting at its first child, added to
		/// listedShares and reported. nextMarker is emptied and then set from /json/nextLink when
		/// present, and ListShares uses it as the next request URL.
		/// </summary>
		void ParseShareListJson()
		{
			ItemList response = new ItemList();

			this.jsonReader.YH();
			this.jsonReader.v(true);
			this.jsonReader.uv(3);
			this.ur(response);
			if (response.d() == 0)
				return;

			this.jsonReader.u(response.u());
			this.jsonReader.Yf();
			this.jsonReader.L("/json/value");
			JsonNode item = this.jsonReader.L().c();
			for (; item != null; item = item.n())
			{
				ListingItem share = new ListingItem();
				JsonNode first = item.c();

				this.ParseShareJson(first, share);
				this.listedShares.Add(share);
				this.NotifyEntry(share.O(), share.n(), share.u(), share.d());
			}

			bool flag = false;

			flag = this.jsonReader.uj("/json/nextLink");

			this.nextMarker.O();
			if (flag)
				this.nextMarker.m(this.jsonReader.Ye());
		}

		/// <summary>
		/// Reads /EnumerationResults/Shares from index 1 and appends to listedShares; ListShares
		/// decides beforehand whether the list is cleared.
		/// </summary>
		void ParseShareListXml()
		{
			this.G("/EnumerationResults/Shares");

			int val = this.O();
			int index;

			for (index = 1; index <= val; index++)
			{
				ListingItem share = new ListingItem();

				this.Q("/EnumerationResults/Shares", index, "/Properties/Etag");
				share.A(this.J());
				this.Q("/EnumerationResults/Shares", index, "/Properties/Last-Modified");
				share.J(this.J());
				this.Q("/EnumerationResults/Shares", index, "/Name");
				share.f(this.J());
				this.Q("/EnumerationResults/Shares", index, "/Properties/Quota");
				share.d(this.z());

				this.listedShares.Add(share);
				this.NotifyEntry(share.O(), share.n(), share.u(), share.d());
			}
		}

		/// <summary>
		/// Attributes are '|'-separated names; each recognized name sets its flag and unknown names
		/// are ignored. Flags are only ever set, never cleared, so each caller passes a new
		/// FileProperties. Example: "ReadOnly|Archive" sets two flags.
		/// </summary>
		void ApplyFileAttributes(ItemList attributes, FileProperties props)
		{
			string[] parts = CryptoUtil.R(attributes.u(), "|", true, false);
			int j;

			for (j = 0; j < parts.Length; j++)
			{
				string part = parts[j];

				if (((EmptyBytes)this).G(part, "None") == 0)
					props.NG(true);
				if (((EmptyBytes)this).G(part, "ReadOnly") == 0)
					props.Nt(true);
				if (((EmptyBytes)this).G(part, "Hidden") == 0)
					props.Nd(true);
				if (((EmptyBytes)this).G(part, "System") == 0)
					props.NL(true);
				if (((EmptyBytes)this).G(part, "Archive") == 0)
					props.Nf(true);
				if (((EmptyBytes)this).G(part, "Temporary") == 0)
					props.Ne(true);
				if (((EmptyBytes)this).G(part, "Offline") == 0)
					props.Nx(true);
				if (((EmptyBytes)this).G(part, "NotContentIndexed") == 0)
					props.VH(true);
				if (((EmptyBytes)this).G(part, "NoScrubData") == 0)
					props.VK(true);
			}
		}

		/// <summary>
		/// The range end is inclusive: last = offset + length - 1, or offset itself when length is
		/// 0. Example: offset 1024 and 512 bytes give "bytes=1024-1535"; offset 100 and 0 bytes
		/// give "bytes=100-100".
		/// </summary>
		void PutRange(string url, long offset, ContentBuffer block)
		{
			ItemList range = new ItemList();

			long length = block != null ? block.H() : this.uF(this.contentBuffer);
			long last = length;
			if (last > 0)
				last--;
			last = last + offset;

			this.t("comp", "range");
			this.e("x-ms-write", "update");
			range.m("bytes=");
			range.O(offset);
			range.P('-');
			range.O(last);
			this.e("x-ms-range", range.u());

			try
			{
				// There are three send paths: an explicit block, contentBuffer when uM("") holds,
				// or otherwise the length handed to the signer with no body. dV() runs in the
				// finally block in every case.
				this.ui(length);
				if (block != null)
					this.SendRequest(url, 5, block.x(), block.H(), false);
				else if (this.uM(""))
					this.SendRequest(url, 5, this.contentBuffer.x(), this.contentBuffer.H(), false);
				else
				{
					this.signer.m(length);
					this.m(url, 5, "");
				}
			}
			finally
			{
				this.dV();
			}
		}

		/// <summary>
		/// When there is content or elg is set and dP() holds, the data is first written to a
		/// temporary file and the length taken from that file; flag records that the file must be
		/// deleted in the finally block.
		/// </summary>
		void UploadFile(string path)
		{
			this.dT();

			ItemList tempFile = new ItemList();
			bool flag = false;
			long length = this.uF(this.contentBuffer);

			if ((length > 0 || this.elg != null)
				&& this.dP())
			{
				this.uj(tempFile);
				this.H(tempFile.u(), true, this.contentBuffer, this.elg);
				flag = true;
				length = this.uy(tempFile.u());
			}

			try
			{
				// elj keeps SendRequest from calling dj() between CreateFile and the range writes.
				// The file is created only when ekz is 0, and uploadUrl is stored for WriteBlock.
				this.elj = true;
				this.dj();
				if (this.ekz == 0)
					this.CreateFile(path, length);
				this.BuildFileServiceUrl(this.shareName.u(), path, this.uploadUrl);
				this.O(length, this.contentBuffer, tempFile.u());
			}
			finally
			{
				this.elj = false;
				if (flag)
					this.ud(tempFile.u());
				this.ClearRequestState();
			}
		}

		/// <summary>
		/// Throws code 604 while no share name is set.
		/// </summary>
		void EnsureShareSet()
		{
			if (this.shareName.d() == 0)
				throw new AuthMechanismException(604, "Share must be set before calling this method.");
		}

		/// <summary>
		/// Writes each block at ekz and then advances ekz by the block length. Example: with ekz 0,
		/// a 4096-byte block goes to "bytes=0-4095" and the next block starts at 4096.
		/// </summary>
		protected internal override void WriteBlock(ContentBuffer block, long position)
		{
			this.PutRange(this.uploadUrl.u(), this.ekz, block);
			this.ekz = this.ekz + block.H();
		}

		void AppendSasToUrl(ItemList url)
		{
			if (((EmptyBytes)this).c(this.GetSharedAccessSignature()) <= 0)
				return;

			ItemList signature = new ItemList();
			signature.m(this.GetSharedAccessSignature());

			int val = signature.KH('?');
			if (val > -1)
				signature.B(val+1);

			val = url.KH('?');
			if (val == -1)
				url.K("?");
			else
				url.K("&");
			url.K(signature.u());
		}

		/// <summary>
		/// With skipExisting set, entries for which the Dn check against eli succeeds are not added
		/// again.
		/// </summary>
		void AddQueryParams(bool skipExisting)
		{
			int i;

			for (i = 0; i < this.queryParams.Count; i++)
			{
				QueryParameter2 param = (QueryParameter2)this.queryParams[i];

				if (skipExisting)
				{
					if (this.Dn(this.eli, param.e()))
						continue;
				}

				this.t(param.e(), param.v());
			}
		}

		void BuildRequestUrl(string baseUrl, ItemList url)
		{
			url.m(baseUrl);
			url.K();

			int i;
			for (i = 0; i < this.queryParams.Count; i++)
			{
				QueryParameter2 param = (QueryParameter2)this.queryParams[i];

				this.t(param.e(), param.v());
			}

			int val = url.KH('?');
			if (val > -1)
			{
				QueryStringParts parts = new QueryStringParts();
				this.v(url.Ka(val+1), "&", parts);
				url.B(0, val);

				ItemList name = new ItemList();
				ItemList value = new ItemList();

				for (i = 0; i < parts.H(); i++)
				{
					name.m(parts.d(i));
					int j = name.KH('=');
					// A pair with no '=' or with nothing after it is kept with an empty value
					// ("flag" and "a=" both give ""); a pair starting with '=' is skipped.
					if (j < 0
						|| j >= name.d()-1)
					{
						value.O();
					}
					else
					{
						if (j > 0)
						{
							value.m(name.Ka(j+1));
							value.uv();
							name.B(0, j);
						}
						else
							continue;
					}

					this.t(name.u(), value.u());
				}
			}

			// eli is written out last, '?' before the first pair and '&' before the rest, with
			// names and values written through KP.
			for (i = 0; i < this.eli.Count; i++)
			{
				QueryParameter2 param = (QueryParameter2)this.eli[i];

				url.P((i > 0) ? '&' : '?');
				url.KP(param.e());
				url.P('=');
				url.KP(param.v());
			}
		}

		/// <summary>
		/// Parses rawHeaderText line by line on CRLF: a line containing ':' starts a new header
		/// split at the first colon, and a line without one continues the previous header after a
		/// single space. Continuation lines before any header are dropped because header is still
		/// null.
		/// </summary>
		void AddRequestHeaders()
		{
			ItemList line = new ItemList();

			this.e("x-ms-version", "2022-11-02");
			LineReader reader = new LineReader();
			HeaderEntry header = null;
			reader.v(this.rawHeaderText.u(), "\r\n");
			reader.v(true);

			while (reader.x())
			{
				line.m(reader.f());
				int val = line.KH(':');
				if (val >= 0)
				{
					header = new HeaderEntry();
					header.Q(line.u(), val);
					line.KY(val+1);
					line.y();
					header.f(line.u());
					this.elh.Add(header);
				}
				else if (header != null)
				{
					line.y();
					header.A(" ");
					header.A(line.u());
				}
			}
		}

		/// <summary>
		/// Order of preference: a SasToken (authToken), then a token from the OAuth session, then a
		/// shared-key signature. Both token paths also send x-ms-file-request-intent as "backup".
		/// The shared-key signature covers eli and elh, so SendRequest calls this only after the
		/// query values and headers are in place.
		/// </summary>
		void AddAuthorization(int method, string url)
		{
			if (this.authToken.d() == 0)
			{
				if (((EmptyBytes)this).c(this.oauth.L()) > 0)
				{
					this.e("x-ms-file-request-intent", "backup");
					this.hF(this.oauth.L());
				}
				else
				{
					ItemList methodName = new ItemList();
					ItemList authorization = new ItemList();

					this.n(method, methodName);
					this.signer.f(this.accountName.u(), this.accessKey.u());
					this.signer.L(methodName.u(), url, this.eli, this.elh, authorization);
					this.hF(authorization.u());
				}
			}
			else
			{
				this.e("x-ms-file-request-intent", "backup");
				this.hF(this.authToken.u());
			}
		}

		/// <summary>
		/// Writes elh as "Name: value\r\n" lines and hands the whole text to hZ.
		/// </summary>
		void SetRequestHeaderText()
		{
			ItemList text = new ItemList();
			QueryParameter2 header = null;

			int i;
			for (i = 0; i < this.elh.Count; i++)
			{
				header = (QueryParameter2)this.elh[i];

				text.K(header.e());
				text.K(": ");
				text.K(header.v());
				text.K("\r\n");
			}

			this.hZ(text.u());
		}

		/// <summary>
		/// Decides between the management and file-service paths for share operations. A SasToken
		/// or an OAuth profile with a non-empty jg() value means token authentication; an account
		/// name with an access key, or a SharedAccessSignature, means shared-key or SAS access;
		/// with none of these set it returns true.
		/// </summary>
		bool UsesTokenAuth()
		{
			bool ret_v;

			if (this.authToken.d() > 0)
				ret_v = true;
			else if (this.oauth.K() && this.oauth.W().jg().Length > 0)
				ret_v = true;
			else if (this.accountName.d() > 0 && this.accessKey.d() > 0)
				ret_v = false;
			else if (this.sharedAccessSignature.d() > 0)
				ret_v = false;
			else
				ret_v = true;

			return ret_v;
		}

		/// <summary>
		/// Defaults are filled in only for values the profile leaves empty. The "files" scope
		/// replaces {account} with the account name, "shares" uses the management scope, and both
		/// endpoints replace {tenant} with tenantId.
		/// </summary>
		public void RequestOAuthToken()
		{
			ItemList scope = new ItemList();
			ItemList authorizationUrl = new ItemList();
			ItemList tokenUrl = new ItemList();

			scope.m(this.oauth.W().jw());
			authorizationUrl.m(this.oauth.W().ji());
			tokenUrl.m(this.oauth.W().jE());

			if (scope.d() == 0)
			{
				if (this.oauthProfileName.S("files"))
				{
					scope.m("offline_access https://{account}.file.core.windows.net/user_impersonation");
					scope.I("{account}", this.accountName.u());
				}
				else if (this.oauthProfileName.S("shares"))
				{
					scope.m("https://management.azure.com/user_impersonation");
				}
			}
			if (authorizationUrl.d() == 0)
			{
				authorizationUrl.m("https://login.microsoftonline.com/{tenant}/oauth2/v2.0/authorize");
				authorizationUrl.I("{tenant}", this.tenantId.u());
			}
			if (tokenUrl.d() == 0)
			{
				tokenUrl.m("https://login.microsoftonline.com/{tenant}/oauth2/v2.0/token");
				tokenUrl.I("{tenant}", this.tenantId.u());
			}

			this.oauth.W().R(scope.u());
			this.oauth.W().x(authorizationUrl.u());
			this.oauth.W().NH(tokenUrl.u());
			this.oauth.K(true);
			this.hF(this.oauth.L());
		}

		protected internal override void SendRequest(string url, int method, byte[] data, int length, bool keepResponse)
		{
			// A negative length means the whole data array.
			if (length < 0)
				length = data.Length;

			// Without a SasToken, on the token path, the session is asked for a token again when
			// oauth.e() holds, and the result becomes the authorization value.
			if (this.authToken.d() == 0 && this.UsesTokenAuth() && this.oauth.e())
			{
				this.oauth.K(false);
				this.hF(this.oauth.L());
			}

			try
			{
				ItemList requestUrl = new ItemList();

				// The steps must run in this order: query values and URL first, then headers, then
				// the body length for the signer, because AddAuthorization signs all of them.
				this.AddQueryParams(false);
				this.BuildRequestUrl(url, requestUrl);
				this.AddRequestHeaders();
				if (length > 0)
					this.signer.m(length);
				this.AddAuthorization(method, requestUrl.u());
				this.SetRequestHeaderText();
				this.Ph(requestUrl.u());
				this.c(data, 0, length);
				this.K(method, keepResponse);
			}
			finally
			{
				// dj() is skipped while elj marks a multi-request operation, and ClearRequestState
				// runs even when the request throws.
				if (!this.elj)
					this.dj();
				this.db();
				this.ClearRequestState();
			}
		}

		/// <summary>
		/// After the base reset, the three values set through hF, hY and hZ are emptied and the
		/// range is cleared.
		/// </summary>
		protected internal override void ClearRequestState()
		{
			base.ClearRequestState();
			this.hF("");
			this.hY("");
			this.hZ("");
			base.SetRange("");
		}

		/// <summary>
		/// Does nothing without an x-ms-error-code header. Errors while composing the message are
		/// swallowed, and an empty message means no exception. Text containing
		/// "AuthenticationFailed" throws code 603; anything else throws code 600.
		/// </summary>
		protected internal override void CheckForServerError()
		{
			string error_code = this.uz("x-ms-error-code");
			if (((EmptyBytes)this).c(error_code) <= 0)
				return;

			ItemList message = new ItemList();

			try
			{
				message.O("Server Error [%s]: ", error_code);
				message.K(this.PR(this.nu()));
			}
			catch (Exception)
			{
			}

			if (message.d() == 0)
				return;

			if (message.KR("AuthenticationFailed"))
				throw new AuthMechanismException(603, message.u());
			else
				throw new AuthMechanismException(600, message.u());
		}

		/// <summary>
		/// Builds "Server Error [code]" from the XML body, adding Message, Reason and HeaderName
		/// when present. If parsing fails, a fixed message is used instead. It throws on every
		/// path, with 603 for "AuthenticationFailed" and 600 otherwise.
		/// </summary>
		protected internal override void ParseErrorResponse(ItemList response)
		{
			ItemList message = new ItemList();

			base.u();

			try
			{
				base.T.K(response.u());
				base.T.Cv();
				this.G("/Error/Code");
				message.O("Server Error [%s]", this.J());
				if (base.c("/Error/Message"))
				{
					message.K(": ");
					message.K(this.J());
				}
				if (base.c("/Error/Reason"))
				{
					message.K(" (Reason: ");
					message.K(this.J());
					message.P(')');
				}
				if (base.c("/Error/HeaderName"))
				{
					message.K(" (HeaderName: ");
					message.K(this.J());
					message.P(')');
				}
			}
			catch (Exception)
			{
				message.m("Unable to parse the response error from the received data.");
			}

			if (message.KR("AuthenticationFailed"))
				throw new AuthMechanismException(603, message.u());
			else
				throw new AuthMechanismException(600, message.u());
		}

		public override void NotifyStatus(int status, int count, bool[] flags)
		{
			if (this.observer != null)
				this.observer.NotifyStatus(status, count, flags);
		}

		public void NotifyFileInfo(string name, string changeTime, string path, int type, string lastAccessTime, long size, string share)
		{
			if (this.observer != null)
				this.observer.NotifyFileInfo(name, changeTime, path, type, lastAccessTime, size, share);
		}

		public void NotifyEntry(string etag, string lastModified, string name, int quota)
		{
			if (this.observer != null)
				this.observer.NotifyEntry(etag, lastModified, name, quota);
		}

		/// <summary>
		/// Zero means no quota is sent by CreateShare.
		/// </summary>
		int createShareQuota;
		bool deleteShareSnapshots;
		/// <summary>
		/// -1 or 1-5000, enforced by SetMaxResults; only positive values are sent.
		/// </summary>
		int maxResults;
		bool sendMetadata;
		bool sendMetadataOnCopy;
		/// <summary>
		/// Used for requests by AddMetadataHeaders and WriteMetadataJson, and replaced by
		/// ReadMetadataHeaders and ParseShareJson after responses.
		/// </summary>
		AttributeList metadata = new AttributeList();
		ItemList accessKey = new ItemList();
		ItemList accountName = new ItemList();
		SharedKeySigner signer;
		ItemList copyId = new ItemList();
		ItemList copyProgress = new ItemList();
		ItemList copyStatus = new ItemList();
		ItemList copyStatusDesc = new ItemList();
		ItemList endpointSuffix = new ItemList();
		/// <summary>
		/// User-added query parameters, added to each request by SendRequest and signed by
		/// CreateSasToken.
		/// </summary>
		AttributeList queryParams = new AttributeList();
		ItemList listPrefix = new ItemList();
		AttributeList rangeEntries = new AttributeList();
		ContentBuffer contentBuffer = new ContentBuffer();
		/// <summary>
		/// listMarker pages ListDirectory, while nextMarker pages ListShares and on the management
		/// path holds a complete URL.
		/// </summary>
		ItemList listMarker = new ItemList();
		ItemList shareName = new ItemList();
		ItemList sharedAccessSignature = new ItemList();
		AttributeList listedFiles = new AttributeList();
		bool useHttps;
		ItemList nextMarker = new ItemList();
		OAuthSession oauth;
		AttributeList listedShares = new AttributeList();
		ItemList rawHeaderText = new ItemList();
		ItemList authToken = new ItemList();
		JsonDocument jsonWriter;
		ItemList subscriptionId = new ItemList();
		ItemList resourceGroupName = new ItemList();
		ItemList oauthProfileName = new ItemList();
		ItemList tenantId = new ItemList();
		JsonDocument jsonReader;
		IResponseObserver observer = null;
		/// <summary>
		/// Set by UploadFile and read by WriteBlock for each block.
		/// </summary>
		ItemList uploadUrl = new ItemList();
	}
}
