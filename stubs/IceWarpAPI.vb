' Stand-in for IceWarp's COM API (ProgID IceWarpCOM.APIObject), which cannot be had here: it
' answers the plug-in's late-bound calls from a plain XML file, IceWarpAPI.xml, in the installation
' directory. Its root element IceWarp holds the server's properties as attributes; each Domain
' element, and each Account element in it, a Name attribute and its properties.
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Stand-in for Type.GetTypeFromProgID, which Mono leaves unimplemented: the class of a loaded
''' assembly whose ProgId attribute is ProgID, or Nothing when there is none.
''' </summary>
Public Module ProgIDActivation
    Public Function GetTypeFromProgID(ByVal ProgID As String) As Type
        For Each LoadedAssembly As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            Dim Types As Type()
            Try
                Types = LoadedAssembly.GetTypes()
            Catch ex As Reflection.ReflectionTypeLoadException
                Types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray
            End Try
            For Each Candidate As Type In Types
                Dim Attribute As ProgIdAttribute = Candidate.GetCustomAttributes(GetType(ProgIdAttribute), False).FirstOrDefault
                If Attribute IsNot Nothing AndAlso Attribute.Value = ProgID Then Return Candidate
            Next
        Next
        Return Nothing
    End Function
End Module

Namespace IceWarpCOM

    ''' <summary>
    ''' A server, domain or account: its properties are the attributes of its element.
    ''' </summary>
    Public MustInherit Class PropertyObject
        Protected Element As XElement

        Public Overridable Function GetProperty(ByVal Name As String) As Object
            Return Element.Attribute(Name)?.Value
        End Function
    End Class

    <ProgId("IceWarpCOM.APIObject")>
    Public Class APIObject
        Inherits PropertyObject

        Private InstallPath As String

        ''' <summary>
        ''' Opens the installation at Path, or at ICEWARP_PATH when Path is empty; without its
        ''' IceWarpAPI.xml the server has no domains.
        ''' </summary>
        Public Sub Init(ByVal Path As String)
            If String.IsNullOrEmpty(Path) Then Path = Environment.GetEnvironmentVariable("ICEWARP_PATH")
            Element = New XElement("IceWarp")
            If String.IsNullOrEmpty(Path) Then Return
            InstallPath = IO.Path.GetFullPath(Path)
            Dim FileName As String = IO.Path.Combine(InstallPath, "IceWarpAPI.xml")
            If File.Exists(FileName) Then Element = XElement.Load(FileName)
        End Sub

        Public Overrides Function GetProperty(ByVal Name As String) As Object
            If Name = "C_InstallPath" Then Return InstallPath
            Dim Value As String = MyBase.GetProperty(Name)
            If Name = "C_System_Storage_Dir_MailPath" AndAlso Value IsNot Nothing Then Return IO.Path.Combine(InstallPath, Value)
            Return Value
        End Function

        Private ReadOnly Property Domains As List(Of XElement)
            Get
                Return Element.Elements("Domain").ToList
            End Get
        End Property

        Public Function GetDomainList() As String
            Return String.Join(";", Domains.Select(Function(d) d.@Name))
        End Function

        Public Function GetDomainCount() As Integer
            Return Domains.Count
        End Function

        Public Function GetDomain(ByVal Index As Integer) As String
            Return Domains(Index).@Name
        End Function

        Public Function GetDomainIndex(ByVal Name As String) As Integer
            Return Domains.FindIndex(Function(d) String.Equals(d.@Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function OpenDomain(ByVal Name As String) As Object
            Dim Index As Integer = GetDomainIndex(Name)
            If Index < 0 Then Return Nothing
            Return New DomainObject(Domains(Index))
        End Function
    End Class

    Public Class DomainObject
        Inherits PropertyObject

        Friend Sub New(ByVal Element As XElement)
            Me.Element = Element
        End Sub

        Public Function GetAccountList() As String
            Return String.Join(";", Element.Elements("Account").Select(Function(a) a.@Name))
        End Function

        Public Function OpenAccount(ByVal Name As String) As Object
            Dim Account As XElement = Element.Elements("Account").FirstOrDefault(Function(a) String.Equals(a.@Name, Name, StringComparison.OrdinalIgnoreCase))
            If Account Is Nothing Then Return Nothing
            Return New AccountObject(Account)
        End Function
    End Class

    Public Class AccountObject
        Inherits PropertyObject

        Friend Sub New(ByVal Element As XElement)
            Me.Element = Element
        End Sub

        Public ReadOnly Property EmailAddress As String
            Get
                Return Element.@Name & "@" & Element.Parent.@Name
            End Get
        End Property
    End Class

End Namespace
