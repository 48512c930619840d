Imports System.IO
Imports CylaTia
Imports CylaTia.Migration

Public Class StrategyTests
    <Fact>
    Public Sub StrategyValidatesClonesAndHandsOutItsWorker()
        ' An empty new folder is expected to pass validation, so the check does not require
        ' IceWarpAPI.xml to be there.
        Dim Strategy As New IceWarpMigrationStrategy With {.IceWarpPath = Installation.NewFolder()}
        Dim ErrorDescription As String = Nothing

        Assert.Equal("Direct from IceWarp Message Store", Strategy.Name)
        Assert.True(Strategy.Executable)
        Assert.True(Strategy.ValidateConfiguration(ErrorDescription))
        Dim Copy As IceWarpMigrationStrategy = Assert.IsType(Of IceWarpMigrationStrategy)(Strategy.Clone())
        Assert.Equal(Strategy.IceWarpPath, Copy.IceWarpPath)
        Assert.IsType(Of IceWarpMigrationStrategyWorker)(Copy.GetExecutionWorker(New MailboxMigrationOperation("x.com", "pop")))
    End Sub

    ''' <summary>
    ''' One mailbox goes through a clone of the strategy, as the host does it; the function returns
    ''' the log under DataRoot\Migration, named x.com_ plus the mailbox name plus .log.
    ''' </summary>
    Private Shared Function Migrate(ByVal Folder As String, ByVal Mailbox As String) As String
        Dim Strategy As MigrationStrategy = New IceWarpMigrationStrategy With {.IceWarpPath = Folder}
        Strategy.Clone().GetExecutionWorker(New MailboxMigrationOperation("x.com", Mailbox)).Execute()
        Return File.ReadAllText(MigrationStrategyWorker.GetMigrationFlagFileName("x.com", Mailbox))
    End Function

    ''' <summary>
    ''' Parent folders are created first so that nested names such as pop/Sent/2.tmp can be written.
    ''' </summary>
    Private Shared Sub WriteMessages(ByVal Folder As String, ParamArray Names As String())
        For Each Name As String In Names
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Folder, Name)))
            File.WriteAllText(Path.Combine(Folder, Name), "Subject: " & Name)
        Next
    End Sub

    ''' <summary>
    ''' Any .MAI file is reported as "MAI", so the test does not depend on the generated file name;
    ''' ordinal sort puts "MAI" before "_change.dty" because 'M' (0x4D) sorts below '_' (0x5F).
    ''' </summary>
    Private Shared Function Copied(ByVal Mailbox As String, ByVal Folder As String) As String()
        Dim Destination As String = Path.Combine(CylaTiaConfiguration.GetMailboxDirectory("x.com", Mailbox).FullName, Folder)
        Return Directory.GetFiles(Destination).Select(Function(f) If(f.EndsWith(".MAI"), "MAI", Path.GetFileName(f))).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray
    End Function

    <Fact>
    Public Sub WorkerCopiesPop3AndImapMail()
        ' The stub API joins the mail path "mail" to the installation folder; pop names its folder
        ' in U_MailboxPath, while imap has none and relies on its folder under mail\x.com.
        Dim Folder As String = Installation.Create(
            <IceWarp C_System_Storage_Dir_MailPath="mail">
                <Domain Name="x.com">
                    <Account Name="pop" U_MailboxPath="x.com\pop\" U_AccountType="0"/>
                    <Account Name="imap" U_AccountType="1"/>
                </Domain>
            </IceWarp>)
        Dim Mail As String = Path.Combine(Folder, "mail", "x.com")
        ' skip.txt in pop, and old.tmp beside 4.imap in imap/Archive, are meant to stay behind,
        ' since every destination below is expected to hold exactly one message.
        WriteMessages(Mail, "pop/1.tmp", "pop/skip.txt", "pop/Sent/2.tmp", "imap/3.tmp", "imap/Archive/4.imap", "imap/Archive/old.tmp", "imap/Archive/2025/5.imap")

        Assert.Contains("Mailbox is of type POP3", Migrate(Folder, "pop"))
        Assert.Contains("Mailbox is of type IMAP", Migrate(Folder, "imap"))

        ' Each migrated folder is expected to hold one message plus the _change.dty and
        ' _folder.dty files.
        Dim OneMessage As String() = {"MAI", "_change.dty", "_folder.dty"}
        Assert.Equal(OneMessage, Copied("pop", "inbox"))
        Assert.Equal(OneMessage, Copied("pop", "Sent"))
        Assert.Equal(OneMessage, Copied("imap", "inbox"))
        Assert.Equal(OneMessage, Copied("imap", "Archive"))
        Assert.Equal(OneMessage, Copied("imap", Path.Combine("Archive", "2025")))
    End Sub

    <Fact>
    Public Sub WorkerLogsMailboxesThatCannotBeMigrated()
        ' gone is an account whose mail folder was never written, and nobody is no account at all;
        ' the log is expected to explain each.
        Dim Folder As String = Installation.Create(<IceWarp C_System_Storage_Dir_MailPath="mail"><Domain Name="x.com"><Account Name="gone" U_AccountType="0"/></Domain></IceWarp>)

        Assert.Contains("Account directory does not exist", Migrate(Folder, "gone"))
        Assert.Contains("Could not open the mailbox", Migrate(Folder, "nobody"))
    End Sub

    <Fact>
    Public Sub FolderPathsAreRelativeToTheMailbox()
        ' An empty server is written here only to point CYLATIA_DATA at a new data root.
        Installation.Create(<IceWarp/>)
        Dim Expected As String = Path.Combine(CylaTiaConfiguration.GetMailboxDirectory("x.com", "pop").FullName, "Sent")

        ' A leading slash in the folder path is expected to make no difference to the result.
        Assert.Equal(Expected, IceWarpMigrationStrategyWorker.GetFolderDirectoryInfo("x.com", "pop", "/Sent").FullName)
        Assert.Equal(Expected, IceWarpMigrationStrategyWorker.GetFolderDirectoryInfo("x.com", "pop", "Sent").FullName)
    End Sub
End Class
