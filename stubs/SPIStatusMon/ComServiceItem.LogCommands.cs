// Stand-in for the maker's service set library (SPIComServiceSetLib.ComServiceItem): the scheduler's handling of
// execution lists and log records, on the stand-in's data.
using SPIFileIOShared;

namespace SPIComServiceSetLib
{
	public partial class ComServiceItem
	{
		private void ExecutionListCommand(CommandRequest Command)
		{
			NotCarriedOut(Command);
		}

		private void LogRecordsCommand(CommandRequest Command)
		{
			NotCarriedOut(Command);
		}
	}
}
