' Stand-in for Visual Studio: the solution and its projects, read from a real .sln and the VS 2008
' .vcproj files it names, as the add-in sees them through EnvDTE.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Public Class SolutionHost
    Public Const VCProjectKind As String = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"

    Public IsOpen As Boolean
    Public ReadOnly All As New List(Of ProjectHost)
    Public ReadOnly Projects As New List(Of ProjectHost)

    Public Sub New(Optional Path As String = Nothing)
        If Path Is Nothing Then Return
        IsOpen = True
        Dim Folder = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Path))
        Dim Text = File.ReadAllText(Path)
        Dim ById As New Dictionary(Of String, ProjectHost)
        For Each m As Match In Regex.Matches(Text, "Project\(""(\{[^}]+\})""\)\s*=\s*""([^""]*)""\s*,\s*""([^""]*)""\s*,\s*""(\{[^}]+\})""")
            Dim Project As New ProjectHost(m.Groups(2).Value, m.Groups(3).Value, m.Groups(1).Value.ToUpper, Folder)
            All.Add(Project)
            ById(m.Groups(4).Value.ToUpper) = Project
        Next
        Projects.AddRange(All)
        ' NestedProjects: "{child} = {folder}"; a solution folder holds its projects as SubProject items.
        Dim Nested = Regex.Match(Text, "NestedProjects\)[^\r\n]*(.*?)EndGlobalSection", RegexOptions.Singleline).Groups(1).Value
        For Each m As Match In Regex.Matches(Nested, "(\{[^}]+\})\s*=\s*(\{[^}]+\})")
            Dim Child = ById(m.Groups(1).Value.ToUpper), Folder2 = ById(m.Groups(2).Value.ToUpper)
            Folder2.ProjectItems.Add(New ProjectItemHost(Folder2.ProjectItems, Child.Name, Nothing) With {.SubProject = Child})
            Projects.Remove(Child)
        Next
    End Sub

    Public Function Find(Name As String) As ProjectHost
        Dim Project = All.FirstOrDefault(Function(p) p.Name = Name)
        If Project Is Nothing Then Throw New ArgumentException("no project named " & Name)
        Return Project
    End Function
End Class

Public Class ProjectHost
    Public Name As String
    Public UniqueName As String
    Public Kind As String
    Public FullName As String
    Public ProjectItems As ProjectItemsHost
    Public ReadOnly Configurations As New List(Of ConfigurationHost)
    Public ActiveConfiguration As ConfigurationHost

    Public Sub New(Name As String, UniqueName As String, Kind As String, SolutionFolder As String)
        Me.Name = Name
        Me.UniqueName = UniqueName
        Me.Kind = Kind
        Me.FullName = Path.Combine(SolutionFolder, UniqueName.Replace("\"c, "/"c))
        ProjectItems = New ProjectItemsHost(Me)
        ' Projects of any other kind get no configurations and no items here, while Visual Studio
        ' lists their items too.
        If Kind <> SolutionHost.VCProjectKind Then Return
        Dim Xml = XDocument.Load(FullName).Root
        Me.Name = CStr(Xml.Attribute("Name"))
        For Each Config In Xml.Element("Configurations").Elements("Configuration")
            Configurations.Add(New ConfigurationHost(CStr(Config.Attribute("Name")).Split("|"c)(0), CStr(Config.Attribute("ConfigurationType"))))
        Next
        ' The first configuration in the .vcproj becomes active; Visual Studio takes the active
        ' one from the solution's settings.
        ActiveConfiguration = Configurations.FirstOrDefault()
        ReadFiles(Xml.Element("Files"), ProjectItems)
    End Sub

    Private Sub ReadFiles(Element As XElement, Into As ProjectItemsHost)
        If Element Is Nothing Then Return
        For Each Child In Element.Elements()
            If Child.Name = "Filter" Then
                Dim Filter As New ProjectItemHost(Into, CStr(Child.Attribute("Name")), Nothing)
                Into.Add(Filter)
                ReadFiles(Child, Filter.ProjectItems)
            ElseIf Child.Name = "File" Then
                Into.Add(New ProjectItemHost(Into, Nothing, FilePath(Child)))
            End If
        Next
    End Sub

    Private Function FilePath(File As XElement) As String
        Return Path.GetFullPath(Path.Combine(Directory, CStr(File.Attribute("RelativePath")).Replace("\"c, "/"c)))
    End Function

    ''' <summary>Writes a file that the add-in added or removed into the .vcproj, as the IDE saves a changed project.</summary>
    Public Sub Save(File As String, Added As Boolean)
        If Kind <> SolutionHost.VCProjectKind Then Return
        Dim Xml = XDocument.Load(FullName)
        If Added Then
            Dim Relative = Uri.UnescapeDataString(New Uri(Directory).MakeRelativeUri(New Uri(File)).ToString()).Replace("/"c, "\"c)
            Xml.Root.Element("Files").Add(New XElement("File", New XAttribute("RelativePath", If(Relative.StartsWith(".."), "", ".\") & Relative)))
        Else
            Xml.Root.Element("Files").Descendants("File").Where(Function(f) FilePath(f) = File).Remove()
        End If
        Xml.Save(FullName)
    End Sub

    Public ReadOnly Property Directory As String
        Get
            Return Path.GetDirectoryName(FullName) & Path.DirectorySeparatorChar
        End Get
    End Property

    Public ReadOnly Property Properties As PropertiesHost
        Get
            ' Only ProjectDirectory is held, so reading any other property name throws
            ' KeyNotFoundException from the dictionary.
            Return New PropertiesHost(New Dictionary(Of String, Object) From {{"ProjectDirectory", Directory}})
        End Get
    End Property

    Public ReadOnly Property ConfigurationManager As ProjectHost
        Get
            ' The project itself stands in for its configuration manager, which is a separate
            ' object with its own members in Visual Studio.
            Return Me
        End Get
    End Property

    ''' <summary>Every file of the project, for the build: a missing one fails it.</summary>
    Public Function Files() As List(Of String)
        Dim Result As New List(Of String)
        ProjectItems.Collect(Result)
        Return Result
    End Function
End Class

Public Class ConfigurationHost
    Public Name As String
    Public ConfigurationType As String
    Public Sub New(Name As String, ConfigurationType As String)
        Me.Name = Name
        Me.ConfigurationType = ConfigurationType
    End Sub
    Public ReadOnly Property Properties As PropertiesHost
        Get
            ' Only ConfigurationType can be read from a configuration here.
            Return New PropertiesHost(New Dictionary(Of String, Object) From {{"ConfigurationType", ConfigurationType}})
        End Get
    End Property
End Class

Public Class ProjectItemsHost
    Inherits List(Of ProjectItemHost)
    Public ContainingProject As ProjectHost

    Public Sub New(Project As ProjectHost)
        ContainingProject = Project
    End Sub

    ''' <summary>A bare name is taken from the project's folder.</summary>
    Public Function AddFromFile(FileName As String) As ProjectItemHost
        Dim Added As New ProjectItemHost(Me, Nothing, Path.Combine(ContainingProject.Directory, FileName))
        Add(Added)
        ContainingProject.Save(Added.Path, True)
        Return Added
    End Function

    Public Sub Collect(Into As List(Of String))
        For Each Child In Me
            If Child.Path IsNot Nothing Then Into.Add(Child.Path)
            Child.ProjectItems.Collect(Into)
        Next
    End Sub
End Class

Public Class ProjectItemHost
    Public Name As String
    Public Path As String
    Public SubProject As ProjectHost
    Public ProjectItems As ProjectItemsHost
    Private ReadOnly Parent As ProjectItemsHost

    Public Sub New(Parent As ProjectItemsHost, Name As String, Path As String)
        Me.Parent = Parent
        Me.Name = If(Name, IO.Path.GetFileName(Path))
        Me.Path = Path
        ProjectItems = New ProjectItemsHost(Parent.ContainingProject)
    End Sub

    Public ReadOnly Property FileNames(Index As Short) As String
        Get
            ' Index is ignored here; Visual Studio uses it to pick among an item's file names.
            Return Path
        End Get
    End Property

    Public Sub Remove()
        Parent.Remove(Me)
        Parent.ContainingProject.Save(Path, False)
    End Sub
End Class

''' <summary>Properties by name: from a table, or read and written on an object's own properties.</summary>
Public Class PropertiesHost
    Private ReadOnly Source As Object
    Public Sub New(Source As Object)
        Me.Source = Source
    End Sub
    Public Function Item(Index As Object) As PropertyHost
        Return New PropertyHost(Source, CStr(Index))
    End Function
End Class

Public Class PropertyHost
    Private ReadOnly Source As Object
    Private ReadOnly Name As String
    Public Sub New(Source As Object, Name As String)
        Me.Source = Source
        Me.Name = Name
    End Sub
    Public Property Value As Object
        Get
            If TypeOf Source Is IDictionary(Of String, Object) Then Return DirectCast(Source, IDictionary(Of String, Object))(Name)
            Return CallByName(Source, Name, CallType.Get)
        End Get
        Set(v As Object)
            CallByName(Source, Name, CallType.Let, v)
        End Set
    End Property
End Class
