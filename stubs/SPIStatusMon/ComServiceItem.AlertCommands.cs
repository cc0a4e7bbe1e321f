// Stand-in for the maker's service set library (SPIComServiceSetLib.ComServiceItem): the scheduler's handling of
// alert queries, retry and resolve, on the stand-in's data.
using SPIFileIOShared;

namespace SPIComServiceSetLib
{
	public partial class ComServiceItem
	{
		private void AlertsGetCommand(CommandRequest Command)
		{
			NotCarriedOut(Command);
		}

		private void AlertActionCommand(CommandRequest Command)
		{
			NotCarriedOut(Command);
		}
	}
}
