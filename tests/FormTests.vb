Imports VbaExtractor.UI
Imports Xunit

''' <summary>
''' Drives the program's window through its own controls; needs a display (Xvfb in CI).
''' </summary>
Public Class FormTests

    <Fact>
    Public Sub ExtractWritesEveryOutputFileIntoTheDestination()
        Dim parent = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim destination = Path.Combine(parent, "project")

        Using form As New frmMain
            form.Show()
            form.Controls("txtSourceFile").Text = Path.Combine(ExtractorTests.Samples, "sample.xls")
            ' Typed as a user would: the existing parent is saved first, then the missing folder follows.
            form.Controls("txtDestinationFolder").Text = parent
            form.Controls("txtDestinationFolder").Text = destination
            CType(form.Controls("btnExecute"), Button).PerformClick()

            ExtractorTests.AssertSampleFiles(Directory.GetFiles(destination).ToDictionary(
                Function(f) Path.GetFileName(f), Function(f) File.ReadAllText(f)))
            Dim log = form.Controls("txtDebug").Text
            Assert.StartsWith("Starting..", log)
            Assert.Contains("Done" & vbCrLf & "Writing file " & Path.Combine(destination, "VBAProject.vbp") & vbCrLf, log)
            Assert.EndsWith("Writing file " & Path.Combine(destination, "BigModule.bas") & vbCrLf, log)
        End Using
    End Sub

    <Fact>
    Public Sub ExtractNeedsAnExistingSourceAndASavedDestination()
        Using form As New frmMain
            form.Show()
            Dim execute = form.Controls("btnExecute")
            form.Controls("txtDestinationFolder").Text = Path.GetTempPath()

            form.Controls("txtSourceFile").Text = Path.Combine(ExtractorTests.Samples, "missing.xls")
            Assert.False(execute.Enabled)

            form.Controls("txtSourceFile").Text = Path.Combine(ExtractorTests.Samples, "sample.xls")
            Assert.True(execute.Enabled)

            ' A destination that does not exist leaves the saved one in place.
            form.Controls("txtDestinationFolder").Text = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "missing")
            Assert.True(execute.Enabled)
        End Using
    End Sub
End Class
