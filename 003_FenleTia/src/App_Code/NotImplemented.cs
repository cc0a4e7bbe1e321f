/*
 * Declares an attribute with no members that can be applied to any kind of program element.
 */
using System;
using System.Linq;

namespace FenleTia.App_Code
{
	[AttributeUsage(AttributeTargets.All)]
	public class NotImplemented : System.Attribute
	{
		public NotImplemented()
		{
		}
	}
}
