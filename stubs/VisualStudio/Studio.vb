' Stand-in for Visual Studio: loads an add-in through its .AddIn registration file, opens a solution,
' shows the menus, clicks commands and builds, the way the IDE drives an add-in.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports EnvDTE

Public Class Studio
    Public ReadOnly Dte As DteHost
    Public ReadOnly App As EnvDTE80.DTE2
    Public ReadOnly AddIn As AddInHost
    Public Instance As Extensibility.IDTExtensibility2
    Private ReadOnly AddInAssembly As Assembly
    Private ReadOnly ClassName As String
    Private ReadOnly Pages As New Dictionary(Of String, String)
    Private ReadOnly PageObjects As New Dictionary(Of String, Object)

    Public Sub New(AddInFile As String, Optional SolutionFile As String = Nothing)
        ' What Windows always has and the add-in reads: the desktop settings key, and a browser on the PATH.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Control Panel\Desktop").Close()
        Environment.SetEnvironmentVariable("PATH", Path.GetDirectoryName(GetType(Studio).Assembly.Location) & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Dim ns As XNamespace = "http://schemas.microsoft.com/AutomationExtensibility"
        Dim Xml = XDocument.Load(AddInFile).Root
        Dim Folder = Path.GetDirectoryName(Path.GetFullPath(AddInFile))
        Dim Entry = Xml.Element(ns + "Addin")
        AddInAssembly = Assembly.LoadFrom(Path.Combine(Folder, Entry.Element(ns + "Assembly").Value))
        ClassName = Entry.Element(ns + "FullClassName").Value
        For Each Category In Xml.Descendants(ns + "Category")
            For Each Page In Category.Elements(ns + "SubCategory")
                Pages(Category.Attribute("Name").Value & "\" & Page.Attribute("Name").Value) = Page.Element(ns + "FullClassName").Value
            Next
        Next
        Dte = New DteHost(Me, Xml.Element(ns + "HostApplication").Element(ns + "Version").Value)
        If SolutionFile IsNot Nothing Then Dte.Solution = New SolutionHost(SolutionFile)
        AddIn = New AddInHost(Me) With {.Name = Entry.Element(ns + "FriendlyName").Value,
                                       .ProgID = ClassName, .SatelliteDllPath = AddInAssembly.Location}
        Dte.AddIns.Add(AddIn)
        App = Forwarder.WrapDte(Dte, AddInAssembly)
    End Sub

    ''' <summary>The object that an options page hands out through GetProperties.</summary>
    Public Function PageProperties(Category As String, Page As String) As Object
        Dim Key = Category & "\" & Page
        If Not PageObjects.ContainsKey(Key) Then
            Dim Result As Object = Nothing
            CreatePage(Key).GetProperties(Result)
            PageObjects(Key) = Result
        End If
        Return PageObjects(Key)
    End Function

    Public Function CreatePage(Key As String) As IDTToolsOptionsPage
        Return DirectCast(Activator.CreateInstance(AddInAssembly.GetType(Pages(Key))), IDTToolsOptionsPage)
    End Function

    Public Sub Connect()
        Instance = DirectCast(Activator.CreateInstance(AddInAssembly.GetType(ClassName)), Extensibility.IDTExtensibility2)
        ' The connect mode is always AfterStartup here, even on the first load; Visual Studio
        ' passes ext_cm_Startup to an add-in loaded as the IDE starts.
        Instance.OnConnection(App, Extensibility.ext_ConnectMode.ext_cm_AfterStartup, Forwarder.Wrap(Of EnvDTE.AddIn)(AddIn), New Object() {})
    End Sub

    Public Sub Disconnect(Mode As Extensibility.ext_DisconnectMode)
        Instance.OnDisconnection(Mode, New Object() {})
        Instance = Nothing
    End Sub

    Public Sub SelectProjects(ParamArray Names As String())
        Dte.Selected = Names.Select(Function(n) Dte.Solution.Find(n)).ToList()
    End Sub

    ''' <summary>Asks the add-in for a command's state and caption, as the IDE does before drawing it.</summary>
    Public Function QueryStatus(Command As CommandHost, ByRef Caption As String) As vsCommandStatus
        Dim Status As vsCommandStatus = vsCommandStatus.vsCommandStatusUnsupported
        Dim Text As Object = Command.ButtonText
        DirectCast(Instance, IDTCommandTarget).QueryStatus(Command.Name, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, Status, Text)
        Caption = CStr(Text)
        Return Status
    End Function

    ''' <summary>Each menu's add-in controls: position, caption and state.</summary>
    Public Function Menus() As List(Of String)
        Dim Lines As New List(Of String)
        For Each Bar In Dte.Commands.Bars.Values
            For Each Control In Bar.Controls.Where(Function(c) c.Command IsNot Nothing)
                Dim Caption As String = Nothing
                Dim Status = QueryStatus(Control.Command, Caption)
                Dim State = If((Status And vsCommandStatus.vsCommandStatusInvisible) <> 0, "hidden", If((Status And vsCommandStatus.vsCommandStatusEnabled) <> 0, "enabled", "disabled"))
                Lines.Add(String.Format("{0}, item {1}: ""{2}"" {3} ({4})", Bar.Name, Control.Index, Caption, State, Control.Command.Name))
            Next
        Next
        Return Lines
    End Function

    Public Function FindCommand(Name As String) As CommandHost
        Return Dte.Commands.FirstOrDefault(Function(c) c.Name = Name OrElse c.Name.EndsWith("." & Name))
    End Function

    ''' <summary>A click: the command runs only when the add-in says it is enabled.</summary>
    Public Function Click(Name As String) As Boolean
        Dim Command = FindCommand(Name)
        If Command Is Nothing OrElse (QueryStatus(Command, Nothing) And vsCommandStatus.vsCommandStatusEnabled) = 0 Then Return False
        Dim Handled As Boolean
        DirectCast(Instance, IDTCommandTarget).Exec(Command.Name, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, Handled)
        Return Handled
    End Function

    ''' <summary>
    ''' A build of the solution in each configuration in turn: begin, then each project's begin and done in
    ''' solution order, then done. A project fails when one of its files is missing on disk.
    ''' </summary>
    Public Sub Build(Action As vsBuildAction, ParamArray Configurations As String())
        Dim Events = Dte.Events.BuildEvents
        Dim Output = Dte.Windows.OutputWindowPanes(0)
        Events.Raise("OnBuildBegin", vsBuildScope.vsBuildScopeSolution, Action)
        For Each Configuration In Configurations
            ' Projects build in the order the .sln lists them, while Visual Studio orders them by
            ' their project dependencies.
            For Each Project In Dte.Solution.All.Where(Function(p) p.Kind <> "{2150E333-8FDC-42A3-9474-1A3956D46DE8}")
                Project.ActiveConfiguration = If(Project.Configurations.FirstOrDefault(Function(c) c.Name = Configuration), Project.ActiveConfiguration)
                ' The platform is always Win32 here, whatever the project's configurations name.
                Output.OutputString(String.Format("------ {0} started: Project: {1}, Configuration: {2} Win32 ------" & vbLf, Action.ToString().Substring(13), Project.Name, Configuration))
                Events.Raise("OnBuildProjConfigBegin", Project.UniqueName, Configuration, "Win32", Configuration & "|Win32")
                Dim Missing = If(Action = vsBuildAction.vsBuildActionClean, Nothing, Project.Files().FirstOrDefault(Function(f) Not File.Exists(f)))
                If Missing IsNot Nothing Then Output.OutputString("error: cannot open " & Missing & vbLf)
                Events.Raise("OnBuildProjConfigDone", Project.UniqueName, Configuration, "Win32", Configuration & "|Win32", Missing Is Nothing)
            Next
        Next
        Events.Raise("OnBuildDone", vsBuildScope.vsBuildScopeSolution, Action)
    End Sub

    Public Sub Open(File As String)
        Dte.Documents.Add(New DocumentHost(Dte.Documents, File))
    End Sub

    Public Function Pane(Name As String) As String
        Return Dte.Windows.OutputWindowPanes.First(Function(p) p.Name = Name).Text.ToString()
    End Function

End Class
