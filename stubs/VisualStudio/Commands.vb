' Stand-in for Visual Studio: named commands and the command bars (menus) that the add-in puts its
' controls on, each bar holding the built-in reference controls that the add-in looks for.
Imports Microsoft.VisualStudio.CommandBars

Public Class CommandHost
    Public Name As String
    Public ButtonText As String
    Public Guid As String
    Public ID As Integer
    Private ReadOnly Owner As CommandsHost

    Public Sub New(Owner As CommandsHost, Name As String, ButtonText As String, ID As Integer)
        Me.Owner = Owner
        Me.Name = Name
        Me.ButtonText = ButtonText
        ' Every command gets this one fixed Guid here. Tooltip, MSOButton, Bitmap, ContextUIGUIDs
        ' and DisabledFlags are ignored by AddNamedCommand, while Visual Studio applies them to
        ' the command.
        Me.Guid = "{1E58696E-C90F-11D2-AAB2-00C04F688DDE}"
        Me.ID = ID
    End Sub

    Public Function AddControl(Owner As Object, Position As Integer) As Object
        Dim Bar = DirectCast(Owner, BarHost)
        Dim Control As New ControlHost(Bar, ButtonText, Guid, ID) With {.Command = Me}
        Bar.Controls.Insert(Math.Max(0, Math.Min(Position - 1, Bar.Controls.Count)), Control)
        Return Forwarder.Wrap(Of CommandBarControl)(Control)
    End Function

    Public Sub Delete()
        Owner.Remove(Me)
        For Each Bar In Owner.Bars.Values
            Bar.Controls.RemoveAll(Function(c) c.Command Is Me)
        Next
    End Sub
End Class

Public Class CommandsHost
    Inherits List(Of CommandHost)
    Public ReadOnly Bars As New Dictionary(Of UInteger, BarHost)
    Private NextID As Integer = 1

    Public Sub New()
        Const Std97 = "{5EFC7975-14BC-11CF-9B2B-00AA00573819}", Std2K = "{1496A755-94DE-11D0-8C3F-00C04FC2AAE2}"
        AddBar(131, "Project menu", "Add Class...", "Add New Item...", "Add Existing Item...", "Project Dependencies...", "Project Build Order..." & Std2K & "367", "Properties")
        AddBar(133, "Tools menu", "Attach to Process...", "Create GUID" & Std97 & "630", "Options...")
        AddBar(1026, "Project context menu", "Build", "Rebuild", "Add", "Properties")
        AddBar(850, "Project context menu > Add", "New Item...", "Existing Item...", "New Filter" & Std97 & "245", "Class...")
        AddBar(1043, "Solution context menu", "Build Solution", "Add", "Properties")
        AddBar(848, "Solution context menu > Add", "New Project...", "Existing Project...", "New Solution Folder" & Std97 & "245")
        AddBar(1048, "Multi-project context menu", "Build Selection", "Project Build Order..." & Std2K & "367", "Properties")
    End Sub

    ''' <summary>A caption may end in the Guid and ID of its command.</summary>
    Private Sub AddBar(ID As UInteger, Name As String, ParamArray Captions As String())
        Dim Bar As New BarHost(Name)
        For Each Caption In Captions
            Dim Brace = Caption.IndexOf("{"c)
            If Brace < 0 Then
                Bar.Controls.Add(New ControlHost(Bar, Caption, "", 0))
            Else
                Bar.Controls.Add(New ControlHost(Bar, Caption.Substring(0, Brace), Caption.Substring(Brace, 38), CInt(Caption.Substring(Brace + 38))))
            End If
        Next
        Bars(ID) = Bar
    End Sub

    Public Function AddNamedCommand(AddInInstance As Object, Name As String, ButtonText As String, Tooltip As String, MSOButton As Boolean, Bitmap As Integer, ByRef ContextUIGUIDs As Object(), DisabledFlags As Integer) As CommandHost
        Dim FullName = DirectCast(AddInInstance, AddInHost).ProgID & "." & Name
        If Me.Any(Function(c) c.Name = FullName) Then Throw New ArgumentException("The command " & FullName & " already exists")
        Dim Command As New CommandHost(Me, FullName, ButtonText, NextID)
        NextID += 1
        Add(Command)
        Return Command
    End Function

    Public Sub CommandInfo(CommandBarControl As Object, ByRef Guid As String, ByRef ID As Integer)
        Dim Control = DirectCast(CommandBarControl, ControlHost)
        Guid = Control.Guid
        ID = Control.ID
    End Sub

    ''' <summary>IVsProfferCommands.FindCommandBar, reached through QueryService.</summary>
    Public Function FindCommandBar(ToolbarSet As IntPtr, ByRef CmdGroup As Guid, MenuId As UInteger) As Object
        ' Only MenuId picks the bar here; ToolbarSet and CmdGroup are ignored, while Visual Studio
        ' identifies a menu by its group Guid together with the id.
        Return If(Bars.ContainsKey(MenuId), Forwarder.Wrap(Of CommandBar)(Bars(MenuId)), Nothing)
    End Function
End Class

Public Class BarHost
    Public Name As String
    Public ReadOnly Controls As New List(Of ControlHost)
    Public Sub New(Name As String)
        Me.Name = Name
    End Sub
End Class

Public Class ControlHost
    Public Caption As String
    Public Guid As String
    Public ID As Integer
    Public BeginGroup As Boolean
    Public Command As CommandHost
    Private ReadOnly Bar As BarHost

    Public Sub New(Bar As BarHost, Caption As String, Guid As String, ID As Integer)
        Me.Bar = Bar
        Me.Caption = Caption
        Me.Guid = Guid
        Me.ID = ID
    End Sub

    Public ReadOnly Property Index As Integer
        Get
            Return Bar.Controls.IndexOf(Me) + 1
        End Get
    End Property

    ''' <summary>
    ''' Every control reports a plain button here, even the Add submenu entries; in Office command
    ''' bars a submenu control reports msoControlPopup.
    ''' </summary>
    Public ReadOnly Property Type As MsoControlType
        Get
            Return MsoControlType.msoControlButton
        End Get
    End Property
End Class
