' Gives a Visual Studio add-in shared helpers: counting and locating Visual C++ projects in the
' solution or the current selection, finding or creating Output window panes and reporting
' exceptions in them, and placing named commands on menus. The constructor must run first, because
' every instance method reads the application object, the cached Output window or the resource
' manager it stores. Command placement follows a fixed chain: a proffer-commands service is
' fetched through the application's service provider, a command bar is resolved by id or by popup
' name, a reference control is found on that bar, and the new command is inserted relative to it.
' Visual C++ projects are recognized throughout by comparing a project's Kind with a single GUID
' constant.
Option Strict On
Option Explicit On

Imports EnvDTE
Imports EnvDTE80
Imports System
Imports System.ComponentModel.Design
Imports System.Globalization
Imports System.Resources
Imports System.Runtime.InteropServices
Imports Microsoft.VisualStudio.CommandBars

Public Class Tools

#Region " Constants "

    ' The standard Visual Studio UI
    Public Const guidSHLMainMenu As String = "{D309F791-903F-11D0-9EFC-00A0C911004F}"

    ''' <summary>
    ''' Numeric ids in the same form as ControlInfo.CmdID. GetCommandBarById resolves a bar from
    ''' such an id together with a guid string.
    ''' </summary>
    Public Const menuProjectCmdID As Integer = 131
    Public Const menuToolsCmdID As Integer = 133
    Public Const contextProjectCmdID As Integer = 1026
    Public Const contextSolutionCmdID As Integer = 1043
    Public Const contextMultiProjectCmdID As Integer = 1048
    Public Const popupProjectAddCmdID As Integer = 850
    Public Const popupSolutionAddCmdID As Integer = 848

    ''' <summary>
    ''' A guid string and command id together identify an existing command. GetCmdBarCtrl compares
    ''' both values with what CommandInfo reports for each control to find a reference control.
    ''' </summary>
    Public Const itemToolBuildOrderGuid As String = "{1496A755-94DE-11D0-8C3F-00C04FC2AAE2}"
    Public Const itemToolBuildOrderCmdID As Integer = 367

    Public Const itemNewFilterGuid As String = "{5EFC7975-14BC-11CF-9B2B-00AA00573819}"
    Public Const itemNewFilterCmdID As Integer = 245

    Public Const itemCreateGUIDGuid As String = "{5EFC7975-14BC-11CF-9B2B-00AA00573819}"
    Public Const itemCreateGUIDCmdID As Integer = 630

#End Region

    ''' <summary>
    ''' Cast from the constructor's Application argument and used by every instance method.
    ''' </summary>
    Private App As DTE2
    Private AddIn As AddIn
    Private OutputWindow As OutputWindow
    ''' <summary>
    ''' Filled in the constructor with a manager over the executing assembly's resources.
    ''' </summary>
    Private StringResources As ResourceManager
    ''' <summary>
    ''' Chosen once in the constructor and used to localize exception text.
    ''' </summary>
    Private CultureInfo As CultureInfo

    ''' <summary>
    ''' DirectCast requires Application to be a DTE2 and AddInInst to be an AddIn, otherwise
    ''' construction throws InvalidCastException.
    ''' </summary>
    Public Sub New(ByRef Application As Object, ByRef AddInInst As Object, ByRef StringResources As ResourceManager)
        App = DirectCast(Application, DTE2)
        AddIn = DirectCast(AddInInst, AddIn)
        OutputWindow = DirectCast(App.Windows.Item(EnvDTE.Constants.vsWindowKindOutput).Object, OutputWindow)
        ' Reads the LCID from the "General" options page in the AddinName category, so that page
        ' must exist for construction to succeed.
        Dim lcid As Integer = CInt(App.Properties(AddinName, "General").Item("LCID").Value)
        ' A stored 0 means "follow the IDE": App.LocaleID is used instead. Any other value, for
        ' example 1031, is used as is.
        CultureInfo = New CultureInfo(IIf(lcid = 0, App.LocaleID, lcid))
        ' The field receives a manager built over the executing assembly's
        ' "VersionNumberGenerator.Resource" resources, whatever was passed in.
        StringResources = New ResourceManager("VersionNumberGenerator.Resource", System.Reflection.Assembly.GetExecutingAssembly)
        Me.StringResources = StringResources
    End Sub

    ''' <summary>
    ''' Typed overloads hide Interaction.IIf inside this class, so under Option Strict no cast from
    ''' Object is needed. Both arguments are still evaluated before the call.
    ''' </summary>
    Public Shared Function IIf(ByVal Expression As Boolean, ByVal TruePart As Integer, ByVal FalsePart As Integer) As Integer
        If Expression Then
            Return TruePart
        End If
        Return FalsePart
    End Function

    Public Shared Function IIf(ByVal Expression As Boolean, ByVal TruePart As String, ByVal FalsePart As String) As String
        If Expression Then
            Return TruePart
        End If
        Return FalsePart
    End Function

#Region " Constants "

    ' Visual Studio version
    Public Const VSVer As String = "2010"
    Public Const Author As String = "Sample Author"
    Public Const Copyright As String = "Copyright © 2005-2011 Sample Author"
    Public Const AddinVer As String = "1.10.11.620"
    Public Const Email As String = "support@vendor.example"
    Public Const HomePage As String = "http://vendor.example"
    Public Const VIVer As String = "1.02"
    Public Const AddinBaseName As String = "VersionNumberGenerator"
    Public Const AddinFileName As String = "VersionNumberGenerator2010"
    ''' <summary>
    ''' Also serves as the options category that the constructor reads the LCID from.
    ''' </summary>
    Public Const AddinName As String = "Version Number Generator"
    Public Const AddinInfo As String = "Version Number Generator for Microsoft Visual Studio 2010"
    Public Const AddinDesc As String = "Automatically builds the version number of a C/C++ Win32 project"

    ' This is the guid for all Visual C++ projects
    Public Const VCProjectGUID As String = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"

#End Region

#Region " Public Methods "

    ' Returns the first in order VC++ project Object
    Public Function GetActiveVCProject() As Object
        ' A selection without a VC++ project gives Nothing.
        Dim activeVCProject As Project = Nothing
        ' ActiveSolutionProjects returns an Object holding an array of the selected projects, so
        ' it is cast to Array before iterating.
        Dim projects As Array = CType(App.ActiveSolutionProjects, Array)
        For Each activeVCProject In projects
            ' String.Equals compares ordinally, so Kind must match the GUID constant exactly,
            ' including letter case and braces.
            If activeVCProject.Kind.ToString.Equals(VCProjectGUID) Then
                Return activeVCProject
            End If
        Next
        Return Nothing
    End Function

    ' Returns name of the first in order active VC++ project
    Public Function GetActiveVCProjectName() As String
        ' Precondition: a VC++ project must be among the selected ones, otherwise Name is
        ' read on Nothing and throws.
        Return CType(GetActiveVCProject, Project).Name
    End Function

    ' Newly created VC++ projects do not send events indicating whether they are selected or not.
    ' Returns the number of the selected VC++ project
    Public Function ActiveVCProjectsCount() As Integer
        ' The count covers only selected projects. For example, a selection of two C++ projects
        ' and one other project gives 2.
        Dim activeVCProject As Project
        Dim projects As Array = CType(App.ActiveSolutionProjects, Array)
        Dim count As Integer = 0
        If projects.Length > 0 Then
            For Each activeVCProject In projects
                If activeVCProject.Kind.ToString.Equals(VCProjectGUID) Then
                    count += 1
                End If
            Next
        End If
        Return count
    End Function

    ' Returns number of VC++ subprojects recursively
    Private Function VCSubProjectsCount(ByRef ProjectItems As ProjectItems) As Integer
        Dim subProject As Project
        Dim projectItem As ProjectItem
        Dim count As Integer = 0

        For Each projectItem In ProjectItems
            subProject = projectItem.SubProject
            If subProject IsNot Nothing Then
                If Not subProject.Kind.ToString.Equals(VCProjectGUID) Then
                    count += VCSubProjectsCount(subProject.ProjectItems)
                Else
                    count += 1
                End If
            End If
        Next
        Return count
    End Function

    ' Returns number of VC++ projects
    Public Function VCProjectsCount() As Integer
        ' Top-level VC++ projects count directly and other top-level entries are searched for
        ' nested ones. For example, one VC++ project plus a folder holding two VC++ projects and
        ' one other project gives 1 + 2 = 3.
        Dim projects As Projects = App.Solution.Projects
        Dim project As Project
        Dim count As Integer = 0

        For Each project In projects
            If project.Kind.ToString.Equals(VCProjectGUID) Then
                count += 1
            Else
                count += VCSubProjectsCount(project.ProjectItems)
            End If
        Next
        Return count
    End Function

    'Finds or adds OutputWindowPane
    Public Function FindOutputWindowPane(ByRef Name As String, ByRef Add As Boolean) As Object
        Dim pane As OutputWindowPane
        Dim found As Boolean

        pane = Nothing
        found = False

        ' The loop variable is the return value. Exit For keeps the match, but a loop that ends
        ' without a match leaves the last pane in it, so the found flag, not pane, decides the
        ' outcome.
        For Each pane In OutputWindow.OutputWindowPanes
            If pane.Name = Name Then
                found = True
                Exit For
            End If
        Next pane

        If Not found Then
            If Add Then
                pane = OutputWindow.OutputWindowPanes.Add(Name)
            Else
                ' Clears the last pane visited by the loop so that a failed lookup returns
                ' Nothing.
                pane = Nothing
            End If
        End If

        Return pane
    End Function

    'Finds Build OutputWindowPane
    Public Function FindBuildOutputWindowPane() As OutputWindowPane
        Dim pane As OutputWindowPane
        Dim found As Boolean = False

        pane = Nothing
        For Each pane In OutputWindow.OutputWindowPanes
            ' ToUpper lets a lowercase guid reported by the IDE still match the uppercase literal.
            If pane.Guid.ToUpper = "{1BD8A850-02D1-11D1-BEE7-00A0C913D1F8}" Then
                found = True
                Exit For
            End If
        Next pane

        If Not found Then
            ' The title of the created pane is localized with the IDE's locale, not with the
            ' configured CultureInfo.
            pane = OutputWindow.OutputWindowPanes.Add(StringResources.GetString("strOutputBuild", New CultureInfo(App.LocaleID)))
        End If
        Return pane
    End Function

    ' Prints exceptions in the specified paneName in the OutputWindow.
    Public Sub PrintExceptionMessage(ByRef Name As String, ByRef Exception As Exception)
        Dim pane As OutputWindowPane
        ' In Visual Basic, = Nothing is also true for an empty string, so both cases show a
        ' message box instead of writing to a pane.
        If Name = Nothing Then
            MsgBox(Exception.Message, MsgBoxStyle.Information, App.Name)
        Else
            ' Passing True creates the pane when it is missing, so pane is never Nothing here.
            pane = CType(FindOutputWindowPane(Name, True), OutputWindowPane)
            pane.OutputString(vbLf & StringResources.GetString("strMsgException", CultureInfo) & " " & Exception.Message & vbLf & vbLf)
            pane.Activate()
        End If
    End Sub

#End Region

#Region " Add-In Installation "

#Region "Private Add-In installation stuff"

    ''' <summary>
    ''' A local COM declaration based on IUnknown. Casting the DTE object to it goes through COM
    ''' QueryInterface.
    ''' </summary>
    <ComImport(), ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("6D5140C1-7436-11CE-8034-00AA006009FA")> _
    Friend Interface IOleServiceProvider

        ''' <summary>
        ''' PreserveSig returns the HRESULT as the Integer result instead of turning failures into
        ''' exceptions.
        ''' </summary>
        <PreserveSig()> _
        Function QueryService(<[In]()> ByRef guidService As Guid, <[In]()> ByRef riid As Guid, <MarshalAs(UnmanagedType.Interface)> ByRef ppvObject As Object) As Integer

    End Interface

#End Region

    Private Function GetIVsProfferCommands() As EnvDTE.IVsProfferCommands
        Dim sp As IOleServiceProvider
        Dim guidSvc As Guid

        sp = DirectCast(App, IOleServiceProvider)
        guidSvc = GetType(EnvDTE.IVsProfferCommands).GUID
        Dim profferCommands As Object = Nothing
        ' The interface's GUID is passed as both the service id and the interface id. The returned
        ' HRESULT is not checked.
        sp.QueryService(guidSvc, guidSvc, profferCommands)
        Return DirectCast(profferCommands, EnvDTE.IVsProfferCommands)
    End Function

    Private Function GetCommandBarById(ByVal profferCommands As EnvDTE.IVsProfferCommands, ByVal guidString As String, ByVal id As UInteger) As CommandBar
        ' The Guid constructor throws FormatException when guidString is not a well-formed GUID.
        Dim guid As New Guid(guidString)
        Return DirectCast(profferCommands.FindCommandBar(IntPtr.Zero, guid, id), CommandBar)
    End Function

    ''' <summary>
    ''' Searches only the bar's direct popup controls. The first popup whose bar name matches,
    ''' case-sensitively, is returned. Any exception ends the search with Nothing.
    ''' </summary>
    Private Function GetCommandBarByName(ByRef cmdMenuBar As CommandBar, ByVal cmdBarName As String) As CommandBar
        Dim cmdBarCtrl As CommandBarControl
        Dim cmdBarPopup As CommandBarPopup

        Try
            For Each cmdBarCtrl In cmdMenuBar.Controls
                If cmdBarCtrl.Type = MsoControlType.msoControlPopup Then
                    cmdBarPopup = DirectCast(cmdBarCtrl, CommandBarPopup)
                    If cmdBarPopup.CommandBar.Name = cmdBarName Then
                        Return cmdBarPopup.CommandBar
                    End If
                End If
            Next cmdBarCtrl
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Private Sub AddControl(ByRef cmdBar As CommandBar, ByRef cmdBarRefCtrl As CommandBarControl, ByRef ctrlData As ControlData)
        Dim cmd As Command
        Dim cmdButton As CommandBarControl
        Try
            ' The two status flags are distinct bits, so adding them equals combining them with
            ' Or. The command starts supported but invisible.
            cmd = App.Commands.AddNamedCommand(AddIn, ctrlData.Name, ctrlData.Caption, ctrlData.ToolTip, True, 0, Nothing, CInt(vsCommandStatus.vsCommandStatusSupported + vsCommandStatus.vsCommandStatusInvisible))
            ' ctrlData is passed ByRef, so the caller's structure receives the full command name.
            ' If any step throws, CanonicalName keeps its previous value.
            ctrlData.CanonicalName = cmd.Name
            ' The position is relative to the reference control. For example, a reference control
            ' at index 3 with the default Offset of 1 inserts at position 4, directly after it.
            cmdButton = DirectCast(cmd.AddControl(cmdBar, cmdBarRefCtrl.Index + ctrlData.Offset), CommandBarControl)
            If ctrlData.BeginGroup Then cmdButton.BeginGroup = True
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetCmdBarCtrl(ByRef cmdBar As CommandBar, ByRef ctrlInfo As ControlInfo) As CommandBarControl
        Dim guidStr As String = ""
        Dim id As Integer = 0
        Try
            For Each cmdBarCtrl As CommandBarControl In cmdBar.Controls
                ' CommandInfo fills guidStr and id ByRef for each control. A match requires both
                ' the guid and the id to agree.
                App.Commands.CommandInfo(cmdBarCtrl, guidStr, id)
                If ctrlInfo.Guid = guidStr And ctrlInfo.CmdID = id Then
                    Return cmdBarCtrl
                End If
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

#Region "Add-In installation types"

    ' Structure contains ControlData 
    Public Structure ControlData
        ''' <summary>
        ''' Identifies the existing control that the new command is placed relative to.
        ''' </summary>
        Public RefCtrlInfo As ControlInfo
        Public CanonicalName As String
        Public Name As String
        Public Caption As String
        Public ToolTip As String
        Public BeginGroup As Boolean
        ''' <summary>
        ''' Added to the reference control's Index. The default of 1 places the new control
        ''' immediately after it.
        ''' </summary>
        Public Offset As Integer

        Public Sub New(ByRef ctrlInfo As ControlInfo, ByVal uniqueCtrlName As String, ByVal ctrlCaption As String, ByVal ctrlToolTip As String, Optional ByVal ctrlBeginGroup As Boolean = False, Optional ByVal ctrlOffset As Integer = 1)
            RefCtrlInfo = ctrlInfo
            CanonicalName = ""
            Name = uniqueCtrlName
            Caption = ctrlCaption
            ToolTip = ctrlToolTip
            BeginGroup = ctrlBeginGroup
            Offset = ctrlOffset
        End Sub

    End Structure

    ' Structure contains ControlInfo
    Public Structure ControlInfo
        Public Guid As String
        Public CmdID As UInteger
        ''' <summary>
        ''' When non-empty, AddCtrlToCmdBar looks the bar up by this popup name under the main menu.
        ''' When empty, it uses Guid and CmdID instead.
        ''' </summary>
        Public Name As String

        Public Sub New(ByVal ctrlGuid As String, ByVal ctrlID As UInteger, Optional ByVal ctrlName As String = "")
            Guid = ctrlGuid
            CmdID = ctrlID
            Name = ctrlName
        End Sub

    End Structure

#End Region

    ''' <summary>
    ''' Every failure is swallowed. If no bar or reference control is found, the later calls fail
    ''' inside their own Try blocks, so nothing is added and no exception reaches the caller.
    ''' </summary>
    Public Sub AddCtrlToCmdBar(ByRef CmdBarInfo As ControlInfo, ByRef CtrlData As ControlData)
        Dim cmdBarObj As Object
        ' A version string such as "10.0" gives 10.
        Dim AppVer As Integer = CInt(App.Version.Split(New Char() {"."c})(0))

        Try
            If AppVer < 10 Then cmdBarObj = App.CommandBars

            Dim ivsProfferCommands As EnvDTE.IVsProfferCommands = GetIVsProfferCommands()
            Dim cmdBar As CommandBar = Nothing
            Dim cmdBarRefCtrl As CommandBarControl

            If CmdBarInfo.Name <> "" Then
                ' The main menu bar is requested with id 0 under the shell main-menu guid, and its
                ' popups are then searched by name.
                Dim cmdBarMainMenu As CommandBar = GetCommandBarById(ivsProfferCommands, guidSHLMainMenu, 0)
                cmdBar = GetCommandBarByName(cmdBarMainMenu, CmdBarInfo.Name)
            Else
                cmdBar = GetCommandBarById(ivsProfferCommands, CmdBarInfo.Guid, CmdBarInfo.CmdID)
            End If

            cmdBarRefCtrl = GetCmdBarCtrl(cmdBar, CtrlData.RefCtrlInfo)
            AddControl(cmdBar, cmdBarRefCtrl, CtrlData)
        Catch ex As Exception
        End Try
    End Sub

#End Region
End Class
