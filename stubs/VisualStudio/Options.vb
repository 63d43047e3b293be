' Stand-in for Visual Studio: the Tools > Options dialog, holding an add-in's page with OK, Cancel and Help.
Imports System.Diagnostics
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class OptionsDialog
    Inherits Form

    ''' <summary>Tells the user32 stand-in the size of the page area, which the page measures itself by.</summary>
    <DllImport("user32")>
    Private Shared Sub SetPageArea(Width As Integer, Height As Integer)
    End Sub

    ''' <summary>The desktop's shell hands an address to the browser; Mono 6.8's shell execute stops before it runs
    ''' xdg-open, so the stand-in does that step for it, once, when Help is first pressed.</summary>
    Private Shared Sub PatchShellExecute()
        Static Patched As Boolean
        If Patched Then Return
        Patched = True
        Dim Harmony As New HarmonyLib.Harmony("VisualStudio")
        Harmony.Patch(GetType(Process).GetMethod("StartWithShellExecuteEx", BindingFlags.Instance Or BindingFlags.NonPublic),
                      New HarmonyLib.HarmonyMethod(GetType(OptionsDialog).GetMethod(NameOf(ShellExecute), BindingFlags.Static Or BindingFlags.NonPublic)))
    End Sub

    Private Shared Function ShellExecute(startInfo As ProcessStartInfo) As Boolean
        Process.Start(New ProcessStartInfo("xdg-open", """" & startInfo.FileName & """") With {.UseShellExecute = False}).WaitForExit()
        Return False
    End Function

    Public ReadOnly Page As EnvDTE.IDTToolsOptionsPage
    Private ReadOnly PageArea As New Panel With {.Left = 192, .Top = 12, .Width = 400, .Height = 290}

    Public Sub New(Studio As Studio, Category As String, SubCategory As String)
        Text = "Options"
        ClientSize = New Drawing.Size(604, 350)
        Dim Tree As New TreeView With {.Left = 12, .Top = 12, .Width = 170, .Height = 290}
        Tree.Nodes.Add(Category).Nodes.Add(SubCategory)
        Tree.ExpandAll()
        Controls.Add(Tree)
        Controls.Add(PageArea)
        AddButton("OK", 356, AddressOf OK)
        AddButton("Cancel", 436, AddressOf Cancel)
        AddButton("Help", 516, AddressOf Help)
        SetPageArea(PageArea.Width, PageArea.Height)
        Page = Studio.CreatePage(Category & "\" & SubCategory)
        Page.OnAfterCreated(Studio.App)
        PageArea.Controls.Add(DirectCast(Page, Control))
    End Sub

    Private Sub AddButton(Caption As String, Left As Integer, Action As Action)
        Dim Button As New Button With {.Text = Caption, .Left = Left, .Top = 314, .Width = 75}
        AddHandler Button.Click, Sub() Action()
        Controls.Add(Button)
    End Sub

    Public Sub OK()
        Page.OnOK()
        Close()
    End Sub

    Public Sub Cancel()
        Page.OnCancel()
        Close()
    End Sub

    ''' <summary>The IDE reports what a page's Help throws and stays up.</summary>
    Public Sub Help()
        Try
            PatchShellExecute()
            Page.OnHelp()
        Catch ex As Exception
            Console.WriteLine("Help failed: " & ex.Message)
        End Try
    End Sub
End Class
