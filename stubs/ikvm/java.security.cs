// Stand-in for java.security, java.security.cert and javax.security.auth.x500 (IKVM.OpenJDK.Security):
// a JKS KeyStore and the entry, key and certificate types that 008 uses, backed by BouncyCastle's
// JksStore (which reads keytool's JKS format) and its X.509 classes.
namespace java.security
{
	public interface Key
	{
	}

	public interface PrivateKey : Key
	{
	}

	// A private key read from the keystore.
	internal sealed class KeyStorePrivateKey : java.lang.Object, PrivateKey
	{
		internal readonly Org.BouncyCastle.Crypto.AsymmetricKeyParameter key;

		internal KeyStorePrivateKey(Org.BouncyCastle.Crypto.AsymmetricKeyParameter key)
		{
			this.key = key;
		}
	}

	public class KeyStoreException : java.lang.Exception
	{
		public KeyStoreException(string message) : base(message)
		{
		}
	}

	public class KeyStore : java.lang.Object
	{
		private readonly Org.BouncyCastle.Security.JksStore store = new Org.BouncyCastle.Security.JksStore();

		private KeyStore()
		{
		}

		public static KeyStore getInstance(string type)
		{
			if (!string.Equals(type, "JKS", System.StringComparison.OrdinalIgnoreCase))
			{
				throw new KeyStoreException(type + " not found");
			}
			return new KeyStore();
		}

		// The password checks the keystore's integrity; a wrong one fails the load with an
		// IOException, as in Java.
		public virtual void load(java.io.InputStream stream, char[] password)
		{
			try
			{
				store.Load(stream.stream, password);
			}
			catch (System.IO.IOException e)
			{
				throw new java.io.IOException(e.Message);
			}
		}

		// The key entry of the alias, its key recovered with the password given; null when the
		// alias holds no key.
		public virtual Entry getEntry(string alias, ProtectionParameter protParam)
		{
			if (!store.IsKeyEntry(alias))
			{
				return null;
			}
			Org.BouncyCastle.Crypto.AsymmetricKeyParameter key = store.GetKey(alias, ((PasswordProtection)protParam).password);
			Org.BouncyCastle.X509.X509Certificate[] chain = store.GetCertificateChain(alias);
			return new PrivateKeyEntry(new KeyStorePrivateKey(key), new java.security.cert.X509Certificate(chain[0]));
		}

		public interface Entry
		{
		}

		public interface ProtectionParameter
		{
		}

		public class PasswordProtection : java.lang.Object, ProtectionParameter
		{
			internal readonly char[] password;

			public PasswordProtection(char[] password)
			{
				this.password = password;
			}
		}

		public sealed class PrivateKeyEntry : java.lang.Object, Entry
		{
			private readonly PrivateKey privateKey;
			private readonly java.security.cert.Certificate certificate;

			internal PrivateKeyEntry(PrivateKey privateKey, java.security.cert.Certificate certificate)
			{
				this.privateKey = privateKey;
				this.certificate = certificate;
			}

			public PrivateKey getPrivateKey()
			{
				return privateKey;
			}

			// The first certificate of the entry's chain.
			public java.security.cert.Certificate getCertificate()
			{
				return certificate;
			}
		}
	}
}

namespace java.security.cert
{
	public abstract class Certificate : java.lang.Object
	{
	}

	public class X509Certificate : Certificate
	{
		internal readonly Org.BouncyCastle.X509.X509Certificate certificate;

		internal X509Certificate(Org.BouncyCastle.X509.X509Certificate certificate)
		{
			this.certificate = certificate;
		}

		public virtual javax.security.auth.x500.X500Principal getSubjectX500Principal()
		{
			return new javax.security.auth.x500.X500Principal(certificate.SubjectDN);
		}
	}
}

namespace javax.security.auth.x500
{
	public sealed class X500Principal : java.lang.Object
	{
		private readonly Org.BouncyCastle.Asn1.X509.X509Name name;

		internal X500Principal(Org.BouncyCastle.Asn1.X509.X509Name name)
		{
			this.name = name;
		}

		// The RFC 2253 form ("CN=...,OU=...,C=PE"), as Java's getName() gives it.
		public string getName()
		{
			return name.ToString(true, Org.BouncyCastle.Asn1.X509.X509Name.RFC2253Symbols);
		}
	}
}
