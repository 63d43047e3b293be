' Puts a version-number command into up to five Visual Studio menus, shows or hides it and sets
' its caption from the current selection, and runs VersionInfo for the whole solution or for the
' selected projects when it is clicked. OnConnection must run first, because it creates the
' resources, the Tools helper and the five ControlData entries whose canonical names QueryStatus
' and Exec compare against. It also hooks the build events. OnBuildBegin resets a per-build table,
' and the first configuration of each matching VC project then gets a BuildGenerator, whose Done
' step is called when that configuration finishes. OnDisconnection deletes the add-in's commands
' and unhooks the events.
Partial Public Class Connect
    Implements Extensibility.IDTExtensibility2
    Implements EnvDTE.IDTCommandTarget

    ''' <summary>
    ''' WithEvents binds the Handles clauses below to whatever object is assigned here, so setting
    ''' it to Nothing detaches every build handler at once.
    ''' </summary>
    Private WithEvents BuildEvents As EnvDTE.BuildEvents
    Private App As EnvDTE80.DTE2
    Private AddIn As EnvDTE.AddIn

    'Variables for verwaltung der Einträge in den Kontextmenüs der Projekte
    Private Tools As Tools
    ''' <summary>
    ''' All five entries are routed to this one command target, and their CanonicalName values are
    ''' what QueryStatus and Exec match CmdName against.
    ''' </summary>
    Private menuProjectItem As Tools.ControlData
    Private menuToolsItem As Tools.ControlData
    Private menuSelectedProjectItem As Tools.ControlData
    Private menuSolutionItem As Tools.ControlData
    Private menuMultiProjectItem As Tools.ControlData

    Private StringResources As Resources.ResourceManager
    ''' <summary>
    ''' Chosen in OnConnection from the options language setting and passed to every GetString call,
    ''' so captions follow that setting rather than the thread culture.
    ''' </summary>
    Private CultureInfo As System.Globalization.CultureInfo

    'Flag ob Build oder Clean
    Private BuildAction As Boolean

    'Hashtable für die eindeutige Projektnamen
    Private ProjectsUniqueNameTable As Collections.Hashtable
    'BuildGenerator je Projekt, damit der Done-Schritt mit den Daten des Begin-Schritts arbeitet
    Private BuildGeneratorTable As New Collections.Hashtable

    ''' <summary>
    ''' BuildGeneratorTable is created at its declaration and the name table here, so both exist
    ''' before the first build event arrives.
    ''' </summary>
    Public Sub New()
        'Initialize
        Me.ProjectsUniqueNameTable = New Hashtable
    End Sub

    Public Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As Extensibility.ext_ConnectMode,
                            ByVal AddInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        Me.App = CType(Application, EnvDTE80.DTE2)
        Me.AddIn = CType(AddInInst, EnvDTE.AddIn)

        'Sprache wie in Tools: LCID 0 heißt Sprache der IDE
        Dim LCID As Integer = Me.App.Properties(Tools.AddinName, "General").Item("LCID").Value
        ' A stored value of 1031, for example, loads that culture's strings, while a stored 0
        ' takes the IDE's App.LocaleID instead.
        Me.CultureInfo = New System.Globalization.CultureInfo(Tools.IIf(LCID = 0, Me.App.LocaleID, LCID))
        ' ResourceManager falls back to the neutral resources when no satellite assembly exists
        ' for the chosen culture.
        Me.StringResources = New Resources.ResourceManager("VersionNumberGenerator.Resource", System.Reflection.Assembly.GetExecutingAssembly)

        Me.Tools = New Tools(Me.App, Me.AddIn, Me.StringResources)

        'Einträge für die Menüs, jeweils hinter dem Referenz-Control
        Dim BuildOrder As New Tools.ControlInfo(Tools.itemToolBuildOrderGuid, Tools.itemToolBuildOrderCmdID)
        ' The project menu and multi-project entries share the BuildOrder reference control, while
        ' the selected-project and solution entries share NewFilter.
        Dim NewFilter As New Tools.ControlInfo(Tools.itemNewFilterGuid, Tools.itemNewFilterCmdID)
        Me.menuProjectItem = New Tools.ControlData(BuildOrder, "ProjectItem", GetString("strMenuProject"), GetString("strMenuProjectTip"))
        ' The Tools entry starts with the solution caption, but QueryStatus replaces it at runtime
        ' depending on what is selected.
        Me.menuToolsItem = New Tools.ControlData(New Tools.ControlInfo(Tools.itemCreateGUIDGuid, Tools.itemCreateGUIDCmdID), "ToolsItem",
                                                 GetString("strMenuSolution"), GetString("strMenuSolutionTip"))
        Me.menuSelectedProjectItem = New Tools.ControlData(NewFilter, "SelectedProjectItem", GetString("strMenuSelectedProject"), GetString("strMenuSelectedProjectTip"))
        Me.menuSolutionItem = New Tools.ControlData(NewFilter, "SolutionItem", GetString("strMenuSolution"), GetString("strMenuSolutionTip"))
        Me.menuMultiProjectItem = New Tools.ControlData(BuildOrder, "MultiProjectItem", GetString("strMenuMultiProject"), GetString("strMenuMultiProjectTip"))

        'Menüeinstellung: 1 Projekt, 16 Extras, 2, 4 und 8 Kontextmenüs
        Dim MenuState As Integer = General.GetMenuState()
        ' Each bit adds one entry. The registry default of 15 (1+2+4+8) adds the project menu and
        ' all three context menus, but not the Tools menu, because bit 16 is clear.
        If (MenuState And 1) = 1 Then Me.Tools.AddCtrlToCmdBar(New Tools.ControlInfo(Tools.guidSHLMainMenu, Tools.menuProjectCmdID), Me.menuProjectItem)
        If (MenuState And 16) = 16 Then Me.Tools.AddCtrlToCmdBar(New Tools.ControlInfo(Tools.guidSHLMainMenu, Tools.menuToolsCmdID), Me.menuToolsItem)
        If (MenuState And 2) = 2 Then Me.Tools.AddCtrlToCmdBar(New Tools.ControlInfo(Tools.guidSHLMainMenu, Tools.popupProjectAddCmdID), Me.menuSelectedProjectItem)
        If (MenuState And 4) = 4 Then Me.Tools.AddCtrlToCmdBar(New Tools.ControlInfo(Tools.guidSHLMainMenu, Tools.popupSolutionAddCmdID), Me.menuSolutionItem)
        If (MenuState And 8) = 8 Then Me.Tools.AddCtrlToCmdBar(New Tools.ControlInfo(Tools.guidSHLMainMenu, Tools.contextMultiProjectCmdID), Me.menuMultiProjectItem)

        'Delegates für BuildEvents
        Me.BuildEvents = Me.App.Events.BuildEvents
    End Sub

    Private Function GetString(ByVal Name As String) As String
        ' Every caption and tooltip goes through here, so all of them use the language chosen in
        ' OnConnection.
        Return Me.StringResources.GetString(Name, Me.CultureInfo)
    End Function

    Public Sub OnDisconnection(ByVal DisconnectMode As Extensibility.ext_DisconnectMode,
                               ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection

        ' On every disconnect except UI setup completion, all commands with the add-in's prefix
        ' are deleted, so a later OnConnection, such as the one triggered by the options page's
        ' OK, starts without the old ones.
        If (DisconnectMode <> Extensibility.ext_DisconnectMode.ext_dm_UISetupComplete) Then

            'Alle Commands die mit VersionNumberGenerator anfangen löschen
            Dim cmd As EnvDTE.Command
            For Each cmd In Me.App.Commands
                If cmd.Name.StartsWith("VersionNumberGenerator") Then
                    cmd.Delete()
                End If
            Next

            'Zurücksetzen der Daten für die verwaltung der Einträge in den Kontextmenüs der Projekte
            Me.menuProjectItem = Nothing
            Me.menuToolsItem = Nothing
            Me.menuSelectedProjectItem = Nothing
            Me.menuSolutionItem = Nothing
            Me.menuMultiProjectItem = Nothing

            'MainMenu Controls löschen
            Me.Tools = Nothing

        End If

        'Delegates für BuildEvents entfernen
        Me.BuildEvents = Nothing

    End Sub

    'Wird als letztes aufgerufen
    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown
    End Sub

    ''' <summary>
    ''' The IDE calls this before showing a menu entry. Only the None and Name text requests are
    ''' answered, and for any other request StatusOption and CmdText are left as they came in.
    ''' </summary>
    Public Sub QueryStatus(ByVal CmdName As String, ByVal NeededText As EnvDTE.vsCommandStatusTextWanted,
                           ByRef StatusOption As EnvDTE.vsCommandStatus, ByRef CmdText As Object) Implements EnvDTE.IDTCommandTarget.QueryStatus


        If NeededText = EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Or
           NeededText = EnvDTE.vsCommandStatusTextWanted.vsCommandStatusTextWantedName Then


            ' A command that is not one of the five names falls through to the final Else and is
            ' reported supported but invisible.
            If CmdName = Me.menuProjectItem.CanonicalName Or
               CmdName = Me.menuToolsItem.CanonicalName Or
               CmdName = Me.menuSelectedProjectItem.canonicalName Or
               CmdName = Me.menuMultiProjectItem.CanonicalName Or
               CmdName = Me.menuSolutionItem.CanonicalName Then


                'Anzahl der VC-Projekten
                Dim ActiveProjectsCount As Integer = Me.Tools.ActiveVCProjectsCount
                ' Both counts come from Tools and are compared against the raw selection below.
                Dim ProjectsCount As Integer = Me.Tools.VCProjectsCount

                Dim ActiveProjects As Array = Me.App.ActiveSolutionProjects
                ' For example, with an open solution that has VC projects, selecting only one
                ' non-VC project gives ActiveProjects.Length 1 and ActiveProjectsCount 0, so the
                ' entries are hidden. The Or operators do not short-circuit, so every operand is
                ' evaluated.
                If (Me.App.Solution.IsOpen <> True) Or (ProjectsCount = 0) Or ((ActiveProjects.Length > 0) And ActiveProjectsCount = 0) Then
                    StatusOption = EnvDTE.vsCommandStatus.vsCommandStatusInvisible Or EnvDTE.vsCommandStatus.vsCommandStatusSupported
                Else
                    ' With nothing selected the command acts on the solution, so the project,
                    ' Tools and solution entries all show the solution caption, and the other two
                    ' keep their previous text.
                    If ActiveProjects.Length = 0 Then

                        'Wenn kein Projekt aktiveirt ist
                        If CmdName = Me.menuProjectItem.canonicalName Or
                           CmdName = Me.menuToolsItem.canonicalName Or
                           CmdName = Me.menuSolutionItem.canonicalName Then
                            'Menütext setzten
                            CmdText = Me.menuSolutionItem.caption
                        End If
                    Else

                        'Nur in der Projektliste
                        If CmdName = Me.menuProjectItem.canonicalName Or
                           CmdName = Me.menuToolsItem.canonicalName Then
                            'Menütext setzten
                            If ActiveProjectsCount = 1 Then
                                ' The project caption is used as a format string, and its
                                ' placeholder receives the name returned by
                                ' Tools.GetActiveVCProjectName.
                                CmdText = String.Format(Me.menuProjectItem.Caption, Me.Tools.GetActiveVCProjectName)
                            Else
                                ' This branch covers two or more selected VC projects, because
                                ' zero with a non-empty selection was already hidden above.
                                CmdText = Me.menuMultiProjectItem.Caption
                            End If
                        ElseIf CmdName = Me.menuSelectedProjectItem.canonicalName Then

                            'Kontextmenü in Projektdateien
                            CmdText = Me.menuSelectedProjectItem.caption
                        ElseIf CmdName = Me.menuMultiProjectItem.canonicalName Then
                            If ActiveProjectsCount = 1 Then
                                CmdText = String.Format(Me.menuProjectItem.Caption, Me.Tools.GetActiveVCProjectName)
                            Else
                                CmdText = Me.menuMultiProjectItem.Caption
                            End If
                        ElseIf CmdName = Me.menuSolutionItem.canonicalName Then
                            'Menütext setzten
                            CmdText = Me.menuSolutionItem.caption
                        End If

                    End If

                    ' The two flags are separate bits, so adding them gives the same value as
                    ' combining them with Or.
                    StatusOption = EnvDTE.vsCommandStatus.vsCommandStatusEnabled + EnvDTE.vsCommandStatus.vsCommandStatusSupported
                End If

            Else
                StatusOption = EnvDTE.vsCommandStatus.vsCommandStatusInvisible Or EnvDTE.vsCommandStatus.vsCommandStatusSupported
            End If
        End If

    End Sub

    Public Sub Exec(ByVal CmdName As String, ByVal ExecuteOption As EnvDTE.vsCommandExecOption, ByRef VarIn As Object, ByRef VarOut As Object, ByRef Handled As Boolean) Implements EnvDTE.IDTCommandTarget.Exec
        'Version
        Dim VN As VersionInfo

        Handled = False
        ' Any other execute option leaves Handled False, so the IDE keeps routing the command.
        If (ExecuteOption = EnvDTE.vsCommandExecOption.vsCommandExecOptionDoDefault) Then

            If CmdName = Me.menuProjectItem.canonicalName Or
               CmdName = Me.menuToolsItem.canonicalName Or
               CmdName = Me.menuSelectedProjectItem.canonicalName Or
               CmdName = Me.menuMultiProjectItem.canonicalName Or
               CmdName = Me.menuSolutionItem.canonicalName Then


                VN = New VersionInfo(Me.App, Me.AddIn)

                Dim ActiveProjects As Array = Me.App.ActiveSolutionProjects

                ' This uses the same test as QueryStatus, so an empty selection runs on the
                ' solution, matching the solution caption shown there.
                If ActiveProjects.Length = 0 Then
                    VN.AddVersionInfoToSolution()

                Else

                    VN.AddVersionInfoToSelectedProjects()
                End If

                ' Setting Handled True tells the IDE the command was consumed, and only the five
                ' own commands reach this point.
                Handled = True

                Return
            End If

        End If

    End Sub

    Private Sub BuildEvents_OnBuildBegin(ByVal Scope As EnvDTE.vsBuildScope, ByVal Action As EnvDTE.vsBuildAction) Handles BuildEvents.OnBuildBegin
        ' Clearing the table at the start of each build makes the first-configuration detection
        ' below apply per build and not per session.
        ProjectsUniqueNameTable.Clear()
        ' Clean and Deploy leave BuildAction False, so both configuration handlers return at once,
        ' while every other action sets it True.
        BuildAction = Not (Action = EnvDTE.vsBuildAction.vsBuildActionClean Or Action = EnvDTE.vsBuildAction.vsBuildActionDeploy)
    End Sub

    ''' <summary>
    ''' The project is matched by comparing the UniqueName from the event, ignoring case, against
    ''' the VC projects enumerated in the solution.
    ''' </summary>
    Private Sub BuildEvents_OnBuildProjConfigBegin(ByVal Project As String, ByVal ProjectConfig As String, ByVal Platform As String, ByVal SolutionConfig As String) Handles BuildEvents.OnBuildProjConfigBegin
        If BuildAction = False Then Exit Sub

        For Each Proj As EnvDTE.Project In Me.App.Solution.Projects
            If Proj.Kind.ToString.Equals(Tools.VCProjectGUID) Then
                If Project.ToLower.Equals(Proj.UniqueName.ToLower) Then
                    ' The type is read from the project's active configuration, and only values 1
                    ' and 2 continue past the next line.
                    Dim ConfigurationType As Integer = CInt(Proj.ConfigurationManager.ActiveConfiguration.Properties.Item("ConfigurationType").Value.ToString)
                    If (ConfigurationType < 1) Or (ConfigurationType > 2) Then Exit Sub

                    ' If a project is built for two configurations, the first Begin stores True
                    ' and runs BuildProjConfigBegin. The second Begin flips the flag to False, so
                    ' later Done events for that project skip the generator.
                    If Not (ProjectsUniqueNameTable.Contains(Project.ToLower)) Then
                        'Eintrag neu hinzu
                        ProjectsUniqueNameTable.Add(Project.ToLower, True)
                        Dim BG As BuildGenerator = New BuildGenerator(Me.App, Me.AddIn, Proj.Name, ProjectConfig)
                        BG.BuildProjConfigBegin(Proj)
                        ' Item assignment replaces the generator stored for the same project in an
                        ' earlier build, where Add would throw on the duplicate key.
                        Me.BuildGeneratorTable.Item(Project.ToLower) = BG
                    Else
                        'Eintrag negativ, bei nächsten Config überspringen
                        ProjectsUniqueNameTable.Item(Project.ToLower) = False
                    End If
                    ' The loop stops at the first matching project, so any later entries with the
                    ' same unique name are never examined.
                    Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' This mirrors the Begin handler's filters, so only the configurations that created a
    ''' generator reach BuildProjConfigDone.
    ''' </summary>
    Private Sub BuildEvents_OnBuildProjConfigDone(ByVal Project As String, ByVal ProjectConfig As String, ByVal Platform As String, ByVal SolutionConfig As String, ByVal Success As Boolean) Handles BuildEvents.OnBuildProjConfigDone
        If BuildAction = False Then Exit Sub

        For Each Proj As EnvDTE.Project In Me.App.Solution.Projects
            If Proj.Kind.ToString.Equals(Tools.VCProjectGUID) Then
                If Project.ToLower.Equals(Proj.UniqueName.ToLower) Then
                    Dim ConfigurationType As Integer = CInt(Proj.ConfigurationManager.ActiveConfiguration.Properties.Item("ConfigurationType").Value.ToString)
                    If (ConfigurationType < 1) Or (ConfigurationType > 2) Then Exit Sub

                    ' A project is missing from the table when its Begin returned early, for
                    ' instance because of its configuration type, and then nothing is called.
                    If ProjectsUniqueNameTable.Contains(Project.ToLower) Then
                        Dim FirstConfiguration As Boolean = CType(ProjectsUniqueNameTable.Item(Project.ToLower), Boolean)
                        If FirstConfiguration = True Then
                            ' A True flag is only written together with storing a generator, so
                            ' this lookup returns the instance created by this build's Begin.
                            Dim BG As BuildGenerator = Me.BuildGeneratorTable.Item(Project.ToLower)
                            BG.BuildProjConfigDone(Success)
                        End If
                    End If
                    Exit Sub
                End If
            End If
        Next

    End Sub

    Private Sub BuildEvents_OnBuildDone(ByVal Scope As EnvDTE.vsBuildScope, ByVal Action As EnvDTE.vsBuildAction) Handles BuildEvents.OnBuildDone
    End Sub

End Class
