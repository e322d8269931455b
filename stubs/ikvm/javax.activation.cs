// Stand-in for javax.activation, com.sun.istack.internal.ByteArrayDataSource and the namespace
// javax.xml.bind.annotation (IKVM.OpenJDK.XML.Bind), one section each below. javax.activation:
// DataSource and DataHandler.writeTo, which copies the source's bytes to a java.io.OutputStream.
namespace javax.activation
{
	public interface DataSource
	{
		java.io.InputStream getInputStream();
	}

	public class DataHandler : java.lang.Object
	{
		private readonly DataSource dataSource;

		public DataHandler(DataSource ds)
		{
			dataSource = ds;
		}

		public virtual void writeTo(java.io.OutputStream os)
		{
			java.io.InputStream @in = dataSource.getInputStream();
			byte[] buffer = new byte[8192];
			int n;
			while ((n = @in.read(buffer, 0, buffer.Length)) != -1)
			{
				os.write(buffer, 0, n);
			}
			@in.close();
		}
	}
}

// Stand-in for com.sun.istack.internal.ByteArrayDataSource (the JDK's internal JAXB helper): a
// DataSource over a byte array with a given content type.
namespace com.sun.istack.@internal
{
	public sealed class ByteArrayDataSource : java.lang.Object, javax.activation.DataSource
	{
		private readonly byte[] buf;

		public ByteArrayDataSource(byte[] buf, string contentType)
		{
			this.buf = buf;
		}

		public java.io.InputStream getInputStream()
		{
			return new java.io.ByteArrayInputStream(buf);
		}
	}
}

// Stand-in for javax.xml.bind.annotation (IKVM.OpenJDK.XML.Bind): 008 only names the namespace in
// a using directive, and a namespace exists only through a type in it, so it holds one of its
// annotations, internal and applied nowhere.
namespace javax.xml.bind.annotation
{
	[System.AttributeUsage(System.AttributeTargets.Class | System.AttributeTargets.Field | System.AttributeTargets.Method)]
	internal sealed class XmlTransientAttribute : System.Attribute
	{
	}
}
