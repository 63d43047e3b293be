Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports VisualStudio
Imports Xunit

Public Class OptionsTests
    ''' <summary>
    ''' Depth-first search of the control tree. It returns the first control of type T whose Text
    ''' equals Text (any text when Text is Nothing), or Nothing if none matches.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(Root As Control, Optional Text As String = Nothing) As T
        For Each Child As Control In Root.Controls
            If TypeOf Child Is T AndAlso (Text Is Nothing OrElse Child.Text = Text) Then Return DirectCast(Child, T)
            Dim Found = Find(Of T)(Child, Text)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function

    Private Shared Function Open(Studio As Studio) As OptionsDialog
        ' Opens the add-in's options page by category and page name. Its Page is the control tree
        ' that Find searches.
        Return New OptionsDialog(Studio, "Version Number Generator", "General")
    End Function

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub OkWithTheToolsBoxStoresItAndTheToolsMenuGetsTheCommand(Edition As String)
        Fixture.SetSetting("Menu", Nothing)
        Dim Studio = Fixture.Load(Edition, Fixture.WriteSolution("App:1"))
        Dim Dialog = Open(Studio)

        ' Ticking "Tools menu" and pressing OK both stores the setting and adds the Tools menu
        ' entry without reloading the add-in.
        Find(Of CheckBox)(DirectCast(Dialog.Page, Control), "Tools menu").Checked = True
        Dialog.OK()

        ' From the default setting, ticking Tools menu stores 31, which is 15 with the 16 bit set.
        Assert.Equal(31, Fixture.Setting("Menu"))
        Assert.Contains("Tools menu, item 3: ""Add Version Info to Solution"" enabled (VersionNumberGenerator.Connect.ToolsItem)", Studio.Menus())
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub TheContextBoxShowsTheStoredBitsAndOkKeepsThemWhenIndeterminate(Edition As String)
        Dim Studio = Fixture.Load(Edition)
        ' The context box shows 15 as Checked, 7 as Indeterminate and 1 as Unchecked. OK with the
        ' box untouched must write the same number back, so a partial set survives.
        For Each Stored In {15, 7, 1}
            Fixture.SetSetting("Menu", Stored)
            Dim Dialog = Open(Studio)
            Dim Context = Find(Of CheckBox)(DirectCast(Dialog.Page, Control), "Context menus")
            Assert.Equal(If(Stored = 15, CheckState.Checked, If(Stored = 7, CheckState.Indeterminate, CheckState.Unchecked)), Context.CheckState)
            Dialog.OK()
            Assert.Equal(Stored, Fixture.Setting("Menu"))
        Next
        Fixture.SetSetting("Menu", 7)
        Dim Unchecked = Open(Studio)
        ' Unchecking clears the context bits: 7 becomes 1.
        Find(Of CheckBox)(DirectCast(Unchecked.Page, Control), "Context menus").CheckState = CheckState.Unchecked
        Unchecked.OK()
        Assert.Equal(1, Fixture.Setting("Menu"))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub LanguagesAreTheDefaultAndEachCultureFolderWithTheSatelliteDll(Edition As String)
        ' With no LCID stored, the Default entry must be selected.
        Fixture.SetSetting("LCID", Nothing)
        Dim Studio = Fixture.Load(Edition)
        Dim Folder = Path.GetDirectoryName(Studio.AddIn.SatelliteDllPath)
        Try
            ' Both folders are created, but only "de" gets an empty "<satellite
            ' name>.resources.dll". Only the file's presence counts, so "fr" must be left out of
            ' the list.
            Directory.CreateDirectory(Path.Combine(Folder, "de"))
            Directory.CreateDirectory(Path.Combine(Folder, "fr"))
            File.WriteAllText(Path.Combine(Folder, "de", Path.GetFileNameWithoutExtension(Studio.AddIn.SatelliteDllPath) & ".resources.dll"), "")
            Dim Languages = Find(Of ComboBox)(DirectCast(Open(Studio).Page, Control))
            ' Cultures appear by NativeName after the Default entry.
            Assert.Equal({"Default (language of Visual Studio)", New CultureInfo("de").NativeName}, Languages.Items.Cast(Of String)())
            Assert.Equal(0, Languages.SelectedIndex)
        Finally
            ' The folders sit in the add-in's output folder, so they are removed even when an
            ' assert fails.
            Directory.Delete(Path.Combine(Folder, "de"), True)
            Directory.Delete(Path.Combine(Folder, "fr"), True)
        End Try
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub OkWithTheDefaultLanguageStoresLcidZero(Edition As String)
        ' An LCID is stored beforehand so the test can see OK overwrite it.
        Fixture.SetSetting("LCID", 1031)
        Dim Studio = Fixture.Load(Edition)

        ' OK with the language box untouched stores 0 for the default.
        Open(Studio).OK()

        Assert.Equal(0, Fixture.Setting("LCID"))
        ' The same 0 must also show in the DTE Properties for this category and page.
        Assert.Equal(0, Studio.App.Properties("Version Number Generator", "General").Item("LCID").Value)
    End Sub
End Class
