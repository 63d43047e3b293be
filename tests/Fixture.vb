Imports System.IO
Imports VisualStudio

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Writes a small solution and loads an edition of the add-in into the Visual Studio stand-in.</summary>
Public Module Fixture
    ''' <summary>
    ''' Each entry is "edition folder|add-in file name", split by AddInFile, and every theory runs
    ''' once per entry. Tests run one after another because they share the add-in's registry
    ''' settings.
    ''' </summary>
    Public ReadOnly Editions As New Xunit.TheoryData(Of String) From {"001_VersionNumberGenerator|VersionNumberGenerator2008", "002_VersionNumberGenerator|VersionNumberGenerator2010"}
    ''' <summary>
    ''' Project-type GUID written in the solution for each .vcproj entry.
    ''' </summary>
    Private Const VC As String = "{8BC9CEB8-8B4A-11D0-8D11-00A0C91BC942}"

    Public Function AddInFile(Edition As String) As String
        Dim Root = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test output folder through its parents until one holds the edition
        ' folders side by side.
        While Not Directory.Exists(Path.Combine(Root, "001_VersionNumberGenerator"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim Parts = Edition.Split("|"c)
        ' The .AddIn file is taken from the edition's Debug net48 build output.
        Return Path.Combine(Root, Parts(0), "src", "bin", "Debug", "net48", Parts(1) & ".AddIn")
    End Function

    ''' <summary>Projects: "Name:type" for VC++ (1 exe, 2 dll, 4 lib), "Name:cs" for C#.</summary>
    Public Function WriteSolution(ParamArray Projects As String()) As String
        ' Each call gets its own folder, so tests never share project files.
        Dim Folder = Path.Combine(Path.GetTempPath(), "vng-" & Guid.NewGuid().ToString("N"))
        Dim Sln As New Text.StringBuilder("Microsoft Visual Studio Solution File, Format Version 10.00" & vbCrLf)
        For Each Spec In Projects
            ' "App:1" gives Name "App" and Type "1". A spec without ":" fails at index 1.
            Dim Name = Spec.Split(":"c)(0), Type = Spec.Split(":"c)(1)
            Directory.CreateDirectory(Path.Combine(Folder, Name))
            ' C# entries get only a solution line and an empty folder. No .csproj is written.
            If Type = "cs" Then
                Sln.AppendLine(String.Format("Project(""{{FAE04EC0-301F-11D3-BF4B-00C04F79EFBC}}"") = ""{0}"", ""{0}\{0}.csproj"", ""{1}""", Name, Guid.NewGuid().ToString("B")))
                Continue For
            End If
            Sln.AppendLine(String.Format("Project(""{0}"") = ""{1}"", ""{1}\{1}.vcproj"", ""{2}""", VC, Name, Guid.NewGuid().ToString("B")))
            ' Type goes verbatim into ConfigurationType of both configurations. Only the .cpp and
            ' .rc files are listed, so VersionInfo.h is never part of a fresh project.
            File.WriteAllText(Path.Combine(Folder, Name, Name & ".vcproj"), String.Format(
                "<VisualStudioProject ProjectType=""Visual C++"" Version=""9.00"" Name=""{0}""><Configurations>" &
                "<Configuration Name=""Debug|Win32"" ConfigurationType=""{1}""/><Configuration Name=""Release|Win32"" ConfigurationType=""{1}""/>" &
                "</Configurations><Files><Filter Name=""Source Files""><File RelativePath="".\{0}.cpp""/></Filter>" &
                "<Filter Name=""Resource Files""><File RelativePath="".\{0}.rc""/></Filter></Files></VisualStudioProject>", Name, Type))
            File.WriteAllText(Path.Combine(Folder, Name, Name & ".cpp"), "int main() { return 0; }")
            ' Every resource starts at 1,0,0,0, the value the build tests treat as "not stamped".
            File.WriteAllText(Path.Combine(Folder, Name, Name & ".rc"), "VS_VERSION_INFO VERSIONINFO" & vbCrLf & " FILEVERSION 1,0,0,0" & vbCrLf &
                " PRODUCTVERSION 1,0,0,0" & vbCrLf & "BEGIN" & vbCrLf & "    VALUE ""FileVersion"", ""1, 0, 0, 0""" & vbCrLf &
                "    VALUE ""ProductVersion"", ""1, 0, 0, 0""" & vbCrLf & "END" & vbCrLf)
        Next
        File.WriteAllText(Path.Combine(Folder, "Test.sln"), Sln.ToString())
        Return Path.Combine(Folder, "Test.sln")
    End Function

    ''' <summary>Sets one of the add-in's settings (Menu, LCID) in the registry; Nothing removes it (default).</summary>
    Public Sub SetSetting(Name As String, Value As Integer?)
        ' Both editions use this one key. CreateSubKey opens or creates it, and DeleteValue with
        ' False ignores a missing value.
        Using Key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE\lanviZo\VNG\2008")
            If Value.HasValue Then Key.SetValue(Name, Value.Value) Else Key.DeleteValue(Name, False)
        End Using
    End Sub

    Public Function Setting(Name As String) As Object
        Using Key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\lanviZo\VNG\2008")
            ' GetValue returns Nothing for a missing value, so a removed setting reads as Nothing.
            Return Key.GetValue(Name)
        End Using
    End Function

    Public Function Load(Edition As String, Optional Solution As String = Nothing) As Studio
        ' With Solution left as Nothing, the add-in loads with no solution open.
        Dim Studio As New Studio(AddInFile(Edition), Solution)
        ' Connect loads the add-in, so the returned Studio already holds its commands.
        Studio.Connect()
        Return Studio
    End Function
End Module
