/*
 * Creates and extracts ZIP archives with the SharpZipLib stream classes. ZipFile adds one file on
 * disk to a new or existing archive. The two ZipFiles overloads build a new archive either from
 * files named in a dictionary or from open streams. UnZip writes an archive's entries below a
 * folder. Each source is read whole into a byte array and written as one entry stamped with the
 * current time. Every public method catches any exception and logs it through modOTError.LogError,
 * so callers get no exception and must check the result on disk.
 */
using System;
using System.IO;
using System.Collections.Generic;

using ICSharpCode.SharpZipLib.Zip;

using ZenveLor;

public class Zip
{
	#region Variables
	const int mnCompressLevel = 9;
	#endregion

	#region Subroutines
	/// <summary>
	/// Writes sFileToZip as an entry named after its file name alone, without folders. With bAppend
	/// the archive is opened with FileMode.Open and must already exist; otherwise it is created or
	/// truncated.
	/// </summary>
	public static void ZipFile(string sZipFile, string sFileToZip, bool bAppend)
	{
		try
		{
			FileStream oFileStreamIn = default(FileStream);
			FileStream oFileStreamOut = default(FileStream);
			ZipFile oZipFile = default(ZipFile);
			ZipOutputStream oZipOutputStreamOut = default(ZipOutputStream);
			ZipEntry oZipEntry = default(ZipEntry);
			System.Collections.IEnumerator oZipEntryEnumerator = null;
			byte[] aFileToZip = null;
			int result = 0;

			try {
				if (! System.IO.File.Exists(sFileToZip))
				{
					throw new System.IO.FileNotFoundException("The specified file " + sFileToZip + "could not be found. Zipping aborted.");
				}

				oFileStreamOut = new System.IO.FileStream(sZipFile, bAppend? FileMode.Open : FileMode.Create);

				oZipOutputStreamOut = new ZipOutputStream(oFileStreamOut);
				oZipOutputStreamOut.SetLevel(6);

				if (bAppend)
				{
					oZipFile = new ZipFile(oFileStreamOut);
					oZipEntryEnumerator = oZipFile.GetEnumerator();

					while (oZipEntryEnumerator.MoveNext())
					{
						oZipEntry = (ZipEntry) oZipEntryEnumerator.Current;
						oZipOutputStreamOut.PutNextEntry(oZipEntry);
					}
				}

				// Zip the passed in file and then clean up
				oFileStreamIn = new System.IO.FileStream(sFileToZip, System.IO.FileMode.Open, System.IO.FileAccess.Read);
				// The buffer is one byte longer than the file, but result holds the bytes actually
				// read, and only that many are written. Convert.ToInt32 throws OverflowException
				// for a file over int.MaxValue bytes, and that failure is logged like any other.
				aFileToZip = new byte[System.Convert.ToInt32(oFileStreamIn.Length) + 1];
				result = oFileStreamIn.Read(aFileToZip, 0, aFileToZip.Length);

				oZipEntry = new ZipEntry(System.IO.Path.GetFileName(sFileToZip));
				oZipEntry.DateTime = System.DateTime.Now;
				oZipEntry.Size = oFileStreamIn.Length;

				oZipOutputStreamOut.PutNextEntry(oZipEntry);
				oZipOutputStreamOut.Write(aFileToZip, 0, result);
			}

			finally
			{
				if (oZipOutputStreamOut != null)
				{
					oZipOutputStreamOut.Finish();
					oZipOutputStreamOut.Close();
				}
				if (oFileStreamIn != null)
				{
					oFileStreamIn.Close();
				}
			}
		}

		catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
	}

	/// <summary>
	/// Keys are the entry names inside the archive and values are the source file paths, so an
	/// entry can be named differently from its file. The archive is always created anew. A missing
	/// source file throws and ends the loop, so later files are not added, and the exception is
	/// logged.
	/// </summary>
	public static void ZipFiles(string sZipFile, Dictionary<string, string> filesToZip) 
	{
		FileStream oFileStreamIn = null;
		FileStream oFileStreamOut = null;
		ZipOutputStream oZipOutputStreamOut = null;
		ZipEntry oZipEntry = null;
		byte[] aFileToZip = null;
		int result = 0;
		string currentFile;

		try
		{
			using (oFileStreamOut = new FileStream(sZipFile, FileMode.Create)) 
			{
				using (oZipOutputStreamOut = new ZipOutputStream(oFileStreamOut)) 
				{
					// Use maximum compression
					oZipOutputStreamOut.SetLevel(9);

					// Create new zip entry for each file
					foreach (var entry in filesToZip.Keys) 
					{
						currentFile = filesToZip[entry];
						if (! File.Exists(currentFile))
						{
							throw new FileNotFoundException("The specified file " + currentFile + "could not be found. Zipping aborted.");
						}

						oFileStreamIn = new FileStream(currentFile, FileMode.Open, FileAccess.Read);
						aFileToZip = new byte[System.Convert.ToInt32(oFileStreamIn.Length) + 1];
						result = oFileStreamIn.Read(aFileToZip, 0, aFileToZip.Length);

						oZipEntry = new ZipEntry(entry);
						oZipEntry.DateTime = System.DateTime.Now;
						oZipEntry.Size = oFileStreamIn.Length;
						// The input is closed and cleared before the entry is written, so each
						// source file is open only while it is being read.
						oFileStreamIn.Close();
						oFileStreamIn = null;

						oZipOutputStreamOut.PutNextEntry(oZipEntry);
						oZipOutputStreamOut.Write(aFileToZip, 0, result);
					}
				}
			}
		}

		catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
	}

	/// <summary>
	/// Zips the first nNumFiles streams, naming entry i from asEntryNames[i]; both arrays need at
	/// least nNumFiles elements. The streams stay open and are left positioned after their data.
	/// </summary>
	public static void ZipFiles(string sZipFile, Stream[] aoFilesToZip, string[] asEntryNames, int nNumFiles)
	{
		try
		{
			FileStream oFileStreamOut = null;
			ZipOutputStream oZipOutputStreamOut = null;
			ZipEntry oZipEntry = null;
			byte[] aFileToZip = null;
			int result = 0;
			int i = 0;

			try
			{
				oFileStreamOut = new System.IO.FileStream(sZipFile, System.IO.FileMode.Create);
				oZipOutputStreamOut = new ZipOutputStream(oFileStreamOut);
				oZipOutputStreamOut.SetLevel(9);

				for (i = 0; i <= nNumFiles - 1; i++)
				{
					// Rewinding to 0 zips a stream from its start even if it was just written; a
					// stream that cannot seek throws here.
					aoFilesToZip[i].Position = 0;
					aFileToZip = new byte[System.Convert.ToInt32(aoFilesToZip[i].Length) + 1];
					result = aoFilesToZip[i].Read(aFileToZip, 0, aFileToZip.Length);

					oZipEntry = new ZipEntry(asEntryNames[i]);
					oZipEntry.DateTime = System.DateTime.Now;
					oZipEntry.Size = aoFilesToZip[i].Length;

					oZipOutputStreamOut.PutNextEntry(oZipEntry);
					oZipOutputStreamOut.Write(aFileToZip, 0, result);

					aFileToZip = null;
					aFileToZip = null;
				}
			}

			finally
			{
				if (oZipOutputStreamOut != null)
				{
					oZipOutputStreamOut.Finish();
					oZipOutputStreamOut.Close();
					oZipOutputStreamOut = null;
				}
				if (oFileStreamOut != null)
				{
					oFileStreamOut.Close();
					oFileStreamOut = null;
				}
			}
		}

		catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
	}

	/// <summary>
	/// Extracts into sExtractDir, creating folders as needed and overwriting files of the same
	/// name.
	/// </summary>
	public static void UnZip(string sZipFile, string sExtractDir)
	{
		try
		{
			ZipInputStream oZipInputStream = null;
			ZipEntry oZipEntry = null;
			FileStream oFileStream = null;

			int nCount = 0;
			byte[] aData = new byte[256001];

			try
			{
				// sBaseDir is the full extract path ending in a backslash, so the prefix test
				// below matches whole folder names. With base C:\out\, a target C:\out2\a.txt
				// fails the test, although it would pass against C:\out.
				string sBaseDir = System.IO.Path.GetFullPath(sExtractDir + "\\");
				if (! sBaseDir.EndsWith("\\"))
				{
					sBaseDir += "\\";
				}

				oZipInputStream = new ZipInputStream(System.IO.File.OpenRead(sZipFile));
				oZipEntry = oZipInputStream.GetNextEntry();
				while (oZipEntry != null)
				{
					string sNewFileName = sExtractDir + "\\" + oZipEntry.Name;

					// Only extract entries that resolve to a location inside the extract folder
					if (! System.IO.Path.GetFullPath(sNewFileName).StartsWith(sBaseDir, StringComparison.OrdinalIgnoreCase))
					{
						// An entry whose resolved path falls outside the extract folder, for
						// example a name starting with ..\, is skipped and nothing is written for
						// it.
						oZipEntry = oZipInputStream.GetNextEntry();
						continue;
					}

					// Make sure the folder exists
					if (! System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sNewFileName)))
					{
						System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sNewFileName));
					}

					// Create the file
					if (! oZipEntry.IsDirectory)
					{
						// A directory entry only gets its folder created above. A file entry is
						// copied in chunks of up to aData.Length bytes until Read returns 0 at the
						// end of the entry.
						oFileStream = new System.IO.FileStream(sNewFileName, System.IO.FileMode.Create, System.IO.FileAccess.Write);
						while (true)
						{
							nCount = oZipInputStream.Read(aData, 0, aData.Length);

							if (nCount > 0)
							{
								oFileStream.Write(aData, 0, nCount);
							}
							else
							{
								break;
							}
						}
						oFileStream.Close();
					}

					oZipEntry = oZipInputStream.GetNextEntry();
				}
			}

			finally
			{
				// Closes the output file again when an exception interrupted its copy loop.
				if (oFileStream != null)
				{
					oFileStream.Close();
				}

				oZipInputStream.Close();
			}
		}

		catch (Exception e) { modOTError.LogError(e, e.GetHashCode(), e.Message, e.StackTrace, true); }
	}
	#endregion
}
