// Stand-in for IKVM.Runtime.ByteCodeHelper (IKVM.Runtime.dll): MapException, which converted code
// calls in every catch to turn a .NET exception into the Java one that the Java catch names.
namespace IKVM.Runtime
{
	public static class ByteCodeHelper
	{
		public enum MapFlags
		{
			None = 0,
			Unused = 1
		}

		// Java exceptions come back as they are. The .NET exceptions that IKVM maps onto Java ones
		// become those (a null dereference is a NullPointerException, so a Java catch of Exception
		// sees it); any other .NET exception maps to nothing and the caller rethrows it.
		public static T MapException<T>(System.Exception x, MapFlags mode) where T : System.Exception
		{
			System.Exception mapped = x;
			if (x is System.NullReferenceException)
			{
				mapped = new java.lang.NullPointerException(x);
			}
			else if (x is System.InvalidCastException)
			{
				mapped = new java.lang.ClassCastException(x);
			}
			else if (x is System.IndexOutOfRangeException)
			{
				mapped = new java.lang.ArrayIndexOutOfBoundsException(x);
			}
			return mapped as T;
		}
	}
}
