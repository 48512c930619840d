''' <summary>
''' Asks the user for the IceWarp installation folder. The constructor pre-fills the text box with
''' the default path from a new IceWarpMigrationSource, and the browse button can replace it with a
''' folder the user picks. ValidatePage rejects an empty or nonexistent path. OnPageAdvance stores
''' the text as a DirectoryInfo on the IceWarpMigrationSource held in the wizard's context data.
''' </summary>
Public Class IceWarpInstallationDirectoryEntry
    Inherits CylaTia.Forms.WizardPage

    Public Sub New()
        InitializeComponent()

        Dim DefaultSource As IceWarpMigrationSource = New IceWarpMigrationSource

        InstallationDirectoryTextBox.Text = DefaultSource.GetDefaultIceWarpPath
    End Sub

    Public Overrides ReadOnly Property Title() As String
        Get
            Return "IceWarp Installation Directory"
        End Get
    End Property

    Public Overrides ReadOnly Property Description() As String
        Get
            Return "Where is IceWarp installed?"
        End Get
    End Property

    Protected Overrides Function ValidatePage() As Boolean
        Dim IsValid As Boolean = True

        Dim IceWarpInstallationDirectory As String = Me.InstallationDirectoryTextBox.Text

        If String.IsNullOrEmpty(IceWarpInstallationDirectory) Then
            IsValid = False
            ProvideErrorFeedback(Me.InstallationDirectoryTextBox, "You must enter the IceWarp installation directory before you can continue.")
        End If

        ' An empty path also fails this check, so empty input sends both messages to the same text
        ' box.
        If Not System.IO.Directory.Exists(IceWarpInstallationDirectory) Then
            IsValid = False
            ProvideErrorFeedback(Me.InstallationDirectoryTextBox, "The path you entered does not exist. You must enter the IceWarp installation directory before you can continue.")
        End If

        Return IsValid
    End Function

    Public Overrides Sub OnPageAdvance()
        Dim WizardSource As IceWarpMigrationSource = Data.WizardSource.Source

        ' The text box is read again here rather than taken from ValidatePage, so the stored
        ' folder is whatever the box holds at advance time.
        WizardSource.IceWarpInstallationDirectory = New System.IO.DirectoryInfo(Me.InstallationDirectoryTextBox.Text)

    End Sub

    Protected ReadOnly Property Data() As CylaTia.Migration.[Interface].MigrationWizardData
        Get
            Return Wizard.Context
        End Get
    End Property

    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Using BrowseDialog As New System.Windows.Forms.FolderBrowserDialog

            BrowseDialog.Description = "Select the root folder of the IceWarp installation."
            ' Seeding the dialog with the typed path opens it at that folder.
            BrowseDialog.SelectedPath = Me.InstallationDirectoryTextBox.Text
            BrowseDialog.ShowNewFolderButton = False

            ' On cancel the typed path stays unchanged.
            If BrowseDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Me.InstallationDirectoryTextBox.Text = BrowseDialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub RootLayout_Paint( _
    ByVal sender As System.Object, _
    ByVal e As System.Windows.Forms.PaintEventArgs) _
    Handles RootLayout.Paint

    End Sub

End Class
