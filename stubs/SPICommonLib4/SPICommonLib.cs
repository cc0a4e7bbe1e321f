// Stand-in for the maker's base library SPICommonLib4 (class SPICommonLib): the routine actions the web part
// hands to SPI_RoutinePush. Only the members this repo calls; not the maker's code.
using System;

namespace SPICommonLib4
{
	public class SPICommonLib
	{
		/// <summary>What a pushed routine asks for when an error is attached inside it.</summary>
		[Flags]
		public enum SPI_Rtn_Action { SPI_Rtn_ACT_Asserts = 1, SPI_Rtn_ACT_Notifys = 2 }
	}
}
