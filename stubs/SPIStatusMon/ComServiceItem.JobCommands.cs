// Stand-in for the maker's service set library (SPIComServiceSetLib.ComServiceItem): the scheduler's handling of
// start and stop of jobs, on the stand-in's data.
using SPIFileIOShared;

namespace SPIComServiceSetLib
{
	public partial class ComServiceItem
	{
		private void StartJobCommand(CommandRequest Command)
		{
			NotCarriedOut(Command);
		}

		private void StopJobCommand(CommandRequest Command)
		{
			NotCarriedOut(Command);
		}
	}
}
