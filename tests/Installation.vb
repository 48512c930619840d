' Helpers of the tests: an IceWarp installation and a CylaTia data root, each in a new temp folder.
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Installation
    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ''' <summary>
    ''' Writes the server's IceWarpAPI.xml into a new installation folder, points ICEWARP_PATH at it
    ''' and CYLATIA_DATA at a new data root, and returns the installation's path.
    ''' </summary>
    Public Function Create(ByVal Server As XElement) As String
        Dim Folder As String = NewFolder()
        Server.Save(Path.Combine(Folder, "IceWarpAPI.xml"))
        Environment.SetEnvironmentVariable("ICEWARP_PATH", Folder)
        Environment.SetEnvironmentVariable("CYLATIA_DATA", NewFolder())
        Return Folder
    End Function

    Public Function OpenSource(ByVal Server As XElement) As IceWarpMigrationSource
        Return New IceWarpMigrationSource With {.IceWarpInstallationDirectory = New DirectoryInfo(Create(Server))}
    End Function
End Module
