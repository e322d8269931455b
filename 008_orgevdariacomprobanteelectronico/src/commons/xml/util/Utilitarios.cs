/*
 * Provides file and byte helpers for XML and ZIP documents: writing byte arrays to paths, reading
 * whole files into byte arrays, extracting a ZIP archive into a folder, clearing files from a
 * directory tree, escaping quotes, formatting timestamps, and converting between byte arrays and
 * DataHandler objects. The methods share no state, and each one opens and closes its own streams.
 * Depending on the method, a problem is printed to standard output and then either returned as
 * null or an empty string, or rethrown wrapped in a RuntimeException.
 */
using System;
using System.Runtime.CompilerServices;
using IKVM.Attributes;
using IKVM.Runtime;
using javax.activation;
using javax.xml.bind.annotation;
using java.io;
using java.lang;
using java.sql;
using java.text;
using java.util;
using java.util.zip;


namespace org.evdaria.comprobanteelectronico.commons.xml.util
{
	public class Utilitarios : java.lang.Object
	{
		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			107,
			107,
			107,
			103,
			100,
			106,
			139,
			105,
			255,
			7,
			59,
			233,
			74
		})]
		public virtual void borrarDirectorio(File fileDirectorio)
		{
			// Walks the tree depth first: files are deleted and their names logged, and
			// subdirectories go to a recursive call. No directory itself is removed, so the folder
			// structure stays in place. A path that does not exist, or that is a plain file, is
			// left untouched.
			if (fileDirectorio.exists() && fileDirectorio.isDirectory())
			{
				File[] archivos = fileDirectorio.listFiles();
				for (int indice = 0; indice < archivos.Length; indice++)
				{
					if (archivos[indice].isDirectory())
					{
						borrarDirectorio(archivos[indice]);
					}
					else
					{
						archivos[indice].delete();
						java.lang.System.@out.println(new StringBuilder().append("[Utilitarios.java:borrarDirectorio] Archivo Borrado : ").append(archivos[indice].getName()).toString());
					}
				}
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(21)]
		public Utilitarios()
		{
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			159,
			169,
			103,
			99,
			103,
			103,
			102,
			191,
			10,
			98,
			105,
			98,
			135
		})]
		public virtual File convertirAXml(byte[] byteArchivo, string strNombre)
		{
            try
            {
                // Writes the whole array to the given path, replacing any existing content, and
                // returns the File. If the file cannot be opened or written, the stack trace is
                // printed and null is returned, so callers must check for null.
                File file = new File(strNombre);
                if (file != null)
                {
                    FileOutputStream fileOutputStream = new FileOutputStream(file);
                    fileOutputStream.write(byteArchivo);
                    fileOutputStream.close();
                    return file;
                }
            }
            catch (FileNotFoundException ex)
            {
                Throwable.instancehelper_printStackTrace(ex);
            }
            catch (IOException ex2)
            {
                Throwable.instancehelper_printStackTrace(ex2);
            }
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			159,
			188,
			103,
			99,
			103,
			103,
			102,
			191,
			10,
			98,
			105,
			98,
			135
		})]
		public virtual File convertirAArchivo(byte[] byteArchivo, string strRutaArchivoDestino)
		{
            try
            {
                // Behaves like convertirAXml: the bytes overwrite whatever is at the destination
                // path, and an open or write failure prints the stack trace and yields null.
                File file = new File(strRutaArchivoDestino);
                if (file != null)
                {
                    FileOutputStream fileOutputStream = new FileOutputStream(file);
                    fileOutputStream.write(byteArchivo);
                    fileOutputStream.close();
                    return file;
                }
            }
            catch (FileNotFoundException ex)
            {
                Throwable.instancehelper_printStackTrace(ex);
            }
            catch (IOException ex2)
            {
                Throwable.instancehelper_printStackTrace(ex2);
            }
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			14,
			113,
			108,
			104,
			102,
			124,
			98,
			135
		})]
		public virtual byte[] getXMLAsBytes(File archivo)
		{
			try
			{
				FileInputStream fileInputStream = new FileInputStream(archivo.getAbsolutePath());
				// The buffer is sized from available() and filled with a single read call. A Java
				// exception is printed and rethrown wrapped in a RuntimeException, while an
				// exception that does not map to a Java exception is rethrown unchanged.
				byte[] contenido = new byte[fileInputStream.available()];
				fileInputStream.read(contenido);
				fileInputStream.close();
				return contenido;
			}
			catch (System.Exception ex)
			{
				java.lang.Exception mapped = ByteCodeHelper.MapException<java.lang.Exception>(ex, ByteCodeHelper.MapFlags.None);
				if (mapped == null)
				{
					throw;
				}
				Throwable.instancehelper_printStackTrace(mapped);
				throw new RuntimeException(mapped);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			26,
			127,
			21,
			127,
			21
		})]
		public virtual string limpiarCaracteresEspeciales(string strCadena)
		{
			// Puts a backslash before each single and double quote, so O'Brien becomes O\'Brien. A
			// null argument fails on the first Replace.
			strCadena = strCadena.Replace("'", "\\'");
			strCadena = strCadena.Replace("\"", "\\\"");
			return strCadena;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			32,
			111,
			98,
			122,
			102,
			127,
			1,
			124,
			149,
			98,
			103,
			140,
			101,
			125,
			159,
			0,
			140,
			127,
			9,
			110,
			98,
			44,
			180,
			103,
			231,
			52,
			238,
			78,
			127,
			2,
			98,
			111,
			103,
			130,
			111,
			130,
			111
		})]
		public virtual string DescomprimirZIP(string strRutaArchivoOrigen, string strRutaDestino)
		{
			java.lang.System.@out.println("[Utilitarios.java:DescomprimirZIP] : Inicio de descomprimir archivo ZIP");
			string ultimoArchivo = null;
			// The extension is everything after the last dot: for C:\in\lote.ZIP it is ZIP, which
			// is lowercased to zip and accepted. A path with no dot gives lastIndexOf -1, so the
			// whole path becomes the extension and the archive is skipped.
			string extension = java.lang.String.instancehelper_substring(strRutaArchivoOrigen, java.lang.String.instancehelper_lastIndexOf(strRutaArchivoOrigen, ".") + 1, java.lang.String.instancehelper_length(strRutaArchivoOrigen));
			// A destination without a trailing backslash gets one, so C:\out becomes C:\out\
			// before entry names are appended to it. This runs outside the try block, so an empty
			// destination throws from substring instead of returning null.
			if (!java.lang.String.instancehelper_equals(java.lang.String.instancehelper_substring(strRutaDestino, java.lang.String.instancehelper_length(strRutaDestino) - 1, java.lang.String.instancehelper_length(strRutaDestino)), "\\"))
			{
				strRutaDestino = new StringBuilder().append(strRutaDestino).append("\\").toString();
			}
			if (java.lang.String.instancehelper_equals(java.lang.String.instancehelper_toLowerCase(extension), "zip"))
			{
				try
				{
					FileInputStream fileInputStream = new FileInputStream(strRutaArchivoOrigen);
					ZipInputStream zipInputStream = new ZipInputStream(new BufferedInputStream(fileInputStream));
					// The canonical destination, ending in the platform separator, is the prefix
					// that each extracted entry must resolve under.
					string rutaDestinoCanonica = new File(strRutaDestino).getCanonicalPath();
					if (!java.lang.String.instancehelper_endsWith(rutaDestinoCanonica, File.separator))
					{
						rutaDestinoCanonica = new StringBuilder().append(rutaDestinoCanonica).append(File.separator).toString();
					}
					ZipEntry nextEntry;
					while ((nextEntry = zipInputStream.getNextEntry()) != null)
					{
						// Holds the destination plus the entry name, so after the loop it names
						// the last entry read, and that is the method's result. An archive with no
						// entries returns null.
						ultimoArchivo = new StringBuilder().append(strRutaDestino).append(nextEntry.toString()).toString();
						java.lang.System.@out.println(new StringBuilder().append("[Utilitarios.java:DescomprimirZIP] : Archivo Descomprimido : ").append(ultimoArchivo).toString());
						byte[] buffer = new byte[2048];
						File archivoDestino = new File(new StringBuilder().append(strRutaDestino).append(nextEntry.getName()).toString());
						// An entry whose canonical path leaves the destination, such as
						// ../otro.xml, raises an IOException, which the catch below turns into a
						// null result. Entries written before it stay on disk.
						if (!java.lang.String.instancehelper_startsWith(archivoDestino.getCanonicalPath(), rutaDestinoCanonica))
						{
							throw new IOException(new StringBuilder().append("Entrada fuera del directorio destino: ").append(nextEntry.getName()).toString());
						}
						// A directory entry is created as a folder; for a file entry its parent
						// folders are created before it is opened.
						if (nextEntry.isDirectory())
						{
							archivoDestino.mkdirs();
							continue;
						}
						File carpetaPadre = archivoDestino.getParentFile();
						if (carpetaPadre != null)
						{
							carpetaPadre.mkdirs();
						}
						FileOutputStream fileOutputStream = new FileOutputStream(archivoDestino);
						BufferedOutputStream bufferedOutputStream = new BufferedOutputStream(fileOutputStream, 2048);
						int bytesLeidos;
						// Copies the current entry in chunks of up to 2048 bytes; read returns -1
						// at the end of this entry, not at the end of the archive.
						while ((bytesLeidos = zipInputStream.read(buffer, 0, 2048)) != -1)
						{
							bufferedOutputStream.write(buffer, 0, bytesLeidos);
						}
						bufferedOutputStream.flush();
						bufferedOutputStream.close();
					}
					zipInputStream.close();
				}
				catch (System.Exception ex)
				{
					// A Java exception during extraction is logged and yields null, while an
					// exception that does not map to a Java exception propagates.
					java.lang.Exception mapped = ByteCodeHelper.MapException<java.lang.Exception>(ex, ByteCodeHelper.MapFlags.None);
					if (mapped == null)
					{
						throw;
					}
					java.lang.System.@out.println("[Utilitarios.java:DescomprimirZIP] : Ocurrio una Excepcion");
					Throwable.instancehelper_printStackTrace(mapped);
					return null;
				}
				java.lang.System.@out.println("[Utilitarios.java:DescomprimirZIP] : Fin de descomprimir archivo ZIP");
				return ultimoArchivo;
			}
			java.lang.System.@out.println("[Utilitarios.java:DescomprimirZIP] : Fin de descomprimir archivo ZIP");
			return null;
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			73,
			107,
			127,
			1,
			97
		})]
		public virtual string convertDateFormat(Timestamp timestamp)
		{
			try
			{
				// HH is the 24-hour clock, so three in the afternoon prints as 15. If formatting
				// throws a Java exception, it is discarded and an empty string is returned.
				return new SimpleDateFormat("yyyy-MM-dd HH:mm:ss").format(timestamp);
			}
			catch (System.Exception ex)
			{
				if (ByteCodeHelper.MapException<java.lang.Exception>(ex, ByteCodeHelper.MapFlags.Unused) == null)
				{
					throw;
				}
			}
			return "";
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			82,
			103,
			108,
			104,
			102,
			124,
			98,
			159,
			6
		})]
		public static byte[] convertFileToArrayByte(string strPath)
		{
			try
			{
				FileInputStream fileInputStream = new FileInputStream(strPath);
				// Uses the same single-read approach as getXMLAsBytes, but is static and takes a
				// path. On failure only the exception message is printed before it is rethrown
				// inside a RuntimeException.
				byte[] contenido = new byte[fileInputStream.available()];
				fileInputStream.read(contenido);
				fileInputStream.close();
				return contenido;
			}
			catch (System.Exception ex)
			{
				java.lang.Exception mapped = ByteCodeHelper.MapException<java.lang.Exception>(ex, ByteCodeHelper.MapFlags.None);
				if (mapped == null)
				{
					throw;
				}
				java.lang.System.@out.println(new StringBuilder().append("error : ").append(Throwable.instancehelper_getMessage(mapped)).toString());
				throw new RuntimeException(mapped);
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			94,
			108,
			103
		})]
		public virtual DataHandler convertArrayByteToDataHandler(byte[] arrayByte)
		{
			// The MIME type is always application/zip, whatever the bytes contain.
			com.sun.istack.@internal.ByteArrayDataSource dataSource = new com.sun.istack.@internal.ByteArrayDataSource(arrayByte, "application/zip");
			return new DataHandler(dataSource);
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		[LineNumberTable(new byte[]
		{
			100,
			102,
			103,
			103
		})]
		[Throws(new string[]
		{
			"java.io.IOException"
		})]
		public virtual byte[] convertDataHandlerToArrayByte(DataHandler dataHandler)
		{
			ByteArrayOutputStream byteArrayOutputStream = new ByteArrayOutputStream();
			// Copies the handler's full content into an in-memory buffer; an IOException from
			// writeTo propagates to the caller.
			dataHandler.writeTo(byteArrayOutputStream);
			return byteArrayOutputStream.toByteArray();
		}
	}
}
