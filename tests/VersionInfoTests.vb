Imports System.IO
Imports VisualStudio
Imports Xunit

Public Class VersionInfoTests
    Private Shared Function Header(Sln As String, Project As String) As String
        ' The header is expected in the project folder beside the .vcproj.
        Return Path.Combine(Path.GetDirectoryName(Sln), Project, "VersionInfo.h")
    End Function

    Private Shared Function Items(Studio As Studio, Project As String) As List(Of String)
        ' Lists the names in the DTE project's items, which is what the command adds to, not the
        ' files on disk.
        Return Studio.Dte.Solution.Find(Project).ProjectItems.Select(Function(i) i.Name).ToList()
    End Function

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub WithNothingSelectedEveryExeAndDllProjectGetsTheHeader(Edition As String)
        ' Covers one exe, one dll, one lib and one C# project.
        Dim Sln = Fixture.WriteSolution("App:1", "Dll:2", "Lib:4", "Tool:cs")
        Dim Studio = Fixture.Load(Edition, Sln)

        Assert.True(Studio.Click("ProjectItem"))

        For Each Project In {"App", "Dll"}
            ' New headers get the default template "1.0.*".
            Assert.Contains("#define TEMPLATE ""1.0.*""", File.ReadAllText(Header(Sln, Project)))
            Assert.Contains("VersionInfo.h", Items(Studio, Project))
        Next
        ' The lib project gets no file, only a line in the Version Info pane. The C# project
        ' likewise gets only a line.
        Assert.False(File.Exists(Header(Sln, "Lib")))
        Dim Pane = Studio.Pane("Version Info")
        Assert.Contains("Project 'Lib' is neither an application (.exe) nor a dynamic-link library (.dll).", Pane)
        Assert.Contains("Project 'Tool' is not a Visual C++ project.", Pane)
        ' The summary counts only projects that got a header. Pane lines end with vbLf.
        Assert.EndsWith("Version info added to 2 projects." & vbLf, Pane)
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub QueryStatusHidesTheCommandOrNamesWhatItWorksOn(Edition As String)
        Dim Caption As String = Nothing
        Dim Studio = Fixture.Load(Edition)
        ' With no solution, the command is supported but invisible. The same holds when the only
        ' project is C#.
        Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusInvisible Or EnvDTE.vsCommandStatus.vsCommandStatusSupported, Studio.QueryStatus(Studio.FindCommand("ProjectItem"), Caption))
        Studio = Fixture.Load(Edition, Fixture.WriteSolution("Tool:cs"))
        Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusInvisible Or EnvDTE.vsCommandStatus.vsCommandStatusSupported, Studio.QueryStatus(Studio.FindCommand("ProjectItem"), Caption))

        Studio = Fixture.Load(Edition, Fixture.WriteSolution("App:1", "Dll:2", "Tool:cs"))
        Dim Command = Studio.FindCommand("ProjectItem")
        ' Selecting only a non-VC++ project hides the command.
        Studio.SelectProjects("Tool")
        Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusInvisible Or EnvDTE.vsCommandStatus.vsCommandStatusSupported, Studio.QueryStatus(Command, Caption))
        ' An empty selection targets the whole solution and enables the command.
        Studio.SelectProjects()
        Assert.Equal(EnvDTE.vsCommandStatus.vsCommandStatusEnabled Or EnvDTE.vsCommandStatus.vsCommandStatusSupported, Studio.QueryStatus(Command, Caption))
        Assert.Equal("Add Version Info to Solution", Caption)
        Studio.SelectProjects("Dll")
        Studio.QueryStatus(Command, Caption)
        Assert.Equal("Add Version Info to 'Dll'", Caption)
        ' Non-VC++ projects in a selection are ignored, so the caption names the single VC++ one.
        Studio.SelectProjects("Tool", "Dll")
        Studio.QueryStatus(Command, Caption)
        Assert.Equal("Add Version Info to 'Dll'", Caption)
        ' Two VC++ projects give the general caption.
        Studio.SelectProjects("App", "Dll")
        Studio.QueryStatus(Command, Caption)
        Assert.Equal("Add Version Info to Selected Projects", Caption)
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub OnlySelectedProjectsGetTheHeaderAndAnExistingOneIsKept(Edition As String)
        Dim Sln = Fixture.WriteSolution("App:1", "Dll:2")
        ' A header with its own text exists before the add-in loads.
        File.WriteAllText(Header(Sln, "Dll"), "// mine" & vbCrLf)
        Dim Studio = Fixture.Load(Edition, Sln)
        Studio.SelectProjects("Dll")

        ' Clicking twice must keep the text, add the item only once and leave the unselected App
        ' alone.
        Assert.True(Studio.Click("ProjectItem"))
        Assert.True(Studio.Click("ProjectItem"))

        Assert.False(File.Exists(Header(Sln, "App")))
        Assert.Equal("// mine" & vbCrLf, File.ReadAllText(Header(Sln, "Dll")))
        Assert.Contains("VersionInfo.h already exists in project 'Dll' and is kept.", Studio.Pane("Version Info"))
        ' Assert.Single with a value checks that exactly one item equals it.
        Assert.Single(Items(Studio, "Dll"), "VersionInfo.h")
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub HeadersThatCannotBeWrittenAreCountedAsErrors(Edition As String)
        Dim Sln = Fixture.WriteSolution("App:1", "Dll:2")
        Dim Studio = Fixture.Load(Edition, Sln)
        ' Deleting the folders after loading makes every header write fail while the projects stay
        ' in the solution.
        Directory.Delete(Path.Combine(Path.GetDirectoryName(Sln), "App"), True)
        Directory.Delete(Path.Combine(Path.GetDirectoryName(Sln), "Dll"), True)

        ' Click still returns True when every project fails.
        Assert.True(Studio.Click("ProjectItem"))

        Dim Pane = Studio.Pane("Version Info")
        Assert.Contains("Version info could not be added to project 'App'.", Pane)
        ' The summary line gives the failure count in place of the success count.
        Assert.EndsWith("2 projects failed." & vbLf, Pane)
        ' A project whose header could not be written gets no item.
        Assert.DoesNotContain("VersionInfo.h", Items(Studio, "App"))
    End Sub
End Class
