' Reads domains and accounts from a local IceWarp server through a late-bound COM object and turns
' one domain into a Postoffice model for migration. Every server call goes through the lazily
' created IceWarpAPI property and the reflection helpers InvokeMethod and GetProperty, so the COM
' object is created and initialised once, on first use. IceWarpInstallationDirectory therefore has
' to be set before anything touches the API, or Init runs with an empty path.
' CountMailboxesInPostoffice and ConstructPostofficeModel both start from GetAccountNames, and the
' construction loop advances progress once per listed account, skipped ones included, so the two
' figures agree.
Imports CylaTia.Migration.Model

Public Class IceWarpMigrationSource
  Inherits MigrationSource

  ''' <summary>
  ''' Nothing until IceWarpAPI is first read, then kept for the life of this instance.
  ''' </summary>
  Private _IceWarpAPI As Object
  ''' <summary>
  ''' Passed to the API's Init call only when the COM object is first created; changing it later has
  ''' no effect on an object that is already initialised.
  ''' </summary>
  Private _IceWarpInstallationDirectory As IO.DirectoryInfo

  ''' <summary>
  ''' Specifies the migration strategies supported when migrating from IceWarp
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overrides ReadOnly Property AvailableMigrationStrategies() As List(Of System.Type)
    Get
      ' A fresh list is built on every read, with the IceWarp store strategy ahead of the IMAP
      ' one.
      Dim AvailableStrategies As New List(Of Type)
      AvailableStrategies.Add(GetType(IceWarpMigrationStrategy))
      AvailableStrategies.Add(GetType(IMAPMigrationStrategy))

      'Return new list so original is not modified
      Return New List(Of Type)(AvailableStrategies)
    End Get
  End Property

  ''' <summary>
  ''' Get the list of domains from the IceWarp server
  ''' </summary>
  ''' <returns>A list of domain names</returns>
  ''' <remarks></remarks>
  Public Overrides Function GetPostofficeNames() As List(Of String)
    ' The server answers with one semicolon-separated string; Nothing or an empty string is
    ' treated as an API failure rather than as a server with no domains.
    Dim DomainNames As String = InvokeMethod(IceWarpAPI, "GetDomainList", Nothing)
    If String.IsNullOrEmpty(DomainNames) Then
      Throw New Exception("IceWarp API failure: Failed to get the list of domains.")
    End If

    ' Empty entries from doubled or trailing semicolons are dropped, so "a;;b;" yields two names.
    Return DomainNames.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToList
  End Function

  ''' <summary>
  ''' Gets the default installation path of IceWarp. 
  ''' This assumes that it is on the same machine as IceWarp
  ''' </summary>
  Public Function GetDefaultIceWarpPath() As String
    ' Called late-bound on the COM object; an empty or missing install path is raised as an error
    ' instead of being returned.
    Dim InstallPath As String = IceWarpAPI.GetProperty("C_InstallPath")
    If String.IsNullOrEmpty(InstallPath) Then
      Throw New Exception("IceWarp API failure: Failed to get installed directory.")
    End If

    Return InstallPath
  End Function

  ''' <summary>
  ''' Checks if the domain specified is available on the server
  ''' </summary>
  ''' <param name="domainName">The name of the domain</param>
  ''' <returns>true if domain exists, else false</returns>
  ''' <remarks></remarks>
  Public Function DomainExists(ByVal domainName As String) As Boolean
    ' Any index of 0 or more counts as present, so a negative index means the domain was not
    ' found.
    Return IceWarpAPI.GetDomainIndex(domainName) >= 0
  End Function

  ''' <summary>
  ''' when alias is 'type' of 'alias', return the 'domainName'
  ''' </summary>
  ''' <param name="domainName"></param>
  ''' <param name="aliasName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function DomainAliasExists(ByVal domainName As String, ByVal aliasName As String) As Boolean
    'See if there is a domain with the given PostofficeName
    If DomainExists(aliasName) = False Then
      Return False
    End If

    ' Reached only when aliasName is itself a domain on the server.
    Dim AliasDomain As Object = OpenDomain(aliasName)

    ' aliasName counts as an alias of domainName only when its D_Type is 2 and its D_DomainValue
    ' names domainName, compared case-insensitively.
    Dim IsAliasType As Boolean = Convert.ToInt32(AliasDomain.GetProperty("D_Type")) = 2
    Dim HasDomainName As Boolean = String.Compare(Convert.ToString(AliasDomain.GetProperty("D_DomainValue")), domainName, True) = 0

    Return IsAliasType And HasDomainName

  End Function

  Protected Overrides Function ConstructPostofficeModel(ByVal PostofficeName As String) As CylaTia.Migration.Model.Postoffice
    Dim AccountNames As List(Of String)
    Dim Domain As Object

    Dim po As Postoffice = New Postoffice(PostofficeName)

    Domain = OpenDomain(PostofficeName)
    ' Throws when the domain cannot be opened, so the account loop never runs with a Domain of
    ' Nothing.
    AccountNames = GetAccountNames(PostofficeName)

    ' The postoffice's own name is added first; alias domains found in the scan below follow it.
    po.AddDomain(PostofficeName)

    Dim NumberOfDomains As Long
    NumberOfDomains = InvokeMethod(IceWarpAPI, "GetDomainCount", Nothing)

    ' Every domain on the server is checked, so the postoffice picks up each alias whose
    ' D_DomainValue points back at it; with N domains this opens up to N domain objects.
    For i As Long = 0 To NumberOfDomains - 1
      Dim DomainName As String
      DomainName = IceWarpAPI.GetDomain(i)
      If DomainAliasExists(PostofficeName, DomainName) Then
        po.AddDomain(DomainName)
      End If
    Next

    For Each AccountName As String In AccountNames
      ' On cancellation the loop stops and the partly filled postoffice is still returned.
      If CancellationPending Then
        Exit For
      End If

      ' Names longer than 63 characters get no mailbox but still advance progress at the end of
      ' the iteration.
      If AccountName.Length <= 63 Then
        Dim Account As Object
        Account = OpenAccount(Domain, AccountName)

        If Account IsNot Nothing Then
          Dim U_Type As String
          U_Type = GetProperty(Account, "U_Type")

          ' Only U_Type "0" produces a mailbox; "1" and any other value are passed over.
          If U_Type = "0" Then
            ' Not System Account
            Dim Password As String
            Password = GetProperty(Account, "U_Password")

            Dim DisableMailboxOnly As Boolean = False
            ' An empty password also means no mailbox is created for the account.
            If Password.Length > 0 Then
              If Password = "*" Then
                ' The account is disabled, set a random password else AddMailbox fails
                DisableMailboxOnly = True
                Password = CylaTia.Administration.Utilities.RandomPassword()
              End If

              ' Names that fail ValidDirectoryName are skipped without a mailbox.
              If CylaTia.Administration.modLibrary.ValidDirectoryName(AccountName) Then
                Dim IceWarpMailbox As Mailbox = po.AddMailbox(AccountName, Password)
                IceWarpMailbox.EmailAddress = Account.EmailAddress
                ' Once AddMailbox has run, a failure below leaves the mailbox in the postoffice
                ' with whatever settings were applied before the failing step.
                Try
                  ' Val reads the empty string GetProperty returns for a missing value, or a
                  ' non-numeric one, as 0.
                  Dim U_MaxBox As Integer = Val(GetProperty(Account, "U_MaxBox"))
                  Dim U_MaxBoxSize As Integer = Val(GetProperty(Account, "U_MaxBoxSize"))

                  ' For example U_MaxBox "5" with U_MaxBoxSize "1024" gives a DiskQuota of 1024,
                  ' while a missing or zero U_MaxBox gives -1 whatever the size says.
                  If U_MaxBox = 0 Then
                    IceWarpMailbox.DiskQuota = -1
                  Else
                    IceWarpMailbox.DiskQuota = U_MaxBoxSize
                  End If

                  ' Starts as USER and the two checks below override it in order, so an account
                  ' flagged both U_Admin and U_DomainAdmin ends up ADMIN.
                  IceWarpMailbox.MailboxType = "USER"

                  Dim U_Admin As String
                  U_Admin = GetProperty(Account, "U_Admin")
                  If String.Compare(U_Admin, "1", True) = 0 Then
                    IceWarpMailbox.MailboxType = "SYSADMIN"
                  End If

                  Dim DomainAdmin As String
                  DomainAdmin = GetProperty(Account, "U_DomainAdmin")
                  If String.Compare(DomainAdmin, "1", True) = 0 Then
                    IceWarpMailbox.MailboxType = "ADMIN"
                  End If

                  ' In IceWarp mailboxes can have multiple aliases
                  ' In ENTM email addresses can have multiple aliases
                  ' The default policy is to add all details as ENTM email addresses

                  Dim SplitAlias As String()
                  Dim aliasAtr As String = GetProperty(Account, "U_Alias")
                  ' Split on an empty alias list yields one empty element, which the length test
                  ' below discards.
                  SplitAlias = Split(aliasAtr, ";")

                  'Record the aliases
                  Dim AllAddresses As String = ""
                  For Each TheAlias As String In SplitAlias
                    ' Each alias is paired with the postoffice name, and one whose full address
                    ' already appears in the primary EmailAddress is left out: aliases "a;b" on
                    ' postoffice P with primary a@P give AddressMaps "[SMTP:b@P]".
                    If TheAlias.Length > 0 And (IceWarpMailbox.EmailAddress.Contains(TheAlias & "@" & PostofficeName) = False) Then
                      If AllAddresses.Length > 0 Then
                        AllAddresses &= ";"
                      End If
                      AllAddresses &= "[SMTP:" & TheAlias & "@" & PostofficeName & "]"
                    End If
                  Next
                  IceWarpMailbox.AddressMaps = AllAddresses

                  Dim ForwardEmail As String
                  ForwardEmail = GetProperty(Account, "U_ForwardTo")

                  ' Mailbox properties

                  Dim SplitForward As String()
                  ' Entries are trimmed and kept only if they contain "@", so "x@P; ;bad" builds
                  ' "[SMTP:x@P]".
                  SplitForward = Split(ForwardEmail, ";")
                  Dim AllForwards As String = ""
                  Dim ThisForward As String
                  For Each Forward As String In SplitForward
                    ThisForward = Forward.Trim
                    If ThisForward.Length > 0 And ThisForward.Contains("@") Then
                      If AllForwards.Length > 0 Then
                        AllForwards = AllForwards & ";[SMTP:" & ThisForward & "]"
                      Else
                        AllForwards = "[SMTP:" & ThisForward & "]"
                      End If
                    End If
                  Next

                  Dim U_AccountDisabled As String
                  ' Val turns a missing or non-numeric value into 0, which leaves both enabled
                  ' flags as they were.
                  U_AccountDisabled = Val(GetProperty(Account, "U_AccountDisabled"))
                  If U_AccountDisabled = 1 Then
                    IceWarpMailbox.MailboxLoginEnabled = False
                  End If

                  ' A value of 2, or an account whose password was "*", disables both login and
                  ' the mailbox, whereas 1 disables login only.
                  If U_AccountDisabled = 2 Or DisableMailboxOnly Then
                    IceWarpMailbox.MailboxLoginEnabled = False
                    IceWarpMailbox.MailboxEnabled = False
                  End If

                  If U_AccountDisabled = 3 Then
                  End If

                  Dim U_UseRemoteAddress As Integer
                  U_UseRemoteAddress = Convert.ToInt32(GetProperty(Account, "U_UseRemoteAddress"))

                  Dim U_RemoteAddress As String
                  U_RemoteAddress = GetProperty(Account, "U_RemoteAddress")
                Catch ex As Exception
                  ' Problem updating an account. Ignore this failure and proceed
                End Try
              End If

            End If
          ElseIf U_Type = "1" Then
            ' System Account
            ' Ignore ..
          End If
        End If
      End If

      ' Called once per listed account whether or not a mailbox was made, matching the total from
      ' CountMailboxesInPostoffice.
      IncrementProgress(Nothing)
    Next

    Return po
  End Function

  ''' <summary>
  ''' Counts every name the domain lists, including accounts ConstructPostofficeModel later skips,
  ''' so the figure is a progress total rather than a mailbox count.
  ''' </summary>
  Protected Overrides Function CountMailboxesInPostoffice(ByVal PostofficeName As String) As Integer
    'We Convert the list of AccountNames into the "itemCount"
    Return GetAccountNames(PostofficeName).Count
  End Function

  Private Function OpenDomain(ByVal DomainName As String) As Object
    ' Returns the COM domain object that OpenAccount and GetAccountList are later invoked on.
    Return Me.InvokeMethod(IceWarpAPI, "OpenDomain", New Object() {DomainName})
  End Function

  Private Function OpenAccount(ByVal Domain As Object, ByVal AccountName As String) As Object
    Return Me.InvokeMethod(Domain, "OpenAccount", New Object() {AccountName})
  End Function

  ''' <summary> 
  ''' Gets a structure containing the account names for the currently open domain
  ''' </summary> 
  Private Function GetAccountNames(ByVal DomainName As String) As List(Of String)
    Dim AccountNames As List(Of String) = Nothing
    Dim Domain As Object
    Dim Accounts As String = String.Empty

    Domain = OpenDomain(DomainName)
    If Domain IsNot Nothing Then
      ' The account list comes back as one semicolon-separated string and is split the same way as
      ' the domain list.
      Accounts = InvokeMethod(Domain, "GetAccountList", Nothing)
    Else
      Throw New Exception(String.Format("IceWarp API failure: Unable to open the {0} domain.", DomainName))
    End If

    ' Unlike the domain list, an empty account list is not an error and gives an empty list.
    If String.IsNullOrEmpty(Accounts) Then
      AccountNames = New List(Of String)
    Else
      AccountNames = Accounts.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries).ToList
    End If

    Return AccountNames

  End Function

  Private ReadOnly Property IceWarpAPI() As Object
    Get
      If _IceWarpAPI Is Nothing Then
        Dim t As Type

        ' Two ProgIDs are tried in turn; if neither is registered on this machine the lookup gives
        ' Nothing and an error is raised.
        t = GetTypeFromProgID("MerakCOM.APIObject")
        If t Is Nothing Then
          t = GetTypeFromProgID("IceWarpCOM.APIObject")
        End If

        If t Is Nothing Then
          Throw New Exception("A local IceWarp installation was not detected.")
        End If

        _IceWarpAPI = Activator.CreateInstance(t)

        If _IceWarpAPI Is Nothing Then
          Throw New Exception("Failed to load the IceWarp API.")
        End If

        ' Init runs once per created object, with the installation directory when one is set and
        ' an empty string otherwise.
        If IceWarpInstallationDirectory Is Nothing Then
          InvokeMethod(_IceWarpAPI, "Init", New Object() {""})

        Else
          InvokeMethod(_IceWarpAPI, "Init", New Object() {IceWarpInstallationDirectory.FullName})
        End If
      End If

      Return _IceWarpAPI

    End Get
  End Property

  Public Property IceWarpInstallationDirectory() As IO.DirectoryInfo
    Get
      Return _IceWarpInstallationDirectory
    End Get
    Set(ByVal value As IO.DirectoryInfo)
      _IceWarpInstallationDirectory = value
    End Set
  End Property

  Private Function InvokeMethod(ByVal o As Object, ByVal MethodName As String, Optional ByVal Arguments() As Object = Nothing) As Object
    ' Dispatches by name through reflection, which on a COM object goes through its late-bound
    ' interface; Nothing as Arguments calls the method with no parameters.
    Return o.GetType.InvokeMember(MethodName, Reflection.BindingFlags.InvokeMethod, Nothing, o, Arguments)
  End Function

  Private Function GetProperty(ByVal o As Object, ByVal PropertyName As String) As String
    Dim PropertyValue As String = String.Empty
    ' Every property read is a call to the object's own GetProperty method with the property name
    ' as its single argument.
    Dim Value As Object = InvokeMethod(o, "GetProperty", New Object() {PropertyName})
    If Value IsNot Nothing Then
      PropertyValue = Value
    End If

    ' A Nothing result becomes an empty string and surrounding whitespace is removed, so callers
    ' can compare directly against "0" or "1".
    Return PropertyValue.Trim
  End Function

End Class
