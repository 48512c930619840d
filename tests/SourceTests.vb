Imports CylaTia.Migration
Imports CylaTia.Migration.Model

''' <summary>
''' Each test writes the Server fixture into a fresh installation through Installation.OpenSource,
''' which also points CYLATIA_DATA at a new data root.
''' </summary>
Public Class SourceTests
    ''' <summary>
    ''' x.com holds eight accounts, and the model test expects only four of them as mailboxes;
    ''' alias.com has D_Type 2 and points at X.COM in other case; other.com points at x.com but has
    ''' D_Type 0; elsewhere.com has D_Type 2 but points at other.com.
    ''' </summary>
    Private ReadOnly Server As XElement =
        <IceWarp>
            <Domain Name="x.com" D_Type="0">
                <Account Name="user" U_Type="0" U_Password="pw" U_MaxBox="1" U_MaxBoxSize="500" U_Admin="0" U_DomainAdmin="0" U_Alias="u1;;user" U_AccountDisabled="0" U_UseRemoteAddress="0"/>
                <Account Name="locked" U_Type="0" U_Password="*" U_MaxBox="0" U_MaxBoxSize="500" U_Admin="1" U_DomainAdmin="0" U_AccountDisabled="0" U_UseRemoteAddress="0"/>
                <Account Name="boss" U_Type="0" U_Password="pw" U_MaxBox="0" U_MaxBoxSize="0" U_Admin="1" U_DomainAdmin="1" U_AccountDisabled="1" U_UseRemoteAddress="0"/>
                <Account Name="noquota" U_Type="0" U_Password="*"/>
                <Account Name="nopass" U_Type="0" U_Password=""/>
                <Account Name="list" U_Type="1" U_Password="pw"/>
                <Account Name="bad:name" U_Type="0" U_Password="pw"/>
                <Account Name=<%= New String("a"c, 64) %> U_Type="0" U_Password="pw"/>
            </Domain>
            <Domain Name="alias.com" D_Type="2" D_DomainValue="X.COM"/>
            <Domain Name="other.com" D_Type="0" D_DomainValue="x.com"/>
            <Domain Name="elsewhere.com" D_Type="2" D_DomainValue="other.com"/>
        </IceWarp>

    <Fact>
    Public Sub ListsTheServersDomains()
        ' Names are expected in the order of the Domain elements.
        Assert.Equal({"x.com", "alias.com", "other.com", "elsewhere.com"}, Installation.OpenSource(Server).GetPostofficeNames())
    End Sub

    <Fact>
    Public Sub ServerWithoutDomainsIsAnApiFailure()
        ' Assert.Throws(Of Exception) passes only for exactly System.Exception, not a subclass,
        ' carrying this exact message.
        Dim Failure As Exception = Assert.Throws(Of Exception)(Sub() Installation.OpenSource(<IceWarp/>).GetPostofficeNames())
        Assert.Equal("IceWarp API failure: Failed to get the list of domains.", Failure.Message)
    End Sub

    <Fact>
    Public Sub FindsDomainsAndTheirAliases()
        Dim Source As IceWarpMigrationSource = Installation.OpenSource(Server)
        ' The lookup is expected to ignore case, so X.com finds x.com.
        Assert.True(Source.DomainExists("X.com"))
        Assert.False(Source.DomainExists("missing.com"))
        Assert.True(Source.DomainAliasExists("x.com", "alias.com"))
        ' other.com points at x.com but is not type 2, and elsewhere.com reaches x.com only
        ' through other.com; neither is expected to count as an alias.
        Assert.False(Source.DomainAliasExists("x.com", "other.com"))
        Assert.False(Source.DomainAliasExists("x.com", "elsewhere.com"))
        Assert.False(Source.DomainAliasExists("x.com", "missing.com"))
    End Sub

    <Fact>
    Public Sub ModelHoldsAliasDomainsAndEligibleAccounts()
        Dim Source As IceWarpMigrationSource = Installation.OpenSource(Server)
        Dim Reached As New List(Of String)
        AddHandler Source.ProgressChanged, Sub(Progress, Maximum) Reached.Add(Progress & "/" & Maximum)

        Dim Model As Postoffice = Source.GetPostofficeModel("x.com")

        Assert.Equal({"x.com", "alias.com"}, Model.Domains)
        ' Both the maximum and the last progress are expected to be 8, the count of all Account
        ' elements, although only four of them become mailboxes.
        Assert.Equal("8/8", Reached.Last)
        ' Left out are nopass (empty U_Password), list (U_Type 1), bad:name (a colon) and the
        ' 64-character name.
        Assert.Equal({"user", "locked", "boss", "noquota"}, Model.Mailboxes.Select(Function(m) m.Name))
        Dim User As Mailbox = Model.Mailboxes(0), Locked As Mailbox = Model.Mailboxes(1), Boss As Mailbox = Model.Mailboxes(2), NoQuota As Mailbox = Model.Mailboxes(3)
        ' U_Alias "u1;;user" is expected to map only u1: neither the empty entry nor the entry
        ' equal to the account name shows up.
        Assert.Equal({"pw", "user@x.com", "USER", "[SMTP:u1@x.com]"}, {User.Password, User.EmailAddress, User.MailboxType, User.AddressMaps})
        Assert.Equal({500.0, True, True}, {User.DiskQuota, User.MailboxLoginEnabled, User.MailboxEnabled})
        ' A U_Password of "*" is expected to be replaced by a new non-empty password.
        Assert.NotEqual("*", Locked.Password)
        Assert.NotEmpty(Locked.Password)
        Assert.Equal({-1.0, "SYSADMIN", False, False}, {Locked.DiskQuota, Locked.MailboxType, Locked.MailboxLoginEnabled, Locked.MailboxEnabled})
        ' Boss has U_AccountDisabled 1 and is expected to keep its mailbox enabled while its login
        ' is disabled.
        Assert.Equal({"ADMIN", False, True}, {Boss.MailboxType, Boss.MailboxLoginEnabled, Boss.MailboxEnabled})
        Assert.Equal({-1.0, "USER", False, False}, {NoQuota.DiskQuota, NoQuota.MailboxType, NoQuota.MailboxLoginEnabled, NoQuota.MailboxEnabled})
    End Sub

    <Fact>
    Public Sub CancelStopsTheModel()
        Dim Source As IceWarpMigrationSource = Installation.OpenSource(Server)
        ' Cancelling on the very first progress event is expected to stop the model after one
        ' account, with Progress left at 1.
        AddHandler Source.ProgressChanged, Sub() Source.Cancel()

        Dim Model As Postoffice = Source.GetPostofficeModel("x.com")

        Assert.Equal("user", Assert.Single(Model.Mailboxes).Name)
        Assert.Equal(1, Source.Progress)
    End Sub

    <Fact>
    Public Sub OffersTheIceWarpAndImapStrategies()
        ' This needs no installation: the strategy list is expected in this order on a source that
        ' was never opened.
        Assert.Equal({GetType(IceWarpMigrationStrategy), GetType(IMAPMigrationStrategy)}, New IceWarpMigrationSource().AvailableMigrationStrategies)
    End Sub
End Class
