' Plays the CylaTia host: loads the IceWarp wizard, shows its pages, then builds the model of each
' domain and migrates every mailbox's mail with the IceWarp strategy.
Imports System.ComponentModel
Imports System.Reflection
Imports CylaTia
Imports CylaTia.Forms
Imports CylaTia.Migration
Imports CylaTia.Migration.IceWarp
Imports CylaTia.Migration.Interface
Imports CylaTia.Migration.Model

Module Program
    <STAThread>
    Sub Main()
        ' DisplayName, Description and Icon are read from the plug-in class by reflection;
        ' GetCustomAttribute gives Nothing when an attribute is absent, so each of the three must
        ' be on the class or these lines throw.
        Dim Plugin As New IceWarpMigrationWizard
        Dim PluginType As Type = Plugin.GetType
        Dim DisplayName As String = PluginType.GetCustomAttribute(Of DisplayNameAttribute).DisplayName
        Dim Description As String = PluginType.GetCustomAttribute(Of DescriptionAttribute).Description
        Dim Icons As IconAttribute = PluginType.GetCustomAttribute(Of IconAttribute)
        ' This GetManifestResourceStream overload scopes the icon name by the namespace of
        ' PluginType, so the bitmaps must be embedded under that namespace.
        Dim SmallIcon As New Bitmap(PluginType.Assembly.GetManifestResourceStream(PluginType, Icons.SmallIconName))
        Dim LargeIcon As New Bitmap(PluginType.Assembly.GetManifestResourceStream(PluginType, Icons.LargeIconName))
        Console.WriteLine(DisplayName & ": " & Description)

        ' The wizard gets the plug-in's pages, with a MigrationWizardData wrapping the plug-in as
        ' the Context the pages can reach; the form is disposed when the Using block ends, before
        ' the source is used.
        Using Host As New Wizard(Plugin.Pages, New MigrationWizardData(Plugin))
            Host.Text = DisplayName
            Host.Icon = Icon.FromHandle(SmallIcon.GetHicon())
            Host.Controls.Add(New Label With {.Text = Description, .Image = LargeIcon, .ImageAlign = ContentAlignment.MiddleLeft,
                                              .Padding = New Padding(40, 0, 0, 0), .TextAlign = ContentAlignment.MiddleLeft, .Dock = DockStyle.Top, .Height = 40})
            ' Only Finish on the last page sets OK; the Cancel button or closing the window ends
            ' the program before any model is built.
            If Host.ShowDialog() <> DialogResult.OK Then
                Console.WriteLine("The wizard was cancelled.")
                Return
            End If
        End Using

        Dim Source As IceWarpMigrationSource = Plugin.Source
        ' GetPostofficeModel resets progress to 0 and sets the maximum to the postoffice's mailbox
        ' count, so this prints one line per IncrementProgress call within each domain.
        AddHandler Source.ProgressChanged, Sub(Progress, Maximum) Console.WriteLine("  progress {0} of {1}", Progress, Maximum)
        ' Every domain's model is built and printed first, and mail is migrated only once all
        ' models are in this list.
        Dim Models As New List(Of Postoffice)
        For Each PostofficeName As String In Source.GetPostofficeNames()
            Console.WriteLine("Domain " & PostofficeName)
            Dim Model As Postoffice = Source.GetPostofficeModel(PostofficeName)
            Models.Add(Model)
            Console.WriteLine("  domains: " & String.Join(", ", Model.Domains))
            For Each Box As Mailbox In Model.Mailboxes
                Console.WriteLine("  mailbox {0} <{1}> quota {2} {3} login {4} mailbox {5} maps {6}",
                                  Box.Name, Box.EmailAddress, Box.DiskQuota, Box.MailboxType, Box.MailboxLoginEnabled, Box.MailboxEnabled, Box.AddressMaps)
            Next
        Next
        ' Each strategy type is created with its parameterless constructor just to read its Name;
        ' Activator.CreateInstance throws for a type that has none.
        Console.WriteLine("Strategies: " & String.Join(", ", Source.AvailableMigrationStrategies.Select(Function(t) DirectCast(Activator.CreateInstance(t), MigrationStrategy).Name)))

        ' The strategy reads mail from the same installation the source was pointed at; on failure
        ' ValidateConfiguration fills the ByRef ErrorDescription.
        Dim Settings As New IceWarpMigrationStrategy With {.IceWarpPath = Source.IceWarpInstallationDirectory.FullName}
        Dim ErrorDescription As String = ""
        If Not Settings.ValidateConfiguration(ErrorDescription) Then
            Console.WriteLine("Invalid strategy: " & ErrorDescription)
            Return
        End If
        ' Clone makes a new instance of the same type and copies the configuration into it through
        ' CopyConfiguration.
        Dim Strategy As MigrationStrategy = Settings.Clone()
        For Each Model As Postoffice In Models
            For Each Box As Mailbox In Model.Mailboxes
                ' Execute runs synchronously, so each mailbox finishes before the next one starts.
                Strategy.GetExecutionWorker(New MailboxMigrationOperation(Model.Name, Box.Name)).Execute()
                Console.WriteLine("Migrated {0}@{1} to {2}, log {3}", Box.Name, Model.Name,
                                  CylaTiaConfiguration.GetMailboxDirectory(Model.Name, Box.Name).FullName, MigrationStrategyWorker.GetMigrationFlagFileName(Model.Name, Box.Name))
            Next
        Next
    End Sub
End Module
