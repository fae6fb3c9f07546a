using System;
using System.Collections.Generic;
using System.Collections;
using System.IO;
using ZenveLor;

using ICSharpCode.SharpZipLib.Zip;

/// <summary>
/// A class designed to allow you to ZIP files.
/// </summary>
public class Zip
{
  /// <summary>
  /// The valid range is 0 to 9. Both ZipFiles overloads use this level, while ZipFile sets its own
  /// level.
  /// </summary>
  private const int mnCompressLevel = 9; //0-9, with 9 being best compression but slowest conversion.  The higher compression is well worth the cost.

  /// <summary>
  /// Create a ZIP file with a single given file inside.
  /// </summary>
  /// <param name="sZipFile">The full filepath of the ZIP file.</param>
  /// <param name="sFileToZip">The full filepath of the file to ZIP.</param>
  public static void ZipFile(string sZipFile, string sFileToZip, bool bAppend) 
  {    
    try 
    { 
      FileStream f = null;
      FileStream fsOutZipFile = null; 
      ZipFile oZIPFile=null;
      ZipOutputStream oZipStream = null;

      ZipEntry oFileEntry = null;
      IEnumerator ZIPEntryEnum=null;
      byte[] acFileBuffer=null;
      int nBytesRead=0;      

      try
      {
        // The check happens before the archive is opened, so a missing source leaves any existing
        // archive untouched.
        if (!File.Exists(sFileToZip))
        {
          throw new FileNotFoundException("The specified file " + sFileToZip + "could not be found. Zipping aborted.");
        }

        // With append the existing archive is read into memory first, so it must already exist.
        if (bAppend)
        {
          oZIPFile = new ZipFile(new MemoryStream(File.ReadAllBytes(sZipFile)));
        }

        // The archive is then truncated or created and rewritten from the start.
        fsOutZipFile = new FileStream(sZipFile, bAppend ? FileMode.Truncate : FileMode.Create);
        oZipStream = new ZipOutputStream(fsOutZipFile);
        oZipStream.SetLevel(6);

        if (bAppend)                        //copy the entries from the original file.
        {
          // The ZipFile reader works on an in-memory copy, so it does not share a position with the
          // ZipOutputStream.
          ZIPEntryEnum = oZIPFile.GetEnumerator();

          //loop through the entries.
          while (ZIPEntryEnum.MoveNext())   //get each entry from the original archive.
          {
            ZipEntry oOldEntry = (ZipEntry)ZIPEntryEnum.Current;
            oFileEntry = new ZipEntry(oOldEntry.Name);
            oFileEntry.DateTime = oOldEntry.DateTime;
            oZipStream.PutNextEntry(oFileEntry);
            if (oOldEntry.IsFile)
            {
              using (Stream oEntryIn = oZIPFile.GetInputStream(oOldEntry))
              {
                oEntryIn.CopyTo(oZipStream);
              }
            }
          }
          oZIPFile.Close();
        }
        

        //Add the file we want to zip.
        f = new FileStream(sFileToZip, FileMode.Open, FileAccess.Read);

        //In our application we are dealing with relatively small files.
        //For larger files, please use a buffered read from within a loop.
        acFileBuffer = new byte[Convert.ToInt32(f.Length) + 1]; //read the whole file and close.
        // The buffer is one byte longer than the file, so a single Read can return the whole
        // content. A 100-byte file gives a 101-byte buffer and nBytesRead of 100. Files of 2 GB or
        // more overflow Convert.ToInt32.
        nBytesRead = f.Read(acFileBuffer, 0, acFileBuffer.Length);
      
        //now create a 'fake' entry for the one file.
        oFileEntry = new ZipEntry(Path.GetFileName(sFileToZip));
        oFileEntry.DateTime = DateTime.Now;
        // Size is the uncompressed length taken from the file and must match the bytes written
        // below.
        oFileEntry.Size = f.Length;

        oZipStream.PutNextEntry(oFileEntry);      //zip separate files within the zip.

        //here we actually zip and write the data to the output stream.
        oZipStream.Write(acFileBuffer, 0, nBytesRead); 

      }
      finally
      {
        if (oZipStream != null) 
        {
          // Finish writes the central directory. Without it the archive cannot be read.
          oZipStream.Finish();
          oZipStream.Close();
        }
        if (f != null)              //close the previously opened file.
        {
          f.Close();
        }
      }

    } 
    catch(Exception ex) 
    { 
      modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
    }
  }


  /// <summary>Create a ZIP file with a given list of files.  The dictionary keys indicate the
  /// file names to use inside the archive, and the dictionary values indicate what files to put in the archive, by filepath </summary>
  /// <param name="sZipFile">The full filepath of the ZIP file.</param>
  /// <param name="filesToZip">A dictionary of files to ZIP.  Keys are the names of the files to
  /// use inside the archive, while the values are the filepaths to read the actual file data from and
  /// put in the archive.</param>
  public static void ZipFiles(string sZipFile, Dictionary<string, string> filesToZip) 
  {
    try 
    {
      FileStream f = null;
      FileStream fsOutZipFile = null; 
      ZipOutputStream oZipStream = null;

      ZipEntry oFileEntry = null;
      byte[] acFileBuffer=null;      
      int nBytesRead=0;
      string sFile;

      using (fsOutZipFile = new FileStream(sZipFile, FileMode.Create))
      {
        using (oZipStream = new ZipOutputStream(fsOutZipFile))
        {
          oZipStream.SetLevel(mnCompressLevel);  //Compression to max.

          foreach (string sEntryName in filesToZip.Keys)
          {          
            sFile = filesToZip[sEntryName];

            if (!File.Exists(sFile)) 
            {
              throw new FileNotFoundException("The specified file " + sFile + "could not be found. Zipping aborted.");
            }

            f = new FileStream(sFile, FileMode.Open, FileAccess.Read);

            //In our application we are dealing with relatively small files.
            //For larger files, please use a buffered read from within a loop.
            acFileBuffer = new byte[Convert.ToInt32(f.Length) + 1]; //read the whole file and close.
            nBytesRead = f.Read(acFileBuffer, 0, acFileBuffer.Length);

            //now create a 'fake' entry for the one file.
            oFileEntry = new ZipEntry(sEntryName);
            oFileEntry.DateTime = DateTime.Now;
            oFileEntry.Size = f.Length;

            // The source is closed before its entry is written, so at most one input file is open
            // at a time.
            f.Close();  //now we've read the file data, close the input file (and set to null to avoid closing twice.  ICSharp Zip set IsDisposed=true.
            f=null;

            oZipStream.PutNextEntry(oFileEntry);      //zip separate files within the zip.

            //here we actually zip and write the data to the output stream.
            oZipStream.Write(acFileBuffer, 0, nBytesRead);
          }
        }
      }
    } 
    catch(Exception ex) 
    { 
      modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
    }
  }


  /// <summary>
  /// Call this function to create a zip file with from an array of streams.
  /// Uses the ICSharp Zip library.
  /// </summary>
  /// <param name="sZipFile">Full filepath/file name of the resulting .zip file to be created.</param>
  /// <param name="aoFilesToZip">Array of streams to create in the .zip archive.</param>
  /// <param name="asEntryNames">An array of strings which will be used as the entry
  /// names for the resulting streams.  e.g. "Trade1.png", "Trade2.png", "Trade3.png"</param>
  /// <param name="nNumFiles">The number of streams/files to create.</param>
  public static void ZipFiles(string sZipFile, Stream[] aoFilesToZip, string[] asEntryNames, int nNumFiles)
  {
    try
    {
      FileStream fsOutZipFile = null;
      ZipOutputStream oZipStream = null;

      ZipEntry oFileEntry = null;
      byte[] acFileBuffer = null;
      int nBytesRead = 0;
      int nIndex = 0;

      try
      {
        fsOutZipFile = new FileStream(sZipFile, FileMode.Create);
        oZipStream = new ZipOutputStream(fsOutZipFile);
        oZipStream.SetLevel(mnCompressLevel);  //Compression to max.

        for (nIndex = 0; nIndex <= (nNumFiles - 1); nIndex++)
        {
          //Ready a stream to write to disk.
          aoFilesToZip[nIndex].Position = 0; //Reset To Beginning.

          //In our application we are dealing with relatively small files.
          //For larger files, please use a buffered read from within a loop.
          acFileBuffer = new byte[Convert.ToInt32(aoFilesToZip[nIndex].Length) + 1];
          nBytesRead = aoFilesToZip[nIndex].Read(acFileBuffer, 0, acFileBuffer.Length);

          //now create a 'fake' entry for the one file.
          oFileEntry = new ZipEntry(asEntryNames[nIndex]);
          oFileEntry.DateTime = DateTime.Now;
          // Length is taken after rewinding and matches the bytes read. This assumes one Read
          // returns the whole stream.
          oFileEntry.Size = aoFilesToZip[nIndex].Length;

          oZipStream.PutNextEntry(oFileEntry);      //zip separate files within the zip.

          //here we actually zip and write the data to the output stream.
          oZipStream.Write(acFileBuffer, 0, nBytesRead);

          //Destroy Buffer.
          acFileBuffer = null;
          acFileBuffer = null;
        }
      }
      finally
      {
        if (oZipStream != null)
        {
          // The archive is finished before the file stream is closed, so the central directory
          // reaches the disk.
          oZipStream.Finish();
          oZipStream.Close();
          oZipStream = null;
        }
        if (fsOutZipFile != null)
        {
          fsOutZipFile.Close();
          fsOutZipFile = null;
        }
      }
    }
    catch (Exception ex)
    {
      modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
    }
  }

  /// <summary>
  /// Unzip a file.
  /// </summary>
  /// <param name="sZipFile">Full file path of the ZIP file you wish to unzip.</param>
  /// <param name="sExtractDir">The directory to unzip the files into.</param>
  public static void UnZip(string sZipFile, string sExtractDir) 
  {
    try 
    {
      ZipInputStream oZIPIn=null;
      ZipEntry oZIPEntry = null;
      string sFileName;
      FileStream oFileOut=null;
      int nSize=0;
      // The chunk size only bounds memory use. Each entry is copied in pieces until Read returns
      // 0.
      byte[] acData = new byte[256001];

      try
      {
        oZIPIn = new ZipInputStream(File.OpenRead(sZipFile));
        oZIPEntry = oZIPIn.GetNextEntry();      // Get first entry in ZIP file set...

        while (oZIPEntry != null)
        {
          sFileName = sExtractDir + @"\" + oZIPEntry.Name;

          //Skip entries whose names lead outside the extract directory.
          if (!IsWithinDirectory(sExtractDir, sFileName))
          {
            oZIPEntry = oZIPIn.GetNextEntry();
            continue;
          }
          
          //Create the directory if it doesn't exist.
          if (!Directory.Exists(Path.GetDirectoryName(sFileName))) 
          {
            Directory.CreateDirectory(Path.GetDirectoryName(sFileName));
          }
        
          //Create mirror directory structure when we encounter directories.
          if (!oZIPEntry.IsDirectory) 
          {
            oFileOut = new FileStream(sFileName, FileMode.Create, FileAccess.Write);

            while (true) 
            {
              nSize = oZIPIn.Read(acData, 0, acData.Length);
              if (nSize > 0) 
              {
                oFileOut.Write(acData, 0, nSize);
              } 
              else 
              {
                break;
              }
            }
            oFileOut.Close();
          }
          oZIPEntry = oZIPIn.GetNextEntry();
        }
      }
      finally
      {
        if (oFileOut!=null) { oFileOut.Close(); }
        // If File.OpenRead threw, oZIPIn is still null here. The resulting exception is caught and
        // logged by the outer handler.
        oZIPIn.Close();
      }
    } 
    catch(Exception ex) 
    {
      modOTError.LogError(ex, ex.GetHashCode(), ex.Message, ex.StackTrace, true);
    }
  }

  private static bool IsWithinDirectory(string sDir, string sPath)
  {
    // The trailing separator keeps "C:\out" from matching a sibling like "C:\out2". The comparison
    // ignores case, following Windows paths.
    string sBase = Path.GetFullPath(sDir + @"\");
    return Path.GetFullPath(sPath).StartsWith(sBase, StringComparison.OrdinalIgnoreCase);
  }

}
