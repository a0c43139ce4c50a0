namespace dorrador.BusinessTasks.Base.Updates.General
{
	/// <summary>Values of tsChangeLogTables.LogType, tsChangeLog.ChangeType and the entity description types.</summary>
	public class PublicConstants
	{
		public enum cwfChangeLog_LogTypes { ltNone = 0, ltMinimal = 1 }
		public enum cwfChangeLog_ActionTypes { ltInsert = 0, ltChange = 1, ltDelete = 2 }
		public enum cwfEntDescTypes { entdScreen = 1, entdDependencies = 2 }
	}
}
