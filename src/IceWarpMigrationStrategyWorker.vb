' Copies one mailbox's message files from a local IceWarp store into the CylaTia mailbox
' directory. MigrateMailbox opens the domain and the account through the IceWarp COM API, which is
' found late-bound by ProgID and called through reflection. It reads the account's storage path
' and type, then passes the source folder to the POP3 or IMAP routine. Those routines walk the
' folder tree, copy files under new GUID names and write _change.dty and _folder.dty marker files
' into each destination folder. The API object is created and initialised on first use, with the
' installation directory that the constructor sets.
Imports PriraTo.IO
Imports CylaTia
Imports CylaTia.Administration
Imports CylaTia.Migration
Imports CylaTia.Services.POP3
Imports System.IO
Imports System.Reflection

Public Class IceWarpMigrationStrategyWorker
    Inherits MigrationStrategyWorker

    ''' <summary>
    ''' Mailbox and Postoffice are copied from the operation at the start of MigrateMailbox.
    ''' MigratePOPMailbox and MigrateIMAPMailbox read them to find the destination, so those
    ''' routines must run after that assignment.
    ''' </summary>
    Private Mailbox As String
    Private Postoffice As String
    Private _StrategyConfiguration As IceWarpMigrationStrategy

    ''' <summary>
    ''' sSource is used as the event source name. Any failure, such as a source that cannot be
    ''' registered, is swallowed so that logging never hides the exception being reported.
    ''' </summary>
    Private Sub LogActivity(ByVal sSource As String, ByVal sMessage As String)
        Try
            System.Diagnostics.EventLog.WriteEntry(sSource, sMessage)
        Catch ex As Exception
        End Try
    End Sub

    'in order for this method to work the percent complete must be not 100% and the percentage complete be updated.
    Protected Overrides Sub MigrateMailbox(ByVal MailboxOperation As MailboxMigrationOperation)
        ' Declared outside the Try so the outer handler can name the file. It stays empty if
        ' GetMigrationFlagFileName itself throws.
        Dim sActivityLogFile As String = ""
        Postoffice = MailboxOperation.Postoffice
        Mailbox = MailboxOperation.Mailbox

        Try
            sActivityLogFile = MigrationStrategyWorker.GetMigrationFlagFileName(MailboxOperation.Postoffice, MailboxOperation.Mailbox)

            ' Progress lines are appended to this mailbox's migration flag file. The Using closes
            ' the file on every Return and every Throw below.
            Using activityStream As StreamWriter = File.AppendText(sActivityLogFile)

                Try
                    activityStream.WriteLine("MigrateMailbox: Beginning migrating email data from IceWarp for " & MailboxOperation.Mailbox & "@" & MailboxOperation.Postoffice)

                    ' A ResetProgress failure is only logged, and the migration carries on.
                    Try
                        ResetProgress()
                    Catch ex As Exception
                        activityStream.WriteLine("MigrateMailbox:: ResetProgress raised an exception:" & ex.ToString)
                    End Try

                    Dim objDomain As Object = OpenDomain(MailboxOperation.Postoffice)
                    ' An Integer result is an error code: it is logged and ends the migration of
                    ' this mailbox through the handler below.
                    If objDomain.GetType Is GetType(Integer) Then
                        activityStream.WriteLine("MigrateMailbox::Error, Domain is a " & objDomain.GetType.FullName)
                        activityStream.WriteLine("MigrateMailbox::Error, Domain value " & objDomain)
                        Throw New Exception("MigrateMailbox::Error, could not open the domain " & MailboxOperation.Postoffice)
                    Else
                        activityStream.WriteLine("MigrateMailbox::Domain is a " & objDomain.GetType.FullName)
                    End If

                    ' If OpenAccount returns Nothing, the migration ends without an exception;
                    ' only the activity log records the reason.
                    Dim objMailbox As Object = OpenAccount(objDomain, MailboxOperation.Mailbox)
                    If (objMailbox Is Nothing) Then
                        activityStream.WriteLine("Could not open the mailbox")
                        Return
                    End If

                    Dim UMailboxPath As String = ""
                    ' A failure here leaves UMailboxPath empty, so the postoffice\mailbox fallback
                    ' below applies. GetProperty also returns an empty string when the API returns
                    ' Nothing.
                    Try
                        UMailboxPath = GetProperty(objMailbox, "U_MailboxPath")
                    Catch ex As Exception
                        activityStream.WriteLine("MigrateMailbox::Failed to get property U_MailboxPath. Error " & ex.Message)
                    End Try

                    ' The account path is relative to this storage root. For example, root D:\Mail
                    ' with an empty U_MailboxPath for mailbox bob in postoffice example.com gives
                    ' D:\Mail\example.com\bob.
                    Dim IceWarpMailPath As String = Me.IceWarpAPI.GetProperty("C_System_Storage_Dir_MailPath")
                    If (UMailboxPath.Length = 0) Then
                        activityStream.WriteLine("MigrateMailbox::Using path " & MailboxOperation.Postoffice + "\" + MailboxOperation.Mailbox)
                        UMailboxPath = MailboxOperation.Postoffice + "\" + MailboxOperation.Mailbox
                    End If

                    ' Only U_AccountType "0" takes the POP3 route; any other value, including an
                    ' empty one, takes the IMAP route.
                    Dim UAccountType As String = GetProperty(objMailbox, "U_AccountType")
                    Dim oMailboxFolder As DirectoryInfo
                    ' A missing source directory ends the migration without an exception, just
                    ' like a missing account.
                    If Not Directory.Exists(Path.Combine(IceWarpMailPath, UMailboxPath)) Then
                        activityStream.WriteLine("Account directory does not exist " & Path.Combine(IceWarpMailPath, UMailboxPath))
                        Return
                    End If

                    oMailboxFolder = New DirectoryInfo(Path.Combine(IceWarpMailPath, UMailboxPath))
                    activityStream.WriteLine("MigrateMailbox::Source path for mailbox is " + oMailboxFolder.FullName)

                    If (UAccountType = "0") Then
                        activityStream.WriteLine("Mailbox is of type POP3")
                        MigratePOPMailbox(oMailboxFolder, activityStream)
                    Else
                        activityStream.WriteLine("Mailbox is of type IMAP")
                        MigrateIMAPMailbox(oMailboxFolder, activityStream)
                    End If

                    Return
                Catch ex As Exception
                    ' Failures while logging are swallowed so that the rethrown exception is still
                    ' the original one.
                    Try
                        activityStream.WriteLine("MigrateMailbox::Exception/Failure: " + ex.ToString)
                        LogActivity("MigrateMailbox::Exception/Failure", ex.ToString)
                    Catch ex2 As Exception
                    End Try
                    ' The outer Catch receives this and writes it to the event log a second
                    ' time, after the initialization message.
                    Throw ex
                End Try
            End Using
        Catch ex As Exception

            ' Because the outer Try encloses the whole Using block, this handler also receives
            ' every exception rethrown from the inner block, not only failures to open the log
            ' file.
            Dim sMessage As String = "MigrateMailbox::An error occurred when initializing the Migration Status Logging to " + sActivityLogFile + " : "

            LogActivity("MigrateMailbox::Exception/Failure", sMessage & ex.ToString)
            Throw ex
        End Try
    End Sub

    Private Sub WriteActivity(ByVal wActivity As StreamWriter, ByVal sDescription As String)
        wActivity.WriteLine(sDescription)
    End Sub

    ''' <summary>
    ''' Recreates the source folder by name under sDestinationPath, copies matching files into it,
    ''' then recurses into each subfolder using the new folder as the destination. For example,
    ''' root\Sent\Old with destination M becomes M\Sent\Old. The item marker is written after the
    ''' files are copied, and the folder marker after all subfolders are done.
    ''' </summary>
    Private Sub ProcessDirectory(ByVal oCurrentSourceFolder As DirectoryInfo, ByVal sExtension As String, ByVal sDestinationPath As String, ByVal wActivity As StreamWriter)
        Dim sCurrentDestinationFolder As String = Path.Combine(sDestinationPath, oCurrentSourceFolder.Name)

        Directory.CreateDirectory(sCurrentDestinationFolder)
        wActivity.WriteLine("Copying emails from " + oCurrentSourceFolder.FullName + " to " + sCurrentDestinationFolder)

        For Each oFile As FileInfo In oCurrentSourceFolder.GetFiles(sExtension)
            Dim sFile As String
            Dim sSourceDestinationFile As String
            ' Each copy gets a new 32-character uppercase GUID name with the MAI extension, so
            ' original file names are dropped and copies cannot clash. CopyTo is called without
            ' overwrite.
            sFile = String.Format("{0}.{1}", Guid.NewGuid().ToString("N").ToUpper(), "MAI")
            sSourceDestinationFile = Path.Combine(sCurrentDestinationFolder, sFile)
            ' A failed copy is logged and skipped, and the loop moves on to the next file.
            Try
                oFile.CopyTo(sSourceDestinationFile)

                wActivity.WriteLine("Copied file " + oFile.FullName + " to " + sSourceDestinationFile)
            Catch ex As Exception
                wActivity.WriteLine("Failed to copy file " + oFile.FullName + " to " + sSourceDestinationFile + " error " + ex.Message)
            End Try
        Next

        Dim oDestinationFolder As DirectoryInfo = New DirectoryInfo(sCurrentDestinationFolder)
        MarkItemIndexDirty(oDestinationFolder)

        ' Subfolders use the same extension filter as their parent.
        For Each f As DirectoryInfo In oCurrentSourceFolder.GetDirectories
            ProcessDirectory(f, sExtension, sCurrentDestinationFolder, wActivity)
        Next

        MarkFolderIndexDirty(oDestinationFolder)
    End Sub

    ''' <summary>
    ''' Works like ProcessDirectory but copies straight into sDestinationPath instead of a subfolder
    ''' named after the source. It does not recurse, so both markers are written right after the
    ''' files.
    ''' </summary>
    Private Sub ProcessRootDirectory(ByVal oCurrentSourceFolder As DirectoryInfo, ByVal sExtension As String, ByVal sDestinationPath As String, ByVal wActivity As StreamWriter)
        Directory.CreateDirectory(sDestinationPath)
        wActivity.WriteLine("Copying emails from " + oCurrentSourceFolder.FullName + " to " + sDestinationPath)

        For Each oFile As FileInfo In oCurrentSourceFolder.GetFiles(sExtension)
            Dim sFile As String
            Dim sSourceDestinationFile As String
            sFile = String.Format("{0}.{1}", Guid.NewGuid().ToString("N").ToUpper(), "MAI")
            sSourceDestinationFile = Path.Combine(sDestinationPath, sFile)

            Try
                oFile.CopyTo(sSourceDestinationFile)

                wActivity.WriteLine("Copied file " + oFile.FullName + " to " + sSourceDestinationFile)
            Catch ex As Exception
                wActivity.WriteLine("Failed to copy file " + oFile.FullName + " to " + sSourceDestinationFile + " error " + ex.Message)
            End Try
        Next

        Dim oDestinationFolder As DirectoryInfo = New DirectoryInfo(sDestinationPath)
        MarkItemIndexDirty(oDestinationFolder)
        MarkFolderIndexDirty(oDestinationFolder)
    End Sub

    Private Sub MigratePOPMailbox(ByVal oPath As DirectoryInfo, ByVal wActivity As StreamWriter)
        Dim oSubFolders As DirectoryInfo() = oPath.GetDirectories()
        Dim sCylaTiaMailboxPath As String = CylaTiaConfiguration.GetMailboxDirectory(Me.Postoffice, Me.Mailbox).FullName

        ' Files directly in the account folder go to inbox. Each subfolder becomes a folder of the
        ' same name under the mailbox root and keeps *.tmp as its filter.
        ProcessRootDirectory(oPath, "*.tmp", sCylaTiaMailboxPath + "\inbox", wActivity)
        For Each oFolder As DirectoryInfo In oSubFolders
            ProcessDirectory(oFolder, "*.tmp", sCylaTiaMailboxPath, wActivity)
        Next
    End Sub

    Private Sub MigrateIMAPMailbox(ByVal oPath As DirectoryInfo, ByVal wActivity As StreamWriter)
        Dim oSubFolders As DirectoryInfo() = oPath.GetDirectories()
        Dim sCylaTiaMailboxPath As String = CylaTiaConfiguration.GetMailboxDirectory(Me.Postoffice, Me.Mailbox).FullName

        ' The root is still read with *.tmp, but subfolders are read with *.imap.
        ProcessRootDirectory(oPath, "*.tmp", sCylaTiaMailboxPath + "\inbox", wActivity)
        For Each oFolder As DirectoryInfo In oSubFolders
            ProcessDirectory(oFolder, "*.imap", sCylaTiaMailboxPath, wActivity)
        Next
    End Sub

    Public Shared Sub MarkFolderIndexDirty(ByVal DirtyFolder As DirectoryInfo)
        MarkIndexDirty(DirtyFolder, "_folder.dty")
    End Sub

    Public Shared Sub MarkItemIndexDirty(ByVal DirtyFolder As DirectoryInfo)
        MarkIndexDirty(DirtyFolder, "_change.dty")
    End Sub

    ''' <summary>
    ''' The marker is an empty file. Create followed by Close also empties an existing marker of the
    ''' same name.
    ''' </summary>
    Public Shared Sub MarkIndexDirty(ByVal DirtyFolder As DirectoryInfo, ByVal DirtyFileName As String)
        DirtyFolder.GetFile(DirtyFileName).Create.Close()
    End Sub

    ''' <summary>
    ''' A single leading slash or backslash is stripped so that Path.Combine does not treat
    ''' RelativePath as rooted and drop the mailbox directory. For example, "/Inbox" gives
    ''' mailbox\Inbox, while "//Inbox" still leaves "/Inbox".
    ''' </summary>
    Public Shared Function GetFolderDirectoryInfo(ByVal PostofficeName As String, ByVal MailboxName As String, ByVal RelativePath As String) As DirectoryInfo
        Dim oMailboxDirectory As DirectoryInfo = CylaTiaConfiguration.GetMailboxDirectory(PostofficeName, MailboxName)

        If RelativePath.StartsWith("/") Or RelativePath.StartsWith("\") Then
            RelativePath = RelativePath.Substring(1)
        End If

        Return New DirectoryInfo(Path.Combine(oMailboxDirectory.FullName, RelativePath))
    End Function

    Private ReadOnly Property StrategyConfiguration As IceWarpMigrationStrategy
        Get
            Return _StrategyConfiguration
        End Get
    End Property

    Private Shared ReadOnly Property SyncStateStorage As DirectoryInfo
        Get
            Return MigrationQueue.MigrationStateDirectory.GetSubdirectory("EWS", False)
        End Get
    End Property

    Public Sub New(ByVal MailboxOperation As MailboxMigrationOperation, _
        ByVal StrategyConfiguration As IceWarpMigrationStrategy)

        MyBase.New(MailboxOperation)
        ' This is set before any API access because IceWarpAPI passes the installation directory
        ' to Init on first use.
        Me._StrategyConfiguration = StrategyConfiguration

        'set the path we'll be coming from
        IceWarpInstallationDirectory = New DirectoryInfo(_StrategyConfiguration.IceWarpPath)

    End Sub

    Private Function OpenAccount(ByVal Domain As Object, ByVal AccountName As String) As Object
        Return InvokeMethod(Domain, "OpenAccount", New Object() {AccountName})
    End Function

    Private _IceWarpAPI As Object

    Private ReadOnly Property IceWarpAPI As Object
        Get
            ' The first read creates the COM object and calls Init on it; later reads return the
            ' same instance.
            If _IceWarpAPI Is Nothing Then
                'This code gets around a compilation issue and enables the class to load without the IceWarp COM registered.
                Dim APIObjectType As Type = GetTypeFromProgID("MerakCOM.APIObject")
                'handle IceWarp post v6
                If APIObjectType Is Nothing Then APIObjectType = GetTypeFromProgID("IceWarpCOM.APIObject")

                If APIObjectType Is Nothing Then Throw New Exception("A local IceWarp installation was not detected.")
                _IceWarpAPI = Activator.CreateInstance(APIObjectType)
                If _IceWarpAPI Is Nothing Then Throw New Exception("Failed to load the IceWarp API.")

                ' When no installation directory is set, Init receives an empty string.
                If IceWarpInstallationDirectory Is Nothing Then
                    InvokeMethod(_IceWarpAPI, "Init", New Object() {""})
                Else
                    InvokeMethod(_IceWarpAPI, "Init", New Object() {IceWarpInstallationDirectory.FullName})
                End If

            End If

            Return _IceWarpAPI
        End Get
    End Property

    Private _IceWarpInstallationDirectory As DirectoryInfo

    Public Property IceWarpInstallationDirectory() As DirectoryInfo
        Get
            Return _IceWarpInstallationDirectory
        End Get
        Set(ByVal value As DirectoryInfo)
            _IceWarpInstallationDirectory = value
        End Set
    End Property

    ''' <summary>
    ''' Late-bound call by name. An exception thrown inside the invoked method reaches the caller
    ''' wrapped in a TargetInvocationException.
    ''' </summary>
    Private Function InvokeMethod(ByVal o As Object, ByVal MethodName As String, Optional ByVal Arguments As Object() = Nothing) As Object
        Return o.GetType.InvokeMember(MethodName, BindingFlags.InvokeMethod, Nothing, o, Arguments)
    End Function

    Private Function GetProperty(ByVal o As Object, ByVal PropertyName As String) As String
        Dim oReturn As Object
        Dim sReturn As String = String.Empty

        oReturn = InvokeMethod(o, "GetProperty", New Object() {PropertyName})
        ' The assignment converts implicitly, so a numeric result becomes its text form before
        ' trimming.
        If oReturn IsNot Nothing Then sReturn = oReturn
        Return sReturn.Trim
    End Function

    Private Function OpenDomain(ByVal DomainName As String) As Object
        'open the domain
        Return InvokeMethod(IceWarpAPI, "OpenDomain", New Object() {DomainName})
    End Function

End Class
