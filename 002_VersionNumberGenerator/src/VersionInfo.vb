''' <summary>
''' Adds a version-information header to the C++ projects of the open solution in the Visual Studio
''' IDE, using the EnvDTE automation model. The two entry points take either the selected projects
''' or every solution project. They filter these by project kind and by active configuration type.
''' For each project that passes, they find the header or create it with default #define lines and
''' localized comments. Paths, the output pane and the file streams are kept in fields, so the path
''' fields must be set before the header writer runs, and the pane must exist before any per-project
''' message. Counts of handled and failed projects flow back through ByRef parameters to a final
''' summary.
''' </summary>
Public Class VersionInfo
    Friend Tools As Tools

    ''' <summary>
    ''' Built in the constructor from the assembly's "VersionNumberGenerator.Resource" resources.
    ''' Every localized comment and message is read from it together with CultureInfo.
    ''' </summary>
    Friend StringResources As System.Resources.ResourceManager

    ''' <summary>
    ''' Sets the language of the generated header text and the messages, and gives GetEncoding its
    ''' ANSI code page. It is the add-in's LCID setting, or the IDE locale when that setting is 0.
    ''' </summary>
    Friend CultureInfo As System.Globalization.CultureInfo

    Public Const VersionInfoName As String = "VersionInfo"

    Public Const VersionInfoHeaderName As String = VersionInfoName & ".h"

    Public Const ResourceHeaderName As String = "resource.h"

    ''' <summary>
    ''' A regular expression that starts at the whole word VS_VERSION_INFO. The lazy .*? makes it
    ''' stop at the nearest following newline followed by the whole word END.
    ''' </summary>
    Friend Const VersionInfoResourceTemplate As String = "\bVS_VERSION_INFO.*?\nEND\b"

    Private App As EnvDTE80.DTE2

    Private Projects As EnvDTE.Projects

    Private VSProject As VSLangProj.VSProject

    Private OutputWindow As EnvDTE.Window

    ''' <summary>
    ''' Set by AddVersionInfoToActiveProjects, AddVersionInfoToAllProjects or AddVersionInfoResult.
    ''' The per-project methods write to it without checking it, so it must be set before they run.
    ''' </summary>
    Private OutputWindowPane As EnvDTE.OutputWindowPane

    Private OutputWindowPaneName As String


    Protected ProjectName As String

    ''' <summary>
    ''' Set by AddVersionInfoToVCProject for the current project, then read by
    ''' WriteVersionInfoHeader.
    ''' </summary>
    Protected VersionInfoHeaderPath As String

    Protected ResourceHeaderPath As String = ""

    Protected VersionInfoResourcePathList As ArrayList

    ''' <summary>
    ''' Buffer, FileStream and StreamWriter are working state for WriteVersionInfoHeader and are
    ''' reused on every call.
    ''' </summary>
    Protected Buffer As String

    Protected FileStream As System.IO.FileStream

    Protected StreamReader As System.IO.StreamReader

    Protected StreamWriter As System.IO.StreamWriter

    Protected Result As Boolean

    Protected CreationDate As String


    ''' <summary>
    ''' Searches the project tree depth first for a file item with exactly this name and returns its
    ''' full path, or Nothing when there is no match. An item with no children counts as a file, and
    ''' any item with children is searched recursively. FileNames is 1-based in EnvDTE, so index 1
    ''' is the item's first file.
    ''' </summary>
    Private Function SearchForItem(ByVal ProjectItems As EnvDTE.ProjectItems, ByVal Item As String) As String
        ' Found is Static, so a match set inside a nested folder is still seen by each
        ' enclosing level, which then returns that level's ItemPath up the recursion.
        ' Each search starts with Found False.
        Static Found As Boolean = False
        Found = False

        For Each ProjectItem As EnvDTE.ProjectItem In ProjectItems
            If ProjectItem.ProjectItems.Count = 0 Then
                If ProjectItem.Name = Item Then
                    Found = True
                    Return ProjectItem.FileNames(1)
                End If
            Else
                Dim ItemPath As String

                ItemPath = SearchForItem(ProjectItem.ProjectItems, Item)
                If Found Then Return ItemPath
            End If
        Next

        Return Nothing
    End Function

    Friend Function ProjectVersionInfoHeaderExist(ByVal Project As EnvDTE.Project) As Boolean
        ' VB compares a Nothing string as equal to "", so both "not found" and an empty path count
        ' as missing.
        Return (SearchForItem(Project.ProjectItems, VersionInfoHeaderName) <> Nothing)
    End Function

    Friend Function ProjectVersionInfoHeaderPath(ByVal Project As EnvDTE.Project) As String
        Dim Path As String

        Path = SearchForItem(Project.ProjectItems, VersionInfoHeaderName)
        If Path = Nothing Then
            ' The file is not in the project yet, so a default path is built by joining the
            ' ProjectDirectory value and the file name directly, with no separator added in
            ' between.
            Path = Project.Properties.Item("ProjectDirectory").Value.ToString() + VersionInfoHeaderName
        End If

        Return Path
    End Function

    Friend Function ProjectFilePath(ByVal Project As EnvDTE.Project, ByVal FileName As String) As String
        Dim Path As String

        ' Same lookup and fallback as ProjectVersionInfoHeaderPath, but for any file name.
        Path = SearchForItem(Project.ProjectItems, FileName)
        If Path = Nothing Then
            Path = Project.Properties.Item("ProjectDirectory").Value.ToString() + FileName
        End If

        Return Path
    End Function


    ''' <summary>
    ''' Removes the first matching file item at each folder level. Exit Sub leaves only the current
    ''' level, so matches in other sibling folders can still be removed.
    ''' </summary>
    Private Sub RemoveProjectItem(ByVal ProjectItems As EnvDTE.ProjectItems, ByVal ItemName As String)
        For Each ProjectItem As EnvDTE.ProjectItem In ProjectItems
            If ProjectItem.ProjectItems.Count = 0 Then
                If ProjectItem.Name = ItemName Then
                    ' Remove takes the item out of the project without deleting the file on disk.
                    ' Leaving the loop right after it avoids enumerating a collection that has
                    ' just changed.
                    ProjectItem.Remove()
                    Exit Sub
                End If
            Else
                RemoveProjectItem(ProjectItem.ProjectItems, ItemName)
            End If
        Next
    End Sub

    Private Sub ReloadProjectItem(ByVal Project As EnvDTE.Project, ByVal ItemName As String)
        ' The path is read before removal. Afterwards SearchForItem could no longer find the item
        ' and would fall back to the project-directory path.
        Dim ItemPath As String = ProjectFilePath(Project, ItemName)

        RemoveProjectItem(Project.ProjectItems, ItemName)
        ' The file is re-added at the project's top level, whatever folder it was in before.
        Project.ProjectItems.AddFromFile(ItemPath)
    End Sub

    Private Sub ReloadProjectItems(ByVal Project As EnvDTE.Project, ByVal ParamArray ItemNames() As String)
        For Each ItemName As String In ItemNames
            ReloadProjectItem(Project, ItemName)
        Next
    End Sub

    Friend Sub ReloadVersionInfoFiles(ByVal Project As EnvDTE.Project)
        ReloadProjectItems(Project, VersionInfoHeaderName)
    End Sub


    ''' <summary>
    ''' Builds the C block comment at the top of the header. Each label is right-aligned in a field
    ''' Width characters wide. For example, with Width 13, a 5-character label gets 8 leading
    ''' spaces. The project argument is only read.
    ''' </summary>
    Friend Function WriteVIHAbout(ByRef project As String) As String

        Dim Code As String
        Dim Width As Integer
        Dim Indent As String


        Select Case CultureInfo.LCID
            ' For LCID &H804 the labels use a 7-character field and a three-tab continuation
            ' indent. Every other culture uses 13 characters and four tabs.
            Case &H804
                Width = 7
                Indent = vbTab & vbTab & vbTab
            Case Else
                Width = 13
                Indent = vbTab & vbTab & vbTab & vbTab
        End Select

        Code = "/*" & vbCrLf & _
               " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDAuthor", CultureInfo)) & vbTab & "Copyright (c) 2005-" & Date.Now.Year & " Example Author" & vbCrLf & _
               " *" & vbCrLf & _
               " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDDesc", CultureInfo)) & vbTab & _
               String.Format(StringResources.GetString("strHDDescInfo", CultureInfo), vbCrLf & " *" & Indent, "http://author.example", "support@author.example") & vbCrLf & _
               " *" & vbCrLf & _
               " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDVersion", CultureInfo)) & vbTab & _
               String.Format(StringResources.GetString("strHDVersionInfo", CultureInfo), Tools.VIVer, Tools.AddinVer, Tools.VSVer) & vbCrLf & _
               " *" & vbCrLf

        ' The translation block is written only when the culture's resources give a non-empty
        ' translator text.
        If StringResources.GetString("strHDTranslatorInfo", CultureInfo) <> "" Then
            Code = Code & _
                   " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDTranslation", CultureInfo)) & vbTab & _
                   String.Format(StringResources.GetString("strHDTranslatorInfo", CultureInfo), vbCrLf & " *" & Indent) & vbCrLf & _
                   " *" & vbCrLf
        End If

        Code = Code & _
               " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDFile", CultureInfo)) & vbTab & VersionInfoHeaderName & vbCrLf & _
               " *" & String.Format("{0," & Width & "}", StringResources.GetString("strHDProject", CultureInfo)) & vbTab & project & vbCrLf & _
               " */" & vbCrLf

        Return Code

    End Function

    ''' <summary>
    ''' WriteVIHEnabled through WriteVIHRevision each return one localized // comment followed by
    ''' one #define line. WriteVersionInfoHeader joins them with blank lines.
    ''' </summary>
    Friend Function WriteVIHEnabled(ByRef state As String) As String
        Return "// " + StringResources.GetString("strHOEnabled", CultureInfo) + vbCrLf + _
               "#define ENABLED " + state + vbCrLf
    End Function

    Friend Function WriteVIHDebug(ByRef state As String) As String
        Return "// " + StringResources.GetString("strHODebug", CultureInfo) + vbCrLf + _
               "#define DEBUG " + state + vbCrLf
    End Function

    Friend Function WriteVIHCreationDate(ByRef DateTime As Date) As String
        Return "// " + StringResources.GetString("strHCreationDate", CultureInfo) + vbCrLf + _
               "//   " + StringResources.GetString("strHCreationDateFormat", CultureInfo) + vbCrLf + _
               "//   " + StringResources.GetString("strHCreationDateWarning", CultureInfo) + vbCrLf + _
               "#define DATE """ + DateTime.ToString("M\/d\/yyyy") + """" + vbCrLf + _
               "//   " + StringResources.GetString("strHCreationDateRegional", CultureInfo) + " " + DateTime.ToString("d") + vbCrLf
    End Function

    Friend Function WriteVIHVersionTemplate(ByRef version As String) As String
        Return "// " + StringResources.GetString("strHVersionTemplate", CultureInfo) + vbCrLf + _
               "//   A.B.*   = A.B.X.Y" + vbCrLf + _
               "//   A.B.*.* = A.B.X.Z" + vbCrLf + _
               "//   A.B.C.* = A.B.C.Z" + vbCrLf + _
               "//   A.B.C.D = A.B.C.D" + vbCrLf + _
               "//     " + String.Format(StringResources.GetString("strHVersionTemplateDesc", CultureInfo), vbCrLf + "//     ") + vbCrLf + _
               "#define TEMPLATE """ + version + """" + vbCrLf
    End Function

    Friend Function WriteVIHVersion(ByRef version As String) As String
        Return "// " + StringResources.GetString("strHOVersion", CultureInfo) + vbCrLf + _
               "#define VERSION TEXT(""" + version + """)" + vbCrLf
    End Function

    Friend Function WriteVIHRevision(ByRef revision As String) As String
        Return "// " + StringResources.GetString("strHORevision", CultureInfo) + vbCrLf + _
               "#define BUILD " + revision + vbCrLf
    End Function

    Friend Function GetEncoding() As System.Text.Encoding
        ' LCID 0 falls back to the system default encoding. Otherwise the header is written in the
        ' ANSI code page of the chosen culture, so its localized comments use that code page.
        If CultureInfo.LCID = 0 Then
            Return System.Text.Encoding.Default
        Else
            Return System.Text.Encoding.GetEncoding(CultureInfo.TextInfo.ANSICodePage)
        End If
    End Function


    ''' <summary>
    ''' Returns True when the header already exists or was just created, and False when it could not
    ''' be opened or written. An existing file is only opened to check it and is never changed.
    ''' </summary>
    Friend Function WriteVersionInfoHeader(ByVal Project As EnvDTE.Project) As Boolean
        Try

            ' A read-only open that only tests whether the file exists. A FileNotFoundException
            ' moves to the creation branch, and any other failure moves to the general catch
            ' below.
            FileStream = New System.IO.FileStream( _
                         VersionInfoHeaderPath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)

        Catch ex As System.IO.FileNotFoundException
            Buffer = WriteVIHAbout(Project.Name) + vbCrLf + _
                     WriteVIHEnabled("1") + vbCrLf + _
                     WriteVIHDebug("0") + vbCrLf + _
                     WriteVIHCreationDate(Date.Today) + vbCrLf + _
                     WriteVIHVersionTemplate("1.0.*") + vbCrLf + _
                     WriteVIHVersion("1.0.0.0") + vbCrLf + _
                     WriteVIHRevision("0") + vbCrLf

            Try
                ' CreateNew makes the create fail if a file with this name has appeared since the
                ' open attempt. The inner catch then reports a create error.
                FileStream = New System.IO.FileStream( _
                             VersionInfoHeaderPath, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write, System.IO.FileShare.None)
                StreamWriter = New System.IO.StreamWriter(FileStream, GetEncoding())
                StreamWriter.Write(Buffer)
            Catch e As Exception
                If FileStream IsNot Nothing Then FileStream.Close()
                OutputWindowPane.OutputString(vbLf + _
                                              String.Format(StringResources.GetString("strVHErrorCreate", CultureInfo), VersionInfoHeaderName, Project.Name) + vbLf + _
                                              e.Message)

                Return False

            End Try
            ' The writer is closed before the stream, so the buffered text is flushed into the
            ' file.
            StreamWriter.Close()
            FileStream.Close()

            OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVHFileNotFound", CultureInfo), VersionInfoHeaderName, Project.Name, ControlChars.Lf) + vbLf)

            Return True

        Catch e As Exception
            OutputWindowPane.OutputString(vbLf + _
                                          String.Format(StringResources.GetString("strVHErrorOpen", CultureInfo), VersionInfoHeaderName, Project.Name) + vbLf + _
                                          e.Message)

            Return False

        End Try

        ' Reached only when the read-only open succeeded.
        FileStream.Close()

        OutputWindowPane.OutputString( _
            String.Format(StringResources.GetString("strVHFileExists", CultureInfo), VersionInfoHeaderName, Project.Name) + vbLf)

        Return True

    End Function


    Friend Function AddVersionInfoToVCProject(ByVal Project As EnvDTE.Project) As Boolean
        Dim Result As Boolean

        ProjectName = Project.Name
        ' ProjectName and VersionInfoHeaderPath must be set here, before WriteVersionInfoHeader,
        ' because it reads the path field.
        VersionInfoHeaderPath = ProjectVersionInfoHeaderPath(Project)

        OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVCPAdd", CultureInfo), Project.Name) + vbLf)

        Result = True

        If Result Then Result = WriteVersionInfoHeader(Project)

        If Result Then
            ' The header item is reloaded only after success, so the project points at the file
            ' that now exists on disk.
            ReloadVersionInfoFiles(Project)
            OutputWindowPane.OutputString(StringResources.GetString("strVCPDone", CultureInfo) + vbLf + vbLf)

        Else
            OutputWindowPane.OutputString(StringResources.GetString("strVCPFailed", CultureInfo) + vbLf + vbLf)

        End If


        Return Result

    End Function

    ''' <summary>
    ''' Only projects whose Kind equals Tools.VCProjectGUID are considered. Of those, only active
    ''' configuration types 1 and 2 are counted and processed. Other types get the strVPNoExeOrDll
    ''' message without counting as an error, and other kinds, including any solution folders, get
    ''' strVPNoCpp.
    ''' </summary>
    Private Sub AddVersionInfoToProject(ByRef Project As EnvDTE.Project, ByRef AddVersionInfoCount As Integer, ByRef Errors As Integer)

        If Project.Kind.ToString.Equals(Tools.VCProjectGUID) Then
            Select Case CInt(Project.ConfigurationManager.ActiveConfiguration.Properties.Item("ConfigurationType").Value.ToString)
                Case 1, 2
                    AddVersionInfoCount += 1
                    If AddVersionInfoToVCProject(Project) Then
                        OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPSuccess", CultureInfo), Project.Name) + vbLf + vbLf)

                    Else
                        OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPFailed", CultureInfo), Project.Name) + vbLf + vbLf)

                        Errors += 1
                    End If

                Case Else
                    OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPNoExeOrDll", CultureInfo), Project.Name) + vbLf + vbLf)
            End Select
        Else
            OutputWindowPane.OutputString(String.Format(StringResources.GetString("strVPNoCpp", CultureInfo), Project.Name) + vbLf + vbLf)
        End If
    End Sub

    ''' <summary>
    ''' ActiveSolutionProjects returns the projects selected in Solution Explorer as an object
    ''' array. Inside this function its own name is the return variable. Passing that name ByRef
    ''' lets AddVersionInfoToProject raise the returned count directly.
    ''' </summary>
    Private Function AddVersionInfoToActiveProjects(ByRef Errors As Integer) As Integer
        AddVersionInfoToActiveProjects = 0

        Dim Projects As Array = DirectCast(App.ActiveSolutionProjects, Array)

        If Projects.Length > 0 Then

            ' The pane is cleared only when there is at least one project, so earlier output
            ' stays if nothing is selected.
            OutputWindowPane = CType(Tools.FindOutputWindowPane(OutputWindowPaneName, True), EnvDTE.OutputWindowPane)


            OutputWindowPane.Clear()

            For Each Project As EnvDTE.Project In Projects
                AddVersionInfoToProject(Project, AddVersionInfoToActiveProjects, Errors)
            Next
        End If
    End Function

    ''' <summary>
    ''' Works like AddVersionInfoToActiveProjects but walks App.Solution.Projects, the solution's
    ''' top-level entries.
    ''' </summary>
    Private Function AddVersionInfoToAllProjects(ByRef Errors As Integer) As Integer
        AddVersionInfoToAllProjects = 0

        Dim Projects As EnvDTE.Projects = App.Solution.Projects

        If Projects.Count > 0 Then

            ' The True argument is also passed when the pane is looked up elsewhere, and this
            ' method clears the pane before adding new output.
            OutputWindowPane = CType(Tools.FindOutputWindowPane(OutputWindowPaneName, True), EnvDTE.OutputWindowPane)


            OutputWindowPane.Clear()

            For Each Project As EnvDTE.Project In Projects
                AddVersionInfoToProject(Project, AddVersionInfoToAllProjects, Errors)
            Next
        End If
    End Function

    ''' <summary>
    ''' Prints the closing summary. More than one error prints the error count. With no errors, a
    ''' count of 0 prints the "no C++ project" message and a count above 1 prints the success count.
    ''' For one error or one project, the per-project message is the only report.
    ''' </summary>
    Private Sub AddVersionInfoResult(ByVal AddVersionInfoCount As Integer, ByVal Errors As Integer)
        ' The pane is still Nothing when no project was found, because the search methods set it
        ' only when there is at least one project.
        If OutputWindowPane Is Nothing Then OutputWindowPane = CType(Tools.FindOutputWindowPane(OutputWindowPaneName, True), EnvDTE.OutputWindowPane)

        If Errors > 1 Then
            OutputWindowPane.OutputString(String.Format( _
                                          StringResources.GetString("strVRError", CultureInfo), Errors) + vbLf)

        ElseIf Errors = 0 Then
            If AddVersionInfoCount = 0 Then OutputWindowPane.OutputString( _
                StringResources.GetString("strVRNoCpp", CultureInfo) + vbLf)
            If AddVersionInfoCount > 1 Then OutputWindowPane.OutputString( _
                String.Format(StringResources.GetString("strVRSuccess", CultureInfo), AddVersionInfoCount) + vbLf)
        End If

        ' The Output window is made visible and the pane is activated, so the summary is shown to
        ' the user.
        OutputWindow.Visible = True
        OutputWindowPane.Activate()
    End Sub

    Friend Sub AddVersionInfoToSelectedProjects()
        ' With no open solution, nothing runs and no output is written.
        If App.Solution.IsOpen Then
            Dim AddVersionInfoCount, Errors As Integer

            Errors = 0

            AddVersionInfoCount = AddVersionInfoToActiveProjects(Errors)

            AddVersionInfoResult(AddVersionInfoCount, Errors)
        End If
    End Sub

    ''' <summary>
    ''' Handles every top-level solution project, not just the selected ones, and then prints the
    ''' same summary.
    ''' </summary>
    Friend Sub AddVersionInfoToSolution()
        If App.Solution.IsOpen Then
            Dim AddVersionInfoCount, Errors As Integer

            Errors = 0

            AddVersionInfoCount = AddVersionInfoToAllProjects(Errors)

            AddVersionInfoResult(AddVersionInfoCount, Errors)
        End If
    End Sub


    ''' <summary>
    ''' Connects to the IDE and loads the resources. The pane name uses the IDE locale, while all
    ''' later text uses CultureInfo.
    ''' </summary>
    Public Sub New(ByRef Application As Object, ByRef AddInInst As Object)
        App = CType(Application, EnvDTE80.DTE2)
        OutputWindow = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput)

        Tools = New Tools(Application, AddInInst, StringResources)

        StringResources = New System.Resources.ResourceManager("VersionNumberGenerator.Resource", System.Reflection.Assembly.GetExecutingAssembly())

        OutputWindowPaneName = StringResources.GetString("strOutputVI", New System.Globalization.CultureInfo(App.LocaleID))

        VersionInfoResourcePathList = New ArrayList

        Dim LCID As Integer

        ' The LCID comes from the "General" page of the add-in's options. A value of 0 means "use
        ' the IDE locale", as the next line selects.
        LCID = CInt(App.Properties(Tools.AddinName, "General").Item("LCID").Value)

        CultureInfo = New System.Globalization.CultureInfo(VersionNumberGenerator.Tools.IIf(LCID = 0, App.LocaleID, LCID))
    End Sub
End Class
