/*
 * Packs a directory tree into a zip archive, extracts zip archives, and zips or unzips a single
 * file. For the tree case, the constructor or the setters store the root directory and the output
 * path. compress then opens the zip stream, records the root's path in m_basePath, and walks the
 * tree through CompressDir, which hands each regular file to addOneFile. addOneFile names each
 * entry by cutting m_basePath off the file's path, so compress must set m_basePath before any file
 * is added. descompress, Zippear and UnZip work only from their arguments and share nothing but
 * the BUFFER size.
 */
using System;
using System.Runtime.CompilerServices;
using IKVM.Attributes;

using IKVM.Runtime;

namespace org.evdaria.comprobanteelectronico.commons.xml.util
{
	public class NZipCompresser : java.lang.Object
	{
		/// <summary>
		/// Leaves the directory and the output name unset, so setDirectory and setOutputFileName
		/// must be called before compress, which reads both.
		/// </summary>
		[LineNumberTable(new byte[] {159, 177, 232, 45, 103, 231, 84})]
		public NZipCompresser()
		{
			m_basePath = null;
			m_dir = null;
		}

		/// <summary>
		/// Stores the root whose contents are archived and the path of the zip file that compress
		/// will create.
		/// </summary>
		[LineNumberTable(new byte[]
		{
			159, 184, 232, 38, 103, 231, 90, 103,
			103
		})]
		public NZipCompresser(java.io.File directory, string outputFileName)
		{
			m_basePath = null;
			m_dir = null;
			m_dir = directory;
			m_OutputFileName = outputFileName;
		}

		/// <summary>
		/// Runs one compression from a fixed directory into a fixed zip path. A Java-side exception
		/// is printed, and "Fin....." is printed in every case that does not rethrow.
		/// </summary>
		[LineNumberTable(new byte[]
		{
			159, 165, 149, 191, 0, 129, 144, 111
		})]
		public static void main(string[] args)
		{
			NZipCompresser nZipCompresser = new NZipCompresser(new java.io.File("D:\\css\\"), "D:\\css\\cc\\mmm.zip");
			try
			{
				nZipCompresser.compress();
			}
			catch (System.Exception e)
			{
				// MapException gives the Java exception for the caught one, or null when it is not
				// a java.lang.Exception; in that case the original is rethrown unchanged.
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				java.lang.System.@out.println(java.lang.Throwable.instancehelper_toString(ex));
			}
			java.lang.System.@out.println("Fin.....");
		}

		/// <summary>
		/// Walks depth first: each subdirectory is fully walked before the loop moves to the next
		/// item, and each regular file becomes its own entry. Directories get no entry, so empty
		/// directories do not appear in the archive, and entries follow the unsorted order of
		/// listFiles. A file argument that is not a directory only logs its name.
		/// </summary>
		[LineNumberTable(new byte[]
		{
			20, 107, 107, 135, 103, 106, 127, 7,
			138, 106, 127, 7, 234, 57, 236, 75,
			127, 0
		})]
		private void CompressDir(java.io.File file, java.util.zip.ZipOutputStream outStream)
		{
			java.lang.System.@out.println(file);
			if (file.isDirectory())
			{
				java.io.File[] listFiles = file.listFiles();
				for (int i = 0; i < listFiles.Length; i++)
				{
					if (listFiles[i].isDirectory())
					{
						java.lang.System.@out.println("calling CompressOneDir with : " + listFiles[i].getPath());
						CompressDir(listFiles[i], outStream);
					}
					if (listFiles[i].isFile())
					{
						java.lang.System.@out.println("adding file : " + listFiles[i].getPath());
						addOneFile(listFiles[i], outStream);
					}
				}
			}
			java.lang.System.@out.println("exiting:" + java.lang.String.valueOf(file));
		}

		/// <summary>
		/// Does the same depth-first walk as the two-argument overload and recurses through that
		/// overload.
		/// </summary>
		[LineNumberTable(new byte[]
		{
			41, 107, 107, 135, 103, 106, 127, 7,
			138, 106, 127, 7, 234, 57, 236, 75,
			127, 0
		})]
		private void CompressDir(java.io.File file, java.util.zip.ZipOutputStream outStream, bool tope)
		{
			java.lang.System.@out.println(file);
			if (file.isDirectory())
			{
				java.io.File[] listFiles = file.listFiles();
				for (int i = 0; i < listFiles.Length; i++)
				{
					if (listFiles[i].isDirectory())
					{
						java.lang.System.@out.println("calling CompressOneDir with : " + listFiles[i].getPath());
						CompressDir(listFiles[i], outStream);
					}
					if (listFiles[i].isFile())
					{
						java.lang.System.@out.println("adding file : " + listFiles[i].getPath());
						addOneFile(listFiles[i], outStream);
					}
				}
			}
			java.lang.System.@out.println("exiting:" + java.lang.String.valueOf(file));
		}

		[Throws(new string[]
		{
			"java.lang.Exception"
		})]
		[LineNumberTable(new byte[]
		{
			0, 113, 103, 113, 109, 103, 191, 0,
			129, 159, 1
		})]
		public virtual void compress()
		{
			// The output file is opened before the tree is read, so an unwritable output path
			// fails before any entry is added.
			try
			{
				java.io.FileOutputStream fileOutputStream = new java.io.FileOutputStream(m_OutputFileName);
				java.util.zip.ZipOutputStream outStream = new java.util.zip.ZipOutputStream(fileOutputStream);
				// addOneFile strips length(m_basePath)+1 characters from each file path. For
				// example, base "root" (4 characters) and file "root/x/a.txt" give the entry name
				// "x/a.txt".
				m_basePath = m_dir.getPath();
				CompressDir(m_dir, outStream);
				outStream.setMethod(8);
				outStream.close();
			}
			catch (System.Exception e)
			{
				// Any Java exception, including I/O failures from the walk, is rethrown as a new
				// java.lang.Exception whose message carries the original's text.
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex != null)
				{
					throw new java.lang.Exception("Something wrong in compresser: " + java.lang.String.valueOf(ex));
				}

                throw;
			}
		}

		/// <summary>
		/// Reads the file twice. The first pass computes its CRC-32, and the second copies its
		/// bytes into the entry. Size, time and CRC are set before putNextEntry opens the entry.
		/// Failures in either pass are printed and not rethrown, so the walk goes on with the next
		/// file.
		/// </summary>
		[LineNumberTable(new byte[]
		{
			63, 158, 134, 235, 69, 103, 98, 42,
			173, 191, 2, 130, 111, 199, 108, 108,
			204, 103, 135, 98, 42, 205, 102, 191,
			2, 130, 111, 135
		})]
		private void addOneFile(java.io.File file, java.util.zip.ZipOutputStream outStream)
		{
			// Entry name is the path relative to the root, including any subdirectory names, as
			// traced in compress.
			java.util.zip.ZipEntry entrada = new java.util.zip.ZipEntry(java.lang.String.instancehelper_substring(file.getPath(), java.lang.String.instancehelper_length(m_basePath) + 1));
			java.util.zip.CRC32 crc = new java.util.zip.CRC32();
			// One 1024-byte buffer is reused for both passes.
			byte[] buffer = new byte[1024];
			try
			{
				java.io.FileInputStream fileInputStream = new java.io.FileInputStream(file);
				int bytesLeidos;
				while (true)
				{
					bytesLeidos = fileInputStream.read(buffer);
					// read returns -1 at end of file, which ends the loop.
					if (bytesLeidos <= -1)
					{
						break;
					}
					crc.update(buffer, 0, bytesLeidos);
				}
				fileInputStream.close();
			}
			catch (System.Exception e)
			{
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				java.lang.System.@out.println("Error in computing CRC:");
				java.lang.Throwable.instancehelper_printStackTrace(ex);
			}
			// These values are taken before the entry is opened, because putNextEntry writes the
			// entry header from them.
			entrada.setSize(file.length());
			entrada.setTime(file.lastModified());
			entrada.setCrc(crc.getValue());
			try
			{
				outStream.putNextEntry(entrada);
				java.io.FileInputStream fileInputStream = new java.io.FileInputStream(file);
				int bytesLeidos;
				while (true)
				{
					bytesLeidos = fileInputStream.read(buffer);
					if (bytesLeidos <= -1)
					{
						break;
					}
					outStream.write(buffer, 0, bytesLeidos);
				}
				fileInputStream.close();
				// closeEntry finishes this entry so the next putNextEntry starts a new one.
				outStream.closeEntry();
			}
			catch (System.Exception e)
			{
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				java.lang.System.@out.println("Error in writing data:");
				java.lang.Throwable.instancehelper_printStackTrace(ex);
            }
		}

		/// <summary>
		/// Extracts every entry of the zip at rutaOrigen into rutaDestino and flattens paths.
		/// Errors are printed and not rethrown.
		/// </summary>
		[LineNumberTable(new byte[]
		{
			113, 98, 103, 140, 101, 159, 0, 139,
			104, 110, 141, 159, 4, 110, 98, 43,
			179, 103, 231, 48, 237, 82, 127, 2,
			98, 135
		})]
		public virtual void descompress(string rutaOrigen, string rutaDestino)
		{
			try
			{
				java.io.FileInputStream fileInputStream = new java.io.FileInputStream(rutaOrigen);
				java.util.zip.ZipInputStream zipInputStream = new java.util.zip.ZipInputStream(new java.io.BufferedInputStream(fileInputStream));
				java.util.zip.ZipEntry nextEntry;
				while ((nextEntry = zipInputStream.getNextEntry()) != null)
				{
					java.lang.System.@out.println("Extracting: " + java.lang.String.valueOf(nextEntry));
					byte[] buffer = new byte[BUFFER];
					string entryName = nextEntry.getName();
					// Keeps only the text after the last '/' or '\\'. For example, "a/b\\c.xml"
					// has them at 1 and 3, max 3, giving "c.xml". A name with neither gives -1 and
					// is kept whole.
					int ultimoSeparador = java.lang.Math.max(java.lang.String.instancehelper_lastIndexOf(entryName, "/"), java.lang.String.instancehelper_lastIndexOf(entryName, "\\"));
					string nombreArchivo = java.lang.String.instancehelper_substring(entryName, ultimoSeparador + 1);
					// rutaDestino is joined by plain concatenation, so it must end with a
					// separator. Entries sharing a base name overwrite one another, and the last
					// one wins.
					java.io.FileOutputStream fileOutputStream = new java.io.FileOutputStream(java.lang.String.valueOf(rutaDestino) + nombreArchivo);
					java.io.BufferedOutputStream bufferedOutputStream = new java.io.BufferedOutputStream(fileOutputStream, BUFFER);
					int bytesLeidos;
					// read returns -1 at the end of the current entry, not of the whole archive,
					// so each file gets only its own bytes.
					while ((bytesLeidos = zipInputStream.read(buffer, 0, BUFFER)) != -1)
					{
						bufferedOutputStream.write(buffer, 0, bytesLeidos);
					}
					bufferedOutputStream.flush();
					bufferedOutputStream.close();
				}
				zipInputStream.close();
			}
			catch (System.Exception e)
			{
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				java.lang.Throwable.instancehelper_printStackTrace(ex);
            }
		}

		/// <summary>
		/// Changes the root that the next compress call walks.
		/// </summary>
		public virtual void setDirectory(java.io.File dir)
		{
			m_dir = dir;
		}

		public virtual void setOutputFileName(string FileName)
		{
			m_OutputFileName = FileName;
		}

		public virtual java.io.File getDirectory()
		{
			return m_dir;
		}

		public virtual string getOutputFileName()
		{
			return m_OutputFileName;
		}

		/// <summary>
		/// Creates pZipFile holding one entry named pFile, read from pPathFile joined to pFile with
		/// the platform separator. For example, "out" and "f.xml" read "out/f.xml" on Unix. Returns
		/// true after copying; a Java exception is printed by its message and gives false.
		/// </summary>
		[Throws(new string[]
		{
			"java.lang.Exception"
		})]
		[LineNumberTable(new byte[]
		{
			160, 80, 98, 98, 130, 171, 159, 12,
			135, 103, 104, 104, 130, 98, 42, 179,
			249, 71, 102, 102, 102, 231, 61, 102,
			102, 230, 56, 102, 130, 181, 102, 102,
			102, 227, 61, 196
		})]
		public virtual bool Zippear(string pPathFile, string pFile, string pZipFile)
		{
			java.io.FileInputStream fileInputStream = null;
			java.io.FileOutputStream fileOutputStream = null;
			java.util.zip.ZipOutputStream zipOutputStream = null;
			byte[] buffer = new byte[BUFFER];
			try
			{
				fileInputStream = new java.io.FileInputStream(java.lang.String.valueOf(pPathFile) + java.io.File.separator + pFile);
				fileOutputStream = new java.io.FileOutputStream(pZipFile);
				zipOutputStream = new java.util.zip.ZipOutputStream(fileOutputStream);
				// The entry name is pFile exactly as given, so any separators in it become folders
				// inside the archive.
				java.util.zip.ZipEntry entrada = new java.util.zip.ZipEntry(pFile);
				zipOutputStream.putNextEntry(entrada);
				int bytesLeidos;
				while ((bytesLeidos = fileInputStream.read(buffer, 0, BUFFER)) != -1)
				{
					zipOutputStream.write(buffer, 0, bytesLeidos);
				}
				zipOutputStream.flush();
				return true;
			}
			catch (System.Exception e)
			{
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.None);
				if (ex == null)
				{
					throw;
				}
				java.lang.System.@out.println(java.lang.Throwable.instancehelper_getMessage(ex));
				return false;
			}
			finally
			{
				// Closing the zip stream first writes the end of the archive and also closes
				// fileOutputStream beneath it.
				if (zipOutputStream != null)
				{
					zipOutputStream.close();
				}
				if (fileInputStream != null)
				{
					fileInputStream.close();
				}
				if (fileOutputStream != null)
				{
					fileOutputStream.close();
				}
			}
		}

		/// <summary>
		/// Writes only the first entry of pZipFile to pFile and returns true. An archive with no
		/// entries returns false. Any Java exception while opening, reading or writing is replaced
		/// by a new java.lang.Exception with a fixed message.
		/// </summary>
		[Throws(new string[]
		{
			"java.lang.Exception"
		})]
		[LineNumberTable(new byte[]
		{
			160, 149, 98, 98, 98, 162, 103, 108,
			104, 98, 108, 103, 140, 98, 43, 148,
			248, 73, 102, 102, 102, 102, 232, 60,
			102, 102, 102, 230, 53, 226, 72, 102,
			102, 102, 230, 55, 166, 97, 144, 102,
			102, 102, 102
		})]
		public virtual bool UnZip(string pZipFile, string pFile)
		{
			java.io.BufferedOutputStream bufferedOutputStream = null;
			java.io.FileInputStream fileInputStream = null;
			java.util.zip.ZipInputStream zipInputStream = null;
			java.io.FileOutputStream fileOutputStream = null;
			try
			{
				fileInputStream = new java.io.FileInputStream(pZipFile);
				zipInputStream = new java.util.zip.ZipInputStream(new java.io.BufferedInputStream(fileInputStream));
				// getNextEntry positions the stream at the first entry's data; later entries are
				// never read.
				if (zipInputStream.getNextEntry() == null)
				{
					return false;
				}
				byte[] buffer = new byte[BUFFER];
				fileOutputStream = new java.io.FileOutputStream(pFile);
				bufferedOutputStream = new java.io.BufferedOutputStream(fileOutputStream, BUFFER);
				int bytesLeidos;
				// The loop stops at the end of that first entry.
				while ((bytesLeidos = zipInputStream.read(buffer, 0, BUFFER)) != -1)
				{
					bufferedOutputStream.write(buffer, 0, bytesLeidos);
				}
				bufferedOutputStream.flush();
				return true;
			}
			catch (System.Exception e)
			{
				java.lang.Exception ex = ByteCodeHelper.MapException<java.lang.Exception>(e, ByteCodeHelper.MapFlags.Unused);
				if (ex == null)
				{
					throw;
				}
				throw new java.lang.Exception("El zip no contenia fichero alguno");
			}
			finally
			{
				// Streams are closed in reverse of the order they were opened, and each only if it
				// was created.
				if (bufferedOutputStream != null)
				{
					bufferedOutputStream.close();
				}
				if (zipInputStream != null)
				{
					zipInputStream.close();
				}
				if (fileOutputStream != null)
				{
					fileOutputStream.close();
				}
				if (fileInputStream != null)
				{
					fileInputStream.close();
				}
			}
		}

		/// <summary>
		/// Root path captured by compress; its length plus one is stripped from each file path in
		/// addOneFile.
		/// </summary>
		private string m_basePath;

		private java.io.File m_dir;

		private string m_OutputFileName;

		/// <summary>
		/// Chunk size for descompress, Zippear and UnZip; addOneFile uses its own 1024-byte buffer.
		/// </summary>
		private const int BUFFER = 2048;
	}
}
