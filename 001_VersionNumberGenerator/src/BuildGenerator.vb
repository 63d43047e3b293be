Imports EnvDTE
Imports EnvDTE80
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Windows.Forms
Public Class BuildGenerator
    Inherits VersionInfo

    ' the backup file extension
    Private Const BackupExt As String = ".backup"
    ' the line patterns
    Private Const begin_line_pattern As String = "(?:(?<=\n\s*))"
    ''' <summary>
    ''' Lookbehind for "//" before the entry on its line; ReplacePattern uses it to tell a
    ''' commented-out entry from a missing one.
    ''' </summary>
    Private Const begin_comment_line_pattern As String = "(?:(?<=\n\s*//[ \t]*))"
    Private Const end_line_pattern As String = "(?:(?=[ \t]*(?:[\r\n]|//)))"
    ' the version patterns
    Private Const version_template_pattern As String = "(\d+)\s*(,|\.)\s*(\d+)\s*(,|\.)\s*(\d+|\*)(?:\s*(,|\.)\s*(\d+|\*))?"
    Private Const version_pattern As String = "(\d+)\s*(,|\.)\s*(\d+)(?:\s*(,|\.)\s*(\d+)(?:\s*(,|\.)\s*(\d+))?)?"
    ''' <summary>
    ''' Groups follow version_pattern (1, 3, 5, 7 numbers; 2, 4, 6 separators), which
    ''' CompactVersionNumber relies on when pairing old and new matches.
    ''' </summary>
    Private Const resource_line_version_pattern As String = "(?:(?<=\s*(?:VALUE\s+""\s*)?(?:FILEVERSION|PRODUCTVERSION|FileVersion|ProductVersion)(?:\s*""\s*,\s*"")?\s*))(\d+)\s*(,|\.)\s*(\d+)(?:\s*(,|\.)\s*(\d+)(?:\s*(,|\.)\s*(\d+))?)?"
    Private Const creation_date_pattern As String = "\s*(\d+)\s*/\s*(\d+)\s*/\s*(\d+)\s*"
    ' the version information header patterns
    Private Const define_version_template_pattern As String = "#define\s+(VERSION_TEMPLATE|TEMPLATE)\s*""(\d+)\s*(,|\.)\s*(\d+)\s*(,|\.)\s*(\d+|\*)(?:\s*(,|\.)\s*(\d+|\*))?"""
    Private Const define_creation_date_pattern As String = "#define\s+(CREATION_DATE|DATE)\s*""\s*(\d+)\s*/\s*(\d+)\s*/\s*(\d+)\s*"""
    Private Const define_enabled_pattern As String = "#define\s+ENABLED\s+(0|1){1}"
    Private Const define_debug_pattern As String = "#define\s+DEBUG\s+(0|1){1}"
    Private Const define_version_pattern As String = "#define\s+VERSION\s+TEXT\(""(\d+)\s*(,|\.)\s*(\d+)(?:\s*(,|\.)\s*(\d+)(?:\s*(,|\.)\s*(\d+))?)?""\)"
    Private Const define_revision_pattern As String = "#define\s+(REVISION|BUILD)\s+\d+"
    ' the default version information header entries
    Private Const default_version_template As String = "#define TEMPLATE ""1.0.0.*"""
    Private Const default_version As String = "#define VERSION TEXT(""1.0.0.0"")"
    ' the build options
    Private Const BNO_NONE As Integer = 0
    Private Const BNO_BUILD As Integer = 1
    Private Const BNO_REVISION As Integer = 2
    Private Const BNO_FULL As Integer = 3

    Private build_options As Integer = 0

    ' the version template patterns
    Private version_template_pattern_match As Match
    ''' <summary>
    ''' Starts as Match.Empty so UpdateVersion can tell that no version has been built yet.
    ''' </summary>
    Private version_pattern_match As Match = Match.Empty

    ' the creation date value
    Private creation_date As Date
    ' the revision value
    Private revision As Integer
    ' the enabled entry state
    Private EnabledState As Boolean = True
    Private DebugState As Boolean = False

    ' the version value
    Private ver As System.Version


    ' DTE object
    Private App As DTE2
    ' output window for debugging
    Private OutputWindowPane As OutputWindowPane
    Private Release As Boolean = True
    Private OutputWindowPaneName As String

    ''' <summary>
    ''' Falls back to "1.0.0.*" when the header has no template at a line start. The result is
    ''' matched again with version_template_pattern, so group 1 is major, 3 minor, 5 build or
    ''' "*", 7 revision or "*", and the even groups hold separators.
    ''' </summary>
    Private Function GetVersionTemplate(ByRef input As String) As Match
        GetVersionTemplate = Regex.Match(input, begin_line_pattern & define_version_template_pattern)
        ' set the version string and the main pattern match object
        If Not GetVersionTemplate.Success Then
            ' use the default version template
            GetVersionTemplate = Regex.Match(default_version_template, define_version_template_pattern)
        End If
        ' check the retrieved version template
        GetVersionTemplate = Regex.Match(GetVersionTemplate.Value, version_template_pattern)
    End Function

    ''' <summary>
    ''' Only group 5 (build) and group 7 (revision) are checked. Template "1.0.*.*" gives
    ''' BNO_FULL (3), "1.0.0.*" gives BNO_REVISION (2) and "1.0.*" gives BNO_BUILD (1).
    ''' </summary>
    Private Function GetBuildOptions(ByRef matchGroups As Match) As Integer
        Dim group As Integer
        GetBuildOptions = 0
        For group = 5 To matchGroups.Groups.Count - 1 Step 2
            If group = 5 And matchGroups.Groups(group).Value = "*" Then
                GetBuildOptions = GetBuildOptions Or BNO_BUILD
            End If
            If group = 7 And matchGroups.Groups(group).Value = "*" Then
                GetBuildOptions = GetBuildOptions Or BNO_REVISION
            End If
        Next group
    End Function

    Private Function GetRevision(ByRef input As String) As Integer
        Dim entry As Match
        ' get the revision value from the version information header
        entry = Regex.Match(input, begin_line_pattern & define_revision_pattern)
        If entry.Success Then
            ' The header keeps the value used by the last build, so this build uses it plus
            ' one: "#define BUILD 41" gives 42. No entry gives 0. A number too large for
            ' Integer throws, which ProcessVersionInfoHeader returns as False.
            GetRevision = CInt(Regex.Match(entry.Value, "\d+").ToString) + 1
        Else
            GetRevision = 0
        End If
    End Function

    Private Function GetEnabledState(ByRef input As String) As Boolean
        Dim entry As Match
        ' get the state value from the version information header
        entry = Regex.Match(input, begin_line_pattern & define_enabled_pattern)
        ' A missing ENABLED entry means enabled; the captured "0" or "1" is converted to
        ' Boolean.
        Return Not entry.Success OrElse entry.Groups(1).Value
    End Function

    Private Function GetDebugState(ByRef input As String) As Boolean
        Dim entry As Match
        ' get the state value from the version information header
        entry = Regex.Match(input, begin_line_pattern & define_debug_pattern)
        ' A missing DEBUG entry means False, so debug builds are skipped by default.
        Return entry.Success AndAlso entry.Groups(1).Value
    End Function

    Private Function GetCreationDate(ByRef input As String) As Date
        Dim entry As Match
        ' retrieve the creation date value from the version information header
        entry = Regex.Match(input, begin_line_pattern & define_creation_date_pattern)
        ' Dates are month/day/year: group 1 month, 2 day, 3 year. An impossible date such as
        ' 13/1/2020 makes the Date constructor throw, which ProcessVersionInfoHeader returns
        ' as False.
        If entry.Success Then
            entry = Regex.Match(entry.Value, creation_date_pattern)
        Else
            entry = Regex.Match("1/1/2001", creation_date_pattern)
        End If
        ' process the creation date value
        Return New Date(CType(entry.Groups(3).Value, Integer), CType(entry.Groups(1).Value, Integer), CType(entry.Groups(2).Value, Integer))
    End Function

    Private Function ProcessVersionInfoHeader() As Boolean
        Try
            FileStream = New FileStream(VersionInfoHeaderPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            StreamReader = New StreamReader(FileStream, GetEncoding)
            ' read the version information header file
            Buffer = StreamReader.ReadToEnd()
        Catch ex As Exception
            Return False
        End Try
        ' close the files
        StreamReader.Close()
        FileStream.Close()
        Try
            ' retrieve the resource header and source file items information
            EnabledState = GetEnabledState(Buffer)
            DebugState = GetDebugState(Buffer)
            ' set the version template and its options
            version_template_pattern_match = GetVersionTemplate(Buffer)
            ' set the build options
            build_options = GetBuildOptions(version_template_pattern_match)
            ' set the creation date value
            creation_date = GetCreationDate(Buffer)
            ' set the revision value
            revision = GetRevision(Buffer)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds the new version from the template match. Groups 1 and 3 are always copied, and
    ''' the separator in group 2 is used between every part. With both build and revision as
    ''' "*", revision is the header counter; with only build as "*", revision is seconds since
    ''' midnight divided by ten, e.g. 12:00:00 gives 43200 / 10 = 4320, at most 8639. The string
    ''' is matched again with version_pattern so callers get the numbers in groups 1, 3, 5 and
    ''' 7.
    ''' </summary>
    Public Function BuildVersionNumber(ByRef matchGroups As Match) As Match
        Dim Separator As String
        Dim VersionNumber As String
        ' set the separator
        Separator = matchGroups.Groups(2).Value
        VersionNumber = matchGroups.Groups(1).Value & Separator & matchGroups.Groups(3).Value
        ' The automated build part is today minus the creation date in whole days: creation
        ' 1/1/2001 and today 1/11/2001 give 10, and a future creation date gives a negative
        ' number. A three-part template without "*" leaves a trailing separator, which the
        ' final match drops.
        If (build_options And BNO_REVISION) = BNO_REVISION Then
            ' asterisk found in the revision component of the version template
            If (build_options And BNO_BUILD) = BNO_BUILD Then
                ' the build value is automated based on the creation date
                VersionNumber &= Separator & -creation_date.Subtract(Date.Today).Days
            Else
                ' the build value is updated manually
                VersionNumber &= Separator & matchGroups.Groups(5).Value
            End If
            ' the revision component is taken from the revision value
            VersionNumber &= Separator & revision
        ElseIf (build_options And BNO_BUILD) = BNO_BUILD Then
            ' asterisk found in the build component only of the version template
            ' the build component is automated based on the creation date
            VersionNumber &= Separator & -creation_date.Subtract(Date.Today).Days
            ' the revision component is automated based on the number of seconds passed today
            VersionNumber &= Separator & CType(Math.Floor(DateTime.Now.TimeOfDay.TotalSeconds / 10), Integer)
        Else
            ' asterisks not found in version template
            ' the build and the revision components are updated manually 
            VersionNumber &= Separator & matchGroups.Groups(5).Value & Separator & matchGroups.Groups(7).Value
        End If
        ' update the version number
        BuildVersionNumber = Regex.Match(VersionNumber, version_pattern)
    End Function

    Public Function CompactVersionNumber(ByRef old_version_match As Match, _
ByRef new_version_match As Match) As String
        ' retrieve the compact version number
        Dim group As Integer
        ' compact the version number; eliminate trailing zeros and separators
        CompactVersionNumber = new_version_match.Groups(1).Value
        ' add the remaining version number
        For group = 2 To old_version_match.Groups.Count - 1 Step 2
            ' the version value group is not empty
            If Not old_version_match.Groups(group).Value = "" Then
                ' get remaining version part
                CompactVersionNumber &= old_version_match.Result("${" & group & "}") & _
new_version_match.Result("${" & (group + 1) & "}")
            End If
        Next group
    End Function

    ''' <summary>
    ''' Only the version text after FILEVERSION, PRODUCTVERSION or a quoted
    ''' FileVersion/ProductVersion value is rewritten; other lines pass through. Every line gets
    ''' CRLF, so LF-only endings become CRLF and the file always ends with a line break.
    ''' </summary>
    Private Function UpdateVersionInfoLineResource(ByRef resource_line As String, _
ByRef new_version_match As Match) As String
        Dim old_version_match As Match
        ' initialize the version information resource line match groups object
        old_version_match = Regex.Match(resource_line, resource_line_version_pattern)
        If old_version_match.Success Then
            ' found valid version information resource line
            ' replace the old version info resource line with the updated version line
            resource_line = resource_line.Replace(old_version_match.Value, _
CompactVersionNumber(old_version_match, new_version_match))
        End If
        ' return the updated version line
        Return resource_line & vbCrLf
    End Function

    ''' <summary>
    ''' The whole file is rebuilt in Buffer before it is reopened with Truncate, so a read
    ''' failure leaves it unchanged. Encoding.Default reads and writes in the system ANSI code
    ''' page.
    ''' </summary>
    Private Function UpdateVersionInfoResource(ByRef VersionInfoResourcePath As String) As Boolean
        Try
            ' open the version information resource file for reading
            FileStream = New FileStream(VersionInfoResourcePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            StreamReader = New StreamReader(FileStream, System.Text.Encoding.Default)
        Catch ex As Exception
            Return False
        End Try
        Try
            ' read the version information resource file
            Buffer = String.Empty
            ' build the new version number
            version_pattern_match = BuildVersionNumber(version_template_pattern_match)
            While StreamReader.Peek > -1
                Buffer &= UpdateVersionInfoLineResource(StreamReader.ReadLine, version_pattern_match)
            End While
        Catch ex As Exception
            Return False
        End Try
        ' close stream
        StreamReader.Close()
        FileStream.Close()
        ' open the version information resource file for writing
        Try
            FileStream = New FileStream(VersionInfoResourcePath, FileMode.Truncate, FileAccess.Write, FileShare.None)
            StreamWriter = New StreamWriter(FileStream, System.Text.Encoding.Default)
            StreamWriter.Write(Buffer)
        Catch ex As Exception
            Return False
        End Try
        StreamWriter.Close()
        FileStream.Close()
        ' return the successful status
        Return True
    End Function

    ''' <summary>
    ''' Stops at the first file that fails. Files before it are already rewritten and are put
    ''' back only by BuildProjConfigDone after a failed build.
    ''' </summary>
    Private Function UpdateVersionInfoResources(ByVal ProjectItems As ProjectItems) As Boolean
        ' process and update the version information resources
        For Each VersionInfoResourcePath As String In VersionInfoResourcePathList
            If Not UpdateVersionInfoResource(VersionInfoResourcePath) Then
                Return False
            End If
        Next VersionInfoResourcePath
        Return True
    End Function

    ' A function used to replace or enter a defined input pattern with a 
    ' specified replacement string
    Public Sub ReplacePattern(ByRef input As String, ByRef pattern As String, _
           ByRef replacement As String, ByRef new_entry As String)
        ' Entries count only when a newline precedes them, so one on the file's first line is
        ' treated as missing. An empty replacement leaves an existing entry as it is. When the
        ' entry exists only after "//", nothing is written, so a commented-out entry is not
        ' added back. Otherwise new_entry is appended after a CRLF. String.Replace changes
        ' every copy of the matched text.
        Dim entry As String
        ' replace the pattern using this replacement string
        entry = Regex.Match(input, begin_line_pattern & pattern).ToString
        If entry <> "" Then
            If replacement <> "" Then
                input = input.Replace(entry, replacement)
            End If
        Else
            ' get the commented portion 
            entry = Regex.Match(input, begin_comment_line_pattern & pattern).ToString
            If entry = "" Then
                ' appending  the new entry to the end of the file
                input &= vbCrLf & new_entry
            End If
        End If
    End Sub

    Private Sub UpdateCreationDate(ByRef input As String)
        Dim new_entry As String
        Dim pattern_string As String

        ' The "\/" escape writes a literal slash whatever the culture's date separator, so
        ' creation_date_pattern can read the value back. An entry named CREATION_DATE is
        ' rewritten as DATE.
        pattern_string = "#define DATE """ & creation_date.ToString("M\/d\/yyyy") & """"
        new_entry = WriteVIHCreationDate(creation_date)
        ReplacePattern(input, define_creation_date_pattern, pattern_string, new_entry)
    End Sub

    ''' <summary>
    ''' The empty replacement keeps any existing template. The fallback "1.0.0.*" is written only
    ''' when the header has neither a template nor a commented-out one.
    ''' </summary>
    Private Sub UpdateVersionTemplate(ByRef input As String)
        ReplacePattern(input, define_version_template_pattern, _
                       "", WriteVIHVersionTemplate("1.0.0.*"))
    End Sub

    Private Sub UpdateVersion(ByRef input As String)
        Dim version_info_match As Match
        Dim new_entry As String
        Dim pattern_string As String

        version_info_match = Regex.Match(input, define_version_pattern)
        If Not version_info_match.Success Then
            ' appending the default version number to the end of the version information header file
            version_info_match = Regex.Match(default_version, define_version_pattern)
        End If
        ' Reuses the version built while rewriting the resource files, so the header matches
        ' the last resource file. It is built here only while the field still holds an
        ' unsuccessful match such as the initial Match.Empty.
        If Not version_pattern_match.Success Then
            ' fix the version number
            version_pattern_match = BuildVersionNumber(version_template_pattern_match)
        End If
        pattern_string = "#define VERSION TEXT(""" & _
CompactVersionNumber(version_info_match, version_pattern_match) & """)"
        new_entry = WriteVIHVersion(CompactVersionNumber(version_info_match, version_pattern_match))
        ReplacePattern(input, define_version_pattern, pattern_string, new_entry)
    End Sub

    Private Sub UpdateRevision(ByRef input As String)
        Dim new_entry As String
        Dim pattern_string As String

        ' Stores the value used for this build, written as BUILD even when the header spelled
        ' it REVISION. The next build reads it and adds one.
        pattern_string = "#define BUILD " & revision
        new_entry = WriteVIHRevision(revision.ToString)
        ReplacePattern(input, define_revision_pattern, pattern_string, new_entry)
    End Sub

    ''' <summary>
    ''' The header is fully read, closed and edited in memory before it is reopened with
    ''' Truncate, so a failure while editing leaves the file unchanged.
    ''' </summary>
    Private Function UpdateVersionInfoHeader() As Boolean
        ' update the file version 
        Try
            FileStream = New FileStream(VersionInfoHeaderPath, FileMode.Open, FileAccess.Read, FileShare.Read)
            StreamReader = New StreamReader(FileStream, GetEncoding)
            ' read the version information header file
            Buffer = StreamReader.ReadToEnd
        Catch ex As Exception
            Return False
        End Try
        ' close stream
        StreamReader.Close()
        FileStream.Close()
        Try
            ' update the version information header file content
            UpdateCreationDate(Buffer)
            UpdateVersionTemplate(Buffer)
            UpdateVersion(Buffer)
            UpdateRevision(Buffer)
        Catch ex As Exception
            Return False
        End Try
        ' open the version information header file for writing
        Try
            FileStream = New FileStream(VersionInfoHeaderPath, FileMode.Truncate, FileAccess.Write, FileShare.None)
            StreamWriter = New StreamWriter(FileStream, GetEncoding)
            StreamWriter.Write(Buffer)
        Catch ex As Exception
            Return False
        End Try
        ' close stream
        StreamWriter.Close()
        FileStream.Close()
        Return True
    End Function

    ''' <summary>
    ''' Closes an editor document for Path without saving, so unsaved edits are discarded and
    ''' the editor cannot write old content over the updated file. Paths are compared
    ''' case-insensitively.
    ''' </summary>
    Public Sub CloseOpenFile(ByRef Path As String)
        Dim doc As EnvDTE.Document
        ' try closing any open document 
        If App.Documents.Count > 0 Then
            Try
                For Each doc In App.Documents
                    ' check if document is opened
                    If doc.FullName.ToLower.Equals(Path.ToLower) Then
                        ' print a warning message 
                        If doc.FullName.ToLower.Equals(ResourceHeaderPath.ToLower) Then
                            OutputWindowPane.OutputString(StringResources.GetString("strBCFResOpen", CultureInfo) & vbLf)
                        Else
                            OutputWindowPane.OutputString(String.Format(StringResources.GetString("strBCFFileOpen", _
                                                 CultureInfo), doc.Name) & vbLf)
                        End If
                        doc.Close(vsSaveChanges.vsSaveChangesNo)
                    End If
                Next doc
            Catch ex As Exception
                Tools.PrintExceptionMessage(OutputWindowPaneName, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Overwrites an older backup. A failed copy is only reported and does not stop the update.
    ''' </summary>
    Private Sub BackupFile(ByVal Path As String)
        Try
            File.Copy(Path, Path & BackupExt, True)
        Catch ex As Exception
            Tools.PrintExceptionMessage(OutputWindowPaneName, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the project tree recursively. Only leaf items whose names end in ".rc" or ".rc2"
    ''' (case-sensitive) are read, and they are kept only when their text matches
    ''' VersionInfoResourceTemplate, with Singleline letting "." cross line breaks. An
    ''' unreadable file is reported and skipped. FileNames is indexed from 1.
    ''' </summary>
    Private Sub GetVersionInfoResourcePathList(ByVal ProjectItems As ProjectItems)
        Dim ProjectItem As ProjectItem

        For Each ProjectItem In ProjectItems
            If ProjectItem.ProjectItems.Count = 0 Then
                If ProjectItem.Name.EndsWith(".rc") Or ProjectItem.Name.EndsWith(".rc2") Then
                    ' open for reading 
                    Try
                        FileStream = New FileStream(ProjectItem.FileNames(1), FileMode.Open, FileAccess.Read, FileShare.Read)
                        StreamReader = New StreamReader(FileStream, System.Text.Encoding.Default)
                        ' read the resource file
                        Buffer = StreamReader.ReadToEnd()
                    Catch ex As Exception
                        OutputWindowPane.OutputString(vbLf & String.Format( _
StringResources.GetString("strBRCError", CultureInfo), ProjectItem.Name, _
ProjectItems.ContainingProject.Name) & vbLf & ex.Message)
                        Continue For
                    End Try
                    ' close stream
                    StreamReader.Close()
                    FileStream.Close()
                    If Regex.Match(Buffer, VersionInfoResourceTemplate, RegexOptions.Singleline).Success Then
                        VersionInfoResourcePathList.Add(ProjectItem.FileNames(1))
                    End If
                End If
            Else
                GetVersionInfoResourcePathList(ProjectItem.ProjectItems)
            End If
        Next ProjectItem
    End Sub

    ''' <summary>
    ''' Runs only for release builds or when the header sets DEBUG 1, and not when it sets
    ''' ENABLED 0. Open editor copies are closed without saving before files are copied or
    ''' rewritten. Backups are made before any rewrite so BuildProjConfigDone can restore them.
    ''' Resource files are updated before the header because UpdateVersion reuses the version
    ''' built for them. If the header read failed, success stays False, no file is rewritten and
    ''' the error message is printed.
    ''' </summary>
    Friend Sub BuildProjConfigBegin(ByVal Project As EnvDTE.Project)
        Dim success As Boolean
        If ProjectVersionInfoHeaderExist(Project) Then
            VersionInfoHeaderPath = ProjectVersionInfoHeaderPath(Project)
            ' begin the generating process
            success = ProcessVersionInfoHeader()
            ' get the enabled state and file build state flags
            If (Release Or DebugState) And EnabledState Then
                ' try closing all open files in VS before copying them
                CloseOpenFile(VersionInfoHeaderPath)
                ' backing up the version information header file
                Try
                    ' A missing header is not reported; any other copy failure stops before
                    ' anything is changed.
                    File.Copy(VersionInfoHeaderPath, VersionInfoHeaderPath & BackupExt, True)
                Catch ex As IO.FileNotFoundException
                Catch ex As Exception
                    Tools.PrintExceptionMessage(OutputWindowPaneName, ex)
                    Exit Sub
                End Try
                ' create and populate the rc.info file list array
                GetVersionInfoResourcePathList(Project.ProjectItems)
                If VersionInfoResourcePathList.Count = 0 Then
                    OutputWindowPane.OutputString( _
                            String.Format(StringResources.GetString("strBBNoVIBlock", _
                            CultureInfo), ProjectName) & vbLf)
                    Exit Sub
                End If
                ResourceHeaderPath = ProjectFilePath(Project, ResourceHeaderName)
                ' try closing all open files in VS before copying them
                CloseOpenFile(ResourceHeaderPath)
                For Each Item As String In VersionInfoResourcePathList
                    CloseOpenFile(Item)
                Next
                ' report the generating process
                OutputWindowPane.OutputString(String.Format(StringResources.GetString("strBBGenerating", _
                             CultureInfo), ProjectName) & vbLf)
                ' backing up the version information resource file
                For Each Item As String In VersionInfoResourcePathList
                    BackupFile(Item)
                Next
                ' update the version information resource file
                If success And VersionInfoResourcePathList.Count > 0 Then success = UpdateVersionInfoResources(Project.ProjectItems)
                ' update the version information header file
                If success Then success = UpdateVersionInfoHeader()
                If success Then
                    ' write the success message
                    OutputWindowPane.OutputString( _
                            String.Format(StringResources.GetString("strBBSuccess", CultureInfo), ProjectName) & vbLf)
                Else
                    ' write the error message
                    OutputWindowPane.OutputString( _
                            String.Format(StringResources.GetString("strBBError", CultureInfo), ProjectName) & vbLf)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs when the build ends, and only where BuildProjConfigBegin found the header and went
    ''' on: a build it left alone ends quietly. A failed build copies every backup over its file;
    ''' if a restore copy throws, the method stops there and the backups stay on disk. Otherwise
    ''' the backups are deleted, and File.Delete does not throw for a missing file.
    ''' </summary>
    Friend Sub BuildProjConfigDone(ByVal Success As Boolean)
        Dim item As String
        If VersionInfoHeaderPath <> Nothing And (Release Or DebugState) And EnabledState Then
            If Not Success Then
                Try
                    ' restore any backup file
                    File.Copy(VersionInfoHeaderPath & BackupExt, VersionInfoHeaderPath, True)
                    ' restoring the version information resource file
                    For Each item In VersionInfoResourcePathList
                        File.Copy(item & BackupExt, item, True)
                    Next item
                    ' report failed build also
                    OutputWindowPane.OutputString( _
                            String.Format(StringResources.GetString("strBDRollBack", CultureInfo), ProjectName) _
& vbLf)
                Catch ex As Exception
                    Tools.PrintExceptionMessage(OutputWindowPaneName, ex)
                    Exit Sub
                End Try
            End If
            Try
                ' delete backup file
                File.Delete(VersionInfoHeaderPath & BackupExt)
                For Each item In VersionInfoResourcePathList
                    File.Delete(item & BackupExt)
                Next item
            Catch ex As Exception
                Tools.PrintExceptionMessage(OutputWindowPaneName, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The "Release" check on the configuration name is case-sensitive.
    ''' </summary>
    Public Sub New(ByRef Application As Object, ByRef AddInInst As Object, _
                   ByRef ProjectShortName As String, ByRef ProjectConfig As String)
        MyBase.New(Application, AddInInst)
        App = Application
        OutputWindowPane = Tools.FindBuildOutputWindowPane
        OutputWindowPane.Activate()
        ProjectName = ProjectShortName
        ' check if the project is in release mode
        Release = ProjectConfig.Contains("Release")
    End Sub

End Class
