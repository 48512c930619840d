Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports CylaTia.Forms
Imports CylaTia.Migration.Interface

Public Class WizardTests
    <Fact>
    Public Sub HostFindsTheWizardItsSourcePageAndIcons()
        Installation.Create(<IceWarp/>)
        Dim Plugin As New IceWarpMigrationWizard
        Dim PluginType As Type = Plugin.GetType

        Assert.Equal("IceWarp", PluginType.GetCustomAttribute(Of DisplayNameAttribute).DisplayName)
        Assert.NotEmpty(PluginType.GetCustomAttribute(Of DescriptionAttribute).Description)
        Dim Icons As IconAttribute = PluginType.GetCustomAttribute(Of IconAttribute)
        ' Each icon name must resolve to a manifest resource scoped by the wizard type's
        ' namespace; a null stream means the name and the embedded resource disagree.
        For Each IconName As String In {Icons.SmallIconName, Icons.LargeIconName}
            Assert.NotNull(PluginType.Assembly.GetManifestResourceStream(PluginType, IconName))
        Next
        Assert.IsType(Of IceWarpMigrationSource)(Plugin.Source)
        ' Reading the property twice must yield the same instance, so the host and this test
        ' observe one shared source rather than fresh copies.
        Assert.Same(Plugin.Source, Plugin.Source)
        Assert.IsType(Of IceWarpInstallationDirectoryEntry)(Assert.Single(Plugin.Pages))
        Assert.Same(Plugin.Pages, Plugin.Pages)
    End Sub

    <Fact>
    Public Sub DirectoryPageChecksTheEntryAndHandsItToTheSource()
        ' The returned folder is what the directory entry is expected to show before the user
        ' types anything.
        Dim Folder As String = Installation.Create(<IceWarp/>)
        Dim Plugin As New IceWarpMigrationWizard
        Dim Page As WizardPage = Plugin.Pages(0)
        ' The host receives the plugin's own page list, so MoveNext validates exactly the page
        ' inspected below.
        Using Host As New Wizard(Plugin.Pages, New MigrationWizardData(Plugin))
            Dim Entry As Control = Page.Controls.Find("InstallationDirectoryTextBox", True)(0)
            Assert.Equal(Folder, Entry.Text)
            Const Missing As String = "The path you entered does not exist. You must enter the IceWarp installation directory before you can continue."

            ' An empty entry fails two checks at once: the "must enter" message comes first, then
            ' the missing-path message, joined by a newline.
            Entry.Text = ""
            Assert.False(Host.MoveNext())
            Assert.Equal("You must enter the IceWarp installation directory before you can continue." & Environment.NewLine & Missing, Page.ErrorFeedback.GetError(Entry))

            Entry.Text = Path.Combine(Folder, "missing")
            Assert.False(Host.MoveNext())
            Assert.Equal(Missing, Page.ErrorFeedback.GetError(Entry))
            ' A rejected path leaves the source's directory unset.
            Assert.Null(DirectCast(Plugin.Source, IceWarpMigrationSource).IceWarpInstallationDirectory)

            Entry.Text = Folder
            ' Only an existing folder lets the host advance, and the source then holds a directory
            ' whose full name equals it.
            Assert.True(Host.MoveNext())
            Assert.Equal(Folder, DirectCast(Plugin.Source, IceWarpMigrationSource).IceWarpInstallationDirectory.FullName)
        End Using
    End Sub
End Class
