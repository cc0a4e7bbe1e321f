/*
 * Checks that message id 1 yields "Undefined Msg: 1", that a resource manager exists, and that
 * lookup stays enabled.
 */
using Xunit;

namespace FenleTia.Tests
{
	public class SPIMsgManagerTests
	{
		[Fact]
		public void MessageLookupHasItsTextsAndStaysEnabled()
		{
			Assert.Equal("Undefined Msg: 1", SPIMsgManager.SPI_Msg(1));
			Assert.NotNull(SPIMsgManager.TextResourceMgr());
			Assert.True(SPIMsgManager.SPI_MsgEnabled);
		}
	}
}
