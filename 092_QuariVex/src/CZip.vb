Option Strict Off
Option Explicit On

Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core


''' <summary>
''' Zip helper built on SharpZipLib; each method opens and closes its own archive, so no state is
''' kept between calls.
''' </summary>
Friend Class CZip
	
    ''' <summary>
    ''' Used by both ZipFiles overloads; ZipFile sets its own level of 6.
    ''' </summary>
    Private Const mnCompressLevel As Integer = 9
	
    'These routines are actually MUCH easier with SharpZipLib.
    'The three classes: ZipOutputStream, FileStream and ZipEntry seem to
    'be all that was needed.
    '
    '*** ZipFile *** Compresses a single file
    '* String sZipFile contains the fully qualified path and name
    '  of the zip file to create or append to.
    '* String sFileToZip is the fully qualified path and filename of
    '  the file to be compressed.
    '* Boolean bAppend is False if we are creating a new zip file
    '  or True if we open an existing zip file and put its entries
    '  into the zip stream again.
    '  This option is a poor man's way to simulate "append".
    Public Sub ZipFile(ByVal sZipFile As String, ByVal sFileToZip As String, ByVal bAppend As Boolean)
        Dim nSize As Integer
        Dim aoBuffer() As Byte
        Dim oFunctionReturn As ZipEntry
        Dim oZipEntryEnumerator As System.Collections.IEnumerator
        Dim oSourceFile As System.IO.FileStream = Nothing

        Dim hZipFile As FileStream
        Dim hZip As ZipFile
        Dim oZipStream As ZipOutputStream = Nothing
        Try

            If System.IO.File.Exists(sFileToZip) = False Then
                Throw New FileNotFoundException("The specified file " & sFileToZip & "could not be found. Zipping aborted.")
            End If

            'if Append is True copy the existing Zip file into memory - then create a new one.
            Dim oExisting As MemoryStream = Nothing
            If bAppend Then
                oExisting = New MemoryStream(System.IO.File.ReadAllBytes(sZipFile))
            End If
            hZipFile = New FileStream(sZipFile, FileMode.Create)

            'Create the ZipOutputStream
            oZipStream = New ZipOutputStream(hZipFile)
            'Set Compression Level (0 - 9)
            ' 0 No compression 9 best compression
            oZipStream.SetLevel(6)

            If bAppend = True Then
                'If append Is True, Set up a ZipFile Object
                'to retrieve the files already in the Zip file
                hZip = New ZipFile(oExisting)
                'initialize the enumerator to traverse all the entries of the Zip file
                'and reload Them to the newly created zip
                oZipEntryEnumerator = hZip.GetEnumerator()
                While oZipEntryEnumerator.MoveNext()
                    oFunctionReturn = CType(oZipEntryEnumerator.Current, ZipEntry)
                    Dim oCopy As New ZipEntry(oFunctionReturn.Name)
                    oCopy.DateTime = oFunctionReturn.DateTime
                    oZipStream.PutNextEntry(oCopy)
                    If oFunctionReturn.IsFile Then
                        Dim oEntryStream As Stream = hZip.GetInputStream(oFunctionReturn)
                        StreamUtils.Copy(oEntryStream, oZipStream, New Byte(4095) {})
                        oEntryStream.Close()
                    End If
                End While
                hZip.Close()
            End If
            'Now we can set up the file to be added
            oSourceFile = New FileStream(sFileToZip, FileMode.Open, FileAccess.Read)
            'Copy into the Byte Array
            ReDim aoBuffer(oSourceFile.Length)
            ' ReDim gives Length + 1 elements, so the buffer is one byte longer than the file;
            ' nSize limits the write to the bytes actually read.
            nSize = oSourceFile.Read(aoBuffer, 0, aoBuffer.Length)
            'Set the Params for the ZipOutputStream
            oFunctionReturn = New ZipEntry(Path.GetFileName(sFileToZip))
            oFunctionReturn.DateTime = DateTime.Now
            'Not Necessary, but recommended...
            oFunctionReturn.Size = oSourceFile.Length
            'Add the file to the Zip file
            oZipStream.PutNextEntry(oFunctionReturn)
            'Write it...
            oZipStream.Write(aoBuffer, 0, nSize)

        Finally
            ' Finish writes the zip directory; without it the archive cannot be opened. Close also
            ' closes the underlying file stream.
            If Not (oZipStream Is Nothing) Then
                oZipStream.Finish()
                'must close with the ZipOutputStream Object (oZipstream), not the
                'FileStream object (hZipFile).
                oZipStream.Close()
            End If
            If Not (oSourceFile Is Nothing) Then
                oSourceFile.Close()
            End If
        End Try

    End Sub
	
	
	
	
    'Zips an array of files.
    '* String sZipFile contains the fully qualified path and name of the Zip file to be created.
    '* String[] asFilesToZip is a string array containing the fully qualified path and filenames of
    '    the files to be zipped.
    '* int nNumFiles is the number of filenames stored in the array

    Public Shared Sub ZipFiles(ByVal sZipFile As String, ByVal asFilesToZip() As String, ByVal nNumFiles As Integer)
        ' nNumFiles must not exceed the array length. With 0 an empty but valid archive is
        ' written.
        Dim nSize, i As Integer
        Dim aoBuffer() As Byte
        Dim oFunctionReturn As ZipEntry
        Dim oSourceFile As System.IO.FileStream = Nothing

        Dim hZipFile As FileStream
        Dim oZipStream As ZipOutputStream = Nothing

        Try

            hZipFile = New FileStream(sZipFile, FileMode.Create)
            'Create the ZipOutputStream
            oZipStream = New ZipOutputStream(hZipFile)
            'Set Compression Level (0 - 9)
            ' 0 No compression 9 best compression
            oZipStream.SetLevel(mnCompressLevel)


            'Now we can set up the file to be added
            For i = 0 To nNumFiles - 1
                If System.IO.File.Exists(asFilesToZip(i)) = False Then
                    ' Entries written before a missing file remain, and Finally still finishes the
                    ' archive, so a partial zip is left on disk.
                    Throw New FileNotFoundException("The specified file " & asFilesToZip(i) & "could not be found. Zipping aborted.")
                End If
                oSourceFile = New FileStream(asFilesToZip(i), FileMode.Open, FileAccess.Read)
                'Copy into the Byte Array
                ReDim aoBuffer(oSourceFile.Length)
                nSize = oSourceFile.Read(aoBuffer, 0, aoBuffer.Length)
                'Set the Params for the ZipOutputStream
                oFunctionReturn = New ZipEntry(Path.GetFileName(asFilesToZip(i)))
                oFunctionReturn.DateTime = DateTime.Now
                'Not Necessary, but recommended...
                oFunctionReturn.Size = oSourceFile.Length
                ' Cleared after closing so Finally only closes a source stream that is still open.
                oSourceFile.Close()
                oSourceFile = Nothing
                'Add the file to the Zip file
                oZipStream.PutNextEntry(oFunctionReturn)
                'Write it...
                oZipStream.Write(aoBuffer, 0, nSize)
            Next

        Finally
            If Not (oZipStream Is Nothing) Then
                oZipStream.Finish()
                'must close with the ZipOutputStream Object (oZipstream), not the
                'FileStream object (hZipFile).
                oZipStream.Close()
            End If
            If Not (oSourceFile Is Nothing) Then
                oSourceFile.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Zips an array of streams.
    ''' </summary>
    ''' <param name="sZipFile">Zip file name to be created.</param>
    ''' <param name="aoFilesToZip">stream objects to be zipped</param>
    ''' <param name="asEntryNames">Zip entry names</param>
    ''' <param name="nNumFiles">Number of files</param>
    ''' <remarks>Die Zip Datei kann auf dem Disc liegen, einzelne Entries aber sind am Stück
    ''' im RAM. Dadurch entsteht enormer Speicherverbrauch.</remarks>
    Public Shared Sub ZipFiles(ByVal sZipFile As String, ByVal aoFilesToZip() As IO.Stream,
            ByVal asEntryNames() As String,
                ByVal nNumFiles As Integer)
        ' asEntryNames must hold at least nNumFiles names, matched by index to aoFilesToZip.
        ' Duplicate names are not checked.
        Dim nSize, i As Integer
        Dim aoBuffer() As Byte
        Dim oFunctionReturn As ZipEntry

        Dim hZipFile As FileStream = Nothing
        Dim oZipStream As ZipOutputStream = Nothing

        Try

            hZipFile = New FileStream(sZipFile, FileMode.Create)
            'Create the ZipOutputStream
            oZipStream = New ZipOutputStream(hZipFile)
            'Set Compression Level (0 - 9)
            ' 0 No compression 9 best compression
            oZipStream.SetLevel(mnCompressLevel)


            'Now we can set up the file to be added
            For i = 0 To nNumFiles - 1
                ' Each stream must be seekable. Its position is left at the end, and the caller
                ' still owns the stream and must close it.
                aoFilesToZip(i).Position = 0
                ' The whole stream is held in memory at once, so memory use grows with the largest
                ' stream.
                ReDim aoBuffer(aoFilesToZip(i).Length)
                nSize = aoFilesToZip(i).Read(aoBuffer, 0, aoBuffer.Length)
                'Set the Params for the ZipOutputStream
                oFunctionReturn = New ZipEntry(asEntryNames(i))
                oFunctionReturn.DateTime = DateTime.Now
                'Not Necessary, but recommended...
                oFunctionReturn.Size = aoFilesToZip(i).Length
                'Add the file to the Zip file
                oZipStream.PutNextEntry(oFunctionReturn)
                'Write it...
                oZipStream.Write(aoBuffer, 0, nSize)
                'raus damit
                aoBuffer = Nothing
                aoBuffer = Nothing
            Next

        Finally
            If Not (oZipStream Is Nothing) Then
                oZipStream.Finish()
                oZipStream.Close()
                oZipStream = Nothing
            End If
            If Not (hZipFile Is Nothing) Then
                hZipFile.Close()
                hZipFile = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Unzips a ZipFile.
    ''' </summary>
    ''' <param name="sZipFile">Zip file to be extracted</param>
    ''' <param name="sExtractDir">Directory in which zipped files are extracted.</param>
    Public Shared Sub UnZip(ByVal sZipFile As String, ByVal sExtractDir As String)
        'UnZips all contents to a directory
        Dim nSize As Integer
        Dim aoBuffer() As Byte
        Dim oFunctionReturn As ZipEntry
        Dim oZipInputStream As ZipInputStream = Nothing
        Dim hFileStream As System.IO.FileStream = Nothing

        ' A fixed chunk buffer lets entries of any size be copied without loading them whole.
        ReDim aoBuffer(256000)
        Try
            oZipInputStream = New ZipInputStream(System.IO.File.OpenRead(sZipFile))

            ' GetNextEntry returns Nothing once all entries have been read.
            oFunctionReturn = oZipInputStream.GetNextEntry()
            Do While Not IsNothing(oFunctionReturn)
                ' Every entry name is checked by GetExtractPath before any file is created for it.
                Dim sTargetPath As String = GetExtractPath(sExtractDir, oFunctionReturn.Name)
                If oFunctionReturn.IsDirectory Then
                    Directory.CreateDirectory(sTargetPath)
                    oFunctionReturn = oZipInputStream.GetNextEntry()
                    Continue Do
                End If
                Directory.CreateDirectory(Path.GetDirectoryName(sTargetPath))
                hFileStream = New FileStream(sTargetPath, FileMode.Create, FileAccess.Write)
                While True
                    nSize = oZipInputStream.Read(aoBuffer, 0, aoBuffer.Length)
                    ' Read returns 0 at the end of the current entry, not the end of the archive.
                    If nSize <= 0 Then Exit While
                    hFileStream.Write(aoBuffer, 0, nSize)
                End While
                hFileStream.Close()
                oFunctionReturn = oZipInputStream.GetNextEntry()
            Loop

        Finally
            ' Closes the output file when an exception occurs partway through an entry; files
            ' finished earlier remain.
            If Not hFileStream Is Nothing Then
                hFileStream.Close()
            End If
            If Not oZipInputStream Is Nothing Then
                oZipInputStream.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the full target path and throws if the entry would resolve outside sExtractDir.
    ''' </summary>
    Private Shared Function GetExtractPath(ByVal sExtractDir As String, ByVal sEntryName As String) As String
        ' The trailing separator keeps a sibling folder from passing the prefix test: base
        ' "C:\out\" does not match "C:\outside\a.txt".
        Dim sBaseDir As String = Path.GetFullPath(sExtractDir + "\")
        If Not sBaseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            sBaseDir = sBaseDir + Path.DirectorySeparatorChar
        End If
        ' GetFullPath resolves "..", so an entry named "..\x.txt" under "C:\out" becomes
        ' "C:\x.txt" and is rejected.
        Dim sTarget As String = Path.GetFullPath(sExtractDir + "\" + sEntryName)
        ' Windows paths are case-insensitive, so an ordinal comparison that ignores case is used.
        If Not sTarget.StartsWith(sBaseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidDataException("The zip entry " & sEntryName & " lies outside the extraction directory. Unzipping aborted.")
        End If
        Return sTarget
    End Function
End Class
