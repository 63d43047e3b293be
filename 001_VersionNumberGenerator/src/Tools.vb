Imports Microsoft.VisualStudio.CommandBars
Imports EnvDTE
Imports EnvDTE80


Public Class Tools
    'Following GUIDs are used to identify the main menu of Visual Studio and
    'commands on the menu we want to locate. If you specify Guid="" in ControlData
    'structure then these GUIDs are used to locate parent command bar and the control
    'on it. You can also use GUIDs of other command bars and controls but then you
    'have to provide an index of control on command bar.
    Public Const guidSHLMainMenu As String = "{D309F791-903F-11D0-9EFC-00A0C911004F}"
    Public Const menuProjectCmdID As Integer = 131
    Public Const menuToolsCmdID As Integer = 133

    Public Const contextProjectCmdID As Integer = 1026
    Public Const contextSolutionCmdID As Integer = 1043
    Public Const contextMultiProjectCmdID As Integer = 1048

    Public Const popupProjectAddCmdID As Integer = 850
    Public Const popupSolutionAddCmdID As Integer = 848

    Public Const itemToolBuildOrderGuid As String = "{1496A755-94DE-11D0-8C3F-00C04FC2AAE2}"
    Public Const itemToolBuildOrderCmdID As Integer = 367

    Public Const itemNewFilterGuid As String = "{5EFC7975-14BC-11CF-9B2B-00AA00573819}"
    Public Const itemNewFilterCmdID As Integer = 245

    Public Const itemCreateGUIDGuid As String = "{5EFC7975-14BC-11CF-9B2B-00AA00573819}"
    Public Const itemCreateGUIDCmdID As Integer = 630

    ''' <summary>
    ''' Guid plus CmdID identify a command. Name is only used to find a command bar by popup name.
    ''' </summary>
    Public Structure ControlInfo
        Dim Guid As String
        Dim CmdID As UInt32
        Dim Name As String
        Public Sub New(ByVal ctrlGuid As String, ByVal ctrlID As UInt32, Optional ByVal ctrlName As String = "")
            Me.Guid = ctrlGuid
            Me.CmdID = ctrlID
            Me.Name = ctrlName
        End Sub
    End Structure

    ''' <summary>
    ''' CanonicalName starts empty and is filled in by AddControl once the command exists.
    ''' </summary>
    Public Structure ControlData
        Dim RefCtrlInfo As ControlInfo  'Info about control before which you want to add a new one
        Dim CanonicalName As String
        Dim Name As String
        Dim Caption As String
        Dim ToolTip As String
        Dim BeginGroup As Boolean
        Dim Offset As Integer           'Offset from the reference control
        ''' <summary>
        ''' ctrlInfo is a structure, so storing it in RefCtrlInfo copies it, and later changes to
        ''' the argument do not show here.
        ''' </summary>
        Public Sub New(ByRef ctrlInfo As ControlInfo, ByVal uniqueCtrlName As String, ByVal ctrlCaption As String, _
                       ByVal ctrlToolTip As String, Optional ByVal ctrlBeginGroup As Boolean = False, Optional ByVal ctrlOffset As Integer = 1)
            Me.RefCtrlInfo = ctrlInfo
            Me.CanonicalName = ""
            Me.Name = uniqueCtrlName
            Me.Caption = ctrlCaption
            Me.ToolTip = ctrlToolTip
            Me.BeginGroup = ctrlBeginGroup
            Me.Offset = ctrlOffset
        End Sub
    End Structure

    Public Const VSVer As String = "2008"
    Public Const Author As String = "John Smith"
    Public Const Copyright As String = "Copyright © 2005-2011 John Smith"
    Public Const AddinVer As String = "1.10.11.620"
    Public Const Email As String = "support@vendor.example"
    Public Const HomePage As String = "http://vendor.example"
    Public Const VIVer As String = "1.02"

    Public Const AddinBaseName As String = "VersionNumberGenerator"
    Public Const AddinFileName As String = "VersionNumberGenerator" + VSVer
    Public Const AddinName As String = "Version Number Generator"
    Public Const AddinInfo As String = "Version Number Generator for Microsoft Visual Studio " + VSVer
    Public Const AddinDesc As String = "Automatically builds the version number of a C/C++ Win32 project"

    Public Const VCProjectGUID As String = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"

    Private App As DTE2
    Private AddIn As EnvDTE.AddIn
    Private OutputWindow As EnvDTE.OutputWindow
    Private StringResources As System.Resources.ResourceManager
    Private CultureInfo As System.Globalization.CultureInfo

    Public Sub New(ByRef Application As Object, ByRef AddInInst As Object, ByRef StringResources As System.Resources.ResourceManager)
        Me.App = Application
        Me.AddIn = AddInInst
        ' Cached once here, so every pane lookup below goes through this one Output window object.
        Me.OutputWindow = App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Object
        ' The add-in's own "General" property page holds the LCID. Zero means no language was
        ' chosen, and the IDE's locale is used instead.
        Dim LCID As Integer = App.Properties(Me.AddinName, "General").Item("LCID").Value
        ' This resolves to the Integer overload of IIf declared in this class, so the result is an
        ' Integer.
        Me.CultureInfo = New System.Globalization.CultureInfo(IIf(LCID = 0, App.LocaleID, LCID))
        Me.StringResources = New System.Resources.ResourceManager("VersionNumberGenerator.Resource", System.Reflection.Assembly.GetExecutingAssembly)
    End Sub

    ''' <summary>
    ''' These typed overloads take priority over the Visual Basic IIf inside this class. Both branch
    ''' values are still evaluated before the call.
    ''' </summary>
    Public Shared Function IIf(ByVal Expression As Boolean, ByVal TruePart As Integer, ByVal FalsePart As Integer) As Integer
        If (Expression = True) Then Return TruePart Else Return FalsePart
    End Function

    Public Shared Function IIf(ByVal Expression As Boolean, ByVal TruePart As String, ByVal FalsePart As String) As String
        If (Expression = True) Then Return TruePart Else Return FalsePart
    End Function

    ''' <summary>
    ''' The first C++ project of the selection. Nothing comes back if no C++ project is selected.
    ''' </summary>
    Public Function GetActiveVCProject() As Object
        Dim Project As Project = Nothing
        Dim Projects As Array = App.ActiveSolutionProjects
        For Each Project In Projects
            ' Kind is matched as an exact string against VCProjectGUID, so case and braces must
            ' agree.
            If Project.Kind.ToString.Equals(VCProjectGUID) Then
                Return Project
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Callers must make sure an active C++ project exists. Otherwise Nothing is cast and reading
    ''' Name raises an exception.
    ''' </summary>
    Public Function GetActiveVCProjectName() As String
        Return CType(GetActiveVCProject(), Project).Name
    End Function

    Public Function ActiveVCProjectsCount() As Integer
        Dim Count As Integer
        Dim Projects As Array = App.ActiveSolutionProjects

        Count = 0
        If Projects.Length > 0 Then
            Dim Project As Project
            For Each Project In Projects
                If Project.Kind.ToString.Equals(VCProjectGUID) Then
                    Count += 1
                End If
            Next
        End If
        Return Count
    End Function

    ''' <summary>
    ''' Walks items whose SubProject is set, descending through non-C++ containers and counting
    ''' each C++ project met.
    ''' </summary>
    Private Function VCSubProjectsCount(ByRef ProjectItems As EnvDTE.ProjectItems) As Integer
        Dim Count As Integer
        Dim ProjectItem As ProjectItem
        Dim SubProject As Project

        Count = 0
        For Each ProjectItem In ProjectItems
            SubProject = ProjectItem.SubProject
            If Not SubProject Is Nothing Then
                If Not SubProject.Kind.ToString.Equals(VCProjectGUID) Then
                    Count += VCSubProjectsCount(SubProject.ProjectItems)
                Else
                    Count += 1
                End If
            End If
        Next
        Return Count
    End Function

    ''' <summary>
    ''' Each top-level C++ project counts as one. Any other top-level project is searched through
    ''' its items.
    ''' </summary>
    Public Function VCProjectsCount() As Integer
        Dim Projects As EnvDTE.Projects = App.Solution.Projects
        Dim Count As Integer = 0

        For Each Project As Project In Projects
            If Project.Kind.ToString.Equals(VCProjectGUID) Then
                Count += 1
            Else
                Count += VCSubProjectsCount(Project.ProjectItems)
            End If
        Next
        Return Count
    End Function

    ''' <summary>
    ''' With Add False and no match, Nothing is returned. The reset is needed because a finished For
    ''' Each leaves the variable on the last pane.
    ''' </summary>
    Public Function FindOutputWindowPane(ByRef Name As String, ByRef Add As Boolean) As Object
        Dim OutputWindowPane As OutputWindowPane = Nothing
        Dim Found As Boolean = False

        For Each OutputWindowPane In OutputWindow.OutputWindowPanes
            If OutputWindowPane.Name = Name Then
                Found = True
                Exit For
            End If
        Next
        If Found = False Then
            If Add = True Then
                OutputWindowPane = OutputWindow.OutputWindowPanes.Add(Name)
            Else
                OutputWindowPane = Nothing
            End If
        End If

        Return OutputWindowPane
    End Function

    Public Function FindBuildOutputWindowPane() As OutputWindowPane
        Dim OutputWindowPane As OutputWindowPane = Nothing
        Dim Found As Boolean = False

        For Each OutputWindowPane In OutputWindow.OutputWindowPanes
            ' The pane is matched by GUID rather than by name. Upper-casing first keeps the match
            ' independent of how the GUID string is cased.
            If OutputWindowPane.Guid.ToUpper = "{1BD8A850-02D1-11D1-BEE7-00A0C913D1F8}" Then
                Found = True
                Exit For
            End If
        Next
        If Found = False Then
            ' The new pane's name comes from the IDE's locale, not from the add-in's chosen
            ' CultureInfo.
            OutputWindowPane = OutputWindow.OutputWindowPanes.Add(StringResources.GetString("strOutputBuild", New System.Globalization.CultureInfo(App.LocaleID)))
        End If
        Return OutputWindowPane
    End Function

    Public Sub PrintExceptionMessage(ByRef Name As String, ByRef Exception As Exception)
        ' In Visual Basic a string equals Nothing when it is empty, so an empty name also shows a
        ' message box.
        If Name = Nothing Then
            MsgBox(Exception.Message, MsgBoxStyle.Information, App.Name)
        Else
            ' The named pane is created if it is missing, then written to and brought to the
            ' front.
            Dim OutputWindowPane As OutputWindowPane = FindOutputWindowPane(Name, True)
            OutputWindowPane.OutputString(vbLf + StringResources.GetString("strMsgException", Me.CultureInfo) + " " + Exception.Message + vbLf + vbLf)
            OutputWindowPane.Activate()
        End If
    End Sub

    'This function gets reference to the interface provided by Visual Studio that allows
    'to create new commands
    Private Function GetIVsProfferCommands() As EnvDTE.IVsProfferCommands
        Dim serviceProvider As IOleServiceProvider = App
        Dim guid As Guid = GetType(EnvDTE.IVsProfferCommands).GUID
        Dim result As Object = Nothing

        ' The returned HRESULT is ignored. If the service is unavailable, result stays Nothing.
        serviceProvider.QueryService(guid, guid, result)

        Return result
    End Function

    'Following function gets reference to the top level command bar (such as Main Menu)
    Private Function GetCommandBarById(ByVal profferCommands As EnvDTE.IVsProfferCommands, ByVal guidString As String, ByVal id As UInt32) As CommandBar
        Dim guid As Guid = New Guid(guidString)
        Return profferCommands.FindCommandBar(IntPtr.Zero, guid, id)
    End Function

    'Following function gets reference to the command bar with the given name. The command
    'bar (popup) is searched in the given parent command bar.
    Private Function GetCommandBarByName(ByRef cmdMenuBar As CommandBar, ByVal cmdBarName As String) As CommandBar
        ' Any COM failure while walking the controls returns Nothing, the same as "not found".
        Try
            'Go through all top level menus in the main menu
            For Each ctrl As CommandBarControl In cmdMenuBar.Controls
                'Look for command bars of type popup (sub menus)
                If ctrl.Type = MsoControlType.msoControlPopup Then
                    'We have found popup command bar that we want to check for the right name.
                    'Cast control to popup and check its underlying command bar name
                    Dim menuPopup As CommandBarPopup = ctrl
                    If (menuPopup.CommandBar.Name = cmdBarName) Then
                        Return menuPopup.CommandBar
                    End If
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

        'Could not find the menu with the given name
        Return Nothing
    End Function

    'This function adds a new control to the given command bar
    Private Sub AddControl(ByRef cmdBar As CommandBar, ByRef cmdBarRefCtrl As CommandBarControl, ByRef ctrlData As ControlData)
        ' Every failure is swallowed here. In that case CanonicalName keeps its empty value and no
        ' control is added.
        Try
            'First create a new command through which the new control will interact with
            'Visual Studio IDE. We need to remember the canonical name of newly created
            'command, so we can remove it later.
            Dim NewMenuCommand As Command = App.Commands.AddNamedCommand(AddIn, ctrlData.Name, ctrlData.Caption, ctrlData.ToolTip, True, 0, _
                                               Nothing, vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusInvisible)
            ' ctrlData is ByRef, so the canonical name reaches the caller's structure.
            ctrlData.CanonicalName = NewMenuCommand.Name
            'Have a command, let us create new control on the command bar
            Dim ctrl As CommandBarControl = NewMenuCommand.AddControl(cmdBar, cmdBarRefCtrl.Index + ctrlData.Offset)

            'Check if we have to locate new control at the beginning of the parent command bar
            If (ctrlData.BeginGroup = True) Then
                ctrl.BeginGroup = True
            End If
        Catch ex As Exception
            'Most probably control already exists
        End Try
    End Sub

    'This function searches for the command bar control with the given info
    Private Function GetCmdBarCtrl(ByRef cmdBar As CommandBar, ByRef ctrlInfo As ControlInfo) As CommandBarControl
        Dim IDGuid As String = ""
        Dim IDNum As Integer = 0
        Try
            'Go through all top level menus in the main menu
            For Each ctrl As CommandBarControl In cmdBar.Controls
                ' CommandInfo overwrites IDGuid and IDNum for each control in turn.
                App.Commands.CommandInfo(ctrl, IDGuid, IDNum)
                ' The Guid is compared as an exact string, so ControlInfo.Guid must match the
                ' casing CommandInfo reports.
                If (ctrlInfo.Guid = IDGuid) And (ctrlInfo.CmdID = IDNum) Then
                    Return ctrl
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try

        'Could not find the menu with the given name
        Return Nothing
    End Function

    Public Sub AddCtrlToCmdBar(ByRef CmdBarInfo As ControlInfo, ByRef CtrlData As ControlData)
        ' Only the major part of the version string is used, for example "9.0" gives 9.
        Dim AppVer As Integer = App.Version.Split(".")(0)

        Try
            'This statment is to work-around a problem in Visual Studio 2002 where
            'AddCommandBar() method throws an exception due to the fact that
            'Microsoft.VisualStudio.CommandBars assembly is not fully initialized
            'We should try evaluating  App.CommandBars before other references
            'to Microsoft.VisualStudio.CommandBars types
            If (AppVer < 10) Then
                ' The property is read only for its side effect. Removing this changes behaviour
                ' on versions below 10.
                Dim CmdBars As Object = App.CommandBars
            End If

            Dim ProfferCommands As EnvDTE.IVsProfferCommands = GetIVsProfferCommands()

            Dim CmdBar As CommandBar = Nothing
            ' A non-empty Name means the bar is looked up among the popups of the main menu, whose
            ' ID is 0. Otherwise Guid and CmdID locate the bar directly.
            If (CmdBarInfo.Name <> "") Then
                Dim CmdBarMainMenu As CommandBar = GetCommandBarById(ProfferCommands, guidSHLMainMenu, 0)
                CmdBar = GetCommandBarByName(CmdBarMainMenu, CmdBarInfo.Name)
            Else
                CmdBar = GetCommandBarById(ProfferCommands, CmdBarInfo.Guid, CmdBarInfo.CmdID)
            End If

            ' If the reference control is not found, this is Nothing and AddControl adds nothing.
            Dim CmdBarRefCtrl As CommandBarControl = GetCmdBarCtrl(CmdBar, CtrlData.RefCtrlInfo)
            AddControl(CmdBar, CmdBarRefCtrl, CtrlData)
        Catch ex As Exception
        End Try
    End Sub

    <Runtime.InteropServices.ComImport(), _
    Runtime.InteropServices.Guid("6D5140C1-7436-11CE-8034-00AA006009FA"), _
    Runtime.InteropServices.InterfaceType(Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
    Runtime.InteropServices.ComVisible(True)> _
    Friend Interface IOleServiceProvider

        ''' <summary>
        ''' PreserveSig makes failures come back as an HRESULT instead of raising an exception.
        ''' </summary>
        <Runtime.InteropServices.PreserveSig()> _
        Function QueryService( _
            <Runtime.InteropServices.In()> ByRef guidService As Guid, _
            <Runtime.InteropServices.In()> ByRef riid As Guid, _
            <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Interface)> ByRef ppvObject As Object) As Integer

    End Interface
End Class
