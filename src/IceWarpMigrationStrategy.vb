''' <summary>
''' Describes the direct IceWarp message-store strategy: it carries one setting, the IceWarp path,
''' shown under General in a property grid, and hands each mailbox operation a new
''' IceWarpMigrationStrategyWorker built with a reference to this strategy.
''' </summary>
<ComponentModel.DisplayName("IceWarp")> _
Public Class IceWarpMigrationStrategy
  Inherits MigrationStrategy

  Private _IceWarpPath As String

  Public Overrides ReadOnly Property Name() As String
    Get
      Return "Direct from IceWarp Message Store"
    End Get
  End Property

  Public Overrides ReadOnly Property Executable() As Boolean
    Get
      Return True
    End Get
  End Property

  Public Overrides Function GetExecutionWorker(ByVal MailboxOperation As MailboxMigrationOperation) As MigrationStrategyWorker
    Return New IceWarpMigrationStrategyWorker(MailboxOperation, Me)
  End Function

  Public Sub New()
    ' Starts as an empty string rather than Nothing.
    IceWarpPath = ""
  End Sub

  <ComponentModel.Category("General")> _
  <ComponentModel.DisplayName("Path")> _
  <ComponentModel.Description("The path to the IceWarp location")> _
  Public Property IceWarpPath() As String
    Get
      Return _IceWarpPath
    End Get
    Set(ByVal value As String)
      _IceWarpPath = value
    End Set
  End Property

  Protected Overrides Function ValidateStrategySpecificConfiguration(ByRef ErrorDescription As String) As Boolean
    ' Adds no IceWarp-specific checks, so the result is whatever the base validation returns.
    Return MyBase.ValidateStrategySpecificConfiguration(ErrorDescription)
  End Function

  Protected Overrides Sub CopyConfiguration(ByVal Target As MigrationStrategy)
    ' DirectCast throws if Target is not an IceWarpMigrationStrategy; only the path is copied.
    Dim IceWarpStrategy As IceWarpMigrationStrategy = DirectCast(Target, IceWarpMigrationStrategy)

    IceWarpStrategy.IceWarpPath = IceWarpPath
  End Sub

End Class
