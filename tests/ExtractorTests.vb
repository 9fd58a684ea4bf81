Imports System.Security.Cryptography
Imports System.Text
Imports ICSharpCode.SharpZipLib.Zip
Imports VbaExtractor.OleParser
Imports VbaExtractor.Types
Imports Xunit

''' <summary>
''' Runs Extractor on files in the samples folder and checks both the files it returns and the
''' messages it raises.
''' </summary>
Public Class ExtractorTests
    ''' <summary>
    ''' Friend so that FormTests can point the window at the same sample files.
    ''' </summary>
    Friend Shared ReadOnly Samples As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "samples")

    ''' <summary>
    ''' This matches the header that Vb6Class.Code puts before the source, so an expected class text
    ''' is this header followed by the expected file.
    ''' </summary>
    Private Const ClassHeader As String = "VERSION 1.0 CLASS" & vbCrLf & "BEGIN" & vbCrLf & "  MultiUse = -1  'True" & vbCrLf & "END" & vbCrLf

    ''' <summary>
    ''' BigModule spans several compressed chunks; its 31544 bytes are checked by the digest of the
    ''' expected text that ../shared/make-vba-samples writes.
    ''' </summary>
    Private Const BigModuleSha256 As String = "4cf7b5184259aeea86156dbd27b6f96f216856be56e52abb6011b31253242c88"

    ''' <summary>
    ''' With no list passed, the ?. in the handler drops every message.
    ''' </summary>
    Private Shared Function Extract(ByVal sampleName As String, Optional ByVal messages As List(Of String) = Nothing) As List(Of Vb6File)
        Dim parser As New Extractor(Path.Combine(Samples, sampleName))
        AddHandler parser.Message, Sub(o, args) messages?.Add(args.Message)
        Return parser.Execute()
    End Function

    ''' <summary>
    ''' Checks each written file of a sample: the project, PublicClass and every module, with its code.
    ''' Each entry is FileName + FileExtension and the code.
    ''' </summary>
    Friend Shared Sub AssertSampleFiles(ByVal files As IDictionary(Of String, String))
        ' The keys are sorted so the check does not depend on the order in which Execute returns
        ' the files, and exactly these six files must be present.
        Assert.Equal({"BigModule.bas", "Class1.cls", "Module1.bas", "PublicClass.cls", "ThisWorkbook.cls", "VBAProject.vbp"}, files.Keys.OrderBy(Function(name) name))
        Assert.Equal(ReadExpected("Module1"), files("Module1.bas"))
        Assert.Equal(ClassHeader & ReadExpected("Class1"), files("Class1.cls"))
        Assert.Equal(ClassHeader & ReadExpected("ThisWorkbook"), files("ThisWorkbook.cls"))
        ' PublicClass is checked only by its header and its VB_Name line.
        Assert.StartsWith(ClassHeader & "Attribute VB_Name = ""PublicClass""" & vbCrLf, files("PublicClass.cls"))
        Using sha = SHA256.Create()
            ' The code is hashed as ASCII bytes, and the hash is turned into lowercase hex without
            ' dashes so that it can be compared with BigModuleSha256.
            Dim digest = sha.ComputeHash(Encoding.ASCII.GetBytes(files("BigModule.bas")))
            Assert.Equal(BigModuleSha256, BitConverter.ToString(digest).Replace("-", "").ToLower)
        End Using
    End Sub

    Private Shared Function ReadExpected(ByVal moduleName As String) As String
        Return File.ReadAllText(Path.Combine(Samples, "expected", moduleName & ".txt"))
    End Function

    Private Shared Function ByFileName(ByVal files As List(Of Vb6File)) As IDictionary(Of String, String)
        ' ToDictionary throws on duplicate keys, so two outputs that share a FileName and
        ' FileExtension fail the test here.
        Return files.ToDictionary(Function(f) f.FileName & f.FileExtension, Function(f) f.Code)
    End Function

    <Theory>
    <InlineData("sample.bin")>
    <InlineData("sample.xls")>
    Public Sub CompoundFileGivesProjectAndEveryModule(ByVal sampleName As String)
        Dim messages As New List(Of String)

        AssertSampleFiles(ByFileName(Extract(sampleName, messages)))

        ' The messages must arrive in exactly this order, with no others.
        Assert.Equal({"Starting..", "Parsing Ole File..", "Parsing VBA contents..", "Creating output types..", "Done"}, messages)
    End Sub

    <Fact>
    Public Sub ZippedDocumentGivesTheModulesOfItsVbaProject()
        ' The zipped document must give the same six files with the same code as the compound
        ' samples.
        AssertSampleFiles(ByFileName(Extract("sample.docm")))
    End Sub

    <Theory>
    <InlineData("sample.bin", "")>
    <InlineData("sample.xls", "Reference=*\G{00020813-0000-0000-C000-000000000046}#1.7#0##Microsoft Excel 14.0 Object Library" & vbCrLf)>
    <InlineData("sample.docm", "Reference=*\G{00020905-0000-0000-C000-000000000046}#8.5#0##Microsoft Word 14.0 Object Library" & vbCrLf)>
    Public Sub ProjectFileListsReferencesAndSourceFiles(ByVal sampleName As String, ByVal hostReference As String)
        ' Single fails unless exactly one project file is returned.
        Dim project = Extract(sampleName).OfType(Of Vb6ProjectFile).Single

        ' The attributes come first, then the references, then the source files in the order the
        ' extractor added them, which is not sorted. The sample.bin case has no host reference, so
        ' its hostReference is an empty string.
        Assert.Equal("Type=OleDll" & vbCrLf &
                     "Startup=(None)" & vbCrLf &
                     "Reference=*\G{00020430-0000-0000-C000-000000000046}#2.0#0#C:\Windows\System32\stdole2.tlb#OLE Automation" & vbCrLf &
                     "Reference=*\G{2DF8D04C-5BFA-101B-BDE5-00AA0044DE52}#2.0#0#C:\Program Files\Common Files\Microsoft Shared\OFFICE14\MSO.DLL#Microsoft Office 14.0 Object Library" & vbCrLf &
                     hostReference &
                     "Class=PublicClass; PublicClass.cls" & vbCrLf &
                     "Module=Module1; Module1.bas" & vbCrLf &
                     "Class=Class1; Class1.cls" & vbCrLf &
                     "Class=ThisWorkbook; ThisWorkbook.cls" & vbCrLf &
                     "Module=BigModule; BigModule.bas" & vbCrLf &
                     "Name=""VBAProject""" & vbCrLf, project.Code)
    End Sub

    ''' <summary>
    ''' sample-cp932.bin: the project name, help path and module text are in code page 932, the dir
    ''' stream has the optional compatibility version record, and the module has only the code page
    ''' name record, not the Unicode one.
    ''' </summary>
    <Fact>
    Public Sub DirRecordsAndModulesAreReadInTheProjectCodePage()
        Dim files = ByFileName(Extract("sample-cp932.bin"))

        ' The ordinal comparer sorts by character code, not by culture. The project file takes its
        ' name from the project name read in code page 932.
        Assert.Equal({"Module1.bas", "PublicClass.cls", "売上集計.vbp"}, files.Keys.OrderBy(Function(name) name, StringComparer.Ordinal))
        Assert.Equal("Attribute VB_Name = ""Module1""" & vbCrLf & "Option Explicit" & vbCrLf & vbCrLf & "Public Sub Greet()" & vbCrLf &
                     "    MsgBox ""こんにちは、世界""" & vbCrLf & "End Sub" & vbCrLf, files("Module1.bas"))
        Assert.EndsWith("Module=Module1; Module1.bas" & vbCrLf & "Name=""売上集計""" & vbCrLf, files("売上集計.vbp"))
    End Sub

    <Fact>
    Public Sub SourcesThatCannotBeReadAreRefused()
        ' Each run writes its files into a new, randomly named folder under the temp path.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim noVbaProject = Path.Combine(folder, "plain.xlsx")
        ' This zip has only a workbook part and no vbaProject.bin, so it can be used to check the
        ' missing-part error.
        Using zip As New ZipOutputStream(File.Create(noVbaProject))
            zip.PutNextEntry(New ZipEntry("xl/workbook.xml"))
            zip.Write({60, 97, 47, 62}, 0, 4)
        End Using
        Dim notCompound = Path.Combine(folder, "notes.doc")
        File.WriteAllText(notCompound, "This is a plain text file, not a compound file.")

        Assert.Throws(Of FileNotFoundException)(Function() New Extractor(Path.Combine(folder, "missing.xls")).Execute())
        Dim unsupported = Path.ChangeExtension(notCompound, ".txt")
        File.Copy(notCompound, unsupported)
        ' The same content that is refused here with NotSupportedException gives an
        ' ApplicationException under the .doc name below, so the file extension alone chooses
        ' between these two errors.
        Assert.Throws(Of NotSupportedException)(Function() New Extractor(unsupported).Execute())
        ' The refused source is closed again.
        File.Open(unsupported, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        ' The message must name the part that could not be found.
        Dim missingPart = Assert.Throws(Of ApplicationException)(Function() New Extractor(noVbaProject).Execute())
        Assert.Contains("vbaProject.bin", missingPart.Message)
        Dim invalid = Assert.Throws(Of ApplicationException)(Function() New Extractor(notCompound).Execute())
        Assert.Contains("Not a valid structured storage file", invalid.Message)
    End Sub
End Class
