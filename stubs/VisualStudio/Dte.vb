' Stand-in for Visual Studio: the DTE object and the small objects behind it (output window, documents,
' add-ins, build events), with only the members that the add-in calls.
Imports System.Text

Public Class DteHost
    Public Name As String = "Microsoft Visual Studio"
    ''' <summary>
    ''' Always 1033 here, while Visual Studio reports the locale of its user interface.
    ''' </summary>
    Public LocaleID As Integer = 1033
    Public Version As String
    Public Solution As New SolutionHost()
    Public Selected As New List(Of ProjectHost)
    Public Commands As New CommandsHost()
    Public CommandBars As Object
    Public Windows As New OutputHost()
    Public Events As New EventsHost()
    Public Documents As New DocumentsHost()
    Public AddIns As New AddInsHost()
    Private ReadOnly Studio As Studio

    Public Sub New(Studio As Studio, Version As String)
        Me.Studio = Studio
        Me.Version = Version
    End Sub

    Public ReadOnly Property ActiveSolutionProjects As Object
        Get
            Return Selected.Select(Function(p) Forwarder.Wrap(Of EnvDTE.Project)(p)).ToArray()
        End Get
    End Property

    Public ReadOnly Property Properties(Category As String, Page As String) As PropertiesHost
        Get
            Return New PropertiesHost(Studio.PageProperties(Category, Page))
        End Get
    End Property

    ''' <summary>IServiceProvider.QueryService: the IDE serves IVsProfferCommands.</summary>
    Public Function QueryService(ByRef Service As Guid, ByRef Riid As Guid, ByRef Result As Object) As Integer
        ' Only IVsProfferCommands is served here and Riid is ignored; Visual Studio serves many
        ' more services through QueryService.
        If Service <> GetType(EnvDTE.IVsProfferCommands).GUID Then Return &H80004002 ' E_NOINTERFACE
        Result = Forwarder.Wrap(Of EnvDTE.IVsProfferCommands)(Commands)
        Return 0
    End Function
End Class

''' <summary>The Windows collection, the Output window and its Window object in one.</summary>
Public Class OutputHost
    Public Visible As Boolean
    Public OutputWindowPanes As New PanesHost()

    Public Function Item(Index As Object) As OutputHost
        ' Only the Output window kind is accepted here; Visual Studio's Windows.Item also finds
        ' its other windows.
        If Not String.Equals(CStr(Index), EnvDTE.Constants.vsWindowKindOutput, StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("no window " & CStr(Index))
        Return Me
    End Function

    Public ReadOnly Property [Object] As Object
        Get
            Return Forwarder.Wrap(Of EnvDTE.OutputWindow)(Me)
        End Get
    End Property
End Class

Public Class PanesHost
    Inherits List(Of PaneHost)

    Public Sub New()
        Add(New PaneHost("Build", "{1BD8A850-02D1-11D1-BEE7-00A0C913D1F8}"))
    End Sub

    Public Overloads Function Add(Name As String) As PaneHost
        Dim Pane As New PaneHost(Name, Guid.NewGuid().ToString("B").ToUpper)
        Add(Pane)
        Return Pane
    End Function
End Class

''' <summary>An Output pane: keeps its text and echoes each line to stdout behind its name.</summary>
Public Class PaneHost
    Public Name As String
    Public Guid As String
    Public ReadOnly Text As New StringBuilder()
    Private Line As String = ""

    Public Sub New(Name As String, Guid As String)
        Me.Name = Name
        Me.Guid = Guid
    End Sub

    Public Sub OutputString(Value As String)
        Text.Append(Value)
        Line &= Value
        While Line.Contains(vbLf)
            Console.WriteLine("[" & Name & "] " & Line.Substring(0, Line.IndexOf(vbLf)).TrimEnd(ChrW(13)))
            Line = Line.Substring(Line.IndexOf(vbLf) + 1)
        End While
    End Sub

    Public Sub Clear()
        Text.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing here; in Visual Studio it brings this pane to the front of the Output window.
    ''' </summary>
    Public Sub Activate()
    End Sub
End Class

Public Class DocumentsHost
    Inherits List(Of DocumentHost)
End Class

Public Class DocumentHost
    Public FullName As String
    Public Name As String
    Private ReadOnly Owner As DocumentsHost

    Public Sub New(Owner As DocumentsHost, Path As String)
        Me.Owner = Owner
        FullName = IO.Path.GetFullPath(Path)
        Name = IO.Path.GetFileName(Path)
    End Sub

    ''' <summary>
    ''' Nothing is written to disk here, whatever Save says; Visual Studio saves the document when
    ''' asked to.
    ''' </summary>
    Public Sub Close(Save As EnvDTE.vsSaveChanges)
        Owner.Remove(Me)
        Console.WriteLine("closed " & Name & If(Save = EnvDTE.vsSaveChanges.vsSaveChangesNo, " without saving", ""))
    End Sub
End Class

Public Class AddInsHost
    Inherits List(Of AddInHost)

    Public Function Item(Index As Object) As AddInHost
        Return Me(CInt(Index) - 1)
    End Function
End Class

Public Class AddInHost
    Public Name As String
    Public ProgID As String
    Public SatelliteDllPath As String
    Private ReadOnly Studio As Studio

    Public Sub New(Studio As Studio)
        Me.Studio = Studio
    End Sub

    ''' <summary>Switching an add-in off and on disconnects it and connects a new instance.</summary>
    Public Property Connected As Boolean
        Get
            Return Studio.Instance IsNot Nothing
        End Get
        Set(Value As Boolean)
            If Value = Connected Then Return
            If Value Then Studio.Connect() Else Studio.Disconnect(Extensibility.ext_DisconnectMode.ext_dm_UserClosed)
        End Set
    End Property
End Class

Public Class EventsHost
    Public BuildEvents As New BuildEventsHost()
End Class

''' <summary>The build events: handlers come in through the event interface's add_ and remove_ calls.</summary>
Public Class BuildEventsHost
    Private ReadOnly Handlers As New Dictionary(Of String, [Delegate])

    Public Sub Raise(Name As String, ParamArray Args As Object())
        If Handlers.ContainsKey(Name) AndAlso Handlers(Name) IsNot Nothing Then Handlers(Name).DynamicInvoke(Args)
    End Sub

    Private Sub Change(Name As String, Handler As [Delegate], Add As Boolean)
        Dim Current As [Delegate] = Nothing
        Handlers.TryGetValue(Name, Current)
        Handlers(Name) = If(Add, [Delegate].Combine(Current, Handler), [Delegate].Remove(Current, Handler))
    End Sub

    Public Sub add_OnBuildBegin(Handler As [Delegate])
        Change("OnBuildBegin", Handler, True)
    End Sub
    Public Sub remove_OnBuildBegin(Handler As [Delegate])
        Change("OnBuildBegin", Handler, False)
    End Sub
    Public Sub add_OnBuildDone(Handler As [Delegate])
        Change("OnBuildDone", Handler, True)
    End Sub
    Public Sub remove_OnBuildDone(Handler As [Delegate])
        Change("OnBuildDone", Handler, False)
    End Sub
    Public Sub add_OnBuildProjConfigBegin(Handler As [Delegate])
        Change("OnBuildProjConfigBegin", Handler, True)
    End Sub
    Public Sub remove_OnBuildProjConfigBegin(Handler As [Delegate])
        Change("OnBuildProjConfigBegin", Handler, False)
    End Sub
    Public Sub add_OnBuildProjConfigDone(Handler As [Delegate])
        Change("OnBuildProjConfigDone", Handler, True)
    End Sub
    Public Sub remove_OnBuildProjConfigDone(Handler As [Delegate])
        Change("OnBuildProjConfigDone", Handler, False)
    End Sub
End Class
