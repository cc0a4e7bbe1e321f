// Stand-in for the maker's enum library SPIEnumLib: the enums and values this repo names.
using System;

namespace SPIEnumLib
{
	public class SPIEnums
	{
		[Flags]
		public enum PermissionGrantedFlags { None = 0, ViewPermission = 1, StartPermission = 2, StopPermission = 4 }

		public enum JobObjectStatus
		{
			Unknown = 0, Enabled, Disabled, Executing, Executing_Late, Overdue, HoldActions,
			ScheduleHold, ScheduleStopped, ScheduleStarted
		}

		public enum SyncObjectTypes { None = 0, Scheduler, Schedule, Mirror }

		public enum LogDetailLevels { None = 0 }
	}

	public class MFTEnums
	{
		[Flags] public enum QueuedFolderScan_Flags { None = 0, Full = 1 }
		[Flags] public enum DesktopFolders_Flags { None = 0 }
		[Flags] public enum Server_Flags { None = 0 }
		[Flags] public enum Volume_Flags { None = 0 }
		[Flags] public enum RuleSet_Flags { None = 0, Enabled = 1, HoldActions = 2 }
		[Flags] public enum AgentConfig_Flags { None = 0, Audit = 1 }
		[Flags] public enum Server_ServiceConfigsFlags { None = 0 }
		public enum BindingTypes { None = 0, NET45_WCF }
		public enum EncryptionTypes { None = 0 }

		public enum AlertFilter_FilterTypes
		{
			None = 0, LoginFailure, HadReplication, MissedDeadline, Exceptions, RetryOnFailure, MachineId, MultiChange,
			Offline, Restore, RootPathDisabled, RootPathEnabled, ScheduleAltered, ScheduleDeleted, ScheduleDisabled,
			ScheduleEnabled, ScheduleStarted, SureSyncLicense, SureSyncWarning, Job_Aborted, Job_CompletedWithErrors,
			Job_PreExecuteFail, Job_VerificationFailed, Folder_DriveIsNotReady, Folder_FailedScan,
			Folder_FailedSynchronization, Folder_FreeSpaceCheckFailed
		}

		public enum EnabledState { None = 0, Enabled }
		[Flags] public enum Alert_Flags { None = 0 }
		[Flags] public enum CompletedActions_Flags { None = 0 }
		[Flags] public enum FileState_Flags { None = 0 }
		public enum QueuedAction_ActionCodes : byte { None = 0 }
	}
}
