// Stand-in for the maker's licence library SPILicenseLib4. It validates no licence: nothing here accepts one.
using System;

namespace SPILicenseLib4
{
	public class SPILicense
	{
		[Flags]
		public enum Activations_Flags { None = 0, ANAF_BlockActivate = 1, ANAF_BlockClientActivate = 2 }
	}
}
