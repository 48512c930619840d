<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class IceWarpInstallationDirectoryEntry
    Inherits CylaTia.Forms.WizardPage

    'UserControl overrides dispose to clean up the component list.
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
        Me.RootLayout = New System.Windows.Forms.TableLayoutPanel
        Me.InstallationDirectoryLabel = New System.Windows.Forms.Label
        Me.InstallationDirectoryTextBox = New System.Windows.Forms.TextBox
        Me.BrowseButton = New System.Windows.Forms.Button
        Me.RootLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'RootLayout
        '
        Me.RootLayout.ColumnCount = 2
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.RootLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle)
        Me.RootLayout.Controls.Add(Me.InstallationDirectoryLabel, 0, 0)
        Me.RootLayout.Controls.Add(Me.InstallationDirectoryTextBox, 0, 1)
        Me.RootLayout.Controls.Add(Me.BrowseButton, 1, 1)
        Me.RootLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RootLayout.Location = New System.Drawing.Point(0, 0)
        Me.RootLayout.Name = "RootLayout"
        Me.RootLayout.RowCount = 3
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle)
        Me.RootLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.RootLayout.Size = New System.Drawing.Size(507, 152)
        Me.RootLayout.TabIndex = 0
        '
        'InstallationDirectoryLabel
        '
        Me.InstallationDirectoryLabel.AutoSize = True
        Me.RootLayout.SetColumnSpan(Me.InstallationDirectoryLabel, 2)
        Me.InstallationDirectoryLabel.Location = New System.Drawing.Point(3, 0)
        Me.InstallationDirectoryLabel.Name = "InstallationDirectoryLabel"
        Me.InstallationDirectoryLabel.Size = New System.Drawing.Size(233, 13)
        Me.InstallationDirectoryLabel.TabIndex = 0
        Me.InstallationDirectoryLabel.Text = "Enter the directory in which IceWarp is installed:"
        '
        'InstallationDirectoryTextBox
        '
        Me.InstallationDirectoryTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.InstallationDirectoryTextBox.Location = New System.Drawing.Point(3, 18)
        Me.InstallationDirectoryTextBox.Margin = New System.Windows.Forms.Padding(3, 5, 13, 3)
        Me.InstallationDirectoryTextBox.Name = "InstallationDirectoryTextBox"
        Me.InstallationDirectoryTextBox.Size = New System.Drawing.Size(410, 20)
        Me.InstallationDirectoryTextBox.TabIndex = 1
        Me.InstallationDirectoryTextBox.Text = "C:\Program Files\IceWarp"
        '
        'BrowseButton
        '
        Me.BrowseButton.Location = New System.Drawing.Point(429, 16)
        Me.BrowseButton.Name = "BrowseButton"
        Me.BrowseButton.Size = New System.Drawing.Size(75, 23)
        Me.BrowseButton.TabIndex = 2
        Me.BrowseButton.Text = "Browse..."
        Me.BrowseButton.UseVisualStyleBackColor = True
        '
        'IceWarpInstallationDirectoryEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.RootLayout)
        Me.Name = "IceWarpInstallationDirectoryEntry"
        Me.Size = New System.Drawing.Size(507, 152)
        Me.RootLayout.ResumeLayout(False)
        Me.RootLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RootLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents InstallationDirectoryLabel As System.Windows.Forms.Label
    Friend WithEvents InstallationDirectoryTextBox As System.Windows.Forms.TextBox
    Friend WithEvents BrowseButton As System.Windows.Forms.Button

End Class
