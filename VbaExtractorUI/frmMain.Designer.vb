<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnChangeSource = New System.Windows.Forms.Button()
        Me.sourceFileDialogue = New System.Windows.Forms.OpenFileDialog()
        Me.txtDebug = New System.Windows.Forms.TextBox()
        Me.txtSourceFile = New System.Windows.Forms.TextBox()
        Me.txtDestinationFolder = New System.Windows.Forms.TextBox()
        Me.btnChangeDestination = New System.Windows.Forms.Button()
        Me.btnExecute = New System.Windows.Forms.Button()
        Me.lblSourceFile = New System.Windows.Forms.Label()
        Me.lblDestinationFolder = New System.Windows.Forms.Label()
        Me.lblLog = New System.Windows.Forms.Label()
        Me.destinationFolderDialogue = New System.Windows.Forms.FolderBrowserDialog()
        Me.SuspendLayout()
        '
        'btnChangeSource
        '
        Me.btnChangeSource.Location = New System.Drawing.Point(386, 12)
        Me.btnChangeSource.Name = "btnChangeSource"
        Me.btnChangeSource.Size = New System.Drawing.Size(75, 23)
        Me.btnChangeSource.TabIndex = 0
        Me.btnChangeSource.Text = "..."
        Me.btnChangeSource.UseVisualStyleBackColor = True
        '
        'txtDebug
        '
        Me.txtDebug.Location = New System.Drawing.Point(67, 68)
        Me.txtDebug.Multiline = True
        Me.txtDebug.Name = "txtDebug"
        Me.txtDebug.Size = New System.Drawing.Size(313, 176)
        Me.txtDebug.TabIndex = 1
        '
        'txtSourceFile
        '
        Me.txtSourceFile.Location = New System.Drawing.Point(67, 12)
        Me.txtSourceFile.Name = "txtSourceFile"
        Me.txtSourceFile.Size = New System.Drawing.Size(313, 20)
        Me.txtSourceFile.TabIndex = 2
        '
        'txtDestinationFolder
        '
        Me.txtDestinationFolder.Location = New System.Drawing.Point(67, 42)
        Me.txtDestinationFolder.Name = "txtDestinationFolder"
        Me.txtDestinationFolder.Size = New System.Drawing.Size(313, 20)
        Me.txtDestinationFolder.TabIndex = 3
        '
        'btnChangeDestination
        '
        Me.btnChangeDestination.Location = New System.Drawing.Point(386, 39)
        Me.btnChangeDestination.Name = "btnChangeDestination"
        Me.btnChangeDestination.Size = New System.Drawing.Size(75, 23)
        Me.btnChangeDestination.TabIndex = 4
        Me.btnChangeDestination.Text = "..."
        Me.btnChangeDestination.UseVisualStyleBackColor = True
        '
        'btnExecute
        '
        Me.btnExecute.Location = New System.Drawing.Point(386, 68)
        Me.btnExecute.Name = "btnExecute"
        Me.btnExecute.Size = New System.Drawing.Size(75, 176)
        Me.btnExecute.TabIndex = 5
        Me.btnExecute.Text = "Extract"
        Me.btnExecute.UseVisualStyleBackColor = True
        '
        'lblSourceFile
        '
        Me.lblSourceFile.AutoSize = True
        Me.lblSourceFile.Location = New System.Drawing.Point(7, 17)
        Me.lblSourceFile.Name = "lblSourceFile"
        Me.lblSourceFile.Size = New System.Drawing.Size(60, 13)
        Me.lblSourceFile.TabIndex = 6
        Me.lblSourceFile.Text = "Source File"
        '
        'lblDestinationFolder
        '
        Me.lblDestinationFolder.AutoSize = True
        Me.lblDestinationFolder.Location = New System.Drawing.Point(-1, 44)
        Me.lblDestinationFolder.Name = "lblDestinationFolder"
        Me.lblDestinationFolder.Size = New System.Drawing.Size(64, 13)
        Me.lblDestinationFolder.TabIndex = 7
        Me.lblDestinationFolder.Text = "Dest. Folder"
        '
        'lblLog
        '
        Me.lblLog.AutoSize = True
        Me.lblLog.Location = New System.Drawing.Point(19, 133)
        Me.lblLog.Name = "lblLog"
        Me.lblLog.Size = New System.Drawing.Size(48, 13)
        Me.lblLog.TabIndex = 8
        Me.lblLog.Text = "Progress"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(476, 258)
        Me.Controls.Add(Me.lblLog)
        Me.Controls.Add(Me.lblDestinationFolder)
        Me.Controls.Add(Me.lblSourceFile)
        Me.Controls.Add(Me.btnExecute)
        Me.Controls.Add(Me.btnChangeDestination)
        Me.Controls.Add(Me.txtDestinationFolder)
        Me.Controls.Add(Me.txtSourceFile)
        Me.Controls.Add(Me.txtDebug)
        Me.Controls.Add(Me.btnChangeSource)
        Me.Name = "frmMain"
        Me.Text = "VBA Extractor"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnChangeSource As System.Windows.Forms.Button
    Friend WithEvents sourceFileDialogue As System.Windows.Forms.OpenFileDialog
    Friend WithEvents txtDebug As System.Windows.Forms.TextBox
    Friend WithEvents txtSourceFile As System.Windows.Forms.TextBox
    Friend WithEvents txtDestinationFolder As System.Windows.Forms.TextBox
    Friend WithEvents btnChangeDestination As System.Windows.Forms.Button
    Friend WithEvents btnExecute As System.Windows.Forms.Button
    Friend WithEvents lblSourceFile As System.Windows.Forms.Label
    Friend WithEvents lblDestinationFolder As System.Windows.Forms.Label
    Friend WithEvents lblLog As System.Windows.Forms.Label
    Friend WithEvents destinationFolderDialogue As System.Windows.Forms.FolderBrowserDialog

End Class
