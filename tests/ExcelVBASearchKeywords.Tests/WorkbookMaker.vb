Imports System.IO.Compression
Imports System.Text
Imports OpenMcdf

''' <summary>
''' Writes workbook files holding a VBA project in the MS-OVBA layout: .xls/.xla as a compound file
''' with _VBA_PROJECT_CUR/VBA, .xlsm/.xlam/.xlsb as a zip whose xl/vbaProject.bin holds VBA
''' in the layout other writers give it.
''' </summary>
Public Module WorkbookMaker
    Private ReadOnly g_objShiftJis As Encoding = Encoding.GetEncoding(932)

    ''' <summary>tblModule: pairs of module name and source (lines joined by vbCrLf).</summary>
    Public Sub MakeWorkbook(strPath As String, ParamArray tblModule() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(strPath))
        Dim strExt As String = Path.GetExtension(strPath).ToLowerInvariant()
        If strExt = ".xls" OrElse strExt = ".xla" Then
            File.WriteAllBytes(strPath, MakeCompoundFile(tblModule, "_VBA_PROJECT_CUR", "VBA"))
            Return
        End If
        Using objFile As FileStream = File.Create(strPath), objZip As New ZipArchive(objFile, ZipArchiveMode.Create)
            Using objPart As Stream = objZip.CreateEntry("xl/vbaProject.bin").Open()
                Dim tblBin() As Byte = FreeSectorsAsZero(MakeCompoundFile(tblModule, "VBA"))
                objPart.Write(tblBin, 0, tblBin.Length)
            End Using
        End Using
    End Sub

    Private Function MakeCompoundFile(tblModule() As String, ParamArray tblPath() As String) As Byte()
        Dim objBytes As New MemoryStream
        Using objRoot As RootStorage = RootStorage.Create(objBytes, OpenMcdf.Version.V3, StorageModeFlags.LeaveOpen)
            Dim objVba As Storage = objRoot
            For Each strName As String In tblPath
                objVba = objVba.CreateStorage(strName)
            Next
            Dim objDir As New MemoryStream
            Record(objDir, &H3, BitConverter.GetBytes(CUShort(932)))
            ' PROJECTVERSION: its Size field reads 4 while 6 bytes follow.
            objDir.Write(BitConverter.GetBytes(CUShort(9)), 0, 2)
            objDir.Write(BitConverter.GetBytes(4), 0, 4)
            objDir.Write(New Byte(5) {}, 0, 6)
            For ii As Integer = 0 To tblModule.Length - 1 Step 2
                Dim strStream As String = "Module" & ii
                Record(objDir, &H19, g_objShiftJis.GetBytes(tblModule(ii)))
                Record(objDir, &H47, Encoding.Unicode.GetBytes(tblModule(ii)))
                Record(objDir, &H1A, g_objShiftJis.GetBytes(strStream))
                Record(objDir, &H32, Encoding.Unicode.GetBytes(strStream))
                ' The compressed source starts after a 3-byte cache, as MODULEOFFSET says.
                Record(objDir, &H31, BitConverter.GetBytes(3))
                Record(objDir, &H2B, New Byte() {})
                WriteStream(objVba, strStream, New Byte() {7, 7, 7}.Concat(Compress(g_objShiftJis.GetBytes(tblModule(ii + 1) & vbCrLf))).ToArray())
            Next
            Record(objDir, &H10, New Byte() {})
            WriteStream(objVba, "dir", Compress(objDir.ToArray()))
        End Using
        Return objBytes.ToArray()
    End Function

    ''' <summary>Other writers (EPPlus) leave the first FAT sector's free entries 0, not FREESECT.</summary>
    Private Function FreeSectorsAsZero(tblFile() As Byte) As Byte()
        Dim intFat As Integer = 512 + 512 * BitConverter.ToInt32(tblFile, 76)
        For ii As Integer = intFat To intFat + 511 Step 4
            If BitConverter.ToUInt32(tblFile, ii) = &HFFFFFFFFUI Then Array.Clear(tblFile, ii, 4)
        Next
        Return tblFile
    End Function

    Private Sub Record(objDir As Stream, intId As Integer, tblData() As Byte)
        objDir.Write(BitConverter.GetBytes(CUShort(intId)), 0, 2)
        objDir.Write(BitConverter.GetBytes(tblData.Length), 0, 4)
        objDir.Write(tblData, 0, tblData.Length)
    End Sub

    Private Sub WriteStream(objStorage As Storage, strName As String, tblData() As Byte)
        Using objStream As Stream = objStorage.CreateStream(strName)
            objStream.Write(tblData, 0, tblData.Length)
        End Using
    End Sub

    ''' <summary>A compressed container of one chunk whose tokens are all literals.</summary>
    Private Function Compress(tblData() As Byte) As Byte()
        Dim objChunk As New List(Of Byte)
        For ii As Integer = 0 To tblData.Length - 1 Step 8
            objChunk.Add(0)
            objChunk.AddRange(tblData.Skip(ii).Take(8))
        Next
        Dim intHeader As Integer = &HB000 Or (objChunk.Count + 2 - 3)
        Return New Byte() {1, CByte(intHeader And &HFF), CByte(intHeader >> 8)}.Concat(objChunk).ToArray()
    End Function
End Module
