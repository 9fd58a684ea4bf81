' Drives a window that takes a source file and a destination folder, runs an Extractor on the file
' and writes each returned Vb6File into the folder. The two paths are restored from My.Settings on
' load, and every change to either text box goes through TryEnableExecuteButton. That method saves
' the paths to settings only when they exist on disk, and enables Execute only when both saved
' values are non-empty. Execution relays the parser's Message events into the debug box, and it
' skips any output whose combined path would fall outside the destination folder.
Imports System.IO
Imports VbaExtractor.OleParser
Imports VbaExtractor.Types

Public Class frmMain
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        txtDebug.Text = My.Settings.CopyrightText

        ' If restoring the saved paths or pointing the dialogs at them throws, the error is
        ' ignored. The form still opens with whatever the fields hold.
        Try
            txtSourceFile.Text = My.Settings.SourceFile
            txtDestinationFolder.Text = My.Settings.DestinationFolder

            destinationFolderDialogue.SelectedPath = txtDestinationFolder.Text
            sourceFileDialogue.InitialDirectory = Path.GetDirectoryName(txtSourceFile.Text)
        Catch
        End Try

        ' Called here as well as from TextChanged, because the restored text may equal the current
        ' text and then no TextChanged event fires.
        TryEnableExecuteButton()
    End Sub

    Private Sub btnChangeSource_Click(sender As System.Object, e As System.EventArgs) Handles btnChangeSource.Click
        If sourceFileDialogue.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtSourceFile.Text = sourceFileDialogue.FileName
        End If
    End Sub

    Private Sub btnChangeDestination_Click(sender As System.Object, e As System.EventArgs) Handles btnChangeDestination.Click
        If destinationFolderDialogue.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtDestinationFolder.Text = destinationFolderDialogue.SelectedPath
        End If
    End Sub

    Private Sub txtSourceFile_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtSourceFile.TextChanged
        TryEnableExecuteButton()
    End Sub

    Private Sub txtDestinationFolder_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtDestinationFolder.TextChanged
        TryEnableExecuteButton()
    End Sub

    Private Sub TryEnableExecuteButton()
        Dim sourceFile As String = txtSourceFile.Text
        Dim destinationFolder As String = txtDestinationFolder.Text

        If sourceFile <> "" And File.Exists(sourceFile) Then
            My.Settings.SourceFile = sourceFile
        Else
            My.Settings.SourceFile = ""
        End If

        ' A typed folder that does not exist leaves the previously saved folder in place, so the
        ' button can stay enabled; execution creates the folder.
        If destinationFolder <> "" Then
            If Directory.Exists(destinationFolder) Then
                My.Settings.DestinationFolder = destinationFolder
            End If
        End If

        ' Starts disabled on each check, so only both saved settings being non-empty turns the
        ' button back on.
        btnExecute.Enabled = False

        If Len(My.Settings.DestinationFolder) > 0 Then
            If Len(My.Settings.SourceFile) > 0 Then
                btnExecute.Enabled = True
            End If
        End If
    End Sub

    Private Sub btnExecute_Click(sender As System.Object, e As System.EventArgs) Handles btnExecute.Click
        Try
            txtDebug.Text = ""
            btnExecute.Enabled = False

            Dim sourceFile As String = txtSourceFile.Text
            Dim destinationFolder As String = txtDestinationFolder.Text

            If String.IsNullOrWhiteSpace(sourceFile) Or String.IsNullOrWhiteSpace(destinationFolder) Then
                ' Leaving here still runs the Finally block, which re-enables the button.
                Exit Sub
            End If

            If Not Directory.Exists(destinationFolder) Then
                Try
                    Directory.CreateDirectory(destinationFolder)
                    My.Settings.DestinationFolder = destinationFolder
                Catch ex As Exception
                    ' Clears the saved folder so it is not restored next time, then rethrows so
                    ' the outer Catch reports the error through OnError.
                    My.Settings.DestinationFolder = ""
                    Throw
                End Try
            End If

            Dim parser As New Extractor(sourceFile)
            AddHandler parser.Message, Sub(o, args) txtDebug.AppendText(args.Message + vbCrLf)

            For Each outputFile As Vb6File In parser.Execute
                Dim filePath As String = Path.Combine(destinationFolder, outputFile.FileName + outputFile.FileExtension)

                ' The file name comes from the parsed document, so a name containing relative
                ' segments could otherwise write outside the chosen folder.
                If Not IsInsideFolder(destinationFolder, filePath) Then
                    txtDebug.AppendText(String.Format("Skipping module {0}: file name does not stay inside the destination folder{1}", _
                                                outputFile.FileName, vbCrLf))
                    Continue For
                End If

                txtDebug.AppendText(String.Format("Writing file {0}{1}", _
                                            filePath, vbCrLf))

                File.WriteAllText(filePath, outputFile.Code)
            Next
        Catch Ex As Exception
            OnError(Ex.Message)
        Finally
            btnExecute.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Both paths are made absolute before comparing. For folder C:\out, a name like ..\x resolves
    ''' to C:\x.bas and is rejected. The trailing separator also stops C:\outer\a.bas from matching
    ''' C:\out.
    ''' </summary>
    Private Shared Function IsInsideFolder(folder As String, filePath As String) As Boolean
        Dim basePath As String = Path.GetFullPath(folder)
        If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            basePath += Path.DirectorySeparatorChar
        End If
        Return Path.GetFullPath(filePath).StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Reports the message twice: it is logged in the debug box and also shown in a modal message
    ''' box.
    ''' </summary>
    Private Sub OnError(Message As String)
        txtDebug.AppendText(Message + vbCrLf)

        MessageBox.Show(Message)
    End Sub

End Class
