/*
 * Defines search option values: 0 for automatic, 0x01 for client, 0x02 for server.
 */
using System;

namespace EvdeFen.Sql {

	public class FunctionSearchOptions {

		/* flags */
		public const Int32 SEARCH_OPTION_AUTO = 0;
		public const Int32 SEARCH_OPTION_CLIENT = 0x01;
		public const Int32 SEARCH_OPTION_SERVER = 0x02;

		public FunctionSearchOptions() {
		}

	}
}
