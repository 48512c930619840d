' Stand-in for the CylaTia host's migration SDK (CylaTia.Migration, CylaTia.Migration.Interface and
' CylaTia.Migration.Model), which cannot be had here: only what the plug-in calls, and the calls by
' which the host drives a source, a strategy and its worker.
Imports System.IO
Imports CylaTia.Forms

Namespace CylaTia.Migration.Interface

    ''' <summary>
    ''' What the host loads from a plug-in: the source to migrate from and the pages that set it up.
    ''' </summary>
    Public MustInherit Class MigrationWizardSource
        Public MustOverride ReadOnly Property Source As CylaTia.Migration.MigrationSource
        Public MustOverride ReadOnly Property Pages As List(Of WizardPage)
    End Class

    ''' <summary>
    ''' The Context of the wizard that shows a MigrationWizardSource's pages.
    ''' </summary>
    Public Class MigrationWizardData
        Public Sub New(ByVal WizardSource As MigrationWizardSource)
            Me.WizardSource = WizardSource
        End Sub

        Public Property WizardSource As MigrationWizardSource
    End Class

End Namespace

Namespace CylaTia.Migration.Model

    Public Class Postoffice
        Public Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub

        Public Property Name As String
        Public ReadOnly Property Domains As New List(Of String)
        Public ReadOnly Property Mailboxes As New List(Of Mailbox)

        Public Sub AddDomain(ByVal Name As String)
            Domains.Add(Name)
        End Sub

        Public Function AddMailbox(ByVal Name As String, ByVal Password As String) As Mailbox
            Dim NewMailbox As New Mailbox With {.Name = Name, .Password = Password}
            Mailboxes.Add(NewMailbox)
            Return NewMailbox
        End Function
    End Class

    Public Class Mailbox
        Public Property Name As String
        Public Property Password As String
        Public Property EmailAddress As String
        Public Property DiskQuota As Double
        Public Property MailboxType As String
        Public Property AddressMaps As String
        Public Property MailboxLoginEnabled As Boolean = True
        Public Property MailboxEnabled As Boolean = True
    End Class

End Namespace

Namespace CylaTia.Migration

    Public MustInherit Class MigrationSource
        Public Event ProgressChanged(ByVal Progress As Integer, ByVal Maximum As Integer)

        Public MustOverride ReadOnly Property AvailableMigrationStrategies As List(Of Type)
        Public MustOverride Function GetPostofficeNames() As List(Of String)
        Protected MustOverride Function ConstructPostofficeModel(ByVal PostofficeName As String) As Model.Postoffice
        Protected MustOverride Function CountMailboxesInPostoffice(ByVal PostofficeName As String) As Integer

        Public ReadOnly Property Progress As Integer
        Public ReadOnly Property ProgressMaximum As Integer
        Public ReadOnly Property CancellationPending As Boolean

        ''' <summary>
        ''' How the host has a postoffice built: progress runs from 0 to the mailbox count.
        ''' </summary>
        Public Function GetPostofficeModel(ByVal PostofficeName As String) As Model.Postoffice
            _ProgressMaximum = CountMailboxesInPostoffice(PostofficeName)
            _Progress = 0
            _CancellationPending = False
            Return ConstructPostofficeModel(PostofficeName)
        End Function

        Protected Sub IncrementProgress(ByVal State As Object)
            _Progress += 1
            RaiseEvent ProgressChanged(_Progress, _ProgressMaximum)
        End Sub

        Public Sub Cancel()
            _CancellationPending = True
        End Sub
    End Class

    Public MustInherit Class MigrationStrategy
        Public MustOverride ReadOnly Property Name As String
        Public MustOverride ReadOnly Property Executable As Boolean
        Public MustOverride Function GetExecutionWorker(ByVal MailboxOperation As MailboxMigrationOperation) As MigrationStrategyWorker
        Protected MustOverride Sub CopyConfiguration(ByVal Target As MigrationStrategy)

        Protected Overridable Function ValidateStrategySpecificConfiguration(ByRef ErrorDescription As String) As Boolean
            Return True
        End Function

        Public Function ValidateConfiguration(ByRef ErrorDescription As String) As Boolean
            Return ValidateStrategySpecificConfiguration(ErrorDescription)
        End Function

        ''' <summary>
        ''' A new strategy of the same type, with this one's configuration copied into it.
        ''' </summary>
        Public Function Clone() As MigrationStrategy
            Dim Copy As MigrationStrategy = DirectCast(Activator.CreateInstance(Me.GetType), MigrationStrategy)
            CopyConfiguration(Copy)
            Return Copy
        End Function
    End Class

    Public MustInherit Class MigrationStrategyWorker
        Private ReadOnly Operation As MailboxMigrationOperation

        Public Sub New(ByVal MailboxOperation As MailboxMigrationOperation)
            Operation = MailboxOperation
        End Sub

        Public ReadOnly Property PercentComplete As Integer

        Protected MustOverride Sub MigrateMailbox(ByVal MailboxOperation As MailboxMigrationOperation)

        Public Sub Execute()
            MigrateMailbox(Operation)
        End Sub

        Protected Sub ResetProgress()
            _PercentComplete = 0
        End Sub

        ''' <summary>
        ''' The mailbox's activity log in the migration state directory.
        ''' </summary>
        Public Shared Function GetMigrationFlagFileName(ByVal Postoffice As String, ByVal Mailbox As String) As String
            Return Path.Combine(MigrationQueue.MigrationStateDirectory.FullName, Postoffice & "_" & Mailbox & ".log")
        End Function
    End Class

    Public Class MailboxMigrationOperation
        Public Sub New(ByVal Postoffice As String, ByVal Mailbox As String)
            Me.Postoffice = Postoffice
            Me.Mailbox = Mailbox
        End Sub

        Public Property Postoffice As String
        Public Property Mailbox As String
    End Class

    Public Class MigrationQueue
        Public Shared ReadOnly Property MigrationStateDirectory As DirectoryInfo
            Get
                Return Directory.CreateDirectory(Path.Combine(CylaTiaConfiguration.DataRoot, "Migration"))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Plain stand-in of the host's own IMAP strategy: offered, but it migrates nothing here.
    ''' </summary>
    Public Class IMAPMigrationStrategy
        Inherits MigrationStrategy

        Public Overrides ReadOnly Property Name As String
            Get
                Return "IMAP"
            End Get
        End Property

        Public Overrides ReadOnly Property Executable As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function GetExecutionWorker(ByVal MailboxOperation As MailboxMigrationOperation) As MigrationStrategyWorker
            Return Nothing
        End Function

        Protected Overrides Sub CopyConfiguration(ByVal Target As MigrationStrategy)
        End Sub
    End Class

End Namespace
