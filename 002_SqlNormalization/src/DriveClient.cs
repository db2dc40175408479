using System;

namespace SqlNormalization
{
	/// <summary>
	/// Client for the Google Drive v3 REST API. It authenticates through OAuth and lists, reads and
	/// modifies files, folders, shared drives, permissions, revisions and changes.
	/// </summary>
	internal class DriveClient : wMy, wtd, IPropertyReader, IFileWriter
	{
		private wis aboutInfo = new wis();
		private AttributeList changeItems = new AttributeList();
		private AttributeList searchResults = new AttributeList();
		private AttributeList permissionItems = new AttributeList();
		private AttributeList queryFilters = new AttributeList();
		private AttributeList fileItems = new AttributeList();
		private AttributeList sharedDriveItems = new AttributeList();
		private ItemList accessToken = new ItemList();
		private ItemList startPageToken = new ItemList();
		private ItemList filePageToken = new ItemList();
		private ItemList docsExportFormat = new ItemList();
		private ItemList drawingsExportFormat = new ItemList();
		private ItemList sheetsExportFormat = new ItemList();
		private ItemList slidesExportFormat = new ItemList();
		private ItemList nextPageToken = new ItemList();
		private ItemList permissionsPageToken = new ItemList();
		private ContentBuffer mediaBuffer = new ContentBuffer();
		private ItemList resourcesPageToken = new ItemList();
		private ItemList revisionsPageToken = new ItemList();
		private ItemList resumeUrl = new ItemList();
		private ItemList sharedDriveId = new ItemList();
		private ItemList sharedDrivesPageToken = new ItemList();
		private ItemList requestedFields = new ItemList();
		private ItemList clientCreatedTime = new ItemList();
		private ItemList clientModifiedTime = new ItemList();
		private ItemList revisionId = new ItemList();
		private ItemList updateResourceFields = new ItemList();
		private ItemList defaultFileFields = new ItemList();
		private wtd eventSink = null;
		private ItemList hostUrl = new ItemList();
		private OAuthSession oauth;
		private bool isAbsoluteRequest;
		private bool exportProbeInProgress;
		private bool includeFolderProperties, includeItemsFromAllDrives;
		private int listResourcesMode, listResourcesScope, maxPermissionResults, maxResults, maxRevisionResults, maxSharedDriveResults;
		private bool searchIncomplete, transferOwnership, useDomainAdminAccess;

		/// <summary>
		/// Constructs a new DriveClient object.
		/// </summary>
		public DriveClient(object instance, object cookie) : base(instance, cookie)
		{
			if (instance is wtd)
			{
				eventSink = (wtd)(instance);
			}
			oauth = new OAuthSession(null, cookie, this);
			oauth.K("https://accounts.google.com/o/oauth2/auth", "https://accounts.google.com/o/oauth2/token", "https://www.googleapis.com/auth/drive");
			oauth.W().NR(1);
			ResetState();
		}

		private void ResetState()
		{
			isAbsoluteRequest = false;
			includeFolderProperties = false;
			includeItemsFromAllDrives = true;
			listResourcesMode = 0;
			listResourcesScope = 0;
			maxPermissionResults = -1;
			maxResults = -1;
			maxSharedDriveResults = -1;
			searchIncomplete = false;
			exportProbeInProgress = false;
			transferOwnership = false;
			useDomainAdminAccess = false;
			maxRevisionResults = -1;

			hY("application/json");

			aboutInfo.S();
			changeItems.Clear();
			searchResults.Clear();
			startPageToken.O();
			filePageToken.O();
			docsExportFormat.m("docx");
			drawingsExportFormat.m("png");
			sheetsExportFormat.m("xlsx");
			slidesExportFormat.m("pptx");
			hostUrl.m("https://www.googleapis.com");
			nextPageToken.O();
			permissionItems.Clear();
			permissionsPageToken.O();
			queryFilters.Clear();
			fileItems.Clear();
			mediaBuffer.P();
			resourcesPageToken.O();
			requestedFields.m("default");
			resumeUrl.O();
			sharedDriveId.O();
			sharedDriveItems.Clear();
			sharedDrivesPageToken.O();
			clientCreatedTime.O();
			clientModifiedTime.O();
			revisionsPageToken.O();
			revisionId.O();
			accessToken.O();
			updateResourceFields.O();
			defaultFileFields.m("files(copyRequiresWriterPermission,createdTime,description,fullFileExtension,iconLink,id,md5Checksum,mimeType,modifiedTime,name,originalFilename,owners(displayName,emailAddress),parents,driveId,resourceKey,size,starred,trashed,viewedByMe,webViewLink),nextPageToken,incompleteSearch");

			if (elc)
			{
				oauth.K("https://accounts.google.com/o/oauth2/auth", "https://accounts.google.com/o/oauth2/token", "https://www.googleapis.com/auth/drive");
				oauth.W().NR(1);
			}
		}

		/// <summary>
		/// Gets the information about the user and the storage quota read by LoadAbout.
		/// </summary>
		public wis GetAboutInfo()
		{
			return aboutInfo;
		}

		/// <summary>
		/// Sets the OAuth access token used for requests.
		/// </summary>
		public override void SetAccessToken(string value)
		{
			accessToken.m(value);
			base.SetAccessToken(value);
		}

		/// <summary>
		/// Gets the OAuth access token used for requests.
		/// </summary>
		public override string GetAccessToken()
		{
			return (accessToken.u());
		}

		/// <summary>
		/// Gets the page token from which the next change list starts.
		/// </summary>
		public string GetStartPageToken()
		{
			return (startPageToken.u());
		}
		/// <summary>
		/// Sets the page token from which the next change list starts. Setting a non-empty value
		/// clears a non-empty next page token.
		/// </summary>
		public void SetStartPageToken(string value)
		{
			if (c(value) > 0 && c(GetNextPageToken()) > 0)
			{
				SetNextPageToken("");
			}
			startPageToken.m(value);
		}

		/// <summary>
		/// Gets the token of the next page of a folder query.
		/// </summary>
		public string GetFilePageToken()
		{
			return (filePageToken.u());
		}
		/// <summary>
		/// Sets the token of the next page of a folder query.
		/// </summary>
		public void SetFilePageToken(string value)
		{
			filePageToken.m(value);
		}

		/// <summary>
		/// Gets an array containing changes from the endpoint.
		/// </summary>
		public AttributeList GetChangeItems()
		{
			return (changeItems);
		}

		/// <summary>
		/// Gets an array containing resources found by a folder query.
		/// </summary>
		public AttributeList GetSearchResults()
		{
			return (searchResults);
		}

		/// <summary>
		/// Gets or sets the mode to use when listing resources from the endpoint.
		/// Valid values are:
		/// 0 - both
		/// 1 - files
		/// 2 - folders
		/// </summary>
		public int GetListResourcesMode()
		{
			return (listResourcesMode);
		}
		/// <summary>
		/// Gets or sets the mode to use when listing resources from the endpoint.
		/// Valid values are:
		/// 0 - both
		/// 1 - files
		/// 2 - folders
		/// </summary>
		public void SetListResourcesMode(int value)
		{
			if (value < 0 || value > 2)
			{
				throw (new AuthMechanismException(202, "ListResourcesMode must be set to 0, 1, or 2."));
			}
			listResourcesMode = value;
		}

		/// <summary>
		/// Gets or sets the scope to use when listing resources from the endpoint.
		/// Valid values are:
		/// 0 - user
		/// 1 - domain
		/// 2 - drive
		/// 3 - allDrives
		/// </summary>
		public int GetListResourcesScope()
		{
			return (listResourcesScope);
		}
		/// <summary>
		/// Gets or sets the scope to use when listing resources from the endpoint.
		/// Valid values are:
		/// 0 - user
		/// 1 - domain
		/// 2 - drive
		/// 3 - allDrives
		/// </summary>
		public void SetListResourcesScope(int value)
		{
			if (value < 0 || value > 3)
			{
				throw (new AuthMechanismException(202, "ListResourcesScope must be set to 0, 1, 2, or 3."));
			}
			listResourcesScope = value;
		}

		/// <summary>
		/// Gets or sets the maximum number of permissions to return in a single response when ListPermissions
		/// is called.
		/// Valid values are 1 to 100 (inclusive), or -1 deferring to the endpoint's default. The default value 
		/// is -1.
		/// </summary>
		public int GetMaxPermissionResults()
		{
			return (maxPermissionResults);
		}
		/// <summary>
		/// Gets or sets the maximum number of permissions to return in a single response when ListPermissions
		/// is called.
		/// Valid values are 1 to 100 (inclusive), or -1 deferring to the endpoint's default. The default value 
		/// is -1.
		/// </summary>
		public void SetMaxPermissionResults(int value)
		{
			if ((!(value == -1 || (value >= 1 && value <= 100))))
			{
				throw (new AuthMechanismException(202, "Valid values for MaxPermissionResults are -1 or 1-100 (inclusive)."));
			}
			maxPermissionResults = value;
		}

		/// <summary>
		/// Gets or sets the maximum number of resources to return in a single response when resources are 
		/// listed.
		/// Valid values are 1 to 1000 (inclusive), or -1 deferring to the endpoint's default. The default value 
		/// is -1.
		/// </summary>
		public int GetMaxResults()
		{
			return (maxResults);
		}
		/// <summary>
		/// Gets or sets the maximum number of resources to return in a single response when resources are 
		/// listed.
		/// Valid values are 1 to 1000 (inclusive), or -1 deferring to the endpoint's default. The default value 
		/// is -1.
		/// </summary>
		public void SetMaxResults(int value)
		{
			if (value != -1 && (value < 1 || value > 1000))
			{
				throw (new AuthMechanismException(202, "Valid values for MaxResults are -1 or 1-1000 (inclusive)."));
			}
			maxResults = value;
		}
		/// <summary>
		/// Sets the token of the next page of revisions. This value is set by ListRevisions.
		/// </summary>
		public void SetRevisionsPageToken(string value)
		{
			revisionsPageToken.m(value);
		}

		/// <summary>
		/// Gets or sets the maximum number of shared drives to return in a single response when ListSharedDrives is 
		/// called.
		/// Valid values are 1 to 100 (inclusive), or -1 deferring to the endpoint's default. The default value 
		/// is -1.
		/// </summary>
		public int GetMaxSharedDriveResults()
		{
			return (maxSharedDriveResults);
		}
		/// <summary>
		/// Gets or sets the maximum number of shared drives to return in a single response when ListSharedDrives is 
		/// called.
		/// Valid values are 1 to 100 (inclusive), or -1 deferring to the endpoint's default. The default value 
		/// is -1.
		/// </summary>
		public void SetMaxSharedDriveResults(int value)
		{
			if (value != -1 && (value < 1 || value > 100))
			{
				throw (new AuthMechanismException(202, "Valid values for MaxSharedDriveResults are -1 or 1-100 (inclusive)."));
			}
			maxSharedDriveResults = value;
		}
		/// <summary>
		/// Gets the page token from which changes are listed when no start page token is set.
		/// </summary>
		public string GetNextPageToken()
		{
			return (nextPageToken.u());
		}
		/// <summary>
		/// Sets the page token from which changes are listed when no start page token is set.
		/// Setting a non-empty value clears a non-empty start page token.
		/// </summary>
		public void SetNextPageToken(string value)
		{
			if (c(value) > 0 && c(GetStartPageToken()) > 0)
			{
				SetStartPageToken("");
			}
			nextPageToken.m(value);
		}

		/// <summary>
		/// Gets a token that can be used to retrieve the next page of permissions
		/// in an existing list.
		/// </summary>
		public string GetPermissionsPageToken()
		{
			return (permissionsPageToken.u());
		}
		/// <summary>
		/// Sets a token that can be used to retrieve the next page of permissions
		/// in an existing list.
		/// </summary>
		public void SetPermissionsPageToken(string value)
		{
			permissionsPageToken.m(value);
		}

		/// <summary>
		/// Gets an array containing permissions for the endpoint.
		/// </summary>
		public AttributeList GetPermissionItems()
		{
			return (permissionItems);
		}

		/// <summary>
		/// Gets an array containing the query filters applied to requests.
		/// </summary>
		public AttributeList GetQueryFilters()
		{
			return (queryFilters);
		}

		/// <summary>
		/// Gets the format in which documents are exported.
		/// </summary>
		public override string GetDocsExportFormat()
		{
			return (docsExportFormat.u());
		}
		/// <summary>
		/// Sets the format in which documents are exported.
		/// </summary>
		public override void SetDocsExportFormat(string value)
		{
			docsExportFormat.m(value);
		}

		/// <summary>
		/// Gets the content of the downloaded resource, as an array of bytes.
		/// </summary>
		public byte[] GetMediaBuffer()
		{
			return (mediaBuffer.x());
		}
		/// <summary>
		/// Sets the content to upload, as an array of bytes.
		/// </summary>
		public void SetMediaBuffer(byte[] value)
		{
			mediaBuffer.n(value);
		}

		/// <summary>
		/// Gets the token of the next page of resources when all resources are listed.
		/// </summary>
		public string GetResourcesPageToken()
		{
			return (resourcesPageToken.u());
		}
		/// <summary>
		/// Sets the token of the next page of resources when all resources are listed.
		/// </summary>
		public void SetResourcesPageToken(string value)
		{
			resourcesPageToken.m(value);
		}

		/// <summary>
		/// Gets an array containing the resources or revisions retrieved from the endpoint.
		/// </summary>
		public AttributeList GetFileItems()
		{
			return (fileItems);
		}

		/// <summary>
		/// Gets the URL of the current resumable upload session.
		/// </summary>
		public string GetResumeUrl()
		{
			return (resumeUrl.u());
		}
		/// <summary>
		/// Sets the URL of the current resumable upload session.
		/// </summary>
		public void SetResumeUrl(string value)
		{
			resumeUrl.m(value);
		}

		/// <summary>
		/// Gets the Id of the shared drive used when listing resources and changes.
		/// </summary>
		public string GetSharedDriveId()
		{
			return (sharedDriveId.u());
		}

		/// <summary>
		/// Sets the Id of the shared drive used when listing resources and changes.
		/// </summary>
		public void SetSharedDriveId(string value)
		{
			sharedDriveId.m(value);
		}

		/// <summary>
		/// Gets the token for specifying which shared drive page to return from the endpoint.
		/// </summary>
		public string GetSharedDrivesPageToken()
		{
			return (sharedDrivesPageToken.u());
		}
		/// <summary>
		/// Sets the token for specifying which shared drive page to return from the endpoint.
		/// </summary>
		public void SetSharedDrivesPageToken(string value)
		{
			sharedDrivesPageToken.m(value);
		}

		/// <summary>
		/// Gets an array containing shared drives retrieved from the endpoint.
		/// </summary>
		public AttributeList GetSharedDriveItems()
		{
			return (sharedDriveItems);
		}

		/// <summary>
		/// Gets the authorization state for the connector.
		/// </summary>
		public OAuthProfile GetAuthorizationSession()
		{
			return (oauth.W());
		}

		/// <summary>
		/// Resets all connection, command, property, and event parameters to their default values.
		/// </summary>
		public override void Reinitialize()
		{
			base.Reinitialize();
			ResetState();
		}

		/// <summary>
		/// Gets or sets the value of a connection or command parameter.
		/// </summary>
		protected internal override string GetSettingValue(ParameterReader parameter)
		{
			if (parameter.H("ClientCreatedTime"))
			{
				if (parameter.L())
				{
					return (clientCreatedTime.u());
				}
				else
				{
					clientCreatedTime.m(parameter.d());
				}
			}
			else if (parameter.H("ClientModifiedTime"))
			{
				if (parameter.L())
				{
					return (clientModifiedTime.u());
				}
				else
				{
					clientModifiedTime.m(parameter.d());
				}
			}
			else if (parameter.H("DocsExportFormat"))
			{
				if (parameter.L())
				{
					return (docsExportFormat.u());
				}
				else
				{
					docsExportFormat.m(parameter.d());
				}
			}
			else if (parameter.H("DrawingsExportFormat"))
			{
				if (parameter.L())
				{
					return (drawingsExportFormat.u());
				}
				else
				{
					drawingsExportFormat.m(parameter.d());
				}
			}
			else if (parameter.H("HostName") || parameter.H("URL"))
			{
				if (parameter.L())
				{
					return (hostUrl.u());
				}
				else
				{
					hostUrl.m(parameter.d());
				}
			}
			else if (parameter.H("IconLink") && parameter.L())
			{
				int i = parameter.K();
				if (i < 0 || i >= fileItems.Count)
				{
					throw (new AuthMechanismException(605, "Invalid index."));
				}
				return (((wPv)(fileItems[i])).W());
			}
			else if (parameter.H("IncludeFolderProperties"))
			{
				if (parameter.L())
				{
					return (includeFolderProperties ? "True" : "False");
				}
				else
				{
					includeFolderProperties = parameter.f();
				}
			}
			else if (parameter.H("IncludeItemsFromAllDrives"))
			{
				if (parameter.L())
				{
					return (includeItemsFromAllDrives ? "True" : "False");
				}
				else
				{
					includeItemsFromAllDrives = parameter.f();
				}
			}
			else if (parameter.H("ListResourcesMode"))
			{
				if (parameter.L())
				{
					return ("" + (GetListResourcesMode()));
				}
				else
				{
					SetListResourcesMode(parameter.n());
				}
			}
			else if (parameter.H("ListResourcesScope"))
			{
				if (parameter.L())
				{
					return ("" + (GetListResourcesScope()));
				}
				else
				{
					SetListResourcesScope(parameter.n());
				}
			}
			else if (parameter.H("MaxPermissionResults"))
			{
				if (parameter.L())
				{
					return ("" + (GetMaxPermissionResults()));
				}
				else
				{
					SetMaxPermissionResults(parameter.n());
				}
			}
			else if (parameter.H("MaxResults"))
			{
				if (parameter.L())
				{
					return ("" + (GetMaxResults()));
				}
				else
				{
					SetMaxResults(parameter.n());
				}
			}
			else if (parameter.H("MaxSharedDriveResults"))
			{
				if (parameter.L())
				{
					return ("" + (GetMaxSharedDriveResults()));
				}
				else
				{
					SetMaxSharedDriveResults(parameter.n());
				}
			}
			else if (parameter.H("NormalizedFileName") && parameter.L())
			{
				int i = parameter.K();
				if (i < 0 || i >= fileItems.Count)
				{
					throw (new AuthMechanismException(605, "Invalid index."));
				}
				ItemList s = new ItemList();
				GetNormalizedFileName(((wPv)(fileItems[i])), s);
				return (s.u());
			}
			else if (parameter.H("ResourceKey") && parameter.L())
			{
				int i = parameter.K();
				if (i < 0 || i >= fileItems.Count)
				{
					throw (new AuthMechanismException(605, "Invalid index."));
				}
				return (((wPv)(fileItems[i])).fA());
			}
			else if (parameter.H("SearchIncomplete") && parameter.L())
			{
				return ("" + (searchIncomplete));
			}
			else if (parameter.H("SharedDriveId"))
			{
				if (parameter.L())
				{
					return (GetSharedDriveId());
				}
				else
				{
					SetSharedDriveId(parameter.d());
				}
			}
			else if (parameter.H("SheetsExportFormat"))
			{
				if (parameter.L())
				{
					return (sheetsExportFormat.u());
				}
				else
				{
					sheetsExportFormat.m(parameter.d());
				}
			}
			else if (parameter.H("SlidesExportFormat"))
			{
				if (parameter.L())
				{
					return (slidesExportFormat.u());
				}
				else
				{
					slidesExportFormat.m(parameter.d());
				}
			}
			else if (parameter.H("TransferOwnership"))
			{
				if (parameter.L())
				{
					return (transferOwnership ? "True" : "False");
				}
				else
				{
					transferOwnership = parameter.f();
				}
			}
			else if (parameter.H("UseDomainAdminAccess"))
			{
				if (parameter.L())
				{
					return (useDomainAdminAccess ? "True" : "False");
				}
				else
				{
					useDomainAdminAccess = parameter.f();
				}
			}
			else if (parameter.H("IncludeAllFields"))
			{
				if (parameter.L())
				{
					return (requestedFields.S("*") ? "True" : "False");
				}
				else if (parameter.f())
				{
					requestedFields.m("*");
				}
				else
				{
					requestedFields.m("default");
				}
			}
			else if (parameter.H("RequestedFields"))
			{
				if (parameter.L())
				{
					return (requestedFields.u());
				}
				else
				{
					requestedFields.m(parameter.d());
				}
			}
			else if (parameter.H("RevisionId"))
			{
				if (parameter.L())
				{
					return (revisionId.u());
				}
				else
				{
					revisionId.m(parameter.d());
				}
			}
			else if (parameter.H("UpdateResourceFields"))
			{
				if (parameter.L())
				{
					return (updateResourceFields.u());
				}
				else
				{
					updateResourceFields.m(parameter.d());
				}
			}
			else if (oauth != null && oauth.e(parameter))
			{
				return (oauth.L(parameter));
			}
			else if (parameter.H("LogLevel"))
			{
				if (parameter.L())
				{
					return (base.GetSettingValue(parameter));
				}
				oauth.L(parameter);
				return (base.GetSettingValue(parameter));
			}
			else if (parameter.H("Range"))
			{
				if (parameter.L())
				{
					return (base.j.u());
				}
				else
				{
					base.j.m(parameter.d());
				}
			}
			else
			{
				return (base.GetSettingValue(parameter));
			}
			return ("");
		}

		/// <summary>
		/// Adds a parent folder to a resource.
		/// </summary>
		/// <param name="resourceId">Specifies the resource Id of the resource to update.</param>
		/// <param name="parentFolders">Specifies a comma-separated list of the folder Ids to add as parents.</param>
		public void AddParent(string resourceId, string parentFolders)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);
			UpdateParents(resourceId, "", parentFolders);
		}
		/// <summary>
		/// Adds a query filter that is applied to subsequent list requests.
		/// </summary>
		public void SearchResources(string name, string value)
		{
			R(queryFilters, name, value, false);
		}

		/// <summary>
		/// Creates a permission for a drive that targets a user or group.
		/// </summary>
		/// <param name="driveId">Specifies the resource Id of the shared drive for which 
		/// the permission should be created.</param>
		/// <param name="role">Specifies the role of the permission.</param>
		/// <param name="permissionType">Specifies the type of permission.</param>
		/// <param name="emailAddress">Specifies the email address of the user or group to
		/// whom the permission will be granted.</param>
		/// <returns>The Id of the new permission.</returns>
		public string CreatePermissionForDrive(string driveId, int role, int permissionType, string emailAddress)
		{
			u(driveId, "Must specify a shared drive Id when calling this method.", true);
			Dc(emailAddress, "Must specify an email when calling this method.");
			if ((!(role >= 0 && role <= 5 && role != 3)))
			{
				throw (new AuthMechanismException(202, "Invalid role, must be 0, 1, 2, 4, or 5."));
			}
			if ((!(permissionType >= 0 && permissionType <= 1)))
			{
				throw (new AuthMechanismException(202, "Invalid permission type, must be 0 or 1."));
			}

			wiz permission;

			permission = new wiz();
			permission.c(role);
			permission.x(permissionType);
			permission.e(emailAddress);
			permission.P(1);

			SubmitPermission(driveId, permission);

			K("/json/id");
			return (R());
		}

		/// <summary>
		/// Seeks interactive authorization from the end user and sets the resulting access token.
		/// </summary>
		public void AuthorizeUser()
		{
			if (oauth.W().jr() && oauth.ur("prompt").Length == 0)
			{
				oauth.v().Add(new gCP("prompt", "consent"));
			}
			oauth.K(true);
			base.SetAccessToken(oauth.L());
		}
		/// <summary>
		/// Copies an existing resource, which is specified by its resource Id.
		/// </summary>
		/// <param name="resourceId">Specifies the resource Id of the resource to copy.</param>
		/// <param name="fileName">Specifies the new name, including the file extension, to
		/// assign to the copy.</param>
		/// <param name="parentFolders">Specifies the parent folder in which the new resource
		/// should be placed.
		/// <para>This property is a comma-separated list of folders specified by their resource Ids.</para></param>
		/// <returns>The resource Id of the copy.</returns>
		public string CopyFile(string resourceId, string fileName, string parentFolders)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);
			Dc(fileName, "Must specify a new name when calling this method.");

			ItemList address = new ItemList();
			QueryStringParts parents = new QueryStringParts();

			address.m("/drive/v3/files");
			address.P('/');
			address.KP(resourceId);
			address.K("/copy");

			v(parentFolders, ",", parents);

			t("supportsAllDrives", "true");
			W();
			b.YL();
			P("name", fileName);
			S("parents", parents, 2);
			B("modifiedTime", clientModifiedTime.u(), 2);
			b.Yu();
			m(address.u(), 2, b.d());

			K("/json/id");
			return (R());
		}
		/// <summary>
		/// Creates a new folder resource in the specified parent folder.
		/// </summary>
		/// <param name="fileName">Specifies the name of the new folder.</param>
		/// <param name="parentFolders">Specifies the parent folder in which the new resource
		/// should be placed.
		/// <para>This property is a comma-separated list of folders specified by their resource Ids.</para></param>
		/// <returns>The resource Id of the new folder.</returns>
		public string CreateFolder(string fileName, string parentFolders)
		{
			Dc(fileName, "Must specify a name when calling this method.");

			QueryStringParts parents = new QueryStringParts();
			wPv resource;

			v(parentFolders, ",", parents);

			t("supportsAllDrives", "true");
			W();
			b.YL();
			P("kind", "drive#file");
			P("name", fileName);
			P("mimeType", "application/vnd.google-apps.folder");
			S("parents", parents, 2);
			B("createdTime", clientCreatedTime.u(), 2);
			B("modifiedTime", clientModifiedTime.u(), 2);

			if (includeFolderProperties && fileItems.Count > 0)
			{
				resource = (wPv)(fileItems[0]);
				B("createdTime", (clientCreatedTime.d() > 0) ? "" : resource.P(), 2);
				B("description", resource.e(), 2);
				B("modifiedTime", (clientModifiedTime.d() > 0) ? "" : resource.K(), 2);
				B("starred", resource.fC() ? "true" : "", 4);
			}

			b.Yu();
			m("/drive/v3/files", 2, b.d());

			K("/json/id");
			return (R());
		}

		/// <summary>
		/// Creates a new shared drive.
		/// </summary>
		/// <param name="driveName">Specifies name for the shared drive.</param>
		/// <param name="requestId">Specifies the idempotency key that will be used by the endpoint, so that
		/// creation requests with the same request Id do not create multiple shared drives.</param>
		/// <returns>The Id of the new shared drive.</returns>
		public string CreateSharedDrive(string driveName, string requestId)
		{
			Dc(driveName, "Must specify a name when calling this method.");
			Dc(requestId, "Must specify a non-empty request Id when calling this method.");

			t("requestId", requestId);
			W();
			b.YL();
			P("kind", "drive#drive");
			P("name", driveName);
			b.Yu();
			m("/drive/v3/drives", 2, b.d());

			K("/json/id");
			return (R());
		}

		/// <summary>
		/// Deletes a resource, or the revision specified by the RevisionId setting.
		/// </summary>
		/// <param name="resourceId">Specifies the resource Id of the resource.</param>
		public void DeleteRevision(string resourceId)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);
			ItemList url = new ItemList();
			url.m("/drive/v3/files");
			url.P('/');
			url.KP(resourceId);
			t("supportsAllDrives", "true");
			if (revisionId.d() > 0)
			{
				url.K("/revisions/");
				url.KP(revisionId.u());
			}
			m(url.u(), 6, "");
		}

		/// <summary>
		/// Deletes a shared drive.
		/// </summary>
		/// <param name="driveId">Specifies the resource Id of the shared drive to delete.</param>
		public void DeleteSharedDrive(string driveId)
		{
			u(driveId, "Must specify a shared drive Id when calling this method.", true);
			ItemList url = new ItemList();
			url.m("/drive/v3/drives");
			url.P('/');
			url.KP(driveId);
			m(url.u(), 6, "");
		}

		/// <summary>
		/// Downloads the content of an existing resource. Google documents are exported, using the given
		/// MIME type or, if it is empty, the configured export format; other files are downloaded as they are.
		/// </summary>
		/// <param name="resourceId">Specifies the resource Id of the file from which to download the content.</param>
		/// <param name="exportMimeType">Specifies the MIME type to export to, or an empty string to derive it
		/// from the resource.</param>
		public void DownloadFile(string resourceId, string exportMimeType)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);

			wPv resource = new wPv();
			ItemList paramName = new ItemList();
			ItemList fileExtn = new ItemList();

			FetchResource(resourceId, "mimeType,size", resource);
			if (resource.fg() == 1)
			{
				throw (new AuthMechanismException(607, "The specified resource is a folder and cannot be downloaded."));
			}

			paramName.m(exportMimeType);
			if (paramName.d() == 0)
			{
				paramName.m(resource.v());
				ResolveExportFormat(paramName, fileExtn);
			}
			if (paramName.d() > 0)
			{
				ItemList actualFileName, actualFileExtn;
				if (base.h.B() > 0 && fileExtn.d() > 0)
				{
					actualFileName = new ItemList();
					actualFileExtn = new ItemList();
					actualFileName.m(base.h.e());
					actualFileExtn.Kn(fileExtn);
					actualFileName.t();
					actualFileExtn.t();
					if (!actualFileName.KE(actualFileExtn.u()))
					{
						base.h.big(fileExtn.u());
						Fb(base.h);
					}
				}
				ExportFile(resourceId, paramName.u());
			}
			else
			{
				DownloadFileContent(resourceId, resource.ff());
			}
		}

		/// <summary>
		/// Permanently deletes all resources in the trash.
		/// </summary>
		public void EmptyTrash()
		{
			ItemList url = new ItemList();
			url.m("/drive/v3/files");
			url.K("/trash");
			m(url.u(), 6, "");
		}

		/// <summary>
		/// Gets the information about the user and the user's storage quota.
		/// </summary>
		public void LoadAbout()
		{
			SetFieldsParameter("canCreateDrives,storageQuota(usageInDrive,limit,usage,usageInDriveTrash),user(emailAddress,displayName,permissionId)");
			m("/drive/v3/about", 1, "");
			aboutInfo.S();
			if (d("/json/canCreateDrives"))
			{
				aboutInfo.y(J());
			}
			if (d("/json/storageQuota/usageInDrive"))
			{
				aboutInfo.m(Tx());
			}
			if (d("/json/user/emailAddress"))
			{
				aboutInfo.n(R());
			}
			if (d("/json/user/displayName"))
			{
				aboutInfo.J(R());
			}
			if (d("/json/user/permissionId"))
			{
				aboutInfo.d(R());
			}
			if (d("/json/storageQuota/limit"))
			{
				aboutInfo.t(Tx());
			}
			if (d("/json/storageQuota/usage"))
			{
				aboutInfo.H(Tx());
			}
			if (d("/json/storageQuota/usageInDriveTrash"))
			{
				aboutInfo.L(Tx());
			}
		}
		/// <summary>
		/// Gets the starting page token for endpoint changes and stores it as the next page token.
		/// </summary>
		public void FetchStartPageToken()
		{
			ItemList url = new ItemList();
			url.m("/drive/v3/changes");
			url.K("/startPageToken");
			t("supportsAllDrives", "true");
			DH("driveId", sharedDriveId.u());
			m(url.u(), 1, "");
			K("/json/startPageToken");
			SetNextPageToken(R());
		}

		/// <summary>
		/// Gets a permission for a resource.
		/// </summary>
		/// <param name="resourceId">Specifies the Id of the file, folder, or shared drive to which the permission applies.</param>
		/// <param name="permissionId">Specifies the Id of the permission to retrieve.</param>
		public void UpdatePermission(string resourceId, string permissionId)
		{
			u(resourceId, "Must specify a file, folder, or shared drive Id when calling this method.", true);
			u(permissionId, "Must specify a permission Id when calling this method.", true);

			ItemList addr = new ItemList();
			wiz permission = new wiz();

			addr.m("/drive/v3/files");
			addr.P('/');
			addr.KP(resourceId);
			addr.K("/permissions/");
			addr.KP(permissionId);

			t("supportsAllDrives", "true");
			SetFieldsParameter("allowFileDiscovery,domain,emailAddress,id,role,type");
			R(useDomainAdminAccess, "useDomainAdminAccess", "true");
			m(addr.u(), 1, "");

			ParsePermission("/json", permission);
			permissionItems.Clear();
			SetPermissionsPageToken("");
			permissionItems.Add(permission);
			ReportPermission(permission.u(), permission.d(), permission.v(), permission.K(), permission.x(), permission.G());
		}

		/// <summary>
		/// Retrieves the metadata of each of the specified resources, or of their revision when
		/// the RevisionId setting is set, and replaces the resource collection with them.
		/// </summary>
		/// <param name="resourceIdList">Specifies a comma-separated list of resource Ids.</param>
		public void FetchFiles(string resourceIdList)
		{
			QueryStringParts resourceIds = new QueryStringParts();
			bool revisionMode = (revisionId.d() > 0);
			v(resourceIdList, ",", resourceIds);
			try
			{
				AttributeList resources = new AttributeList();
				int i = 0;
				while (i < resourceIds.H())
				{
					wPv resource = new wPv();
					ItemList fields = new ItemList();

					if (requestedFields.S("default"))
					{
						fields.m(revisionMode ? "id,mimeType,modifiedTime,originalFilename,md5Checksum,size" :
							"copyRequiresWriterPermission,createdTime,description,fullFileExtension,iconLink,id,md5Checksum,mimeType,modifiedTime,name,originalFilename,owners(displayName,emailAddress),parents,driveId,resourceKey,size,starred,trashed,viewedByMe,webViewLink");
					}
					else
					{
						fields.m(requestedFields.u());
					}
					FetchResource(resourceIds.d(i), fields.u(), resource);
					resources.Add(resource);
					i++;
				}

				if (revisionMode)
				{
					fileItems.Clear();
					SetRevisionsPageToken("");
				}
				else
				{
					fileItems.Clear();
					SetResourcesPageToken("");
				}

				i = 0;
				while (i < resources.Count)
				{
					wPv item = (wPv)(resources[i]);
					fileItems.Add(item);
					ReportFile(item.n(), item.d(), item.u(), item.e(), item.fg(), item.fP(), item.P(), item.K(), item.ff(), item.fe());
					i++;
				}
			}
			finally
			{
				FinishRequest();
			}
		}

		/// <summary>
		/// Gets a shared drive.
		/// </summary>
		/// <param name="driveId">Specifies the resource Id of the shared drive to retrieve.</param>
		public void GetSharedDrive(string driveId)
		{
			u(driveId, "Must specify a shared drive Id when calling this method.", true);
			ItemList addr = new ItemList();
			wPu drive = new wPu();

			addr.m("/drive/v3/drives");
			addr.P('/');
			addr.KP(driveId);

			SetFieldsParameter("capabilities,createdTime,hidden,id,name,restrictions");
			R(useDomainAdminAccess, "useDomainAdminAccess", "true");
			m(addr.u(), 1, "");
			ParseSharedDrive("/json", drive);
			sharedDriveItems.Clear();
			SetSharedDrivesPageToken("");
			sharedDriveItems.Add(drive);
			ReportSharedDrive(drive.R(), drive.G(), drive.S(), drive.f(), drive.O(), drive.x());
		}

		/// <summary>
		/// Ends an incomplete, or timed-out, upload session.
		/// </summary>
		public void CancelUpload()
		{
			Dc(resumeUrl.u(), "ResumeURL must be set before calling this method.");
			int logLevel = ng();
			ItemList uploadURL = new ItemList();
			ItemList headers = new ItemList();
			uploadURL.m(ap());
			headers.K("Content-Length: 0\r\n");
			headers.K("Content-Range: bytes */*\r\n");
			yq(0);
			hZ(headers.u());
			try
			{
				isAbsoluteRequest = true;
				m(resumeUrl.u(), 5, "");
			}
			catch (AuthMechanismException)
			{
				if (CheckResumeOffset() > 0)
				{
					throw;
				}
			}
			finally
			{
				yq(logLevel);
				hZ(uploadURL.u());
				isAbsoluteRequest = false;
			}
		}

		/// <summary>
		/// Lists the changes for the endpoint. If no page token is set, the starting page token is
		/// retrieved first.
		/// </summary>
		public void ListChanges()
		{
			if (startPageToken.d() == 0 && nextPageToken.d() == 0)
			{
				FetchStartPageToken();
			}
			t("pageToken", (startPageToken.d() > 0) ? startPageToken.u() : nextPageToken.u());
			t("supportsAllDrives", "true");
			if (includeItemsFromAllDrives)
			{
				t("includeItemsFromAllDrives", "true");
				DH("driveId", sharedDriveId.u());
			}
			n((maxResults != -1), "pageSize", maxResults);
			m("/drive/v3/changes", 1, "");
			if (!ekq || startPageToken.d() == 0)
			{
				changeItems.Clear();
			}
			ParseChanges();
			if (d("/json/nextPageToken"))
			{
				SetStartPageToken(R());
			}
			else if (d("/json/newStartPageToken"))
			{
				SetNextPageToken(R());
			}
		}

		/// <summary>
		/// Lists the resources contained in the specified folders.
		/// </summary>
		/// <param name="parentFolders">Specifies comma-separated list of folders specified by their resource Ids.</param>
		public void QueryFolderChildren(string parentFolders)
		{
			QueryStringParts parentIds = new QueryStringParts();
			v(parentFolders, ",", parentIds);
			if (parentIds.H() == 0)
			{
				throw (new AuthMechanismException(604, "Must supply at least one folder Id when calling this method."));
			}
			ItemList queryStr = new ItemList();

			for (int i = 0; i < parentIds.H(); i++)
			{
				if (i > 0)
				{
					queryStr.K(" or ");
				}
				queryStr.P('\'');
				queryStr.K(parentIds.d(i));
				queryStr.K("' in parents");
			}
			R(eli, "q", queryStr.u(), true);

			ListFiles(true);
		}

		/// <summary>
		/// Retrieves the parent folders of the specified resource.
		/// </summary>
		public void GetParents(string resourceId)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);
			wPv resource = new wPv();
			try
			{
				elj = true;
				dj();
				FetchResource(resourceId, "parents", resource);
				FetchFiles(resource.z());
			}
			finally
			{
				elj = false;
			}
		}

		/// <summary>
		/// Lists the permissions for the specified resource. Permissions define the users, groups, 
		/// or domains and their access permissions for a resource.
		/// </summary>
		public void ListPermissions(string resourceId)
		{
			u(resourceId, "Must specify a file, folder, or shared drive Id when calling this method.", true);

			ItemList addr = new ItemList();

			addr.m("/drive/v3/files");
			addr.P('/');
			addr.KP(resourceId);
			addr.K("/permissions");

			t("supportsAllDrives", "true");
			SetFieldsParameter("permissions(allowFileDiscovery,domain,emailAddress,id,role,type),nextPageToken");
			DH("pageToken", permissionsPageToken.u());
			n((maxPermissionResults != -1), "pageSize", maxPermissionResults);
			R(useDomainAdminAccess, "useDomainAdminAccess", "true");

			m(addr.u(), 1, "");

			if (!ekq || permissionsPageToken.d() == 0)
			{
				permissionItems.Clear();
			}
			ParsePermissions();
			SetPermissionsPageToken(d("/json/nextPageToken") ? R() : "");
		}
		/// <summary>
		/// Lists the resources (files and folders) for the endpoint.
		/// </summary>
		public void ListAllFiles()
		{
			ListFiles(false);
		}
		/// <summary>
		/// Lists revisions for a file, including revision metadata.
		/// </summary>
		public void ListRevisions(string resourceId)
		{
			u(resourceId, "Must specify a file Id when calling this method.", true);

			ItemList addr = new ItemList();

			addr.m("/drive/v3/files");
			addr.P('/');
			addr.KP(resourceId);
			addr.K("/revisions");

			n((maxRevisionResults != -1), "pageSize", maxRevisionResults);
			DH("pageToken", revisionsPageToken.u());
			SetFieldsParameter("revisions(id,mimeType,modifiedTime,originalFilename,md5Checksum,size),nextPageToken");

			m(addr.u(), 1, "");

			if (!ekq || revisionsPageToken.d() == 0)
			{
				fileItems.Clear();
			}
			ParseRevisions();
			SetRevisionsPageToken(d("/json/nextPageToken") ? R() : "");
		}

		/// <summary>
		/// Lists all shared drives.
		/// </summary>
		public void ListSharedDrives()
		{
			SetFieldsParameter("drives(capabilities,createdTime,hidden,id,name,restrictions),nextPageToken");
			DH("pageToken", sharedDrivesPageToken.u());
			n((maxSharedDriveResults != -1), "pageSize", maxSharedDriveResults);
			R(useDomainAdminAccess, "useDomainAdminAccess", "true");

			m("/drive/v3/drives", 1, "");

			if (!ekq || sharedDrivesPageToken.d() == 0)
			{
				sharedDriveItems.Clear();
			}
			ParseSharedDrives();
			SetSharedDrivesPageToken(d("/json/nextPageToken") ? R() : "");
		}

		/// <summary>
		/// Moves a resource from its current parent folders to the specified ones.
		/// </summary>
		public void MoveFile(string resourceId, string parentFolders)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);

			wPv resource = new wPv();
			try
			{
				elj = true;
				dj();
				FetchResource(resourceId, "parents", resource);
				UpdateParents(resourceId, resource.z(), parentFolders);
			}
			finally
			{
				elj = false;
			}
		}

		/// <summary>
		/// Removes parent folders from a resource.
		/// </summary>
		public void RemoveParent(string resourceId, string parentFolders)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);
			UpdateParents(resourceId, parentFolders, "");
		}
		/// <summary>
		/// Deletes a permission from a resource.
		/// </summary>
		public void UpdatePermissionById(string resourceId, string permissionId)
		{
			u(resourceId, "Must specify a shared drive Id when calling this method.", true);
			u(permissionId, "Must specify a permission Id when calling this method.", true);
			wiz permission = new wiz();
			permission.t(permissionId);
			permission.P(3);
			SubmitPermission(resourceId, permission);
		}

		/// <summary>
		/// Restores a file or folder resource from the trash.
		/// </summary>
		public void RestoreFile(string resourceId)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);
			SetTrashed(resourceId, false);
		}
		/// <summary>
		/// Sends a custom HTTP command and sets the response headers.
		/// </summary>
		public void SendRawRequest(string httpMethod, string requestPath, string requestContentType)
		{
			int iHttpMethod;
			ItemList requestUrl;
			ItemList respHeaders;

			iHttpMethod = H(httpMethod, 1);

			if ((!(iHttpMethod == 1 || iHttpMethod == 3 || iHttpMethod == 2 || iHttpMethod == 5 || iHttpMethod == 7 || iHttpMethod == 6)))
			{
				throw (new AuthMechanismException(202, "HttpMethod must be GET, HEAD, POST, PUT, PATCH, or DELETE."));
			}
			if ((!(c(requestPath) > 0)))
			{
				throw (new AuthMechanismException(202, "RequestPath must not be empty."));
			}

			requestUrl = new ItemList();
			requestUrl.m("/drive/v3");
			if ((!(requestPath[0] == '/')))
			{
				requestUrl.P('/');
			}
			requestUrl.K(requestPath);
			y(false, -1, false);
			this.K(requestUrl.u(), iHttpMethod, requestContentType, false);
			S(mediaBuffer, false);

			if (e())
			{
				respHeaders = new ItemList();
				ur(respHeaders);
				Fw(respHeaders);
			}
		}
		/// <summary>
		/// Hides or unhides a shared drive from default view.
		/// </summary>
		public void HideSharedDrive(string resourceId, bool hidden)
		{
			u(resourceId, "Must specify a shared drive Id when calling this method.", true);

			ItemList url = new ItemList();

			url.m("/drive/v3/drives");
			url.P('/');
			url.KP(resourceId);
			url.K(hidden ? "/hide" : "/unhide");

			m(url.u(), 2, "");
		}

		/// <summary>
		/// Moves a file or folder resource to the trash.
		/// </summary>
		public void TrashFile(string resourceId)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);
			SetTrashed(resourceId, true);
		}
		/// <summary>
		/// Applies every pending change in the permission collection to a resource.
		/// </summary>
		public void UpdatePermissions(string resourceId)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);

			dj();

			elj = true;
			for (int i = 0; i < permissionItems.Count; i++)
			{
				wiz permission = (wiz)(permissionItems[i]);
				try
				{
					SubmitPermission(resourceId, permission);
				}
				catch (System.Exception ex)
				{
					elj = false;
					ItemList sb = new ItemList();
					sb.m("The following error occurred while processing the Permission item at index ");
					sb.H(i);
					sb.K(": ");
					sb.K(AuthMechanismException.v(ex));
					throw (new AuthMechanismException(AuthMechanismException.u(ex), sb.u()));
				}
			}
			elj = false;
		}
		/// <summary>
		/// Updates a resource from the item with the same Id in the resource collection, including
		/// its content if content is set.
		/// </summary>
		public void UpdateResourceItem(string resourceId)
		{
			u(resourceId, "Must specify a resource Id when calling this method.", true);

			wPv resource;

			resource = FindResourceItem(resourceId);
			if (resource == null)
			{
				ItemList errMsg;
				errMsg = new ItemList();
				errMsg.m("Could not find an item in the Resource");
				errMsg.K("s collection property");
				errMsg.K(" with the specified resource Id.");
				throw (new AuthMechanismException(604, errMsg.u()));
			}
			UploadResource("", "", resource, true);
		}

		/// <summary>
		/// Updates the name and the restrictions of a shared drive.
		/// </summary>
		public void SetSharedDriveRestrictions(string resourceId, string name, int setRestrictions, int unsetRestrictions)
		{
			u(resourceId, "Must specify a shared drive Id when calling this method.", true);

			if (c(name) == 0 && setRestrictions == 0 && unsetRestrictions == 0)
			{
				return;
			}

			if ((setRestrictions | 15) != 15)
			{
				throw (new AuthMechanismException(202, "Invalid flag present in SetRestrictions value."));
			}

			if ((unsetRestrictions | 15) != 15)
			{
				throw (new AuthMechanismException(202, "Invalid flag present in UnsetRestrictions value."));
			}

			if (((setRestrictions & unsetRestrictions) != 0))
			{
				throw (new AuthMechanismException(202, "No flag may be present in both SetRestrictions and UnsetRestrictions."));
			}

			ItemList addr;
			int restrictionMask;

			addr = new ItemList();
			addr.m("/drive/v3/drives");
			addr.P('/');
			addr.KP(resourceId);
			R(useDomainAdminAccess, "useDomainAdminAccess", "true");

			W();
			b.YL();
			B("name", name, 2);
			if ((setRestrictions != 0) || (unsetRestrictions != 0))
			{
				b.uw("restrictions");
				b.YL();
				restrictionMask = setRestrictions | unsetRestrictions;
				if (DW(restrictionMask, 1))
				{
					y("adminManagedRestrictions", DW(setRestrictions, 1));
				}
				if (DW(restrictionMask, 2))
				{
					y("copyRequiresWriterPermission", DW(setRestrictions, 2));
				}
				if (DW(restrictionMask, 4))
				{
					y("domainUsersOnly", DW(setRestrictions, 4));
				}
				if (DW(restrictionMask, 8))
				{
					y("driveMembersOnly", DW(setRestrictions, 8));
				}
				b.Yu();
			}

			b.Yu();
			m(addr.u(), 7, b.d());
		}

		/// <summary>
		/// Updates the role of a permission on a resource.
		/// </summary>
		public void UpdatePermissionRole(string resourceId, string permissionId, int role)
		{
			u(resourceId, "Must specify a shared drive Id when calling this method.", true);
			u(permissionId, "Must specify a permission Id when calling this method.", true);
			wiz permission;
			if ((!(role >= 0 && role <= 5 && role != 3)))
			{
				throw (new AuthMechanismException(202, "Invalid role, must be 0, 1, 2, 4, or 5."));
			}
			permission = new wiz();
			permission.t(permissionId);
			permission.c(role);
			permission.P(2);
			SubmitPermission(resourceId, permission);
		}
		/// <summary>
		/// Creates a new resource with the given name and MIME type, uploading the content if set, and
		/// returns its Id.
		/// </summary>
		public string RenameFile(string fileName, string mimeType)
		{
			Dc(fileName, "Must specify a file name to use as the new resource name when calling this method.");

			wPv resource = ((fileItems.Count > 0) ? (wPv)(fileItems[0]) : (null));
			UploadResource(fileName, mimeType, resource, false);
			K("/json/id");
			if (resource != null)
			{
				resource.y(R());
			}
			return (R());
		}

		private void SetFieldsParameter(string fields)
		{
			if (requestedFields.S("default"))
			{
				t("fields", fields);
			}
			else
			{
				DH("fields", requestedFields.u());
			}
		}
		private void SubmitPermission(string resourceId, wiz permission)
		{
			int actionType;
			ItemList addr;
			ItemList permissionStr;

			actionType = permission.H();
			if ((actionType == 0))
			{
				return;
			}

			addr = new ItemList();
			addr.m("/drive/v3/files");
			addr.P('/');
			addr.KP(resourceId);
			addr.K("/permissions");
			if (actionType >= 2)
			{
				addr.P('/');
				addr.KP(permission.u());
			}

			t("supportsAllDrives", "true");
			R(useDomainAdminAccess, "useDomainAdminAccess", "true");

			W();

			if ((actionType == 1) || (actionType == 2))
			{
				R(transferOwnership, "transferOwnership", ("true"));

				permissionStr = new ItemList();
				b.YL();
				GetRoleName(permission.d(), permissionStr);
				P("role", permissionStr.u());
				if (actionType == 1)
				{
					GetPermissionTypeName(permission.v(), permissionStr);
					P("type", permissionStr.u());
					if ((permission.v() <= 1))
					{
						P("emailAddress", permission.K());
					}
					else
					{
						if ((permission.v() == 2))
						{
							P("domain", permission.x());
						}
						y("allowFileDiscovery", permission.G());
					}
				}
				b.Yu();
			}

			m(addr.u(), ((actionType == 1) ? 2 : ((actionType == 2) ? 7 : 6)), b.d());
			permission.P(0);

			if (actionType == 1)
			{
				K("/json/id");
				permission.t(R());
			}
		}

		private void WriteResourceMetadata(string fileName, string mimeType, wPv resource, bool requestMode)
		{
			QueryStringParts parents = new QueryStringParts();

			if (requestMode)
			{
				v(updateResourceFields.u(), ",", parents);
			}

			W();
			b.YL();
			P("kind", "drive#file");
			P("name", fileName);
			this.K("mimeType", mimeType, 2, parents);
			if (resource != null)
			{
				if (resource.fg() != 1)
				{
					G("copyRequiresWriterPermission", resource.f(), parents);
				}
				this.K("description", resource.e(), 2, parents);
				this.K("modifiedTime", (clientModifiedTime.d() > 0) ? "" : resource.K(), 2, parents);
				G("starred", resource.fC(), parents);

				if (!requestMode)
				{
					QueryStringParts parentFolders = new QueryStringParts();
					B("createdTime", (clientCreatedTime.d() > 0) ? "" : resource.P(), 2);
					v(resource.z(), ",", parentFolders);
					S("parents", parentFolders, 2);
				}

				if (requestMode)
				{
					G("trashed", resource.fe(), parents);
				}
			}

			if (!requestMode)
			{
				B("createdTime", clientCreatedTime.u(), 2);
			}
			this.K("modifiedTime", clientModifiedTime.u(), 2, parents);

			b.Yu();
		}

		/// <summary>
		/// Downloads the binary content of an existing resource, or of the revision specified by the
		/// RevisionId setting, into the content buffer or output.
		/// </summary>
		public void DownloadFileContent(string resourceId, long sizeHint)
		{
			ItemList address, rangeStr1, rangeStr2;

			address = new ItemList();
			rangeStr1 = new ItemList();
			rangeStr2 = new ItemList();

			try
			{
				address.m("/drive/v3/files");
				address.P('/');
				address.KP(resourceId);
				t("alt", "media");
				t("supportsAllDrives", "true");
				ub(true);

				if (revisionId.d() > 0)
				{
					address.K("/revisions/");
					address.KP(revisionId.u());
				}

				if (ekz > 0 || (base.j.d() > 0))
				{
					rangeStr1.m(ap());
					rangeStr2.m(ap());
					if (rangeStr1.d() > 0 && !rangeStr1.KE("\r\n"))
					{
						rangeStr1.K("\r\n");
					}
					ItemList rangeStr3;
					rangeStr3 = new ItemList();
					uE(rangeStr3);
					rangeStr1.K("Range: ");
					rangeStr1.K(rangeStr3.u());
					rangeStr1.K("\r\n");

					hZ(rangeStr1.u());
				}

				y(true, sizeHint, (sizeHint >= 0));
				this.K(address.u(), 1, "", false);
			}
			finally
			{
				hZ(rangeStr2.u());
				dl();
			}
			S(mediaBuffer, true);
		}

		private void ExportFile(string resourceId, string mimeType)
		{
			df();

			ItemList address = new ItemList();
			try
			{
				address.m("/drive/v3/files");
				address.P('/');
				address.KP(resourceId);
				address.K("/export");
				t("mimeType", mimeType);
				t("supportsAllDrives", "true");
				e("Range", "bytes=0-");
				e("Accept-Encoding", "identity");

				exportProbeInProgress = true;
				this.K(address.u(), 3, "", false);
				exportProbeInProgress = false;
				J(false, Q(uz("Content-Length")));
				this.K(address.u(), 1, "", false);
			}
			finally
			{
				exportProbeInProgress = false;
				dl();
			}

			if (!(base.h.B() != 0 || elf != null))
			{
				uh(mediaBuffer);
			}
		}

		/// <summary>
		/// Finds the item with the specified resource Id in the resource collection.
		/// </summary>
		protected internal wPv FindResourceItem(string resourceId)
		{
			for (int i = 0; i < fileItems.Count; i++)
			{
				wPv currResource = (wPv)(fileItems[i]);
				if (S(resourceId, currResource.n()) == 0)
				{
					return (currResource);
				}
			}
			return (null);
		}

		private int ParseChangeType(string fileType)
		{
			return (S(fileType, "drive") == 0 ? 1 : 0);
		}
		private void GetCorporaName(int permissionType, ItemList permissionStr)
		{
			switch (permissionType)
			{
				case 3:
					permissionStr.m("allDrives");
					break;
				case 2:
					permissionStr.m("drive");
					break;
				case 1:
					permissionStr.m("domain");
					break;
				default:
					permissionStr.m("user");
					break;
			}
		}

		private void GetNormalizedFileName(wPv resource, ItemList bestAvail)
		{
			ItemList resourceDesc = new ItemList();
			ItemList resourceTitle = new ItemList();

			bestAvail.m(resource.d());
			resourceDesc.m(resource.v());

			if ((bestAvail.d() > 0) && (resourceDesc.d() > 0))
			{
				ResolveExportFormat(resourceDesc, resourceTitle);
				if ((resourceDesc.d() > 0) && (resourceTitle.d() > 0))
				{
					ItemList rdFileName, rtFileName;

					rdFileName = new ItemList();
					rtFileName = new ItemList();

					rdFileName.Kn(bestAvail);
					rtFileName.Kn(resourceTitle);
					rdFileName.t();
					rtFileName.t();

					if (!rdFileName.KE(rtFileName.u()))
					{
						bestAvail.K(resourceTitle.u());
					}
				}
			}
		}

		private int ParseRole(string permissionType)
		{
			return ((S(permissionType, "organizer") == 0) ? (5) :
				((S(permissionType, "fileOrganizer") == 0) ? (4) :
				((S(permissionType, "owner") == 0) ? (3) :
				((S(permissionType, "writer") == 0) ? (2) :
				((S(permissionType, "commenter") == 0) ? (1) : (0))))));
		}
		private void GetRoleName(int role, ItemList roleStr)
		{
			switch (role)
			{
				case 5:
					roleStr.m("organizer");
					break;
				case 4:
					roleStr.m("fileOrganizer");
					break;
				case 3:
					roleStr.m("owner");
					break;
				case 2:
					roleStr.m("writer");
					break;
				case 1:
					roleStr.m("commenter");
					break;
				default:
					roleStr.m("reader");
					break;
			}
		}

		private int ParsePermissionType(string permissionTypeStr)
		{
			return ((S(permissionTypeStr, "anyone") == 0) ? (3) :
				((S(permissionTypeStr, "domain") == 0) ? (2) :
				((S(permissionTypeStr, "group") == 0) ? (1) : (0))));
		}
		private void GetPermissionTypeName(int permissionType, ItemList permissionStr)
		{
			switch (permissionType)
			{
				case 3:
					permissionStr.m("anyone");
					break;
				case 2:
					permissionStr.m("domain");
					break;
				case 1:
					permissionStr.m("group");
					break;
				default:
					permissionStr.m("user");
					break;
			}
		}

		protected internal void FetchFileFields(string resourceId, string fields, wPv resource)
		{
			try
			{
				elj = true;
				dj();
				FetchResource(resourceId, fields, resource);
			}
			finally
			{
				elj = false;
			}
		}
		private void FetchResource(string resourceId, string fields, wPv resource)
		{
			ItemList address = new ItemList();

			address.m("/drive/v3/files");
			address.P('/');
			address.KP(resourceId);

			DH("fields", fields);
			if (revisionId.d() > 0)
			{
				address.K("/revisions/");
				address.KP(revisionId.u());
			}
			else
			{
				t("supportsAllDrives", "true");
			}

			m(address.u(), 1, "");

			if (revisionId.d() > 0)
			{
				ParseRevision("/json", resource);
			}
			else
			{
				ParseFile("/json", resource);
			}
		}

		private void ListFiles(bool isSearch)
		{
			if ((listResourcesScope == 2) && sharedDriveId.d() == 0)
			{
				throw (new AuthMechanismException(604, "SharedDrive must be set to a valid shared drive Id when ListResourcesScope is set to 2."));
			}

			ItemList scopeStr = new ItemList();

			t("supportsAllDrives", "true");
			GetCorporaName(listResourcesScope, scopeStr);
			t("corpora", scopeStr.u());
			SetFieldsParameter(defaultFileFields.u());
			DH("pageToken", isSearch ? filePageToken.u() : resourcesPageToken.u());
			n((maxResults != -1), "pageSize", maxResults);
			R(((listResourcesScope >= 2) || includeItemsFromAllDrives), "includeItemsFromAllDrives", "true");
			R((listResourcesScope == 2), "driveId", sharedDriveId.u());

			if (listResourcesMode == 1)
			{
				R(eli, "q", "mimeType != 'application/vnd.google-apps.folder'", true);
			}
			else if (listResourcesMode == 2)
			{
				R(eli, "q", "mimeType = 'application/vnd.google-apps.folder'", true);
			}

			m("/drive/v3/files", 1, "");

			if (isSearch && (!ekq || filePageToken.d() == 0))
			{
				searchResults.Clear();
			}
			else if (!isSearch && (!ekq || resourcesPageToken.d() == 0))
			{
				fileItems.Clear();
			}
			ParseFiles(isSearch);
			if (isSearch)
			{
				SetFilePageToken(d("/json/nextPageToken") ? R() : "");
			}
			else
			{
				SetResourcesPageToken(d("/json/nextPageToken") ? R() : "");
			}
			searchIncomplete = (d("/json/incompleteSearch") && J());
		}

		private void UpdateParents(string resourceId, string removeParents, string addParents)
		{
			ItemList removeList = new ItemList();
			ItemList addList = new ItemList();
			L(removeParents, ",", removeList);
			L(addParents, ",", addList);

			if ((removeList.d() == 0) && (addList.d() == 0))
			{
				return;
			}

			ItemList addr;
			addr = new ItemList();
			addr.m("/drive/v3/files");
			addr.P('/');
			addr.KP(resourceId);

			t("supportsAllDrives", "true");
			t("fields", "id,parents");
			DH("removeParents", removeList.u());
			DH("addParents", addList.u());

			W();
			if (clientModifiedTime.d() > 0)
			{
				b.YL();
				B("modifiedTime", clientModifiedTime.u(), 2);
				b.Yu();
			}

			m(addr.u(), 7, b.d());
		}

		private void ParseChanges()
		{
			ItemList jpOut = new ItemList();

			jpOut.m("/json/changes");
			K(jpOut.u());
			int count = f();

			for (int i = 0; i < count; i++)
			{
				wiL change = new wiL();

				jpOut.m("/json/changes");
				jpOut.K("/[");
				jpOut.H(i + 1);
				jpOut.P(']');

				ParseChange(jpOut.u(), change);
				changeItems.Add(change);
				ReportChange(change.I(), change.H(), change.W(), change.e(), change.B());
			}
		}

		private void ParseChange(string prefix, wiL change)
		{
			if (J(prefix, "/removed"))
			{
				change.P(J());
			}
			if (J(prefix, "/fileId"))
			{
				change.A(R());
			}
			if (J(prefix, "/driveId"))
			{
				change.R(R());
			}
			if (J(prefix, "/time"))
			{
				change.J(R());
			}
			if (J(prefix, "/changeType"))
			{
				change.n(ParseChangeType(R()));
			}
		}

		private void ParsePermissions()
		{
			ItemList jpOut = new ItemList();

			jpOut.m("/json/permissions");
			K(jpOut.u());
			int count = f();

			for (int i = 0; i < count; i++)
			{
				wiz anyPermission = new wiz();

				jpOut.m("/json/permissions");
				jpOut.K("/[");
				jpOut.H(i + 1);
				jpOut.P(']');

				ParsePermission(jpOut.u(), anyPermission);
				permissionItems.Add(anyPermission);
				ReportPermission(anyPermission.u(), anyPermission.d(), anyPermission.v(), anyPermission.K(), anyPermission.x(), anyPermission.G());
			}
		}

		private void ParsePermission(string prefix, wiz anyPermPart)
		{
			anyPermPart.P(0);

			if (J(prefix, "/allowFileDiscovery"))
			{
				anyPermPart.I(J());
			}
			if (J(prefix, "/domain"))
			{
				anyPermPart.K(R());
			}
			if (J(prefix, "/emailAddress"))
			{
				anyPermPart.e(R());
			}
			if (J(prefix, "/id"))
			{
				anyPermPart.t(R());
			}
			if (J(prefix, "/role"))
			{
				anyPermPart.c(ParseRole(R()));
			}
			if (J(prefix, "/type"))
			{
				anyPermPart.x(ParsePermissionType(R()));
			}
		}

		private void ParseRevisions()
		{
			ItemList jpOut = new ItemList();

			jpOut.m("/json/revisions");
			K(jpOut.u());
			int count = f();

			for (int i = 0; i < count; i++)
			{
				wPv revision = new wPv();

				jpOut.m("/json/revisions");
				jpOut.K("/[");
				jpOut.H(i + 1);
				jpOut.P(']');

				ParseRevision(jpOut.u(), revision);
				fileItems.Add(revision);
				ReportFile(revision.n(), revision.d(), revision.u(), revision.e(), revision.fg(), revision.fP(), revision.P(), revision.K(), revision.ff(), revision.fe());
			}
		}

		private void ParseRevision(string prefix, wPv revision)
		{
			revision.uX(2);

			if (J(prefix, "/id"))
			{
				revision.y(R());
			}
			if (J(prefix, "/mimeType"))
			{
				revision.t(R());
			}
			if (J(prefix, "/modifiedTime"))
			{
				revision.P(R());
			}
			if (J(prefix, "/originalFilename"))
			{
				revision.L(R());
			}
			if (J(prefix, "/md5Checksum"))
			{
				revision.K(R());
			}
			if (J(prefix, "/size"))
			{
				revision.uw(Tx());
			}
		}

		private void ParseFiles(bool toSearchResults)
		{
			ItemList jpOut = new ItemList();

			jpOut.m("/json/files");
			K(jpOut.u());
			int count = f();

			for (int i = 0; i < count; i++)
			{
				wPv resource = new wPv();

				jpOut.m("/json/files");
				jpOut.K("/[");
				jpOut.H(i + 1);
				jpOut.P(']');

				ParseFile(jpOut.u(), resource);

				if (toSearchResults)
				{
					searchResults.Add(resource);
				}
				else
				{
					fileItems.Add(resource);
				}
				ReportFile(resource.n(), resource.d(), resource.u(), resource.e(), resource.fg(), resource.fP(), resource.P(), resource.K(), resource.ff(), resource.fe());
			}
		}

		private void ParseFile(string prefix, wPv resource)
		{
			if (J(prefix, "/copyRequiresWriterPermission"))
			{
				resource.v(!J());
			}
			if (J(prefix, "/createdTime"))
			{
				resource.u(R());
			}
			if (J(prefix, "/description"))
			{
				resource.n(R());
			}
			if (J(prefix, "/fullFileExtension"))
			{
				resource.O(R());
			}
			if (J(prefix, "/iconLink"))
			{
				resource.d(R());
			}
			if (J(prefix, "/id"))
			{
				resource.y(R());
			}
			if (J(prefix, "/md5Checksum"))
			{
				resource.K(R());
			}
			if (J(prefix, "/mimeType"))
			{
				resource.t(R());
				resource.uX((S(resource.v(), "application/vnd.google-apps.folder") == 0) ? 1 : 0);
			}
			if (J(prefix, "/modifiedTime"))
			{
				resource.P(R());
			}
			if (J(prefix, "/name"))
			{
				resource.Q(R());
			}
			if (J(prefix, "/originalFilename"))
			{
				resource.L(R());
			}
			if (J(prefix, "/owners/[1]/displayName"))
			{
				resource.z(R());
			}
			if (J(prefix, "/owners/[1]/emailAddress"))
			{
				resource.uv(R());
			}
			if (J(prefix, "/parents"))
			{
				ItemList prefix2;
				QueryStringParts parents;
				int parentsCount;
				prefix2 = new ItemList();
				prefix2.m(prefix);
				prefix2.K("/parents");
				parents = new QueryStringParts();
				parentsCount = f();
				for (int k = 1; k <= parentsCount; k++)
				{
					n(prefix2.u(), k);
					parents.I(R());
				}
				J(parents, ",", prefix2);
				resource.uu(prefix2.u());
			}
			if (J(prefix, "/driveId"))
			{
				resource.ua(R());
			}
			if (J(prefix, "/resourceKey"))
			{
				resource.un(R());
			}
			if (J(prefix, "/size"))
			{
				resource.uw(Tx());
			}
			if (J(prefix, "/starred"))
			{
				resource.ug(J());
			}
			if (J(prefix, "/trashed"))
			{
				resource.uO(J());
			}
			if (J(prefix, "/viewedByMe"))
			{
				resource.ud(J());
			}
			if (J(prefix, "/webViewLink"))
			{
				resource.uj(R());
			}
		}

		private void ParseSharedDrives()
		{
			ItemList jpOut = new ItemList();

			jpOut.m("/json/drives");
			K(jpOut.u());
			int count = f();

			for (int i = 0; i < count; i++)
			{
				wPu drive = new wPu();

				jpOut.m("/json/drives");
				jpOut.K("/[");
				jpOut.H(i + 1);
				jpOut.P(']');

				ParseSharedDrive(jpOut.u(), drive);
				sharedDriveItems.Add(drive);
				ReportSharedDrive(drive.R(), drive.G(), drive.S(), drive.f(), drive.O(), drive.x());
			}
		}

		private void ParseSharedDrive(string prefix, wPu drive)
		{
			if (J(prefix, "/capabilities"))
			{
				ItemList prefix2;
				int capabilitiesFlags;
				prefix2 = new ItemList();
				prefix2.m(prefix);
				prefix2.K("/capabilities");
				capabilitiesFlags = 0;
				if (J(prefix2.u(), "/canAddChildren") && J())
				{
					capabilitiesFlags |= 1;
				}
				if (J(prefix2.u(), "/canChangeCopyRequiresWriterPermissionRestriction") && J())
				{
					capabilitiesFlags |= 2;
				}
				if (J(prefix2.u(), "/canChangeDomainUsersOnlyRestriction") && J())
				{
					capabilitiesFlags |= 4;
				}
				if (J(prefix2.u(), "/canChangeDriveBackground") && J())
				{
					capabilitiesFlags |= 8;
				}
				if (J(prefix2.u(), "/canChangeDriveMembersOnlyRestriction") && J())
				{
					capabilitiesFlags |= 16;
				}
				if (J(prefix2.u(), "/canComment") && J())
				{
					capabilitiesFlags |= 32;
				}
				if (J(prefix2.u(), "/canCopy") && J())
				{
					capabilitiesFlags |= 64;
				}
				if (J(prefix2.u(), "/canDeleteChildren") && J())
				{
					capabilitiesFlags |= 128;
				}
				if (J(prefix2.u(), "/canDeleteDrive") && J())
				{
					capabilitiesFlags |= 256;
				}
				if (J(prefix2.u(), "/canDownload") && J())
				{
					capabilitiesFlags |= 512;
				}
				if (J(prefix2.u(), "/canEdit") && J())
				{
					capabilitiesFlags |= 1024;
				}
				if (J(prefix2.u(), "/canListChildren") && J())
				{
					capabilitiesFlags |= 2048;
				}
				if (J(prefix2.u(), "/canManageMembers") && J())
				{
					capabilitiesFlags |= 4096;
				}
				if (J(prefix2.u(), "/canReadRevisions") && J())
				{
					capabilitiesFlags |= 8192;
				}
				if (J(prefix2.u(), "/canRename") && J())
				{
					capabilitiesFlags |= 16384;
				}
				if (J(prefix2.u(), "/canRenameDrive") && J())
				{
					capabilitiesFlags |= 32768;
				}
				if (J(prefix2.u(), "/canShare") && J())
				{
					capabilitiesFlags |= 65536;
				}
				if (J(prefix2.u(), "/canTrashChildren") && J())
				{
					capabilitiesFlags |= 131072;
				}
				drive.L(capabilitiesFlags);
			}
			if (J(prefix, "/createdTime"))
			{
				drive.K(R());
			}
			if (J(prefix, "/hidden"))
			{
				drive.x(J());
			}
			if (J(prefix, "/id"))
			{
				drive.v(R());
			}
			if (J(prefix, "/name"))
			{
				drive.Q(R());
			}
			if (J(prefix, "/restrictions"))
			{
				ItemList prefix2;
				int restrictionsFlags;
				prefix2 = new ItemList();
				prefix2.m(prefix);
				prefix2.K("/restrictions");
				restrictionsFlags = 0;
				if (J(prefix2.u(), "/adminManagedRestrictions") && J())
				{
					restrictionsFlags |= 1;
				}
				if (J(prefix2.u(), "/copyRequiresWriterPermission") && J())
				{
					restrictionsFlags |= 2;
				}
				if (J(prefix2.u(), "/domainUsersOnly") && J())
				{
					restrictionsFlags |= 4;
				}
				if (J(prefix2.u(), "/driveMembersOnly") && J())
				{
					restrictionsFlags |= 8;
				}
				drive.O(restrictionsFlags);
			}
		}

		private int CheckResumeOffset()
		{
			ItemList respStr = new ItemList();
			ItemList rangeVal = new ItemList();

			respStr.m(nu());
			if (respStr.Kd("308") > 0)
			{
				int hyphenPos;
				rangeVal.m(uz("Range"));
				if (rangeVal.d() > 0)
				{
					hyphenPos = rangeVal.Kd("-");
					if (hyphenPos > 0)
					{
						rangeVal.B(hyphenPos + 1);
						ekz = rangeVal.L() + 1;
						return (0);
					}
				}
			}

			return (600);
		}

		private void CreateUploadSession(long bytesCount, string mimeType, string resourceId)
		{
			ItemList requestHeaders, additionalHeaders, emptyHeaders;

			requestHeaders = new ItemList();
			emptyHeaders = new ItemList();
			additionalHeaders = new ItemList();

			emptyHeaders.m(ap());
			additionalHeaders.m(ap());
			if (additionalHeaders.d() > 0 && !additionalHeaders.KE("\r\n"))
			{
				additionalHeaders.K("\r\n");
			}
			if (elb)
			{
				additionalHeaders.K("X-Upload-Content-Length");
				additionalHeaders.K(": ");
				additionalHeaders.O(bytesCount);
				additionalHeaders.K("\r\n");
			}
			if (c(mimeType) > 0)
			{
				additionalHeaders.K("X-Upload-Content-Type");
				additionalHeaders.K(": ");
				additionalHeaders.K(mimeType);
				additionalHeaders.K("\r\n");
			}

			requestHeaders.m("/upload/drive/v3/files");
			if (c(resourceId) > 0)
			{
				requestHeaders.P('/');
				requestHeaders.KP(resourceId);
			}

			t("supportsAllDrives", "true");
			t("uploadType", "resumable");
			hZ(additionalHeaders.u());

			try
			{
				this.K(requestHeaders.u(), c(resourceId) == 0 ? 2 : 7, b.d(), false);
			}
			finally
			{
				hZ(emptyHeaders.u());
			}

			resumeUrl.m(uz("Location"));
			if ((resumeUrl.d() == 0))
			{
				throw (new AuthMechanismException(600, "Failed to create upload session."));
			}
		}

		private void UploadResource(string newName, string newMimeType, wPv resource, bool updateMetadata)
		{
			ItemList file;
			long sizeHint;
			bool destroyFile;
			int cLog;

			if (elb && (ekz > 0) && (resumeUrl.d() == 0))
			{
				throw (new AuthMechanismException(609, "ResumeURL must be set before attempting to resume an upload."));
			}

			dT();
			file = new ItemList();

			sizeHint = uF(mediaBuffer);
			if ((sizeHint > 0 || elg != null) && dP())
			{
				uj(file);
				H(file.u(), true, mediaBuffer, elg);
				destroyFile = true;
				sizeHint = uy(file.u());
			}
			else
				destroyFile = false;

			ItemList prevAccept, prevContType;
			prevAccept = new ItemList();
			prevContType = new ItemList();
			cLog = ng();
			try
			{
				prevAccept.m(aE());
				prevContType.m(ap());
				dj();

				elj = true;

				if (updateMetadata)
				{
					WriteResourceMetadata(resource.d(), (sizeHint > 0) ? resource.v() : "", resource, true);
				}
				else
				{
					WriteResourceMetadata(newName, newMimeType, resource, false);
				}

				if (sizeHint == 0)
				{
					ItemList address;
					address = new ItemList();
					address.m("/drive/v3/files");
					if (updateMetadata)
					{
						address.P('/');
						address.KP(resource.n());
						if (revisionId.d() > 0)
						{
							address.K("/revisions/");
							address.KP(revisionId.u());
						}
					}
					else
					{
						ui(0);
					}

					t("supportsAllDrives", "true");

					m(address.u(), (updateMetadata ? 7 : 2), b.d());
				}
				else
				{
					if (!elb || ekz <= 0)
					{
						CreateUploadSession(sizeHint, newMimeType, updateMetadata ? resource.n() : "");
					}

					hY(newMimeType);

					if (elb)
					{
						yq(0);
						O(sizeHint, mediaBuffer, file.u());
					}
					else
						UploadContent(sizeHint, file.u());
				}
			}
			finally
			{
				if (destroyFile)
				{
					ud(file.u());
				}
				hY(prevAccept.u());
				hZ(prevContType.u());
				yq(cLog);
				elj = false;
				FinishRequest();
			}
		}

		private void SetTrashed(string resourceId, bool doTrash)
		{
			ItemList addr = new ItemList();
			addr.m("/drive/v3/files");
			addr.P('/');
			addr.KP(resourceId);
			t("supportsAllDrives", "true");
			t("fields", "id,trashed");
			W();
			b.YL();
			y("trashed", doTrash);
			b.Yu();
			m(addr.u(), 7, b.d());
		}

		private void ResolveExportFormat(ItemList resourceDesc, ItemList fileExtn)
		{
			ItemList exType = new ItemList();
			int colonPos;

			if (resourceDesc.S("application/vnd.google-apps.document"))
			{
				exType.m(docsExportFormat.u());
				if (exType.KH('.') == 0)
					exType.B(1);
				colonPos = exType.KH(',');
				if (colonPos != -1)
				{
					resourceDesc.m(exType.Ka(colonPos + 1));
					exType.B(0, colonPos);
				}
				else if (G(exType.u(), "docx") == 0)
					resourceDesc.m("application/vnd.openxmlformats-officedocument.wordprocessingml.document");
				else if (G(exType.u(), "epub") == 0)
					resourceDesc.m("application/epub+zip");
				else if ((G(exType.u(), "htm") == 0) || (G(exType.u(), "html") == 0))
					resourceDesc.m("text/html");
				else if (G(exType.u(), "odt") == 0)
					resourceDesc.m("application/vnd.oasis.opendocument.text");
				else if (G(exType.u(), "pdf") == 0)
					resourceDesc.m("application/pdf");
				else if (G(exType.u(), "rtf") == 0)
					resourceDesc.m("application/rtf");
				else if (G(exType.u(), "txt") == 0)
					resourceDesc.m("text/plain");
				else if (G(exType.u(), "zip") == 0)
					resourceDesc.m("application/zip");
				else
					throw (new AuthMechanismException(202, "Invalid value set for DocsExportFormat setting."));
			}
			else if (resourceDesc.S("application/vnd.google-apps.drawing"))
			{
				exType.m(drawingsExportFormat.u());
				if (exType.KH('.') == 0)
					exType.B(1);
				colonPos = exType.KH(',');
				if (colonPos != -1)
				{
					resourceDesc.m(exType.Ka(colonPos + 1));
					exType.B(0, colonPos);
				}
				else if ((G(exType.u(), "jpg") == 0) || (G(exType.u(), "jpeg") == 0))
					resourceDesc.m("image/jpeg");
				else if (G(exType.u(), "pdf") == 0)
					resourceDesc.m("application/pdf");
				else if (G(exType.u(), "png") == 0)
					resourceDesc.m("image/png");
				else if (G(exType.u(), "svg") == 0)
					resourceDesc.m("image/svg+xml");
				else
					throw (new AuthMechanismException(202, "Invalid value set for DrawingsExportFormat setting."));
			}
			else if (resourceDesc.S("application/vnd.google-apps.form"))
			{
				resourceDesc.m("application/zip"); exType.m("zip");
			}
			else if (resourceDesc.S("application/vnd.google-apps.script"))
			{
				resourceDesc.m("application/vnd.google-apps.script+json"); exType.m("json");
			}
			else if (resourceDesc.S("application/vnd.google-apps.spreadsheet"))
			{
				exType.m(sheetsExportFormat.u());
				if (exType.KH('.') == 0)
					exType.B(1);
				colonPos = exType.KH(',');
				if (colonPos != -1)
				{
					resourceDesc.m(exType.Ka(colonPos + 1));
					exType.B(0, colonPos);
				}
				else if (G(exType.u(), "csv") == 0)
					resourceDesc.m("text/csv");
				else if (G(exType.u(), "ods") == 0)
					resourceDesc.m("application/vnd.oasis.opendocument.spreadsheet");
				else if (G(exType.u(), "pdf") == 0)
					resourceDesc.m("application/pdf");
				else if (G(exType.u(), "tsv") == 0)
					resourceDesc.m("text/tab-separated-values");
				else if (G(exType.u(), "xlsx") == 0)
					resourceDesc.m("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet");
				else if (G(exType.u(), "zip") == 0)
					resourceDesc.m("application/zip");
				else
					throw (new AuthMechanismException(202, "Invalid value set for SheetsExportFormat setting."));
			}
			else if (resourceDesc.S("application/vnd.google-apps.presentation"))
			{
				exType.m(slidesExportFormat.u());
				if (exType.KH('.') == 0)
					exType.B(1);
				colonPos = exType.KH(',');
				if (colonPos != -1)
				{
					resourceDesc.m(exType.Ka(colonPos + 1));
					exType.B(0, colonPos);
				}
				else if (G(exType.u(), "odp") == 0)
					resourceDesc.m("application/vnd.oasis.opendocument.presentation");
				else if (G(exType.u(), "pdf") == 0)
					resourceDesc.m("application/pdf");
				else if (G(exType.u(), "pptx") == 0)
					resourceDesc.m("application/vnd.openxmlformats-officedocument.presentationml.presentation");
				else if (G(exType.u(), "txt") == 0)
					resourceDesc.m("text/plain");
				else
					throw (new AuthMechanismException(202, "Invalid value set for SlidesExportFormat setting."));
			}
			else
			{
				resourceDesc.O();
				fileExtn.O();
			}

			if (exType.d() > 0)
			{
				fileExtn.m("."); fileExtn.K(exType.u());
			}
		}

		private void UploadContent(long sizeHint, string uploadURL)
		{
			this.SetContentRangeHeader(sizeHint, 0, sizeHint - 1, sizeHint);
			bool hasUploadURL = uM(uploadURL);
			if (hasUploadURL && mediaBuffer.H() == 0)
			{
				return;
			}

			try
			{
				ui(sizeHint);
				isAbsoluteRequest = true;
				if (hasUploadURL)
					this.SendRequest(resumeUrl.u(), 5, mediaBuffer.x(), mediaBuffer.H(), true);
				else
					m(resumeUrl.u(), 5, "");
			}
			finally { dV(); }
		}

		protected internal override void UploadChunk(ContentBuffer chunk, long totalSize)
		{
			isAbsoluteRequest = true;
			this.SetContentRangeHeader(chunk.H(), ekz, ekz + chunk.H() - 1, totalSize);
			try
			{
				this.SendRequest(resumeUrl.u(), 5, chunk.x(), chunk.H(), true);
				ekz = totalSize;
			}
			catch (AuthMechanismException)
			{
				isAbsoluteRequest = false;
				if (CheckResumeOffset() > 0)
				{
					throw;
				}
			}
		}

		private void SetContentRangeHeader(long body, long rangeFrom, long rangeTo, long refLength)
		{
			ItemList rangeVal = new ItemList();
			rangeVal.m("Content-Length: ");
			rangeVal.O(body);
			rangeVal.K("\r\nContent-Range: bytes ");
			rangeVal.O(rangeFrom);
			rangeVal.P('-');
			rangeVal.O(rangeTo);
			rangeVal.P('/');
			rangeVal.O(refLength);
			rangeVal.K("\r\n");
			hZ(rangeVal.u());
		}

		private void MergeQueryParameters()
		{
			ItemList newQuery = new ItemList();

			// Combine the existing q parameters into one expression
			for (int i = eli.Count - 1; i >= 0; i--)
			{
				QueryParameter2 queryPart = (QueryParameter2)(eli[i]);
				if (S(queryPart.e(), "q") != 0)
				{
					continue;
				}

				if (newQuery.d() > 0)
				{
					newQuery.K(" and ");
				}
				newQuery.P('(');
				newQuery.K(queryPart.v());
				newQuery.P(')');
				eli.RemoveAt(i);
			}

			// Add the query filters, merging their q parameters into the combined expression
			int qIndex = -1;
			if (newQuery.d() > 0)
			{
				qIndex = eli.Count;
				t("q", newQuery.u());
			}
			for (int i = 0; i < queryFilters.Count; i++)
			{
				QueryParameter2 queryPart = (QueryParameter2)(queryFilters[i]);
				if (S(queryPart.e(), "q") == 0)
				{
					if (qIndex >= 0)
					{
						if (c(queryPart.v()) > 0)
						{
							QueryParameter2 queryPartNew;
							ItemList newClause;

							queryPartNew = (QueryParameter2)(eli[qIndex]);
							newClause = new ItemList();
							newClause.P('(');
							newClause.K(queryPartNew.v());
							newClause.K(") and (");
							newClause.K(queryPart.v());
							newClause.P(')');
							queryPartNew.f(newClause.u());
						}

						continue;
					}
					else
						qIndex = eli.Count;
				}

				t(queryPart.e(), queryPart.v());
			}
		}

		private void BuildRequestUrl(string address, ItemList url)
		{
			int qsPos;

			if (!isAbsoluteRequest)
			{
				url.m(hostUrl.u());
				if (url.KE("/"))
				{
					url.B(0, url.d() - 1);
				}
			}
			else
				url.O();

			url.K(address);

			url.K();

			MergeQueryParameters();

			qsPos = url.KH('?');
			if (qsPos > -1)
			{
				QueryStringParts queryParts;
				ItemList fieldName, fieldValue;

				queryParts = new QueryStringParts();
				v(url.Ka(qsPos + 1), "&", queryParts);
				url.B(0, qsPos);

				fieldName = new ItemList();
				fieldValue = new ItemList();
				for (int i = 0; i < queryParts.H(); i++)
				{
					int eqPos;
					fieldName.m(queryParts.d(i));
					eqPos = fieldName.KH('=');
					if (eqPos < 0 || eqPos >= (fieldName.d() - 1))
					{
						fieldValue.O();
					}
					else if (eqPos > 0)
					{
						fieldValue.m(fieldName.Ka(eqPos + 1));
						fieldName.B(0, eqPos);
					}
					else
						continue;
					t(fieldName.u(), fieldValue.u());
				}
			}

			for (int i = 0; i < eli.Count; i++)
			{
				QueryParameter2 queryPart = (QueryParameter2)(eli[i]);
				url.P((i > 0) ? '&' : '?');
				url.KP(queryPart.e());
				url.P('=');
				url.KP(queryPart.v());
			}
		}

		protected internal override void SendRequest(string address, int meth, byte[] content, int contLen, bool isUpload)
		{
			if ((contLen < 0))
				contLen = content.Length;

			if ((oauth.K()) && (accessToken.d() == 0))
			{
				if ((oauth.e()))
				{
					oauth.K(false);
				}
				base.SetAccessToken(oauth.L());
			}

			ItemList url = new ItemList();

			try
			{
				BuildRequestUrl(address, url);
				base.Ph(url.u());
				c(content, 0, contLen);
				this.K(meth, isUpload);
			}
			finally
			{
				if ((!(elj)))
					dj();
				db();
				FinishRequest();
			}
		}

		protected internal override void FinishRequest()
		{
			if ((!(exportProbeInProgress)))
			{
				isAbsoluteRequest = false;
				base.FinishRequest();
			}
		}

		protected internal override void ParseErrorResponse(ItemList resp)
		{
			ItemList sb;
			sb = new ItemList();

			base.Q();
			try
			{
				esm.u(resp.u());
				esm.Yf();
				esm.L("/json/error/message");
				sb.m(esm.Ye());
			}
			catch (System.Exception)
			{
				sb.m("Unable to parse the response error from the received data.");
			}

			if ((sb.KR("Invalid Credentials") || sb.KR("Login Required")))
			{
				throw (new AuthMechanismException(603, sb.u()));
			}

			throw (new AuthMechanismException(600, sb.u()));
		}

		public void ReportChange(string resourceId, string shareDriveId, bool isRemoved,
			string fileName, int fileType)
		{
			if ((eventSink != null))
				eventSink.ReportChange(resourceId, shareDriveId, isRemoved, fileName, fileType);
		}
		public override void ReportProgress(int requestType, int resultsCount, bool[] requestSuccess)
		{
			if ((eventSink != null))
				eventSink.ReportProgress(requestType, resultsCount, requestSuccess);
		}
		public void ReportPermission(string resourceId, int type, int role, string emailAddress,
			string domain, bool isPublicDiscorverable)
		{
			if ((eventSink != null))
				eventSink.ReportPermission(resourceId, type, role, emailAddress, domain, isPublicDiscorverable);
		}
		public void ReportFile(string resourceId, string fileName, string mimeType,
			string description, int fileType, string parents, string createdTimeISO,
			string modifiedTimeISO, long size, bool starred)
		{
			if ((eventSink != null))
				eventSink.ReportFile(resourceId, fileName, mimeType, description, fileType, parents,
					createdTimeISO, modifiedTimeISO, size, starred);
		}
		public void ReportSharedDrive(string driveId, string createdTime, string name, bool isHidden,
			int capabilities, int restrictions)
		{
			if ((eventSink != null))
				eventSink.ReportSharedDrive(driveId, createdTime, name, isHidden, capabilities, restrictions);
		}
	}
}
