' Registers IceWarp as a migration source in the wizard. It supplies an IceWarpMigrationSource and
' a single page that asks for the installation directory.
Imports System.ComponentModel
Imports CylaTia.Forms
Imports CylaTia.Migration.Interface

<DisplayName("IceWarp"), _
IconAttribute(SmallIconName:="SmallIcon.png", LargeIconName:="LargeIcon.png"), _
[Description]("Migrate from an IceWarp installation on this machine.")> _
Public Class IceWarpMigrationWizard
    Inherits CylaTia.Migration.Interface.MigrationWizardSource

    Private _Source As New IceWarpMigrationSource

    Public Overrides ReadOnly Property Source As CylaTia.Migration.MigrationSource
        Get
            Return _Source
        End Get
    End Property

    Private _Pages As List(Of WizardPage)
    Public Overrides ReadOnly Property Pages As System.Collections.Generic.List(Of CylaTia.Forms.WizardPage)
        Get
            ' The page list is built on the first read, and the same list is returned afterwards.
            If _Pages Is Nothing Then
                _Pages = New List(Of WizardPage)
                _Pages.Add(New IceWarpInstallationDirectoryEntry)
            End If
            Return _Pages
        End Get
    End Property
End Class
