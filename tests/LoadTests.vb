Imports VisualStudio
Imports Xunit

Public Class LoadTests
    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub DefaultMenusGetTheCommandsAndUnloadRemovesThem(Edition As String)
        ' With Menu removed, the add-in places its commands by its default setting.
        Fixture.SetSetting("Menu", Nothing)
        Dim Studio = Fixture.Load(Edition, Fixture.WriteSolution("App:1", "Lib:4", "Tool:cs"))

        Dim Menus = Studio.Menus()
        ' Four placements are expected: Project menu, the project and solution context Add
        ' submenus, and the multi-project context menu. The Tools menu is not among them by
        ' default.
        Assert.Equal(4, Menus.Count)
        Assert.Contains("Project menu, item 6: ""Add Version Info to Solution"" enabled (VersionNumberGenerator.Connect.ProjectItem)", Menus)
        Assert.Contains(Menus, Function(m) m.StartsWith("Project context menu > Add, item 4: ""Version Info"" enabled"))
        Assert.Contains(Menus, Function(m) m.StartsWith("Solution context menu > Add, item 4: ""Add Version Info to Solution"""))
        Assert.Contains(Menus, Function(m) m.StartsWith("Multi-project context menu, item 3:"))
        Assert.DoesNotContain(Menus, Function(m) m.StartsWith("Tools menu"))

        ' A HostShutdown disconnect must remove every command and every bar control bound to one,
        ' on all bars.
        Studio.Disconnect(Extensibility.ext_DisconnectMode.ext_dm_HostShutdown)
        Assert.Empty(Studio.Dte.Commands)
        Assert.All(Studio.Dte.Commands.Bars.Values, Sub(b) Assert.DoesNotContain(b.Controls, Function(c) c.Command IsNot Nothing))
    End Sub
End Class
