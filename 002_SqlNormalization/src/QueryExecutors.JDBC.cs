/*
 * Runs UPSERT as an update command that adds the UPSERT permission for MERGE statements, rewrites
 * and rebinds only when query pass-through is off, and never uses temp-table mode.
 */
using EvdeFen.Sql;

namespace SqlNormalization
{
	// Executor for UPSERT Statement
	internal sealed class UpsertCommand : SqlUpdateCommand
	{
		public override void ApplyPassThrough()
		{
			base.ApplyPassThrough();
			if (AllowPassThrough) { if (Parser.GetMerge() != null)
				SetOption(ConnectionPermissions.Upsert, "UPSERT"); }
		}

		public override void NormalizeStatement()
		{
			if (!Connection.IsQueryPassThrough())
			{
				BindParameters();
				if (ApplyRewrites())
				{
					TargetTable = GetTable3();
				}
			}
		}

		protected internal override bool IsTempTableMode()
		{
			return false;
		}
	}
}
