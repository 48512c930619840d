' Stand-in for the CylaTia host's helpers (CylaTia, CylaTia.Administration) and the PriraTo.IO
' extensions, which cannot be had here: only the members that the plug-in calls.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography

Namespace CylaTia

    Public Class CylaTiaConfiguration
        ''' <summary>
        ''' The CylaTia data root: CYLATIA_DATA, else a folder CylaTia in the temp folder.
        ''' </summary>
        Public Shared ReadOnly Property DataRoot As String
            Get
                Dim Root As String = Environment.GetEnvironmentVariable("CYLATIA_DATA")
                If String.IsNullOrEmpty(Root) Then Root = Path.Combine(Path.GetTempPath(), "CylaTia")
                Return Path.GetFullPath(Root)
            End Get
        End Property

        Public Shared Function GetMailboxDirectory(ByVal Postoffice As String, ByVal Mailbox As String) As DirectoryInfo
            Return New DirectoryInfo(Path.Combine(DataRoot, Postoffice, Mailbox))
        End Function
    End Class

End Namespace

Namespace CylaTia.Administration

    Public Module Utilities
        Private Const PasswordCharacters As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnopqrstuvwxyz23456789"

        Public Function RandomPassword() As String
            Dim Bytes(15) As Byte
            Using Generator As New RNGCryptoServiceProvider
                Generator.GetBytes(Bytes)
            End Using
            Return New String(Bytes.Select(Function(b) PasswordCharacters(b Mod PasswordCharacters.Length)).ToArray)
        End Function
    End Module

    Public Module modLibrary
        ''' <summary>
        ''' False for an empty name, "." or "..", or a name with a character that Windows forbids in
        ''' a folder name.
        ''' </summary>
        Public Function ValidDirectoryName(ByVal Name As String) As Boolean
            If String.IsNullOrEmpty(Name) OrElse Name = "." OrElse Name = ".." Then Return False
            Return Not Name.Any(Function(c) c < " "c OrElse "\/:*?""<>|".Contains(c))
        End Function
    End Module

End Namespace

Namespace PriraTo.IO

    Public Module DirectoryInfoExtensions
        <Extension>
        Public Function GetFile(ByVal Folder As DirectoryInfo, ByVal Name As String) As FileInfo
            Return New FileInfo(Path.Combine(Folder.FullName, Name))
        End Function

        <Extension>
        Public Function GetSubdirectory(ByVal Folder As DirectoryInfo, ByVal Name As String, ByVal Create As Boolean) As DirectoryInfo
            Dim Subdirectory As New DirectoryInfo(Path.Combine(Folder.FullName, Name))
            If Create Then Subdirectory.Create()
            Return Subdirectory
        End Function
    End Module

End Namespace
