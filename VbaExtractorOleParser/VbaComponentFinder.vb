Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Public Class VbaComponentFinder
    Implements IDisposable

    ''' <summary>
    ''' Streams owned by this object and closed on Dispose. The stream handed out is among them, so
    ''' callers must not use it after disposal.
    ''' </summary>
    Private disposables As List(Of IDisposable)
    Private stream As Stream
    Private sourceFile As String

    Private isDisposed As Boolean

    Public Sub New(ByVal SourceFile As String)
        Me.sourceFile = SourceFile
        disposables = New List(Of IDisposable)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If isDisposed = False Then
            If disposing Then
                For Each d In disposables
                    d.Dispose()
                Next
                disposables.Clear()
            End If
        End If

        isDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ReadOnly Property VbaFileStream() As Stream
        Get
            If isDisposed Then
                Throw New ObjectDisposedException("stream")
            End If

            ' Opened only on first read; later reads return the same stream, whose position
            ' carries over between callers.
            If stream Is Nothing Then
                stream = GetVbaFileStream(sourceFile)
            End If

            Return stream
        End Get
    End Property

    Private Function GetVbaFileStream(ByVal SourceFile As String) As Stream
        Dim SourceFileInfo As New FileInfo(SourceFile)

        If Not SourceFileInfo.Exists Then
            Throw New FileNotFoundException("No such source file", SourceFile)
        End If

        Dim FileStream As Stream = File.Open(SourceFile, FileMode.Open, FileAccess.Read, FileShare.Read)
        disposables.Add(FileStream)

        ' Extensions are compared lowercased, so '.XLSM' matches. Any other extension, including
        ' none, is rejected after the file has already been opened.
        Select Case SourceFileInfo.Extension.ToLower
            Case ".bin", ".xls", ".doc"
                'This is not zipped, so just this Stream is ready to parse
                Return FileStream
            Case ".xlsm", ".docm", ".xlsx", ".xlsb"
                'For these, we need to find vbaProject.bin in the ZIP.  It will then be an ordinary stream.
                Return FindComponentInZipFile(FileStream, "vbaProject.bin")
            Case Else
                Throw New NotSupportedException(String.Format("File type '{0}' is not supported by the extractor process", SourceFileInfo.Extension))
        End Select
    End Function

    Private Function FindComponentInZipFile(ByVal FileStream As Stream, ByVal ComponentFileName As String) As Stream
        ' ZipInputStream reads entries one after another from the file stream, so the archive is
        ' scanned forward only.
        Dim ZipStream As New ZipInputStream(FileStream)
        Dim VbaProjectStream As New MemoryStream
        disposables.Add(VbaProjectStream)
        disposables.Add(ZipStream)

        Dim ZipEntry As ZipEntry = Nothing
        Try
            ' Any failure reading the first entry is reported as an unzippable workbook; failures
            ' on later entries propagate unchanged.
            ZipEntry = ZipStream.GetNextEntry
        Catch Ex As Exception
            Throw New ApplicationException("Cannot unzip Workbook  - this occurs if the workbook is protected on save")
        End Try

        While ZipEntry IsNot Nothing
            Dim ZipEntryParts As String() = ZipEntry.Name.Split("/"c)
            ' Only the last path segment is compared, ignoring case, so 'xl/vbaProject.bin'
            ' matches. The first match wins.
            If ZipEntryParts(UBound(ZipEntryParts)).ToLower = ComponentFileName.ToLower Then
                Dim ReadBuffer(4096) As Byte
                Dim ReadCount As Integer

                ' Copies the entry in chunks until Read returns 0; the final zero-count write adds
                ' nothing.
                Do
                    ReadCount = ZipStream.Read(ReadBuffer, 0, ReadBuffer.Length)
                    VbaProjectStream.Write(ReadBuffer, 0, ReadCount)
                Loop While ReadCount > 0

                VbaProjectStream.Seek(0, SeekOrigin.Begin)

                Exit While

            End If

            ZipStream.CloseEntry()
            ZipEntry = ZipStream.GetNextEntry
        End While

        ' An empty result covers both a missing entry and a matching entry that holds no bytes.
        If VbaProjectStream.Length = 0 Then
            Throw New ApplicationException(String.Format("Could not find component '{0}' ", ComponentFileName))
        End If

        Return VbaProjectStream
    End Function

End Class
