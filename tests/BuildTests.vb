Imports System.IO
Imports EnvDTE
Imports VisualStudio
Imports Xunit

Public Class BuildTests
    ''' <summary>
    ''' Days from 1 Jan 2020 to today. When the header's DATE is "1/1/2020", the add-in should put
    ''' this number in a "*" build position. It is computed once for the whole class.
    ''' </summary>
    Private Shared ReadOnly Days As Integer = (Date.Today - New Date(2020, 1, 1)).Days

    ''' <summary>Project App (exe) whose VersionInfo.h, added by the add-in's command, holds these entries.</summary>
    Private Shared Function Stamped(Edition As String, Entries As String, ByRef Folder As String, Optional Rc As String = Nothing) As Studio
        ' The header is on disk before the solution loads. The command run by Click("ProjectItem")
        ' therefore finds it and adds it to the project with these entries, rather than writing
        ' its default header.
        Dim Sln = Fixture.WriteSolution("App:1")
        Folder = Path.Combine(Path.GetDirectoryName(Sln), "App")
        File.WriteAllText(Path.Combine(Folder, "VersionInfo.h"), "// VersionInfo.h" & vbCrLf & Entries.Replace("|", vbCrLf) & vbCrLf)
        ' When Rc is given, it replaces the App.rc generated by WriteSolution before the add-in
        ' sees the project.
        If Rc IsNot Nothing Then File.WriteAllText(Path.Combine(Folder, "App.rc"), Rc)
        Dim Studio = Fixture.Load(Edition, Sln)
        ' Folder is handed back through ByRef, so callers can read the stamped files of this fresh
        ' solution.
        Studio.Click("ProjectItem")
        Return Studio
    End Function

    Private Shared Function Read(Folder As String, Name As String) As String
        Return File.ReadAllText(Path.Combine(Folder, Name))
    End Function

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub ReleaseBuildStampsTheResourceAndTheHeader(Edition As String)
        Dim Folder As String = Nothing
        ' With TEMPLATE "1.2.*.*" and BUILD 0, the expected version is 1.2.<Days>.1. The third
        ' part counts days since DATE. The fourth is BUILD plus one, and that value is also
        ' written back into the header.
        Dim Studio = Stamped(Edition, "#define DATE ""1/1/2020""|#define TEMPLATE ""1.2.*.*""|#define VERSION TEXT(""1.0.0.0"")|#define BUILD 0", Folder)

        Studio.Build(vsBuildAction.vsBuildActionBuild, "Release")

        Dim Rc = Read(Folder, "App.rc")
        ' The resource takes comma-separated parts in FILEVERSION, PRODUCTVERSION and the
        ' FileVersion string. The header's VERSION keeps dots.
        Assert.Contains(" FILEVERSION 1,2," & Days & ",1" & vbCrLf, Rc)
        Assert.Contains(" PRODUCTVERSION 1,2," & Days & ",1" & vbCrLf, Rc)
        Assert.Contains("VALUE ""FileVersion"", ""1,2," & Days & ",1""", Rc)
        Dim Header = Read(Folder, "VersionInfo.h")
        Assert.Contains("#define VERSION TEXT(""1.2." & Days & ".1"")", Header)
        Assert.Contains("#define BUILD 1", Header)
        Assert.Contains("Version Number Generator: the version of project 'App' was generated.", Studio.Pane("Build"))
        ' A successful build must leave no *.backup file beside the project.
        Assert.Empty(Directory.GetFiles(Folder, "*.backup"))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub AHeaderInASubfolderListedAfterAnotherFilterIsStamped(Edition As String)
        Dim Sln = Fixture.WriteSolution("App:1")
        Dim Folder = Path.Combine(Path.GetDirectoryName(Sln), "App")
        ' A second "Header Files" filter is inserted ahead of "Resource Files". The header is
        ' therefore listed at .\inc\VersionInfo.h, outside the project folder itself.
        File.WriteAllText(Path.Combine(Folder, "App.vcproj"), Read(Folder, "App.vcproj").Replace("<Filter Name=""Resource Files"">",
            "<Filter Name=""Header Files""><File RelativePath="".\inc\VersionInfo.h""/></Filter><Filter Name=""Resource Files"">"))
        Directory.CreateDirectory(Path.Combine(Folder, "inc"))
        File.WriteAllText(Path.Combine(Folder, "inc", "VersionInfo.h"), "// VersionInfo.h" & vbCrLf & "#define TEMPLATE ""2.5.3.*""" & vbCrLf & "#define BUILD 4" & vbCrLf)

        Dim Studio = Fixture.Load(Edition, Sln)
        Studio.Build(vsBuildAction.vsBuildActionBuild, "Release")

        Assert.Contains(" FILEVERSION 2,5,3,5" & vbCrLf, Read(Folder, "App.rc"))
        Assert.Contains("#define BUILD 5", Read(Folder, Path.Combine("inc", "VersionInfo.h")))

        ' Adding version info again keeps the header where the project lists it.
        Studio.SelectProjects("App")
        ' After the command runs a second time with App selected, the next build still reads BUILD
        ' 5 from inc\VersionInfo.h and writes 6 back there.
        Studio.Click("ProjectItem")
        Studio.Build(vsBuildAction.vsBuildActionBuild, "Release")

        Assert.Contains(" FILEVERSION 2,5,3,6" & vbCrLf, Read(Folder, "App.rc"))
        Assert.Contains("#define BUILD 6", Read(Folder, Path.Combine("inc", "VersionInfo.h")))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub EachTemplateKindGivesItsVersion(Edition As String)
        Dim Folder As String = Nothing
        For Each Template In {"1.2.3.*""|#define BUILD 41=1,2,3,42", "1.2.3.4""=1,2,3,4", "1.2.*""=1,2," & Days & ","}
            Dim Parts = Template.Split("="c)
            ' Every pass writes a new solution, so after the loop Folder points at the "1.2.*"
            ' project.
            Dim Studio = Stamped(Edition, "#define DATE ""1/1/2020""|#define TEMPLATE """ & Parts(0), Folder)
            Studio.Build(vsBuildAction.vsBuildActionBuild, "Release")
            Assert.Contains(" FILEVERSION " & Parts(1), Read(Folder, "App.rc"))
        Next
        ' "A.B.*": the revision is the seconds of today divided by ten.
        Dim Revision = CInt(Text.RegularExpressions.Regex.Match(Read(Folder, "App.rc"), "FILEVERSION 1,2,\d+,(\d+)").Groups(1).Value)
        ' The stamp was made before Date.Now is read here, so the revision must lie between the
        ' current tenth-of-seconds count minus 60 and that count. For example, at 12:00:00 this is
        ' 4260 to 4320, allowing ten minutes between build and check.
        Assert.InRange(Revision, CInt(Date.Now.TimeOfDay.TotalSeconds / 10) - 60, CInt(Date.Now.TimeOfDay.TotalSeconds / 10))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub DebugBuildsStampOnlyWithDebugOneAndNothingWithEnabledZero(Edition As String)
        Dim Folder As String = Nothing
        ' With no DEBUG line, a Debug build leaves the generated 1,0,0,0 in place.
        Dim Studio = Stamped(Edition, "#define TEMPLATE ""1.2.3.4""", Folder)
        Studio.Build(vsBuildAction.vsBuildActionBuild, "Debug")
        Assert.Contains(" FILEVERSION 1,0,0,0", Read(Folder, "App.rc"))

        ' DEBUG 1 lets Debug builds stamp too.
        Studio = Stamped(Edition, "#define DEBUG 1|#define TEMPLATE ""1.2.3.4""", Folder)
        Studio.Build(vsBuildAction.vsBuildActionBuild, "Debug")
        Assert.Contains(" FILEVERSION 1,2,3,4", Read(Folder, "App.rc"))

        ' ENABLED 0 stops stamping even for a Release build and even with DEBUG 1.
        Studio = Stamped(Edition, "#define ENABLED 0|#define DEBUG 1|#define TEMPLATE ""1.2.3.4""", Folder)
        Studio.Build(vsBuildAction.vsBuildActionBuild, "Release")
        Assert.Contains(" FILEVERSION 1,0,0,0", Read(Folder, "App.rc"))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub AResourceWithoutVersionBlockIsReportedAndLeftAlone(Edition As String)
        Dim Folder As String = Nothing
        ' The replacement App.rc holds only an icon and no VS_VERSION_INFO block, so no resource
        ' can take the version.
        Dim Studio = Stamped(Edition, "#define TEMPLATE ""1.2.3.4""|#define BUILD 5", Folder, "IDI_ICON ICON ""app.ico""" & vbCrLf)
        Dim Header = Read(Folder, "VersionInfo.h")

        Studio.Build(vsBuildAction.vsBuildActionBuild, "Release")

        Assert.Contains("Version Number Generator: project 'App' has no resource file with a VS_VERSION_INFO block.", Studio.Pane("Build"))
        ' The header must equal its text from before the build, so BUILD 5 is not raised when
        ' nothing is stamped.
        Assert.Equal(Header, Read(Folder, "VersionInfo.h"))
        Assert.Empty(Directory.GetFiles(Folder, "*.backup"))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub AFailedBuildRestoresBothFiles(Edition As String)
        Dim Folder As String = Nothing
        ' On success BUILD 7 would become 8. Here both files must come back unchanged.
        Dim Studio = Stamped(Edition, "#define TEMPLATE ""1.2.3.*""|#define BUILD 7", Folder)
        Dim Header = Read(Folder, "VersionInfo.h"), Rc = Read(Folder, "App.rc")
        ' Without its only source file, the Release build fails after the add-in has stamped the
        ' files.
        File.Delete(Path.Combine(Folder, "App.cpp"))

        Studio.Build(vsBuildAction.vsBuildActionBuild, "Release")

        Assert.Contains("Version Number Generator: the build of project 'App' failed, the version files were restored.", Studio.Pane("Build"))
        Assert.Equal(Header, Read(Folder, "VersionInfo.h"))
        Assert.Equal(Rc, Read(Folder, "App.rc"))
        Assert.Empty(Directory.GetFiles(Folder, "*.backup"))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub AFailedBuildThatWasNotStampedEndsQuietly(Edition As String)
        ' The first half has no VersionInfo.h at all, so the failed build has nothing to stamp or
        ' restore.
        Dim Sln = Fixture.WriteSolution("App:1")
        Dim Folder = Path.Combine(Path.GetDirectoryName(Sln), "App")
        Dim Rc = Read(Folder, "App.rc")
        File.Delete(Path.Combine(Folder, "App.cpp"))
        Fixture.Load(Edition, Sln).Build(vsBuildAction.vsBuildActionBuild, "Release")
        Assert.Equal(Rc, Read(Folder, "App.rc"))
        Assert.Empty(Directory.GetFiles(Folder, "*.backup"))

        ' The second half uses a Debug build with DEBUG 0, which is not stamped. The failure must
        ' therefore leave both files as read and create no backups.
        Dim Studio = Stamped(Edition, "#define DEBUG 0|#define TEMPLATE ""1.2.3.4""", Folder)
        Dim Header = Read(Folder, "VersionInfo.h")
        Rc = Read(Folder, "App.rc")
        File.Delete(Path.Combine(Folder, "App.cpp"))
        Studio.Build(vsBuildAction.vsBuildActionBuild, "Debug")
        Assert.Equal(Header, Read(Folder, "VersionInfo.h"))
        Assert.Equal(Rc, Read(Folder, "App.rc"))
        Assert.Empty(Directory.GetFiles(Folder, "*.backup"))
    End Sub

    <Theory, MemberData(NameOf(Fixture.Editions), MemberType:=GetType(Fixture))>
    Public Sub CleanDoesNothingAndABatchStampsForItsFirstConfigurationOnly(Edition As String)
        Dim Folder As String = Nothing
        ' DEBUG 1 lets the Debug configuration of the later batch stamp.
        Dim Studio = Stamped(Edition, "#define DEBUG 1|#define TEMPLATE ""1.2.3.*""|#define BUILD 0", Folder)
        ' Clean must not stamp: the resource keeps 1,0,0,0.
        Studio.Build(vsBuildAction.vsBuildActionClean, "Release")
        Assert.Contains(" FILEVERSION 1,0,0,0", Read(Folder, "App.rc"))

        ' A batch of Debug and Release stamps only once. BUILD goes from 0 to 1, not 2, and the
        ' revision is 1.
        Studio.Build(vsBuildAction.vsBuildActionBuild, "Debug", "Release")

        Assert.Contains(" FILEVERSION 1,2,3,1", Read(Folder, "App.rc"))
        Assert.Contains("#define BUILD 1", Read(Folder, "VersionInfo.h"))
    End Sub
End Class
