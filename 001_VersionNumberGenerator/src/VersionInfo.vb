' Adds a generated C/C++ version header to Visual C++ projects in the open solution through the
' Visual Studio automation model. The two Friend entry points walk either the selected projects or
' the solution's projects and filter them by project kind and active configuration type. For each
' match they locate or create the header file, then remove and re-add it as a project item. The
' header text is built from localized resource strings for a configured or IDE culture and written
' in that culture's ANSI code page. Progress goes to a named output pane, which is instance state
' that must be set before any per-project work runs.
#Region " Imports "

Imports System
Imports System.Globalization
Imports System.Resources
Imports System.IO

Imports EnvDTE
Imports EnvDTE80
Imports VSLangProj
#End Region

''' <summary>
''' Holds the IDE handles, the resource and culture state, and per-project scratch fields (paths,
''' buffer, streams) that the methods overwrite on each project. One instance therefore processes
''' one project at a time.
''' </summary>
Public Class VersionInfo
#Region " Variables "
    Friend Tools As Tools
    Friend StringResources As ResourceManager
    Friend CultureInfo As CultureInfo

    Public Const VersionInfoName As String = "VersionInfo"
    Public Const VersionInfoHeaderName As String = "VersionInfo.h"
    Public Const ResourceHeaderName As String = "resource.h"

    ''' <summary>
    ''' Regular expression that lazily matches from the word VS_VERSION_INFO up to the first
    ''' following line that starts with END as a whole word.
    ''' </summary>
    Friend Const VersionInfoResourceTemplate As String = "\bVS_VERSION_INFO.*?\nEND\b"

    Private App As DTE2
    Private Projects As Projects
    Private VSProject As VSProject
    Private OutputWindow As Window
    Private OutputWindowPane As OutputWindowPane
    Private OutputWindowPaneName As String

    Protected ProjectName As String
    Protected VersionInfoHeaderPath As String
    Protected ResourceHeaderPath As String = ""
    Protected VersionInfoResourcePathList As ArrayList
    Protected Buffer As String
    Protected FileStream As FileStream
    Protected StreamReader As StreamReader
    Protected StreamWriter As StreamWriter
    Protected Result As Boolean
    Protected CreationDate As String
#End Region

#Region " Project Item functions "
    ''' <summary>
    ''' Depth-first search that only matches leaf items; items with children are descended into,
    ''' never compared by name. It returns the first file name of the first matching leaf (FileNames
    ''' is 1-based), or Nothing when no leaf matches.
    ''' </summary>
    Private Function SearchForItem(ByVal ProjectItems As ProjectItems, ByVal Item As String) As String
        ' Shared by every recursion level of this instance. Each call resets it, so after a nested
        ' call returns, True means that call found the item and its result must be passed up
        ' unchanged.
        Static Found As Boolean = False
        Found = False
        Dim FilesForItem As String

        For Each NextProjectItem As ProjectItem In ProjectItems
            If NextProjectItem.ProjectItems.Count = 0 Then
                If NextProjectItem.Name = Item Then
                    Found = True
                    Return NextProjectItem.FileNames(1)
                End If
            Else
                FilesForItem = SearchForItem(NextProjectItem.ProjectItems, Item)
                If Found Then Return FilesForItem
            End If
        Next
        Return Nothing
    End Function

    Friend Function ProjectVersionInfoHeaderExist(ByVal Project As Project) As Boolean
        ' In VB, comparing a String to Nothing with = is also true for an empty string, so an
        ' empty path counts as not found.
        Return Not (SearchForItem(Project.ProjectItems, VersionInfoHeaderName) = Nothing)
    End Function

    Friend Function ProjectVersionInfoHeaderPath(ByVal Project As Project) As String
        ProjectVersionInfoHeaderPath = SearchForItem(Project.ProjectItems, VersionInfoHeaderName)
        If ProjectVersionInfoHeaderPath = Nothing Then
            ' Fallback for a header not yet in the project. The name is appended directly to the
            ' ProjectDirectory value, so that value must already end with a path separator.
            ProjectVersionInfoHeaderPath = Project.Properties.Item("ProjectDirectory").Value.ToString & VersionInfoHeaderName
        End If
    End Function

    Friend Function ProjectFilePath(ByVal Project As Project, ByVal FileName As String) As String
        ProjectFilePath = SearchForItem(Project.ProjectItems, FileName)
        If ProjectFilePath = Nothing Then
            ' Same fallback as the header path, for any file name.
            ProjectFilePath = Project.Properties.Item("ProjectDirectory").Value.ToString & FileName
        End If
    End Function

    ''' <summary>
    ''' Removes a leaf item with the given name. Exit Sub ends only the current recursion level; the
    ''' calling level keeps scanning, so a same-named leaf in another folder can also be removed.
    ''' </summary>
    Private Sub RemoveProjectItem(ByVal ProjectItems As ProjectItems, ByVal ItemName As String)
        For Each ProjectItem As ProjectItem In ProjectItems
            If ProjectItem.ProjectItems.Count = 0 Then
                If ProjectItem.Name = ItemName Then
                    ProjectItem.Remove()
                    Exit Sub
                End If
            Else
                RemoveProjectItem(ProjectItem.ProjectItems, ItemName)
            End If
        Next
    End Sub

    Private Sub ReloadProjectItem(ByVal Project As Project, ByVal ItemName As String)
        ' The path must be resolved before removal. Once the item is gone, the search fails and
        ' only the directory fallback would remain.
        Dim ItemPath As String = ProjectFilePath(Project, ItemName)
        RemoveProjectItem(Project.ProjectItems, ItemName)
        ' Re-adding from disk makes the project pick up the file as it now exists. If the item was
        ' never in the project, removal does nothing and this simply adds it.
        Project.ProjectItems.AddFromFile(ItemPath)
    End Sub

    Private Sub ReloadProjectItems(ByVal Project As Project, ByVal ParamArray ItemNames() As String)
        For Each ItemName As String In ItemNames
            ReloadProjectItem(Project, ItemName)
        Next
    End Sub

    Friend Sub ReloadVersionInfoFiles(ByVal Project As Project)
        ReloadProjectItems(Project, VersionInfoHeaderName)
    End Sub
#End Region

#Region " Version Info functions "

    ''' <summary>
    ''' Builds the C block comment at the top of the generated header. In the localized description
    ''' and translator strings, placeholder {0} is replaced by a newline plus " *" and Indent, so
    ''' long text wraps under its value column.
    ''' </summary>
    Friend Function WriteVIHAbout(ByRef project As String) As String
        Dim Width As Integer
        Dim Indent As String

        ' Labels are right-aligned to Width characters. For example, "{0,13}" pads a 7-character
        ' label with 6 leading spaces. Culture 2052 uses a 7-wide column and one fewer tab on
        ' continuation lines.
        Select Case (CultureInfo.LCID)
            Case 2052
                Width = 7
                Indent = vbTab & vbTab & vbTab
            Case Else
                Width = 13
                Indent = vbTab & vbTab & vbTab & vbTab
        End Select

        WriteVIHAbout = "/*" & vbNewLine & _
          " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDAuthor", CultureInfo)) & vbTab & "Copyright (c) 2005-" & Date.Now.Year & " Chris Sample" & vbNewLine & _
          " *" & vbNewLine & _
          " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDDesc", CultureInfo)) & vbTab & String.Format(StringResources.GetString("strHDDescInfo", CultureInfo), vbNewLine & " *" & Indent, Tools.HomePage, Tools.Email) & vbNewLine & _
          " *" & vbNewLine & _
          " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDVersion", CultureInfo)) & vbTab & String.Format(StringResources.GetString("strHDVersionInfo", CultureInfo), Tools.VIVer, Tools.AddinVer, Tools.VSVer) & vbNewLine & _
          " *" & vbNewLine
        ' The translator section is written only when the culture's resources supply translator
        ' text.
        If StringResources.GetString("strHDTranslatorInfo", CultureInfo) <> "" Then
            WriteVIHAbout &= _
          " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDTranslation", CultureInfo)) & vbTab & String.Format(StringResources.GetString("strHDTranslatorInfo", CultureInfo), vbNewLine & " *" & Indent) & vbNewLine & _
          " *" & vbNewLine
        End If
        WriteVIHAbout &= _
          " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDFile", CultureInfo)) & vbTab & VersionInfoHeaderName & vbNewLine & _
          " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDProject", CultureInfo)) & vbTab & project & vbNewLine & _
          " */" & vbNewLine
    End Function

    Friend Function WriteVIHEnabled(ByRef state As String) As String
        WriteVIHEnabled = _
          "// " & StringResources.GetString("strHOEnabled", CultureInfo) & vbNewLine & _
          "#define ENABLED " & state & vbNewLine
    End Function

    Friend Function WriteVIHDebug(ByRef state As String) As String
        WriteVIHDebug = _
          "// " & StringResources.GetString("strHODebug", CultureInfo) & vbNewLine & _
          "#define DEBUG " & state & vbNewLine
    End Function

    ''' <summary>
    ''' The escaped slashes in "M\/d\/yyyy" stay literal slashes whatever the culture's date
    ''' separator is, so the DATE macro has a fixed format. The trailing comment line uses
    ''' ToString("d"), the current thread culture's short date pattern.
    ''' </summary>
    Friend Function WriteVIHCreationDate(ByRef DateTime As Date) As String
        WriteVIHCreationDate = _
          "// " & StringResources.GetString("strHCreationDate", CultureInfo) & vbNewLine & _
          "//   " & StringResources.GetString("strHCreationDateFormat", CultureInfo) & vbNewLine & _
          "//   " & StringResources.GetString("strHCreationDateWarning", CultureInfo) & vbNewLine & _
          "#define DATE """ & DateTime.ToString("M\/d\/yyyy") & """" & vbNewLine & _
          "//   " & StringResources.GetString("strHCreationDateRegional", CultureInfo) & " " & DateTime.ToString("d") & vbNewLine
    End Function

    ''' <summary>
    ''' The comment lines list how each template form maps to a full four-part version; the template
    ''' itself is emitted as a quoted string macro.
    ''' </summary>
    Friend Function WriteVIHVersionTemplate(ByRef version As String) As String
        WriteVIHVersionTemplate = _
          "// " & StringResources.GetString("strHVersionTemplate", CultureInfo) & vbNewLine & _
          "//   A.B.*   = A.B.X.Y" & vbNewLine & _
          "//   A.B.*.* = A.B.X.Z" & vbNewLine & _
          "//   A.B.C.* = A.B.C.Z" & vbNewLine & _
          "//   A.B.C.D = A.B.C.D" & vbNewLine & _
          "//     " & String.Format(StringResources.GetString("strHVersionTemplateDesc", CultureInfo), vbNewLine & "//     ") & vbNewLine & _
          "#define TEMPLATE """ & version & """" & vbNewLine
    End Function

    Friend Function WriteVIHVersion(ByRef version As String) As String
        WriteVIHVersion = _
          "// " & StringResources.GetString("strHOVersion", CultureInfo) & vbNewLine & _
          "#define VERSION TEXT(""" & version & """)" & vbNewLine
    End Function

    Friend Function WriteVIHRevision(ByRef revision As String) As String
        WriteVIHRevision = _
          "// " & StringResources.GetString("strHORevision", CultureInfo) & vbNewLine & _
          "#define BUILD " & revision & vbNewLine
    End Function

    ''' <summary>
    ''' An LCID of 0 falls back to the system default ANSI encoding. Otherwise the selected
    ''' culture's ANSI code page is used, so the localized comment text is written in that code
    ''' page.
    ''' </summary>
    Friend Function GetEncoding() As System.Text.Encoding
        If CultureInfo.LCID = 0 Then
            Return System.Text.Encoding.Default
        Else
            Return System.Text.Encoding.GetEncoding(CultureInfo.TextInfo.ANSICodePage)
        End If
    End Function

    ''' <summary>
    ''' Opening for read serves only as an existence test; an existing header's contents are never
    ''' read or changed. Relies on VersionInfoHeaderPath and OutputWindowPane having been set by the
    ''' callers. Returns True both when the file exists and when it was created.
    ''' </summary>
    Friend Function WriteVersionInfoHeader(ByVal Project As Project) As Boolean
        Try
            FileStream = New FileStream(VersionInfoHeaderPath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As FileNotFoundException
            Buffer = _
                WriteVIHAbout(Project.Name) & vbNewLine & _
                WriteVIHEnabled("1") & vbNewLine & _
                WriteVIHDebug("0") & vbNewLine & _
                WriteVIHCreationDate(Date.Today) & vbNewLine & _
                WriteVIHVersionTemplate("1.0.*") & vbNewLine & _
                WriteVIHVersion("1.0.0.0") & vbNewLine & _
                WriteVIHRevision("0") & vbNewLine
            Try
                ' CreateNew fails if a file appeared at the path after the read attempt, and that
                ' case is reported as a creation error.
                FileStream = New FileStream(VersionInfoHeaderPath, FileMode.CreateNew, FileAccess.Write, FileShare.None)
                StreamWriter = New StreamWriter(FileStream, GetEncoding)
                StreamWriter.Write(Buffer)
            Catch e As Exception
                If Not FileStream Is Nothing Then FileStream.Close()
                OutputWindowPane.OutputString(vbLf & String.Format(StringResources.GetString("strVHErrorCreate", CultureInfo), VersionInfoHeaderName, Project.Name) & vbLf & e.Message)
                Return False
            End Try
            ' Closing the writer flushes the buffered text to the file; closing the stream
            ' afterwards again has no further effect.
            StreamWriter.Close()
            FileStream.Close()
            OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVHFileNotFound", CultureInfo), VersionInfoHeaderName, Project.Name, ControlChars.Lf) & vbLf)
            Return True
        Catch e As Exception
            OutputWindowPane.OutputString(vbLf & String.Format(StringResources.GetString("strVHErrorOpen", CultureInfo), VersionInfoHeaderName, Project.Name) & vbLf & e.Message)
            Return False
        End Try
        ' Reached only when the open for read succeeded, that is, when the header already exists.
        FileStream.Close()
        OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVHFileExists", CultureInfo), VersionInfoHeaderName, Project.Name) & vbLf)
        Return True
    End Function

    Friend Function AddVersionInfoToVCProject(ByVal Project As Project) As Boolean
        Dim result As Boolean

        ProjectName = Project.Name
        VersionInfoHeaderPath = ProjectVersionInfoHeaderPath(Project)

        OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVCPAdd", CultureInfo), Project.Name) & vbLf)
        result = True
        ' The project item is reloaded only after the header write succeeded.
        If result Then result = WriteVersionInfoHeader(Project)
        If result Then
            ReloadVersionInfoFiles(Project)
            OutputWindowPane.OutputString(StringResources.GetString("strVCPDone", CultureInfo) & vbLf & vbLf)
        Else
            OutputWindowPane.OutputString(StringResources.GetString("strVCPFailed", CultureInfo) & vbLf & vbLf)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Counters are ByRef accumulators shared across all projects of one run. Only C++ projects
    ''' whose active configuration type is 1 or 2 are processed. The count is incremented before the
    ''' attempt, so it includes projects that then fail.
    ''' </summary>
    Private Sub AddVersionInfoToProject(ByRef Project As Project, ByRef AddVersionInfoCount As Integer, ByRef Errors As Integer)
        Dim ConfigurationType As Integer

        If Project.Kind.ToString.Equals(Tools.VCProjectGUID) Then
            ConfigurationType = CInt(Project.ConfigurationManager.ActiveConfiguration.Properties.Item("ConfigurationType").Value.ToString)
            If ConfigurationType = 1 Or ConfigurationType = 2 Then
                AddVersionInfoCount += 1
                If AddVersionInfoToVCProject(Project) Then
                    OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPSuccess", CultureInfo), Project.Name) & vbLf & vbLf)
                Else
                    OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPFailed", CultureInfo), Project.Name) & vbLf & vbLf)
                    Errors += 1
                End If
            Else
                OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPNoExeOrDll", CultureInfo), Project.Name) & vbLf & vbLf)
            End If
        Else
            OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPNoCpp", CultureInfo), Project.Name) & vbLf & vbLf)
        End If
    End Sub

    ''' <summary>
    ''' The function's own return variable is passed ByRef as the running count. The pane is fetched
    ''' (the True argument) and cleared only when there is at least one project. With no projects,
    ''' OutputWindowPane keeps its earlier value, possibly Nothing.
    ''' </summary>
    Private Function AddVersionInfoToActiveProjects(ByRef Errors As Integer) As Integer
        Dim Project As Project
        Dim Projects As Array

        AddVersionInfoToActiveProjects = 0
        Projects = CType(App.ActiveSolutionProjects, Array)
        If Projects.Length > 0 Then
            OutputWindowPane = CType(Tools.FindOutputWindowPane(OutputWindowPaneName, True), OutputWindowPane)
            OutputWindowPane.Clear()
            For Each Project In Projects
                AddVersionInfoToProject(Project, AddVersionInfoToActiveProjects, Errors)
            Next
        End If
    End Function

    ''' <summary>
    ''' Same flow as the active-project variant, over the solution's Projects collection.
    ''' </summary>
    Private Function AddVersionInfoToAllProjects(ByRef Errors As Integer) As Integer
        Dim Project As Project
        Dim Projects As Projects

        AddVersionInfoToAllProjects = 0
        Projects = App.Solution.Projects
        If Projects.Count > 0 Then
            OutputWindowPane = CType(Tools.FindOutputWindowPane(OutputWindowPaneName, True), OutputWindowPane)
            OutputWindowPane.Clear()
            For Each Project In Projects
                AddVersionInfoToProject(Project, AddVersionInfoToAllProjects, Errors)
            Next
        End If
    End Function

    ''' <summary>
    ''' Initializes the pane first because the enumerators skip it when there are no projects. A
    ''' single error or a single success adds no summary, since the per-project messages already
    ''' cover those cases. Only several errors, several successes, or no processed project produce a
    ''' summary line.
    ''' </summary>
    Private Sub AddVersionInfoResult(ByVal AddVersionInfoCount As Integer, ByVal Errors As Integer)
        If OutputWindowPane Is Nothing Then OutputWindowPane = CType(Tools.FindOutputWindowPane(OutputWindowPaneName, True), OutputWindowPane)
        If Errors > 1 Then
            OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVRError", CultureInfo), Errors) & vbLf)
        ElseIf Errors = 0 Then
            If AddVersionInfoCount = 0 Then
                OutputWindowPane.OutputString(StringResources.GetString("strVRNoCpp", CultureInfo) & vbLf)
            ElseIf AddVersionInfoCount > 1 Then
                OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVRSuccess", CultureInfo), AddVersionInfoCount) & vbLf)
            End If
        End If
        OutputWindow.Visible = True
        OutputWindowPane.Activate()
    End Sub

    ''' <summary>
    ''' Does nothing when no solution is open.
    ''' </summary>
    Friend Sub AddVersionInfoToSelectedProjects()
        If App.Solution.IsOpen Then
            Dim ErrorCount As Integer
            Dim AddVersionInfoCount As Integer

            ErrorCount = 0
            AddVersionInfoCount = AddVersionInfoToActiveProjects(ErrorCount)
            AddVersionInfoResult(AddVersionInfoCount, ErrorCount)
        End If
    End Sub

    Friend Sub AddVersionInfoToSolution()
        If App.Solution.IsOpen Then
            Dim ErrorCount As Integer
            Dim AddVersionInfoCount As Integer

            ErrorCount = 0
            AddVersionInfoCount = AddVersionInfoToAllProjects(ErrorCount)
            AddVersionInfoResult(AddVersionInfoCount, ErrorCount)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The pane name uses the IDE locale, while header text uses the configured LCID from the
    ''' add-in's General properties. An LCID of 0 there means the IDE locale is used instead.
    ''' </summary>
    Public Sub New(ByRef Application As Object, ByRef AddInInst As Object)
        Dim LCID As Integer

        App = CType(Application, DTE2)
        OutputWindow = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)
        Tools = New Tools(Application, AddInInst, StringResources)
        StringResources = New ResourceManager("VersionNumberGenerator.Resource", Reflection.Assembly.GetExecutingAssembly())
        OutputWindowPaneName = StringResources.GetString("strOutputVI", New CultureInfo(App.LocaleID))
        VersionInfoResourcePathList = New ArrayList
        LCID = CType(App.Properties(Tools.AddinName, "General").Item("LCID").Value, Integer)
        CultureInfo = New CultureInfo(Tools.IIf(LCID = 0, App.LocaleID, LCID))
    End Sub
End Class

''' <summary>
''' Four integer version parts, each 0 in a default instance.
''' </summary>
Friend Structure Version
    Friend major As Integer
    Friend minor As Integer
    Friend build As Integer
    Friend revision As Integer
End Structure
