// Stand-in for java.io (IKVM.OpenJDK.Core): File, the byte streams, PrintStream and the two IO
// exceptions that 008 names, backed by System.IO. Each stream wraps a System.IO.Stream.
namespace java.io
{
	public class File : java.lang.Object
	{
		public static readonly string separator = System.IO.Path.DirectorySeparatorChar.ToString();

		private readonly string path;

		// Like Java, a trailing separator is dropped from the path (except for a root).
		public File(string pathname)
		{
			path = pathname;
			// Only trailing separators are removed here. Java's File also collapses doubled
			// separators and, on Windows, turns '/' into '\', so for such input getPath can differ
			// from Java's.
			while (path.Length > 1 && path.EndsWith(separator, System.StringComparison.Ordinal) && System.IO.Path.GetPathRoot(path) != path)
			{
				path = path.Substring(0, path.Length - 1);
			}
		}

		public virtual bool exists()
		{
			return System.IO.File.Exists(path) || System.IO.Directory.Exists(path);
		}

		public virtual bool isDirectory()
		{
			return System.IO.Directory.Exists(path);
		}

		public virtual bool isFile()
		{
			return System.IO.File.Exists(path);
		}

		// Java reports failure through the result instead of throwing.
		public virtual bool delete()
		{
			try
			{
				if (System.IO.File.Exists(path))
				{
					System.IO.File.Delete(path);
					return true;
				}
				if (System.IO.Directory.Exists(path))
				{
					System.IO.Directory.Delete(path, false);
					return true;
				}
			}
			catch (System.IO.IOException)
			{
			}
			catch (System.UnauthorizedAccessException)
			{
			}
			return false;
		}

		// Null when the path is not a readable directory, as in Java.
		public virtual File[] listFiles()
		{
			if (!System.IO.Directory.Exists(path))
			{
				return null;
			}
			string[] entries;
			try
			{
				entries = System.IO.Directory.GetFileSystemEntries(path);
			}
			catch (System.UnauthorizedAccessException)
			{
				return null;
			}
			File[] files = new File[entries.Length];
			for (int i = 0; i < entries.Length; i++)
			{
				files[i] = new File(path + separator + System.IO.Path.GetFileName(entries[i]));
			}
			return files;
		}

		public virtual string getName()
		{
			return System.IO.Path.GetFileName(path);
		}

		// Null when the path names no parent folder, as in Java.
		public virtual File getParentFile()
		{
			string parent = System.IO.Path.GetDirectoryName(path);
			return string.IsNullOrEmpty(parent) ? null : new File(parent);
		}

		// False when the folder already exists or can't be made, as in Java.
		public virtual bool mkdirs()
		{
			if (exists())
			{
				return false;
			}
			try
			{
				System.IO.Directory.CreateDirectory(path);
				return true;
			}
			catch (System.IO.IOException)
			{
			}
			catch (System.UnauthorizedAccessException)
			{
			}
			return false;
		}

		public virtual string getPath()
		{
			return path;
		}

		public virtual string getAbsolutePath()
		{
			return System.IO.Path.IsPathRooted(path) ? path : System.IO.Path.Combine(System.Environment.CurrentDirectory, path);
		}

		public virtual string getCanonicalPath()
		{
			// GetFullPath only resolves "." and ".." against the current folder. Unlike Java's
			// getCanonicalPath, it does not follow symbolic links.
			return System.IO.Path.GetFullPath(path);
		}

		public virtual long length()
		{
			return System.IO.File.Exists(path) ? new System.IO.FileInfo(path).Length : 0L;
		}

		// Milliseconds since 1970-01-01 UTC, or 0 when the file does not exist.
		public virtual long lastModified()
		{
			if (!exists())
			{
				return 0L;
			}
			System.DateTime utc = System.IO.File.GetLastWriteTimeUtc(path);
			return (long)(utc - new System.DateTime(1970, 1, 1, 0, 0, 0, System.DateTimeKind.Utc)).TotalMilliseconds;
		}

		public override string toString()
		{
			return path;
		}
	}

	public abstract class InputStream : java.lang.Object
	{
		internal System.IO.Stream stream;

		public virtual int read(byte[] b)
		{
			return read(b, 0, b.Length);
		}

		// -1 at the end of the stream, as in Java.
		public virtual int read(byte[] b, int off, int len)
		{
			if (len == 0)
			{
				return 0;
			}
			// An offset or length outside b makes Stream.Read throw an ArgumentException here,
			// where Java throws IndexOutOfBoundsException.
			int n = stream.Read(b, off, len);
			return n == 0 ? -1 : n;
		}

		public virtual int available()
		{
			return stream.CanSeek ? (int)(stream.Length - stream.Position) : 0;
		}

		public virtual void close()
		{
			stream.Dispose();
		}
	}

	public class FileInputStream : InputStream
	{
		public FileInputStream(string name)
		{
			stream = Open(name, System.IO.FileMode.Open, System.IO.FileAccess.Read);
		}

		public FileInputStream(File file) : this(file.getPath())
		{
		}

		// A file that cannot be opened is a FileNotFoundException in Java, whatever the reason.
		internal static System.IO.FileStream Open(string name, System.IO.FileMode mode, System.IO.FileAccess access)
		{
			try
			{
				return new System.IO.FileStream(name, mode, access, System.IO.FileShare.Read);
			}
			catch (System.IO.IOException e)
			{
				throw new FileNotFoundException(name + " (" + e.Message + ")");
			}
			catch (System.UnauthorizedAccessException e)
			{
				throw new FileNotFoundException(name + " (" + e.Message + ")");
			}
		}
	}

	public class BufferedInputStream : InputStream
	{
		public BufferedInputStream(InputStream @in)
		{
			stream = new System.IO.BufferedStream(@in.stream);
		}
	}

	public class ByteArrayInputStream : InputStream
	{
		public ByteArrayInputStream(byte[] buf)
		{
			stream = new System.IO.MemoryStream(buf, false);
		}
	}

	public abstract class OutputStream : java.lang.Object
	{
		internal System.IO.Stream stream;

		public virtual void write(byte[] b)
		{
			write(b, 0, b.Length);
		}

		public virtual void write(byte[] b, int off, int len)
		{
			// As with read, an offset or length outside b throws ArgumentException here instead of
			// Java's IndexOutOfBoundsException.
			stream.Write(b, off, len);
		}

		public virtual void flush()
		{
			stream.Flush();
		}

		public virtual void close()
		{
			stream.Dispose();
		}
	}

	public class FileOutputStream : OutputStream
	{
		public FileOutputStream(string name)
		{
			stream = FileInputStream.Open(name, System.IO.FileMode.Create, System.IO.FileAccess.Write);
		}

		public FileOutputStream(File file) : this(file.getPath())
		{
		}
	}

	public class ByteArrayOutputStream : OutputStream
	{
		public ByteArrayOutputStream()
		{
			stream = new System.IO.MemoryStream();
		}

		public virtual byte[] toByteArray()
		{
			return ((System.IO.MemoryStream)stream).ToArray();
		}
	}

	// Closing it flushes and closes the stream it wraps, as in Java.
	public class FilterOutputStream : OutputStream
	{
		internal FilterOutputStream(System.IO.Stream stream)
		{
			this.stream = stream;
		}

		public override void close()
		{
			stream.Flush();
			stream.Dispose();
		}
	}

	public class BufferedOutputStream : FilterOutputStream
	{
		public BufferedOutputStream(OutputStream @out, int size) : base(new System.IO.BufferedStream(@out.stream, size))
		{
		}
	}

	public class PrintStream : java.lang.Object
	{
		private readonly System.IO.TextWriter writer;

		internal PrintStream(System.IO.TextWriter writer)
		{
			this.writer = writer;
		}

		public virtual void println(string x)
		{
			writer.WriteLine(x ?? "null");
		}

		public virtual void println(object x)
		{
			writer.WriteLine(java.lang.String.valueOf(x));
		}
	}

	public class IOException : java.lang.Exception
	{
		public IOException(string message) : base(message)
		{
		}
	}

	public class FileNotFoundException : IOException
	{
		public FileNotFoundException(string message) : base(message)
		{
		}
	}
}
