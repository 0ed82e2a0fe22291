' Stand-in for Excel's VBA editor object model (Microsoft.Vbe.Interop): no Excel and no COM here.
' The VBA project is read from the workbook file itself, following the public MS-OVBA format:
' .xls/.xla hold it in the compound file's storage _VBA_PROJECT_CUR/VBA, .xlsm/.xlam/.xlsb in the
' zip part xl/vbaProject.bin, a compound file with storage VBA.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports OpenMcdf

Namespace Microsoft.Vbe.Interop

    ''' <summary>
    ''' Builds the VBA project that code reads through VBProject from the workbook file alone.
    ''' FP_ReadProject tells the compound-file and zip layouts apart by their leading bytes and
    ''' throws on anything else. FP_ReadStorage walks the decompressed dir stream record by record.
    ''' On each module-end record it decompresses that module's stream from the recorded offset into
    ''' a VBComponent. The components are filled once from the file rather than kept live as in
    ''' Excel, and a workbook with no VBA project gives no components at all, whereas Excel lists
    ''' its workbook and sheet modules even then.
    ''' </summary>
    Public Class VBProject
        Public ReadOnly Property VBComponents As New VBComponents
    End Class

    Public Class VBComponents
        Implements IEnumerable
        Friend ReadOnly m_tblComponent As New List(Of VBComponent)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_tblComponent.GetEnumerator()
        End Function
    End Class

    Public Class VBComponent
        Friend Sub New(strName As String, strSource As String)
            Name = strName
            CodeModule = New CodeModule(strSource)
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property CodeModule As CodeModule
    End Class

    ' VBA エディタが見せる行（"Attribute " で始まる行は隠す）
    Public Class CodeModule
        Private ReadOnly m_tblLine As New List(Of String)

        Friend Sub New(strSource As String)
            Dim tblLine() As String = strSource.Split({vbCrLf}, StringSplitOptions.None)
            Dim intCount As Integer = tblLine.Length
            If strSource.EndsWith(vbCrLf) Then intCount -= 1
            For ii As Integer = 0 To intCount - 1
                If Not tblLine(ii).StartsWith("Attribute ") Then m_tblLine.Add(tblLine(ii))
            Next
        End Sub

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return m_tblLine.Count
            End Get
        End Property

        Public ReadOnly Property Lines(StartLine As Integer, Count As Integer) As String
            Get
                Return String.Join(vbCrLf, m_tblLine.GetRange(StartLine - 1, Count))
            End Get
        End Property
    End Class

    Friend Module modVbaProjectFile

        ' ブックファイルから VBA プロジェクトを読む（VBA プロジェクトのないブックは空のプロジェクト）
        Friend Function FP_ReadProject(strFileName As String) As VBProject
            Dim tblFile() As Byte = File.ReadAllBytes(strFileName)
            If tblFile.Length >= 4 AndAlso tblFile(0) = &HD0 AndAlso tblFile(1) = &HCF AndAlso
               tblFile(2) = &H11 AndAlso tblFile(3) = &HE0 Then
                Return FP_ReadStorage(tblFile, "_VBA_PROJECT_CUR", "VBA")
            End If
            If tblFile.Length >= 2 AndAlso tblFile(0) = AscW("P"c) AndAlso tblFile(1) = AscW("K"c) Then
                Using objZip As New ZipArchive(New MemoryStream(tblFile), ZipArchiveMode.Read)
                    Dim objEntry As ZipArchiveEntry = objZip.GetEntry("xl/vbaProject.bin")
                    If objEntry Is Nothing Then Return New VBProject
                    Using objPart As Stream = objEntry.Open(), objBin As New MemoryStream
                        objPart.CopyTo(objBin)
                        Return FP_ReadStorage(objBin.ToArray(), "VBA")
                    End Using
                End Using
            End If
            Throw New IOException("ファイル形式が正しくないため開けません。" & vbCrLf & strFileName)
        End Function

        Private Function FP_ReadStorage(tblFile() As Byte, ParamArray tblPath() As String) As VBProject
            Dim objProject As New VBProject
            Using objRoot As RootStorage = RootStorage.Open(New MemoryStream(tblFile, False), StorageModeFlags.None)
                Dim objVba As Storage = objRoot
                For Each strName As String In tblPath
                    If Not objVba.TryOpenStorage(strName, objVba) Then Return objProject
                Next

                ' dir ストリーム：Id(2) Size(4) Data のレコード列（PROJECTVERSION だけは Size 4 で 6 バイト）
                Dim tblDir() As Byte = FP_Decompress(FP_ReadStream(objVba, "dir"), 0)
                Dim objEncoding As Encoding = Encoding.GetEncoding(1252)
                Dim strModule As String = Nothing
                Dim strStream As String = Nothing
                Dim intOffset As Integer = 0
                Dim intPos As Integer = 0
                Do While intPos + 6 <= tblDir.Length
                    Dim intId As Integer = BitConverter.ToUInt16(tblDir, intPos)
                    Dim intSize As Integer = BitConverter.ToInt32(tblDir, intPos + 2)
                    If intId = &H9 Then intSize = 6
                    intPos += 6
                    Select Case intId
                        Case &H3    'PROJECTCODEPAGE
                            objEncoding = Encoding.GetEncoding(BitConverter.ToUInt16(tblDir, intPos))
                        Case &H19   'MODULENAME
                            strModule = objEncoding.GetString(tblDir, intPos, intSize)
                        Case &H47   'MODULENAMEUNICODE
                            strModule = Encoding.Unicode.GetString(tblDir, intPos, intSize)
                        Case &H1A   'MODULESTREAMNAME
                            strStream = objEncoding.GetString(tblDir, intPos, intSize)
                        Case &H32   'MODULESTREAMNAME (UTF-16)
                            strStream = Encoding.Unicode.GetString(tblDir, intPos, intSize)
                        Case &H31   'MODULEOFFSET
                            intOffset = BitConverter.ToInt32(tblDir, intPos)
                        Case &H2B   'モジュールの終わり
                            Dim tblSource() As Byte = FP_Decompress(FP_ReadStream(objVba, strStream), intOffset)
                            objProject.VBComponents.m_tblComponent.Add(
                                New VBComponent(strModule, objEncoding.GetString(tblSource)))
                    End Select
                    intPos += intSize
                Loop
            End Using
            Return objProject
        End Function

        Private Function FP_ReadStream(objStorage As Storage, strName As String) As Byte()
            Using objStream As Stream = objStorage.OpenStream(strName), objBytes As New MemoryStream
                objStream.CopyTo(objBytes)
                Return objBytes.ToArray()
            End Using
        End Function

        ' MS-OVBA の圧縮コンテナ（署名 1 バイト、続いてチャンク）を展開する
        Friend Function FP_Decompress(tblData() As Byte, intStart As Integer) As Byte()
            If tblData(intStart) <> 1 Then Throw New InvalidDataException("VBA の圧縮データではありません。")
            Dim tblOut As New List(Of Byte)
            Dim intPos As Integer = intStart + 1
            Do While intPos + 2 <= tblData.Length
                Dim intHeader As Integer = tblData(intPos) Or (CInt(tblData(intPos + 1)) << 8)
                Dim intEnd As Integer = Math.Min(intPos + (intHeader And &HFFF) + 3, tblData.Length)
                Dim intChunk As Integer = tblOut.Count
                intPos += 2
                If (intHeader And &H8000) = 0 Then
                    ' 非圧縮チャンクは 4096 バイトそのまま
                    Dim intRaw As Integer = Math.Min(4096, tblData.Length - intPos)
                    tblOut.AddRange(tblData.Skip(intPos).Take(intRaw))
                    intPos += intRaw
                    Continue Do
                End If
                Do While intPos < intEnd
                    Dim intFlag As Integer = tblData(intPos)
                    intPos += 1
                    For intBit As Integer = 0 To 7
                        If intPos >= intEnd Then Exit For
                        If ((intFlag >> intBit) And 1) = 0 Then
                            tblOut.Add(tblData(intPos))
                            intPos += 1
                        Else
                            ' コピートークン：長さと距離のビット数は展開済みバイト数で決まる
                            Dim intToken As Integer = tblData(intPos) Or (CInt(tblData(intPos + 1)) << 8)
                            intPos += 2
                            Dim intBitCount As Integer = 4
                            Do While (1 << intBitCount) < tblOut.Count - intChunk
                                intBitCount += 1
                            Loop
                            Dim intLength As Integer = (intToken And (&HFFFF >> intBitCount)) + 3
                            Dim intDistance As Integer = (intToken >> (16 - intBitCount)) + 1
                            For ii As Integer = 1 To intLength
                                tblOut.Add(tblOut(tblOut.Count - intDistance))
                            Next
                        End If
                    Next
                Loop
            Loop
            Return tblOut.ToArray()
        End Function

    End Module

End Namespace
