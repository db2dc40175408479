/*
 * Defines error codes as one int each, with a 16-bit group identifier in the upper half and a
 * per-group number in the lower half. It also has helpers that recover the group from a code and
 * map that group to a display name. For example, GroupName(TCP_TIMEOUT) shifts the code down to 1,
 * which matches the TCP case.
 */
namespace EvdeFen.Sql {
/// <summary>
/// Generic group identifiers and error codes.
/// </summary>
public
class ErrorCodes {
	/// <summary>
	/// Group 0 has no case in GroupName, so NONE formats as "UNKNOWN".
	/// </summary>
	public const int NONE = 0x00000000;

	/* Well-known group identifiers */
	public const int GROUP_TCP = 0x0001;
	/// <summary>
	/// Group identifiers must fit in 16 bits, because they are shifted left by 16 and masked back
	/// with 0xFFFF.
	/// </summary>
	public const int GROUP_TLS = 0x0002;
	public const int GROUP_OAUTH = 0x0003; /* Auth */
	public const int GROUP_HTTP = 0x0004; /* Web */
	public const int GROUP_CORE = 0x0005; /* lowest common denominator */
	public const int GROUP_SQL = 0x0006; /* engine */
	public const int GROUP_SSH = 0x0007;
	public const int GROUP_STORAGE = 0x0008; /* additional task-specific group added for ProcessStorage */

	/* Error codes */
	public const int TCP_UNKNOWN_HOST = (GROUP_TCP << 0x10) | 0x0001;
	/// <summary>
	/// The low half numbers errors within a group: TCP_CONNECTION_REFUSED = (1 &lt;&lt; 16) | 2 =
	/// 0x00010002 = 65538.
	/// </summary>
	public const int TCP_CONNECTION_REFUSED = (GROUP_TCP << 0x10) | 0x0002;
	public const int TCP_AUTH_FAILED = (GROUP_TCP << 0x10) | 0x0003;
	public const int TCP_TIMEOUT = (GROUP_TCP << 0x10) | 0x0004;
	public const int TCP_PROTOCOL = (GROUP_TCP << 0x10) | 0x0005;

	public const int TLS_SERVER_UNTRUSTED = (GROUP_TLS << 0x10) | 0x0001;
	public const int TLS_CLIENT_UNTRUSTED = (GROUP_TLS << 0x10) | 0x0002;
	public const int SSH_SERVER_UNTRUSTED = (GROUP_SSH << 0x10) | 0x0001;
	
	public const int OAUTH_DECRYPT_FAILED = (GROUP_OAUTH << 0x10) | 0x0001;
	public const int OAUTH_MISSING_CLIENT_INFO = (GROUP_OAUTH << 0x10) | 0x0002;
	public const int OAUTH_MISSING_PROP = (GROUP_OAUTH << 0x10) | 0x0003;
	public const int OAUTH_NO_ACCESS_TOKEN = (GROUP_OAUTH << 0x10) | 0x0004;
	public const int OAUTH_TOKEN_EXPIRED = (GROUP_OAUTH << 0x10) | 0x0005;
	public const int OAUTH_INVALID_PROP = (GROUP_OAUTH << 0x10) | 0x0006;

	public const int HTTP_REQUEST_TIMEOUT = (GROUP_HTTP << 0x10) | 0x0001;
	public const int HTTP_CLIENT_ERROR = (GROUP_HTTP << 0x10) | 0x0002;
	public const int HTTP_AUTH_FAILED = (GROUP_HTTP << 0x10) | 0x0003;
	public const int HTTP_LIMIT_EXCEEDED = (GROUP_HTTP << 0x10) | 0x0004;
	public const int HTTP_SERVER_ERROR = (GROUP_HTTP << 0x10) | 0x0005;

	public const int CORE_TIMEOUT = (GROUP_CORE << 0x10) | 0x0001;
	public const int CORE_OP_NOT_ALLOWED = (GROUP_CORE << 0x10) | 0x0002;
	public const int CORE_CONNECTION_CONFIG = (GROUP_CORE << 0x10) | 0x0003;
	public const int CORE_SERIALIZE = (GROUP_CORE << 0x10) | 0x0004;
	public const int CORE_DESERIALIZE = (GROUP_CORE << 0x10) | 0x0005;

	/// <summary>
	/// Per-group numbers restart at 1 in every group, so the low half alone is not unique.
	/// SQL_SYNTAX_ERROR = 0x00060001, while TCP_UNKNOWN_HOST = 0x00010001.
	/// </summary>
	public const int SQL_SYNTAX_ERROR = (GROUP_SQL << 0x10) | 0x0001;
	public const int SQL_MISSING_COLUMNS = (GROUP_SQL << 0x10) | 0x0002;
	public const int SQL_MISSING_PARAMS = (GROUP_SQL << 0x10) | 0x0003;
	public const int SQL_QUERY_NOT_SUPPORTED = (GROUP_SQL << 0x10) | 0x0004;

	public const int STORAGE_LIST_EXCEPTION = (GROUP_STORAGE << 0x10) | 0x0001;
	public const int STORAGE_RESOURCE_NOT_FOUND = (GROUP_STORAGE << 0x10) | 0x0002;
	public const int STORAGE_ROOT_RESOURCE_NOT_FOUND = (GROUP_STORAGE << 0x10) | 0x0003;
	public const int STORAGE_RESOURCE_NOT_A_DIRECTORY = (GROUP_STORAGE << 0x10) | 0x0004;
	public const int STORAGE_RESOURCE_NOT_A_FILE = (GROUP_STORAGE << 0x10) | 0x0005;
	public const int STORAGE_PERMISSIONS_DENIED = (GROUP_STORAGE << 0x10) | 0x0006;

	/// <summary>
	/// Shift the code to mask out all but the well-known identifier.
	/// </summary>
	public static
	int Group(int code) {
		// The mask keeps the result in 0..65535 even when the top bit is set, because >> on int
		// copies the sign bit. For example, 0x00060002 >> 16 = 6, which is GROUP_SQL.
		return (code >> 0x10) & 0xFFFF;
	}

	/// <summary>
	/// Given an error code, return a human-readable name of its well-known group suitable for
	/// inclusion in log messages or for general display to the user.
	/// </summary>
	public static
	string GroupName(int code) {
		string re;
		// Only the upper half decides the name, so GroupName(HTTP_LIMIT_EXCEEDED) is "HTTP". A
		// code whose group has no case here falls to the default.
		switch (ErrorCodes.Group(code)) {
		case GROUP_TCP: re = "TCP"; break;
		case GROUP_TLS: re = "TLS"; break;
		case GROUP_OAUTH: re = "OAUTH"; break;
		case GROUP_HTTP: re = "HTTP"; break;
		case GROUP_CORE: re = "CORE"; break;
		case GROUP_SQL: re = "SQL"; break;
		case GROUP_STORAGE: re = "STORAGE"; break;
		default: re = "UNKNOWN"; break;
		}
		return re;
	}
}
}
