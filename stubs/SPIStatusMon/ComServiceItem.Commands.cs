// Stand-in for the maker's service set library (SPIComServiceSetLib.ComServiceItem.StatusSendCommand): hands each
// command to the handler of its kind. The handlers are in ComServiceItem.JobCommands.cs (start/stop),
// ComServiceItem.AlertCommands.cs (alerts) and ComServiceItem.LogCommands.cs (executions and log records).
using SPICommonLib4;
using SPIFileIOShared;

namespace SPIComServiceSetLib
{
	public partial class ComServiceItem
	{
		/// <summary>Carries out the command at this scheduler; the answer (or ExData on failure) is left in Command.</summary>
		public void StatusSendCommand(CommandRequest Command)
		{
			Command.ExData = null;
			if (!IsOnline)
			{
				Command.ExData = new SPIExceptionData(string.Format("Scheduler={0} is offline. ", ComputerName));
				return;
			}
			switch (Command.CommandType)
			{
				case CommandRequest.CommandTypes.StartJob:
					StartJobCommand(Command);
					break;
				case CommandRequest.CommandTypes.StopJob:
				case CommandRequest.CommandTypes.StopJobItem:
					StopJobCommand(Command);
					break;
				case CommandRequest.CommandTypes.AlertsGet:
					AlertsGetCommand(Command);
					break;
				case CommandRequest.CommandTypes.AlertRetryIdList:
				case CommandRequest.CommandTypes.AlertResolveIdList:
					AlertActionCommand(Command);
					break;
				case CommandRequest.CommandTypes.SPILAgtOpGetLkComputerJobLkRelnExecutions:
				case CommandRequest.CommandTypes.MFTListSelect:
					ExecutionListCommand(Command);
					break;
				case CommandRequest.CommandTypes.SPILAgtOpGetLkSchedLogRecs:
				case CommandRequest.CommandTypes.MFTLogSelect:
					LogRecordsCommand(Command);
					break;
				default:
					Command.ExData = new SPIExceptionData(string.Format("Command {0} is not known to Scheduler={1}. ", Command.CommandType, ComputerName));
					break;
			}
		}
	}
}
