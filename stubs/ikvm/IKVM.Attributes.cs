// Stand-in for IKVM.Attributes (IKVM.Runtime.dll): the attributes that IKVM writes on the classes
// it converts from Java bytecode. They only carry metadata; nothing here reads them back.
namespace IKVM.Attributes
{
	/// <summary>
	/// Only three flags are defined here, each with its JVM access-flag bit. IKVM's own Modifiers
	/// enum also has the other flags, such as Private, Static and Abstract.
	/// </summary>
	[System.Flags]
	public enum Modifiers : ushort
	{
		Public = 0x0001,
		Final = 0x0010,
		Synthetic = 0x1000
	}

	[System.AttributeUsage(System.AttributeTargets.All)]
	public sealed class LineNumberTableAttribute : System.Attribute
	{
		public readonly object table;

		public LineNumberTableAttribute(ushort lineNumber)
		{
			table = lineNumber;
		}

		public LineNumberTableAttribute(byte[] table)
		{
			this.table = table;
		}
	}

	[System.AttributeUsage(System.AttributeTargets.Method | System.AttributeTargets.Constructor)]
	public sealed class ThrowsAttribute : System.Attribute
	{
		public readonly string[] classes;

		public ThrowsAttribute(string[] classes)
		{
			this.classes = classes;
		}
	}

	[System.AttributeUsage(System.AttributeTargets.All)]
	public sealed class SignatureAttribute : System.Attribute
	{
		public readonly string signature;

		public SignatureAttribute(string signature)
		{
			this.signature = signature;
		}
	}

	[System.AttributeUsage(System.AttributeTargets.Class | System.AttributeTargets.Struct | System.AttributeTargets.Interface)]
	public sealed class SourceFileAttribute : System.Attribute
	{
		public readonly string file;

		public SourceFileAttribute(string file)
		{
			this.file = file;
		}
	}

	[System.AttributeUsage(System.AttributeTargets.Class | System.AttributeTargets.Struct | System.AttributeTargets.Interface)]
	public sealed class InnerClassAttribute : System.Attribute
	{
		public readonly string innerClassName;
		public readonly Modifiers modifiers;

		public InnerClassAttribute(string innerClassName, Modifiers modifiers)
		{
			this.innerClassName = innerClassName;
			this.modifiers = modifiers;
		}
	}

	[System.AttributeUsage(System.AttributeTargets.All)]
	public sealed class ModifiersAttribute : System.Attribute
	{
		public readonly Modifiers modifiers;

		public ModifiersAttribute(Modifiers modifiers)
		{
			this.modifiers = modifiers;
		}
	}
}
