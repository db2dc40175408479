/*
 * Mutable bag of per-source behaviour flags and replication settings. The constructor fills in
 * defaults, and callers then set values directly through the public fields.
 */
using System;

using Guid = System.Guid;
using System.Data.SqlTypes;

namespace EvdeFen.Sql
{
	public sealed class RealDbOption
	{
		public bool AllowMultipleConnections;
		public string[] SqlCap;
		public bool SupportTransaction;
		public bool IsCDataDriver;
		public bool RunCallStatementAsQuery;
		public string[] KeyProperties;
		public bool MergeAlways;
		public bool SupportsMultipleCatalogs;
		public bool SupportsMultipleSchemas;
		public string[] ReplicationSkipTables;
		public string ReplicationMinDateQuery;
		public string ReplicationMaxDateQuery;
		public string ReplicationMinFunction;
		public string ReplicationMaxFunction;
		public string ReplicationStartDate;
		public string[] IgnoreIntervalsOnInitialReplicate;
		public bool CheckCacheUseParentId;
		public string[] ReplicationTimeCheckColumns;
		public bool CloseResultOnEnd;
		public bool IsRealDb;
		public int CacheSPOutputMode;
		public bool SupportsHistoryMode;
		public bool AlterMultiAddColumns;
		public bool SupportDDLInTransaction;

		/// <summary>
		/// Codes for CacheSPOutputMode. They are static fields rather than constants, so the
		/// constructor reads CACHE_MODE_NO_CACHE at the moment each instance is built.
		/// </summary>
		public static int CACHE_MODE_NO_CACHE = 0;
		public static int CACHE_MODE_BEFORE_READ = 1;
		public static int CACHE_MODE_BEFORE_FIRST_RESULT_SET_CLOSE = 2;
		public static int CACHE_MODE_AFTER_CLOSE = 3;
		public static int CACHE_MODE_BEFORE_ALL_RESULT_SET_CLOSE = 4;

		public RealDbOption()
		{
			// Multiple connections, transactions and DDL inside transactions default to true;
			// every other flag defaults to false.
			AllowMultipleConnections = true;
			SqlCap = null;
			// KeyProperties starts as an empty array, while SqlCap and the replication arrays and
			// strings start as null, so code reading those must allow for null.
			KeyProperties = new string[] { };
			IsCDataDriver = false;
			RunCallStatementAsQuery = false;
			MergeAlways = false;
			SupportsMultipleCatalogs = false;
			SupportsMultipleSchemas = false;
			ReplicationSkipTables = null;
			ReplicationMinDateQuery = null;
			ReplicationMaxDateQuery = null;
			ReplicationMinFunction = null;
			ReplicationMaxFunction = null;
			ReplicationStartDate = null;
			IgnoreIntervalsOnInitialReplicate = null;
			CheckCacheUseParentId = false;
			ReplicationTimeCheckColumns = null;
			CloseResultOnEnd = false;
			IsRealDb = false;
			CacheSPOutputMode = CACHE_MODE_NO_CACHE;
			SupportsHistoryMode = false;
			AlterMultiAddColumns = false;
			SupportDDLInTransaction = true;
			SupportTransaction = true;
		}
	}
}
