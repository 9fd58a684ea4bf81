Imports VbaExtractor.Types
Imports VbaExtractor.OleParser.SectorTypes
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO

Public Class Extractor

    ''' <summary>
    ''' Progress text for callers. OnMessage raises it with RaiseEvent, so handlers run on the
    ''' extracting thread before parsing goes on.
    ''' </summary>
    Public Event Message As MessageEventHandler

    Private Sub OnMessage(Message As String)
        RaiseEvent Message(Me, New ParserEventArgs(Message))
    End Sub

    Public Delegate Sub MessageEventHandler(ByVal sender As Object, ByVal e As ParserEventArgs)

    ''' <summary>
    ''' Current stage of the dir-stream parse. ExtractdirData dispatches on it, and
    ''' ExtractInformation, ExtractReferences and ExtractModules each raise it by one when their run
    ''' of records ends, which moves control to the next Select case.
    ''' </summary>
    Private ProjectRecordSeries As OleParser.SectorTypes.RecordSeries
    Private Project As ProjectInformation
    ''' <summary>
    ''' Filled by ExtractReferences. Slot 0 stays Nothing because the first reference name record
    ''' ReDims to two slots and only the last slot is ever written.
    ''' </summary>
    Private References() As ProjectReferences
    ''' <summary>
    ''' Filled by ExtractModules. Index 0 stays empty because the module counter is incremented
    ''' before the first name is stored, so modules occupy 1 to UBound.
    ''' </summary>
    Private Modules() As ProjectModules

    Private sourceFilePath As String

    'OLEFile
    Private str As System.IO.Stream
    ''' <summary>
    ''' Raw header read once from offset 0; its counts and start sectors drive every later table
    ''' walk.
    ''' </summary>
    Private FileHeader As StructuredStorageHeader
    ''' <summary>
    ''' Next-sector table for full sectors: SAT(n) is the sector that follows n in its chain, and a
    ''' negative value ends the chain.
    ''' </summary>
    Private SAT() As Integer
    ''' <summary>
    ''' Same kind of chain table, but for short sectors inside the short-sector stream; it is read
    ''' from sectors reached through SAT.
    ''' </summary>
    Private SSAT() As Integer
    ''' <summary>
    ''' Kept directory entries in the order met. Skipped entry types are not stored, so an index
    ''' here is not the entry's on-disk id, while the sibling and child fields keep on-disk ids.
    ''' </summary>
    Private Directory() As DirectoryEntryLocal
    ''' <summary>
    ''' Short-sector store: short sector n sits at SSStream.ShortSector(n), so ExtractStream reads
    ''' small streams without touching the file again.
    ''' </summary>
    Private SSStream As StreamOfShortSectors

    'Stream Read functions

    Public Sub Seek(ByVal Offset As Integer)
        ' Offsets are 1-based, so Seek(1) is the first byte. Sector reads use Seek((n + 1) * size
        ' + 1), which lands on byte (n + 1) * size and so skips the header block in front of
        ' sector 0.
        str.Seek(Offset - 1, SeekOrigin.Begin)
    End Sub

    ''' <summary>
    ''' Reads StructLen bytes from the current position and marshals them into T, leaving the stream
    ''' just past the structure, so callers Seek first. The buffer is pinned only while
    ''' PtrToStructure copies from it.
    ''' </summary>
    Public Sub GetStruct(Of T As Structure)(ByRef [Struct] As T)
        Dim StructLen As Integer
        Dim destination() As Byte, pnt As GCHandle
        StructLen = Me.StructLen(Of T)()
        ReDim destination(StructLen)
        str.Read(destination, 0, StructLen)
        pnt = GCHandle.Alloc(destination, GCHandleType.Pinned)
        [Struct] = Marshal.PtrToStructure(pnt.AddrOfPinnedObject(), GetType(T))
        pnt.Free()
    End Sub

    ''' <summary>
    ''' Marshalled size of T. It is also how far GetStruct advances the stream, and the sector size
    ''' ExtractStream uses.
    ''' </summary>
    Public Function StructLen(Of T As Structure)() As Integer
        Return Marshal.SizeOf(GetType(T))
    End Function

    'vba_decompress
    Public Sub DecompressContainer(ByRef CompressedContainer() As Byte, ByRef Compndx As Integer, ByRef DeCompressedData() As Byte)
        ' Decompresses from Compndx (the index just past the one-byte signature) to the end of the
        ' array, one chunk at a time. Output writing always restarts at index 0, the array grows
        ' by 4096 per chunk, and at the end it is trimmed to the bytes produced, so a buffer
        ' reused between calls keeps none of its old tail. Compndx is ByRef and ends past the last
        ' byte read.
        Dim DeCompressedndx As Integer
        Dim FlagByte As Byte
        Dim CopyToken, TokenLen As Integer
        Dim lendata, dataStartPos, CopyLen As Integer
        Dim Offset, BitCount, CurrentDecompressed, CompressionAlgorithm As Integer
        Dim i, j As Integer
        ' PowerOfTwo(k) = 2^k for k = 0..16. It serves both as single-bit flag masks and to split
        ' copy tokens.
        Dim PowerOfTwo(16) As Integer
        PowerOfTwo(0) = 1
        For i = 1 To UBound(PowerOfTwo)
            PowerOfTwo(i) = PowerOfTwo(i - 1) * 2
        Next i

        ' One pass per chunk. A chunk yields at most 4096 bytes, so the output grows by that much
        ' before decoding.
        Do
            If (DeCompressedData Is Nothing) Then
                ReDim DeCompressedData(4095) 'max size 4096
                DeCompressedndx = 0
            Else
                ReDim Preserve DeCompressedData(UBound(DeCompressedData) + 4096) 'max size 4096
            End If
            ' Chunk header, little-endian: the low 12 bits are the chunk size minus 3, bits 12-14
            ' are a signature, and bit 15 is set when the chunk is compressed.
            TokenLen = CompressedContainer(Compndx) + 256 * CompressedContainer(Compndx + 1)
            Compndx = Compndx + 2
            ' dataStartPos is the chunk's last byte index, inclusive. With the header at h and
            ' size field s, the chunk is s + 3 bytes long and ends at h + 2 + s, which is Compndx
            ' + s once the header is skipped. Example: field &H0FF with h = 1 gives 258.
            dataStartPos = Compndx + (TokenLen And &HFFF)
            CopyToken = (TokenLen And &H7000) \ 4096
            CompressionAlgorithm = (TokenLen And &H8000) \ 32768
            ' Uncompressed chunk: exactly 4096 raw bytes follow the header and are copied
            ' unchanged.
            If CompressionAlgorithm = 0 Then
                For lendata = 0 To 4095
                    DeCompressedData(DeCompressedndx + lendata) = CompressedContainer(Compndx + lendata)
                Next lendata
                Compndx = Compndx + 4096
                DeCompressedndx = DeCompressedndx + 4096
            Else

                ' Compressed chunk: each flag byte governs the next eight tokens, bit 0 first. A
                ' clear bit means one literal byte; a set bit means a two-byte copy token.
                Do While Compndx <= dataStartPos
                    FlagByte = CompressedContainer(Compndx)
                    Compndx = Compndx + 1
                    For BitCount = 0 To 7
                        ' A chunk may end partway through a flag byte's eight tokens; jumping out
                        ' here moves on to the next chunk header.
                        If (Compndx > dataStartPos) Then
                            GoTo nxtchunk
                        End If
                        If (FlagByte And PowerOfTwo(BitCount)) = 0 Then '/* LiteralToken */
                            DeCompressedData(DeCompressedndx) = CompressedContainer(Compndx)
                            Compndx = Compndx + 1
                            DeCompressedndx = DeCompressedndx + 1
                        Else
                            CopyToken = CompressedContainer(Compndx) + CompressedContainer(Compndx + 1) * 256 '/* copyToken */
                            Compndx = Compndx + 2
                            ' How a copy token splits depends on the output position within the
                            ' current 4096-byte chunk. j becomes the smallest value in 4..11 with
                            ' position <= 2^j, or 12 when the loop runs out. The top j bits give
                            ' the distance back and the low 16 - j bits give the length.
                            CurrentDecompressed = (DeCompressedndx Mod 4096)
                            For j = 4 To 11
                                If (CurrentDecompressed <= PowerOfTwo(j)) Then Exit For
                            Next j
                            ' Example: position 100 gives j = 7. Token &H0405 then gives CopyLen =
                            ' (1024 \ 512) + 1 = 3 bytes back and Offset = 5 + 3 = 8 bytes to
                            ' copy; CopyLen holds the distance and Offset the count.
                            lendata = PowerOfTwo(16) - PowerOfTwo(16 - j)
                            CopyLen = ((CopyToken And lendata) \ PowerOfTwo(16 - j)) + 1
                            lendata = PowerOfTwo(16 - j) - 1
                            Offset = (CopyToken And lendata) + 3

                            ' Bytes are copied front to back one at a time, so when the count
                            ' exceeds the distance the copy rereads bytes it has just written. In
                            ' the example above, 8 bytes from 3 back repeat the last three bytes
                            ' cyclically.
                            For lendata = 0 To Offset - 1
                                DeCompressedData(DeCompressedndx + lendata) = DeCompressedData(DeCompressedndx - CopyLen + lendata)
                            Next lendata
                            DeCompressedndx = DeCompressedndx + Offset
                        End If '/* code for copyToken ends here */
                    Next BitCount
                Loop
            End If
' Reached when a chunk is used up. The outer loop continues while unread container bytes remain.
nxtchunk:

        Loop While (Compndx <= UBound(CompressedContainer))
        ' Drops the spare capacity of the last chunk, leaving exactly DeCompressedndx bytes.
        ReDim Preserve DeCompressedData(DeCompressedndx - 1)
    End Sub

    ''' <summary>
    ''' Only stores the path; nothing is opened until Execute.
    ''' </summary>
    Public Sub New(ByVal SourceFile As String)
        Me.sourceFilePath = SourceFile
    End Sub

    Function Execute() As List(Of Vb6File)
        ' The finder supplies the stream parsed here. It is disposed in Finally whether parsing
        ' succeeds or throws.
        Dim finder = New VbaComponentFinder(sourceFilePath)

        Try
            Me.str = finder.VbaFileStream

            Dim srcFiles As List(Of Vb6File)

            OnMessage("Starting..")
            ' The list holds the project file first, then the generated public class, then one
            ' file per module.
            srcFiles = GetOutputFiles()

            OnMessage("Done")

            Return srcFiles

        Finally
            finder.Dispose()
        End Try
    End Function

    Private Function GetOutputFiles() As List(Of Vb6File)
        ' Starts at byte 0. The header must be read first because the table builders below take
        ' their counts and start sectors from it.
        Seek(1)
        OnMessage("Parsing Ole File..")
        GetStruct(FileHeader)

        Try
            ' This order is required: the SSAT and directory chains are followed through SAT, and
            ' the short-sector stream starts at the root entry found by ExtractDirectory. Any
            ' failure in these four steps surfaces as the one ApplicationException below, without
            ' the inner exception.
            ExtractSAT()
            ExtractSSAT()
            ExtractDirectory()
            ExtractShortSectorStream()
        Catch ex As Exception
            Throw New ApplicationException(" Not a valid structured storage file (e.g. Excel 2.0 Worksheets legacy format)")
        End Try

        OnMessage("Parsing VBA contents..")
        Dim Stream() As Byte
        Dim CompressedContainerndx As Integer
        Dim DecompressedData() As Byte
        Dim i, j As Integer
        ' The dir stream holds the compressed project, reference and module records. Its index 0
        ' is the signature byte, so decompression starts at 1. Project.Codepage is set during this
        ' parse, and all later code-page decoding depends on it.
        Stream = ExtractStream("dir")
        CompressedContainerndx = 1
        DecompressContainer(Stream, CompressedContainerndx, DecompressedData)
        ExtractdirData(DecompressedData)

        OnMessage("Creating output types..")

        Dim compFiles As New List(Of Vb6File)

        Dim compProj As Vb6ProjectFile = New Vb6ProjectFile

        compFiles.Add(compProj)
        With compProj
            .Name = Project.Name
            .FileName = Project.Name 'not sure about this, but I think it two different things
            .Attributes.Add("Type", "OleDll") 'this creates a generic project file for creating a DLL
            .Attributes.Add("Startup", "(None)")
            ' Only entries whose registered LibId has a non-empty RegName become ActiveXReference
            ' items. Others, including the Nothing slot 0, are skipped.
            For Each Reference In References
                If Not Reference Is Nothing Then
                    Dim RefLibId As LibId = Reference.Registered.LibId
                    If Not String.IsNullOrEmpty(RefLibId.RegName) Then
                        Dim xref As ActiveXReference = New ActiveXReference
                        With xref
                            .Name = RefLibId.RegName
                            .MajorVersion = RefLibId.MajorVersion
                            .MinorVersion = RefLibId.MinorVersion
                            .Lcid = RefLibId.Lcid
                            .HintPath = RefLibId.Path 'should work
                            .Guid = RefLibId.GUIDString
                        End With

                        compProj.References.Add(xref)
                    End If

                End If
            Next

            ' Adds a fixed reference unless one with the same GUID is already present. ToUpper
            ' plus Contains makes the test case-insensitive and indifferent to braces. The two
            ' checks below work the same way and are chosen by file extension.
            If Not compProj.References.Any(Function(n) n.Guid.ToUpper.Contains("2DF8D04C-5BFA-101B-BDE5-00AA0044DE52")) Then

                compProj.References.Add(New ActiveXReference With {.Name = "Microsoft Office 14.0 Object Library",
                                                            .MajorVersion = "2", .MinorVersion = "0", .Lcid = "0",
                                                            .Guid = "{2DF8D04C-5BFA-101B-BDE5-00AA0044DE52}"})
            End If

            Dim lowfile = sourceFilePath.ToLower

            ' Substring test on the lowered full path, so ".xlsm" or ".xlsx" match too, as does
            ' any folder name containing the text.
            If lowfile.Contains(".xls") Then
                If Not compProj.References.Any(Function(n) n.Guid.ToUpper.Contains("00020813-0000-0000-C000-000000000046")) Then
                    compProj.References.Add(New ActiveXReference With {.Name = "Microsoft Excel 14.0 Object Library",
                    .MajorVersion = "1", .MinorVersion = "7", .Lcid = "0",
                    .Guid = "{00020813-0000-0000-C000-000000000046}"})
                End If

            End If

            If lowfile.Contains(".doc") Then
                If Not compProj.References.Any(Function(n) n.Guid.ToUpper.Contains("00020905-0000-0000-C000-000000000046")) Then
                    compProj.References.Add(New ActiveXReference With {.Name = "Microsoft Word 14.0 Object Library",
                    .MajorVersion = "8", .MinorVersion = "5", .Lcid = "0",
                    .Guid = "{00020905-0000-0000-C000-000000000046}"})
                End If

            End If

        End With


        ' Synthetic class added to every project, whose attribute header marks it exposed and
        ' creatable. It is not one of the extracted modules.
        Dim mainclassFile As New Vb6Class("Attribute VB_Name = ""PublicClass""" & vbCrLf & _
                                            "Attribute VB_GlobalNameSpace = False" & vbCrLf & _
                                            "Attribute VB_Creatable = True" & vbCrLf & _
                                            "Attribute VB_PredeclaredId = False" & vbCrLf & _
                                            "Attribute VB_Exposed = True" & vbCrLf)
        mainclassFile.Name = "PublicClass"
        mainclassFile.FileName = "PublicClass"

        compFiles.Add(mainclassFile)
        compProj.SourceFiles.Add(mainclassFile)

        ' Starts at LBound + 1 because slot 0 of Modules is never filled.
        For i = LBound(Modules) + 1 To UBound(Modules)
            With Modules(i)
                Stream = ExtractStream(.StreamName)
                ' MODULEOFFSET tells where the compressed source starts inside the module stream.
                ' The byte at .Offset is passed over, just as start index 1 passes over the dir
                ' stream's first byte. Example: Offset 1000 and UBound 2999 copy bytes 1001..2999
                ' to 1..1999 and trim to UBound 1999; index 0 is never read by
                ' DecompressContainer.
                For j = 1 To UBound(Stream) - .Offset
                    Stream(j) = Stream(j + .Offset)
                Next j
                ReDim Preserve Stream(UBound(Stream) - .Offset)
                CompressedContainerndx = 1

                DecompressContainer(Stream, CompressedContainerndx, DecompressedData)
                ' Decoded with the code page read from the dir stream; the module type picks the
                ' file class in CreateFile.
                Dim srcfile = CreateFile(.Type, .Name, .Name, Encoding.GetEncoding(Project.Codepage).GetString(DecompressedData))

                compProj.SourceFiles.Add(srcfile)
                compFiles.Add(srcfile)
            End With
        Next

        Return compFiles
    End Function


    'Ole file operations
    Public Function ExtractStream(ByVal StreamName As String) As Byte()
        ' Returns a stream's bytes by entry name, or Nothing when no stream entry matches; the
        ' first match wins. Streams under 4096 bytes live in short sectors, read from SSStream and
        ' chained through SSAT. Larger ones are read from the file and chained through SAT.
        Dim i, j As Integer
        For i = LBound(Directory) To UBound(Directory)
            If (Directory(i).EntryType = OleParser.SectorTypes.Directory_EntryType.STGTY_Stream) AndAlso Directory(i).EntryName = StreamName Then
                Exit For
            End If
        Next i
        If (i > UBound(Directory)) Then
            Return Nothing
        End If
        Dim shrtstrmFlg As Boolean
        shrtstrmFlg = Directory(i).StreamLength < 4096
        Dim SectorSize As Integer = IIf(shrtstrmFlg, StructLen(Of ShortSector)(), StructLen(Of NonSpecificSector)())
        Dim Container(SectorSize - 1) As Byte
        Dim CurrentContainerStart As Integer
        Dim nxtSector As Integer
        Dim mysector As New NonSpecificSector
        CurrentContainerStart = 0
        nxtSector = Directory(i).FirstSector
        ' Chains end on a negative id. The buffer gains one sector per step, so it always holds
        ' one spare sector until the final trim to StreamLength. Example: a stream of 2.5 sectors
        ' reads 3 sectors into room for 4, then is cut to its exact length.
        While nxtSector >= 0
            If shrtstrmFlg Then
                For j = 0 To SectorSize - 1
                    Container(CurrentContainerStart + j) = SSStream.ShortSector(nxtSector).SSByte(j)
                Next j
            Else
                ' Same layout as elsewhere: one sector-sized header block precedes sector 0.
                Seek((nxtSector + 1) * SectorSize + 1)
                GetStruct(mysector)
                For j = 0 To SectorSize - 1
                    Container(CurrentContainerStart + j) = mysector.SectorByte(j)
                Next j
            End If
            CurrentContainerStart = CurrentContainerStart + SectorSize
            ReDim Preserve Container(UBound(Container) + SectorSize)
            If shrtstrmFlg Then 'sector chain in SAT or SSAT as shortsectors
                nxtSector = SSAT(nxtSector)
            Else
                nxtSector = SAT(nxtSector)
            End If
        End While
        ReDim Preserve Container(Directory(i).StreamLength - 1)
        Return Container
    End Function

    Public Sub ExtractSAT()
        ' Builds SAT in two steps. First it collects the ids of every SAT sector: 109 from the
        ' header, then 127 per DIF sector, where the 128th entry links to the next DIF sector.
        ' Then it reads each of those sectors as 128 four-byte entries. This check rejects a DIF
        ' count whose entry total exceeds the file's byte length.
        If (((FileHeader.csectDif * 127) + 108) > (New FileInfo(sourceFilePath).Length)) Then
            Throw New ApplicationException("invalid sector allocation table")
        End If

        ' Room for every id the header and DIF sectors can list; it is trimmed to csectFAT below.
        Dim TempSAT(((FileHeader.csectDif * 127) + 108)) As Integer
        Dim SATEntries As Integer = 0
        ' Copies the 109 header entries 0..108. The loop leaves SATEntries at 109, the first slot
        ' for DIF-listed ids.
        For SATEntries = 0 To 108
            TempSAT(SATEntries) = FileHeader.sectFat(SATEntries)
        Next SATEntries

        Dim CurrentDifSector As Integer = FileHeader.sectDifStart

        Dim NextDifSectorloc As Integer
        Dim CurrentDifSectorstr As SectorOfDWords
        While (CurrentDifSector >= 0)
            Seek((CurrentDifSector + 1) * 512 + 1)
            GetStruct(CurrentDifSectorstr)
            For j = 0 To 126
                TempSAT(SATEntries + j) = CurrentDifSectorstr.DWord(j)
            Next j
            SATEntries = SATEntries + 127
            ' A DIF sector's last entry is the next DIF sector; a negative id ends the walk.
            CurrentDifSector = CurrentDifSectorstr.DWord(127)
        End While
        ' Only the first csectFAT ids name real SAT sectors.
        ReDim Preserve TempSAT(FileHeader.csectFAT - 1)

        Dim SectorLength As Integer = 512
        Dim SATentryLength As Integer = 128
        ' Each SAT sector covers 128 sectors. Example: csectFAT = 3 gives SAT entries 0 to 383.
        ReDim SAT(SATentryLength * (UBound(TempSAT) - LBound(TempSAT) + 1) - 1)

        Dim SatSectorndx As Integer = 0
        For NextDifSectorloc = LBound(TempSAT) To UBound(TempSAT)
            Seek((TempSAT(NextDifSectorloc) + 1) * SectorLength + 1) ' sats occupy a single sector
            GetStruct(CurrentDifSectorstr)
            For j = LBound(CurrentDifSectorstr.DWord) To UBound(CurrentDifSectorstr.DWord)
                SAT(SatSectorndx + j) = CurrentDifSectorstr.DWord(j)
            Next j
            SatSectorndx = SatSectorndx + SATentryLength
        Next NextDifSectorloc

    End Sub

    Public Sub ExtractSSAT()
        ' Builds SSAT from csectMiniFat sectors of 128 entries each. It starts at sectMiniFatStart
        ' and follows SAT, so ExtractSAT must run first.
        Dim SSATEntryLength As Integer = 512 '128 dwords
        Dim SSATentries As Integer = 128

        ReDim SSAT(SSATentries * FileHeader.csectMiniFat - 1)
        Dim CurrentSsatSectorstr As SectorOfDWords
        Dim SsatSectorndx As Integer = 0
        Dim CurrentSsatSector As Integer
        CurrentSsatSector = FileHeader.sectMiniFatStart
        While (CurrentSsatSector >= 0)
            Seek((CurrentSsatSector + 1) * SSATEntryLength + 1)
            GetStruct(CurrentSsatSectorstr)
            For j = LBound(CurrentSsatSectorstr.DWord) To UBound(CurrentSsatSectorstr.DWord)
                SSAT(SsatSectorndx + j) = CurrentSsatSectorstr.DWord(j)
            Next j
            SsatSectorndx = SsatSectorndx + SSATentries
            CurrentSsatSector = SAT(CurrentSsatSector)
        End While

    End Sub

    Public Sub ExtractDirectory()
        ' Walks directory sectors from sectDirStart through SAT and appends each entry of a kept
        ' type. Directory is reset first, so a second call rebuilds it, and it grows one entry at
        ' a time.
        Dim SectorLength As Integer = 512
        Dim Entriespersector As Integer = 4
        Dim i As Integer
        Dim CurrentDirectorySectorstr As DirectorySector
        Dim CurrentDirectorySector As Integer
        Directory = Nothing
        CurrentDirectorySector = FileHeader.sectDirStart
        While CurrentDirectorySector >= 0
            Seek((CurrentDirectorySector + 1) * SectorLength + 1)
            GetStruct(CurrentDirectorySectorstr)
            For i = LBound(CurrentDirectorySectorstr.DirectoryEntry) To UBound(CurrentDirectorySectorstr.DirectoryEntry)
                With CurrentDirectorySectorstr.DirectoryEntry(i)
                    Select Case .mse
                        Case OleParser.SectorTypes.Directory_EntryType.STGTY_Root, OleParser.SectorTypes.Directory_EntryType.STGTY_Storage, OleParser.SectorTypes.Directory_EntryType.STGTY_Stream

                        Case Else
                            Continue For
                    End Select
                    If Directory Is Nothing Then
                        ReDim Directory(0)
                    Else
                        ReDim Preserve Directory(UBound(Directory) + 1)
                    End If
                    Directory(UBound(Directory)).EntryName = Left(.ab, .cb - 2)
                    Directory(UBound(Directory)).EntryType = .mse
                    Directory(UBound(Directory)).LeftSibling = .sidLeftSib
                    Directory(UBound(Directory)).RightSibling = .sidRightSib
                    Directory(UBound(Directory)).RedOrBlack = .bflags
                    Directory(UBound(Directory)).RootChild = .sidChild
                    ' FirstSector and StreamLength feed ExtractStream. For the root entry they
                    ' describe the short-sector stream.
                    Directory(UBound(Directory)).FirstSector = .sectStart
                    Directory(UBound(Directory)).StreamLength = .ulSize
                End With
            Next i

            CurrentDirectorySector = SAT(CurrentDirectorySector)
        End While

    End Sub

    Public Sub ExtractShortSectorStream()
        ' Loads the whole short-sector stream. It starts at the first sector of Directory(0), the
        ' first kept entry, and follows SAT; each full sector is split into 8 short sectors
        ' appended in order, so short sector n lands at index n.
        Dim SectorLength As Integer = 512
        Dim Entriespersector As Integer = 8
        Dim i As Integer
        Dim CurrentShortSectorStr As SectorOfShortSectors
        Dim CurrentSector As Integer
        Dim shortStreamndx As Integer

        ReDim SSStream.ShortSector(Entriespersector - 1)
        shortStreamndx = 0
        CurrentSector = Directory(0).FirstSector
        While (CurrentSector >= 0)
            Seek((CurrentSector + 1) * SectorLength + 1)
            GetStruct(CurrentShortSectorStr)
            For i = LBound(CurrentShortSectorStr.ShortSector) To UBound(CurrentShortSectorStr.ShortSector)
                SSStream.ShortSector(shortStreamndx + i) = CurrentShortSectorStr.ShortSector(i)
            Next i
            shortStreamndx = shortStreamndx + Entriespersector
            ' Capacity runs 8 slots ahead of what is filled, so the array ends with 8 unused
            ' slots.
            ReDim Preserve SSStream.ShortSector(UBound(SSStream.ShortSector) + Entriespersector)
            CurrentSector = SAT(CurrentSector)
        End While
    End Sub

    Private Sub ExtractdirData(ByVal Stream() As Byte)
        ' Runs the dir parsers in order (information, references, modules), each continuing from
        ' the shared ndx. A finished parser raises ProjectRecordSeries by one, which selects the
        ' next case. The loop stops at the terminator or at any unhandled value.
        Dim ndx As Integer
        ProjectRecordSeries = RecordSeries.RecordSeries_PROJECTINFORMATION
        ndx = 0
        Do
            Select Case ProjectRecordSeries
                Case RecordSeries.RecordSeries_PROJECTINFORMATION
                    ExtractInformation(Stream, ndx)
                Case RecordSeries.RecordSeries_PROJECTREFERENCES
                    References = Nothing
                    ExtractReferences(Stream, ndx)
                Case RecordSeries.RecordSeries_PROJECTMODULES
                    Modules = Nothing
                    ExtractModules(Stream, ndx)
                Case RecordSeries.RecordSeries_TERMINATOR
                    Exit Do
                Case Else
                    Exit Do
            End Select
        Loop
    End Sub

    Private Sub ExtractInformation(ByRef Stream() As Byte, ByRef ndx As Integer)
        ' Reads the project records in their fixed order. Each record is a 2-byte id and a 4-byte
        ' size, with data at ndx + 6. Len is 4 for an Integer and 2 for a Short, so fixed records
        ' advance 10 or 8. Example: SysKind at ndx 0 is read from bytes 6-9 and leaves ndx at 10.
        ' The code page is read before any code-page string, since GetString depends on it.
        Dim Unicode As Boolean
        'PROJECTSYSKIND
        Project.SysKind = GetInt32(Stream, ndx + 6)
        ndx = ndx + 6 + Len(Project.SysKind)
        'PROJECTCOMPATVERSION, optional
        If GetInt16(Stream, ndx) = &H4A Then ndx = ndx + 6 + GetInt32(Stream, ndx + 2)
        'PROJECTLCID
        Project.Lcid = GetInt32(Stream, ndx + 6)
        ndx = ndx + 6 + Len(Project.Lcid)
        'PROJECTLCIDINVOKE
        Project.LcidInvoke = GetInt32(Stream, ndx + 6)
        ndx = ndx + 6 + Len(Project.LcidInvoke)
        'CODEPAGE
        Project.Codepage = GetInt16(Stream, ndx + 6)
        ndx = ndx + 6 + Len(Project.Codepage)
        'Name
        Unicode = False
        ' The name uses the code page. The next record is then skipped unread, and the Unicode
        ' description part is read with its own 2-byte marker and 4-byte size serving as a record
        ' header.
        Project.Name = GetString(Stream, ndx + 6, GetInt32(Stream, ndx + 2), Unicode)
        ndx = ndx + 6 + GetInt32(Stream, ndx + 2)
        ndx = ndx + 6 + GetInt32(Stream, ndx + 2)
        'Description
        Unicode = True
        Project.Description = GetString(Stream, ndx + 6, GetInt32(Stream, ndx + 2), Unicode)
        ' The advance is the decoded length times 2, matching two bytes per UTF-16 character.
        ndx = ndx + 6 + Len(Project.Description) * 2
        'HelpFile 1
        Unicode = False
        Project.HelpFilePath = GetString(Stream, ndx + 6, GetInt32(Stream, ndx + 2), Unicode)
        ndx = ndx + 6 + GetInt32(Stream, ndx + 2)
        'HelpFile 2
        ndx = ndx + 6 + GetInt32(Stream, ndx + 2)
        'HelpContext
        Project.HelpContext = GetInt32(Stream, ndx + 6)
        ndx = ndx + 6 + Len(Project.HelpContext)
        'LibFlags
        Project.LibFlags = GetInt32(Stream, ndx + 6)
        ndx = ndx + 6 + Len(Project.LibFlags)
        'Version Major and Minor
        Project.VersionMajor = GetInt32(Stream, ndx + 6)
        ' The version record's size field goes unused: the major version is 4 bytes at ndx + 6,
        ' the minor is 2 bytes at ndx + 10, and ndx then moves 12.
        Project.VersionMinor = GetInt16(Stream, ndx + 6 + Len(Project.VersionMajor))
        ndx = ndx + 6 + Len(Project.VersionMajor) + Len(Project.VersionMinor)
        'Constants
        Unicode = True
        ' The code-page constants are skipped and only the Unicode form is kept.
        ndx = ndx + 6 + GetInt32(Stream, ndx + 2)
        Project.Constants = GetString(Stream, ndx + 6, GetInt32(Stream, ndx + 2), Unicode)
        ndx = ndx + 6 + Len(Project.Constants) * 2
        ' Hands the dispatcher in ExtractdirData on to the reference records.
        ProjectRecordSeries = ProjectRecordSeries + 1
    End Sub

    Public Sub ExtractReferences(ByRef Stream() As Byte, ByRef ndx As Integer)
        'Reference record
        Dim RecordId As Short
        ' Reads reference records until an unknown id appears. The 6-byte header is consumed first
        ' and ndx then moves by the record size, so fields after the parts read are skipped.
        ' Additional is True between a control's original and extended records; in that span a
        ' name record opens no slot and the Unicode name goes to Control.ExtendedName.
        Dim Recordlen As Integer
        Dim Additional As Boolean
        Dim Recordlen2 As Integer

        Do 'As to do more than one reference
            RecordId = GetInt16(Stream, ndx)
            Recordlen = GetInt32(Stream, ndx + 2)
            ndx = ndx + 6
            Select Case RecordId
                Case RecordType.REFERENCENAME
                    If Not Additional Then
                        If References Is Nothing Then
                            ' The first reference makes slots 0 and 1 and fills 1; later ones add
                            ' one slot each. The code-page name is not kept; its Unicode partner,
                            ' read as the next record, fills Name.
                            ReDim References(1)
                        Else
                            ReDim Preserve References(UBound(References) + 1)
                        End If
                    End If
                Case RecordType.REFERENCENAMEUNICODE
                    If Not Additional Then
                        References(UBound(References)) = New ProjectReferences
                        References(UBound(References)).Name = GetString(Stream, ndx, Recordlen, True)
                    Else
                        References(UBound(References)).Control.ExtendedName = GetString(Stream, ndx, Recordlen, True)
                    End If
                Case RecordType.REFERENCEREGISTERED
                    With References(UBound(References))
                        .Type = RecordType.REFERENCEREGISTERED
                        ' Data is a 4-byte length followed by the LibId string; the trailing
                        ' reserved bytes are passed over by Recordlen.
                        StoreLibid(.Registered.LibId, GetString(Stream, ndx + 4, GetInt32(Stream, ndx), False), LibIdType.LibidTypeOrdinary)
                    End With
                Case RecordType.REFERENCEPROJECT
                    With References(UBound(References))
                        .Type = RecordType.REFERENCEPROJECT
                        .Project = New ProjectReference()
                        StoreProjectReference(.Project, Stream, ndx)
                    End With
                Case RecordType.REFERENCEORIGINAL 'control
                    With References(UBound(References))
                        .Type = RecordType.REFERENCECONTROL
                        StoreLibid(.Control.LibId(0), GetString(Stream, ndx, Recordlen, False), LibIdType.LibidTypeOrdinary)
                    End With
                    Additional = True
                Case RecordType.REFERENCECONTROL 'Twiddled
                    Recordlen2 = GetInt32(Stream, ndx)
                    StoreLibid(References(UBound(References)).Control.LibId(1), GetString(Stream, ndx + 4, Recordlen2, False), LibIdType.LibidTypeTwiddled)
                Case RecordType.REFERENCEEXTENDED
                    Recordlen2 = GetInt32(Stream, ndx)
                    With References(UBound(References)).Control
                        StoreLibid(.LibId(2), GetString(Stream, ndx + 4, Recordlen2, False), LibIdType.LibidTypeExtended)
                        ' OriginalTypeLib follows the extended LibId plus 6 more bytes; Cookie is
                        ' the record's final 4 bytes.
                        .OriginalTypeLib = GetGUID(Stream, ndx + 4 + Recordlen2 + 6)
                        .OriginalTypeLibString = GUIDtoString(.OriginalTypeLib)
                        .Cookie = GetInt32(Stream, ndx + Recordlen - 4)
                    End With
                    Additional = False
                ' An unknown id ends the reference run. ndx winds back over the header just read
                ' and Recordlen is zeroed, so the module parser reads the same record.
                Case Else
                    ProjectRecordSeries = ProjectRecordSeries + 1
                    ndx = ndx - 6
                    Recordlen = 0
            End Select
            ndx = ndx + Recordlen
        Loop While ProjectRecordSeries = RecordSeries.RecordSeries_PROJECTREFERENCES

    End Sub

    Public Sub ExtractModules(ByRef Stream() As Byte, ByRef ndx As Integer)
        ' Reads module records until an unknown id appears, using the same header, advance and
        ' hand-back rules as ExtractReferences. Each name record starts the next module, so the
        ' count record must come first to size Modules. For the name, stream name and doc string,
        ' the code-page form is stored only into an empty field, while the Unicode form always
        ' replaces it.
        Dim RecordId As Short
        Dim Recordlen As Integer
        Dim CurrentModule As Integer
        Do
            RecordId = GetInt16(Stream, ndx)
            Recordlen = GetInt32(Stream, ndx + 2)
            ndx = ndx + 6
            Select Case RecordId
                Case RecordType.MODULESCOUNT 'PROJECTMODULES
                    'Module header
                    ReDim Modules(GetInt16(Stream, ndx))
                Case RecordType.PROJECTCOOKIE
                    'Abort
                Case RecordType.MODULENAME
                    CurrentModule = CurrentModule + 1
                    If String.IsNullOrWhiteSpace(Modules(CurrentModule).Name) Then
                        Modules(CurrentModule).Name = GetString(Stream, ndx, Recordlen, False)
                    End If
                Case RecordType.MODULENAMEUNICODE
                    Modules(CurrentModule).Name = GetString(Stream, ndx, Recordlen, True)
                Case RecordType.MODULESTREAMNAME
                    If String.IsNullOrWhiteSpace(Modules(CurrentModule).StreamName) Then
                        Modules(CurrentModule).StreamName = GetString(Stream, ndx, Recordlen, False)
                    End If
                Case RecordType.MODULESTREAMNAMEUNICODE
                    Modules(CurrentModule).StreamName = GetString(Stream, ndx, Recordlen, True)
                Case RecordType.MODULEDOCSTRING
                    If String.IsNullOrWhiteSpace(Modules(CurrentModule).Description) Then
                        Modules(CurrentModule).Description = GetString(Stream, ndx, Recordlen, False)
                    End If
                Case RecordType.MODULEDOCSTRINGUNICODE
                    Modules(CurrentModule).Description = GetString(Stream, ndx, Recordlen, True)
                ' Start of the compressed source inside the module stream; GetOutputFiles drops
                ' the bytes before it.
                Case RecordType.MODULEOFFSET
                    Modules(CurrentModule).Offset = GetInt32(Stream, ndx)
                Case RecordType.MODULEHELPCONTEXT
                    Modules(CurrentModule).HelpContext = GetInt32(Stream, ndx)
                Case RecordType.MODULECOOKIE
                    'Do nothing
                Case RecordType.MODULETYPEMODULERECORD 'MODULETYPEPROCEDURAL
                    Modules(CurrentModule).Type = ModuleType.ModuleTypeModule
                Case RecordType.MODULETYPECLASSMODULERECORD 'MODULETYPEDOCUMENT
                    Modules(CurrentModule).Type = ModuleType.ModuleTypeClassModule
                Case RecordType.MODULEREADONLY
                    Modules(CurrentModule).ReadOnly = True
                Case RecordType.MODULEPRIVATE
                    Modules(CurrentModule).Private = True
                Case RecordType.MODULETERMINATOR
                    'Module complete, do nothing
                Case Else
                    ProjectRecordSeries = ProjectRecordSeries + 1
                    ndx = ndx - 6
                    Recordlen = 0
            End Select
            ndx = ndx + Recordlen
        Loop While ProjectRecordSeries = RecordSeries.RecordSeries_PROJECTMODULES
    End Sub
    Private Sub StoreLibid(ByRef LibId As LibId, ByRef LibIdString As String, ByVal LibIdType As LibIdType)
        ' Splits a LibId on "#" into five parts. Example: "*\G{guid}#2.0#0#C:\lib.tlb#Lib" gives
        ' Kind = AscW("G"), GUIDString "{guid}", versions "2" and "0", Lcid "0", Path "C:\lib.tlb"
        ' and RegName "Lib". Fewer than five parts, or a version with no ".", raises
        ' IndexOutOfRangeException.
        Dim LibIdArr() As String
        LibIdArr = Split(LibIdString, "#")
        ' LibIdkind - string, but looks like it defines reference type - type library, e.g. OLE, ActiveX or else
        LibId.Type = LibIdType
        LibId.Kind = AscW(Mid(LibIdArr(0), 3, 1))

        'LibIdGUID - string, contains external GUID for current type library. GUID is used to find type library keys in Windows registry.
        LibId.GUIDString = Mid(LibIdArr(0), 4)
        LibId.MajorVersion = Split(LibIdArr(1), ".")(0)
        LibId.MinorVersion = Split(LibIdArr(1), ".")(1)
        LibId.Lcid = LibIdArr(2)
        LibId.Path = LibIdArr(3)
        LibId.RegName = LibIdArr(4)
    End Sub

    Private Sub StoreProjectReference(ByRef Project As ProjectReference, ByRef Stream() As Byte, ByVal Streamndx As Integer)
        ' Streamndx points at the record data: a 4-byte length and an absolute LibId, then a
        ' relative LibId in the same form, then a 4-byte major and a 2-byte minor version. In each
        ' LibId the kind byte sits at offset 6 and the path follows at offset 7 for length - 3
        ' bytes. Example: a 12-byte LibId yields a 9-byte path. Streamndx is ByVal, so the
        ' caller's position is untouched.
        Dim LibIdLen As Integer
        LibIdLen = GetInt32(Stream, Streamndx)

        With Project.ProjectLibId(0)
            .Type = LibIdType.LibidTypeProjectAbsolute
            .Kind = Stream(Streamndx + 6)
            .Path = GetString(Stream, Streamndx + 7, LibIdLen - 3, False)
        End With

        Streamndx = Streamndx + 4 + LibIdLen

        LibIdLen = GetInt32(Stream, Streamndx)

        With Project.ProjectLibId(1)
            .Type = LibIdType.LibidTypeProjectRelative
            .Kind = Stream(Streamndx + 6)
            .Path = GetString(Stream, Streamndx + 7, LibIdLen - 3, False)
        End With

        Streamndx = Streamndx + LibIdLen + 4

        'VER_MAJOR 4
        Project.MajorVersion = GetInt32(Stream, Streamndx)
        'VER_MINOR 2
        Project.MinorVersion = GetInt16(Stream, Streamndx + 4)
    End Sub

    Private Function GetGUID(ByRef Stream() As Byte, ByVal Streamndx As Integer) As GUID
        ' Reads 16 bytes as a GUID: the first three fields little-endian through GetInt32 and
        ' GetInt16, the last 8 bytes in stream order.
        Dim Output As New GUID
        With Output
            .Data1 = GetInt32(Stream, Streamndx)
            .Data2 = GetInt16(Stream, Streamndx + 4)
            .Data3 = GetInt16(Stream, Streamndx + 6)
            Dim i As Integer
            For i = 0 To 7
                .Data4(i) = Stream(Streamndx + 8 + i)
            Next
        End With
        Return Output
    End Function
    Private Function GUIDtoString(ByRef GUID As GUID) As String
        Dim i As Integer
        With GUID
            ' Formats as {8-4-4-4-12} hex digits. Hex of a negative field already gives full
            ' width, and Right pads short ones: Data1 = &H1A gives "0000001A". The dash after
            ' Data4(1) splits the last 8 bytes into 2 and 6.
            GUIDtoString = "{" & Right("00000000" & Hex(.Data1), 8) & "-"
            GUIDtoString = GUIDtoString & Right("0000" & Hex(.Data2), 4) & "-"
            GUIDtoString = GUIDtoString & Right("0000" & Hex(.Data3), 4) & "-"
            For i = 0 To 7
                GUIDtoString = GUIDtoString & Right("00" & Hex(.Data4(i)), 2)
                If i = 1 Then GUIDtoString = GUIDtoString & "-"
            Next i
        End With
        GUIDtoString = GUIDtoString & "}"
    End Function
    'binary->int operations
    Private Function GetInt16(ByRef Stream() As Byte, ByVal ndx As Integer) As Short
        ' Little-endian signed 16-bit. (high >= 128) is True = -1 in VB, so a set sign bit
        ' subtracts 32768. Example: bytes FE FF give 254 + 127 * 256 - 32768 = -2.
        GetInt16 = Stream(ndx) + (Stream(ndx + 1) Mod 128) * 256 + (Stream(ndx + 1) >= 128) * 32768
    End Function

    Private Function GetInt32(ByRef Stream() As Byte, ByVal ndx As Integer) As Integer
        ' Little-endian signed 32-bit, built with only the top byte's low 7 bits. A set sign bit
        ' subtracts 2^31 in two halves so no step leaves the Integer range. Example: FF FF FF FF
        ' gives 2147483647 - 2147483648 = -1. Chain end markers therefore come out negative, which
        ' the sector walks test for.
        GetInt32 = Stream(ndx) + Stream(ndx + 1) * 256 + Stream(ndx + 2) * 65536 + (Stream(ndx + 3) Mod 128) * 16777216
        If Stream(ndx + 3) >= 128 Then
            GetInt32 = (GetInt32 - 1073741824) - 1073741824
        End If
    End Function

    Private Function GetString(ByRef Stream() As Byte, ByVal ndx As Integer, ByVal size As Integer, ByVal Unicode As Boolean) As String
        Dim StringOT() As Byte
        ' Copies size bytes from ndx and decodes them as UTF-16 little-endian or with
        ' Project.Codepage; size 0 gives an empty string. ndx is ByVal, so using it as the loop
        ' counter leaves the caller's value alone.
        ReDim StringOT(size - 1)
        Dim Start As Integer
        Dim encoding As Encoding = IIf(Unicode, New System.Text.UnicodeEncoding(), System.Text.Encoding.GetEncoding(Project.Codepage)) 'encoding based on string type
        Start = ndx
        For ndx = Start To Start + size - 1
            StringOT(ndx - Start) = Stream(ndx)
        Next
        GetString = encoding.GetString(StringOT)
    End Function
    '''end of OLEFile operations

    Public Function CreateFile(ByVal fileType As ModuleType, ByVal name As String, ByVal FileName As String, ByVal code As String) As SourceFile
        Dim f As SourceFile

        ' Class module types become Vb6Class and procedural ones Vb6Module, each built from the
        ' decoded source. Any other type throws NotImplementedException, which ends
        ' GetOutputFiles.
        Select Case fileType
            Case ModuleType.ModuleTypeClassModule
                f = New Vb6Class(code)
            Case ModuleType.ModuleTypeModule
                f = New Vb6Module(code)
            Case Else
                Throw New NotImplementedException
        End Select

        f.Name = name
        f.FileName = FileName

        Return f
    End Function


End Class
