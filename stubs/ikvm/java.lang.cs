// Stand-in for java.lang (IKVM.OpenJDK.Core): Object, String helpers, StringBuilder, System.out,
// Math.max and the exception classes that 008 names, backed by System and System.Text.
namespace java.lang
{
	public class Object
	{
		public virtual string toString()
		{
			return GetType().FullName + "@" + GetHashCode().ToString("x");
		}

		public override string ToString()
		{
			return toString();
		}
	}

	// The instancehelper_ methods are how IKVM calls java.lang.String methods on a System.String.
	public static class String
	{
		public static string valueOf(object obj)
		{
			return obj == null ? "null" : obj.ToString();
		}

		public static bool instancehelper_equals(string s, object obj)
		{
			return s.Equals(obj);
		}

		public static string instancehelper_substring(string s, int beginIndex)
		{
			return s.Substring(beginIndex);
		}

		public static string instancehelper_substring(string s, int beginIndex, int endIndex)
		{
			// A range outside s throws ArgumentOutOfRangeException here, where Java throws
			// StringIndexOutOfBoundsException.
			return s.Substring(beginIndex, endIndex - beginIndex);
		}

		public static int instancehelper_lastIndexOf(string s, string str)
		{
			return s.LastIndexOf(str, global::System.StringComparison.Ordinal);
		}

		public static int instancehelper_length(string s)
		{
			return s.Length;
		}

		public static string instancehelper_toLowerCase(string s)
		{
			return s.ToLower();
		}

		public static string instancehelper_toUpperCase(string s)
		{
			return s.ToUpper();
		}

		// Java's trim removes every character up to U+0020 at both ends, not Unicode white space.
		public static string instancehelper_trim(string s)
		{
			int start = 0;
			int end = s.Length;
			while (start < end && s[start] <= ' ')
			{
				start++;
			}
			while (start < end && s[end - 1] <= ' ')
			{
				end--;
			}
			return s.Substring(start, end - start);
		}

		public static bool instancehelper_startsWith(string s, string prefix)
		{
			return s.StartsWith(prefix, global::System.StringComparison.Ordinal);
		}

		public static bool instancehelper_endsWith(string s, string suffix)
		{
			return s.EndsWith(suffix, global::System.StringComparison.Ordinal);
		}

		public static char[] instancehelper_toCharArray(string s)
		{
			return s.ToCharArray();
		}
	}

	public sealed class StringBuilder : Object
	{
		private readonly global::System.Text.StringBuilder sb;

		public StringBuilder()
		{
			sb = new global::System.Text.StringBuilder();
		}

		public StringBuilder(string str)
		{
			// A null str gives an empty builder here, because System.Text.StringBuilder accepts
			// null. Java's StringBuilder(String) throws NullPointerException instead.
			sb = new global::System.Text.StringBuilder(str);
		}

		public StringBuilder append(string str)
		{
			sb.Append(str ?? "null");
			return this;
		}

		public override string toString()
		{
			return sb.ToString();
		}
	}

	public sealed class System
	{
		public static readonly java.io.PrintStream @out = new java.io.PrintStream(global::System.Console.Out);

		private System()
		{
		}
	}

	public sealed class Math
	{
		private Math()
		{
		}

		public static int max(int a, int b)
		{
			return a >= b ? a : b;
		}
	}

	// In IKVM every Java exception is a System.Exception; the static instancehelper_ methods apply
	// Throwable's methods to any System.Exception.
	public class Throwable : global::System.Exception
	{
		public Throwable(string message) : base(message)
		{
		}

		/// <summary>
		/// The message is the cause's Message. Java's Throwable(Throwable) takes cause.toString()
		/// instead, which also names the cause's class.
		/// </summary>
		internal Throwable(global::System.Exception cause) : base(cause.Message, cause)
		{
		}

		public virtual void printStackTrace()
		{
			instancehelper_printStackTrace(this);
		}

		public static void instancehelper_printStackTrace(global::System.Exception e)
		{
			global::System.Console.Error.WriteLine(instancehelper_toString(e));
			if (e.StackTrace != null)
			{
				global::System.Console.Error.WriteLine(e.StackTrace);
			}
			if (e.InnerException != null)
			{
				global::System.Console.Error.Write("Caused by: ");
				instancehelper_printStackTrace(e.InnerException);
			}
		}

		public static string instancehelper_getMessage(global::System.Exception e)
		{
			return e.Message;
		}

		public static string instancehelper_toString(global::System.Exception e)
		{
			return e.Message == null ? e.GetType().FullName : e.GetType().FullName + ": " + e.Message;
		}
	}

	public class Exception : Throwable
	{
		public Exception(string message) : base(message)
		{
		}

		internal Exception(global::System.Exception cause) : base(cause)
		{
		}
	}

	public class RuntimeException : Exception
	{
		public RuntimeException(string message) : base(message)
		{
		}

		public RuntimeException(global::System.Exception cause) : base(cause)
		{
		}
	}

	// The three below are what ByteCodeHelper.MapException turns the matching .NET exceptions into.
	public class NullPointerException : RuntimeException
	{
		internal NullPointerException(global::System.Exception cause) : base(cause)
		{
		}
	}

	public class ClassCastException : RuntimeException
	{
		internal ClassCastException(global::System.Exception cause) : base(cause)
		{
		}
	}

	public class ArrayIndexOutOfBoundsException : RuntimeException
	{
		internal ArrayIndexOutOfBoundsException(global::System.Exception cause) : base(cause)
		{
		}
	}
}
