// Stand-in for java.util, java.util.zip, java.sql.Timestamp and java.text.SimpleDateFormat
// (IKVM.OpenJDK.Core/Jdbc/Text), one section each below. java.util: the List and Iterator types,
// ArrayList, Collections.singletonList and Date that 008 names, backed by System.Collections.Generic.
namespace java.util
{
	// Only named as the result type of NamespaceContext.getPrefixes.
	public interface Iterator
	{
	}

	// Enumerable so that the other stand-ins can walk the lists handed to them.
	public interface List : System.Collections.IEnumerable
	{
		bool add(object e);
	}

	public class ArrayList : java.lang.Object, List
	{
		private readonly System.Collections.Generic.List<object> items = new System.Collections.Generic.List<object>();

		public ArrayList()
		{
		}

		public virtual bool add(object e)
		{
			items.Add(e);
			return true;
		}

		public System.Collections.IEnumerator GetEnumerator()
		{
			return items.GetEnumerator();
		}
	}

	public sealed class Collections
	{
		private Collections()
		{
		}

		public static List singletonList(object o)
		{
			return new SingletonList(o);
		}

		// An immutable list of one element: add is refused, as in Java.
		private sealed class SingletonList : java.lang.Object, List
		{
			private readonly object element;

			internal SingletonList(object element)
			{
				this.element = element;
			}

			public bool add(object e)
			{
				throw new System.NotSupportedException();
			}

			public System.Collections.IEnumerator GetEnumerator()
			{
				return new object[] { element }.GetEnumerator();
			}
		}
	}

	// Milliseconds since 1970-01-01 UTC.
	public class Date : java.lang.Object
	{
		private readonly long time;

		public Date(long date)
		{
			time = date;
		}

		public virtual long getTime()
		{
			return time;
		}
	}
}

// Stand-in for java.util.zip (IKVM.OpenJDK.Core): the zip streams, ZipEntry and CRC32 that 008
// uses, backed by SharpZipLib's streams of the same shape.
namespace java.util.zip
{
	public class ZipEntry : java.lang.Object
	{
		internal readonly ICSharpCode.SharpZipLib.Zip.ZipEntry entry;

		public ZipEntry(string name)
		{
			entry = new ICSharpCode.SharpZipLib.Zip.ZipEntry(name);
		}

		internal ZipEntry(ICSharpCode.SharpZipLib.Zip.ZipEntry entry)
		{
			this.entry = entry;
		}

		public virtual string getName()
		{
			return entry.Name;
		}

		public virtual bool isDirectory()
		{
			return entry.IsDirectory;
		}

		public virtual void setSize(long size)
		{
			entry.Size = size;
		}

		// Milliseconds since 1970-01-01 UTC; zip files keep local time.
		public virtual void setTime(long time)
		{
			entry.DateTime = new System.DateTime(1970, 1, 1, 0, 0, 0, System.DateTimeKind.Utc).AddMilliseconds(time).ToLocalTime();
		}

		public virtual void setCrc(long crc)
		{
			entry.Crc = crc;
		}

		public override string toString()
		{
			return getName();
		}
	}

	public class ZipInputStream : java.io.InputStream
	{
		private readonly ICSharpCode.SharpZipLib.Zip.ZipInputStream zip;

		public ZipInputStream(java.io.InputStream @in)
		{
			zip = new ICSharpCode.SharpZipLib.Zip.ZipInputStream(@in.stream);
			stream = zip;
		}

		// Null after the last entry; read then gives the bytes of this entry, -1 at its end.
		public virtual ZipEntry getNextEntry()
		{
			ICSharpCode.SharpZipLib.Zip.ZipEntry next = zip.GetNextEntry();
			return next == null ? null : new ZipEntry(next);
		}
	}

	public class ZipOutputStream : java.io.FilterOutputStream
	{
		private readonly ICSharpCode.SharpZipLib.Zip.ZipOutputStream zip;

		private int method = 8;

		public ZipOutputStream(java.io.OutputStream @out) : base(new ICSharpCode.SharpZipLib.Zip.ZipOutputStream(@out.stream))
		{
			zip = (ICSharpCode.SharpZipLib.Zip.ZipOutputStream)stream;
		}

		// 8 (DEFLATED) or 0 (STORED): the method of the entries put after this call.
		public virtual void setMethod(int method)
		{
			this.method = method;
		}

		public virtual void putNextEntry(ZipEntry e)
		{
			e.entry.CompressionMethod = method == 0 ? ICSharpCode.SharpZipLib.Zip.CompressionMethod.Stored : ICSharpCode.SharpZipLib.Zip.CompressionMethod.Deflated;
			zip.PutNextEntry(e.entry);
		}

		public virtual void closeEntry()
		{
			zip.CloseEntry();
		}
	}

	public class CRC32 : java.lang.Object
	{
		private readonly ICSharpCode.SharpZipLib.Checksum.Crc32 crc = new ICSharpCode.SharpZipLib.Checksum.Crc32();

		public CRC32()
		{
		}

		public virtual void update(byte[] b, int off, int len)
		{
			crc.Update(new System.ArraySegment<byte>(b, off, len));
		}

		public virtual long getValue()
		{
			return crc.Value;
		}
	}
}

// Stand-in for java.sql.Timestamp (IKVM.OpenJDK.Jdbc): a Date, only handed to SimpleDateFormat.
namespace java.sql
{
	public class Timestamp : java.util.Date
	{
		public Timestamp(long time) : base(time)
		{
		}
	}
}

// Stand-in for java.text.SimpleDateFormat (IKVM.OpenJDK.Text), formatting in local time through
// DateTime.ToString. The letters 008 uses (yyyy MM dd HH mm ss) mean the same in both pattern
// languages; the invariant culture keeps ':' and '/' as written, as Java does.
namespace java.text
{
	public class SimpleDateFormat : java.lang.Object
	{
		private readonly string pattern;

		public SimpleDateFormat(string pattern)
		{
			this.pattern = pattern;
		}

		public string format(java.util.Date date)
		{
			System.DateTime utc = new System.DateTime(1970, 1, 1, 0, 0, 0, System.DateTimeKind.Utc).AddMilliseconds(date.getTime());
			return utc.ToLocalTime().ToString(pattern, System.Globalization.CultureInfo.InvariantCulture);
		}
	}
}
