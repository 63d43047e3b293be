''' <summary>
''' Provides the add-in's Tools Options page, where the user picks a UI language from the
''' satellite-resource folders next to the add-in and chooses which menus show the command. Both
''' settings are stored as DWORDs under one per-user registry key. OnAfterCreated sizes and lays out
''' the controls, loads the saved values and fills the language list, keeping ciItems aligned index
''' for index with the combo box. OnOK writes both values back and, if the add-in is connected,
''' disconnects and reconnects it so Connect.OnConnection rebuilds its menus with the new settings.
''' OptionPageProperties exposes the same two registry values through GetProperties.
''' </summary>
Public Class General
    Implements EnvDTE.IDTToolsOptionsPage

    ''' <summary>
    ''' These Win32 calls are used only once, to measure the Options dialog's client area so the
    ''' page can match its size.
    ''' </summary>
    Declare Auto Function FindWindowEx Lib "user32" _
               (ByVal hwndParent As IntPtr, _
               ByVal hwndChildAfter As IntPtr, _
               ByVal lpszClass As String, _
               ByVal lpszWindow As String) As IntPtr

    Declare Auto Function GetForegroundWindow Lib "user32" () As IntPtr
    Declare Auto Function GetClientRect Lib "user32" (ByVal hWnd As IntPtr, ByRef rc As RECT) As Boolean
    ''' <summary>
    ''' The field order and Int32 types follow the Win32 RECT layout that GetClientRect fills.
    ''' </summary>
    Structure RECT
        Dim Left As Int32
        Dim Top As Int32
        Dim Right As Int32
        Dim Bottom As Int32
    End Structure

#Region "Fields"
    ''' <summary>
    ''' Every accessor below opens this subkey of HKEY_CURRENT_USER with CreateSubKey, which creates
    ''' the key on first use instead of failing.
    ''' </summary>
    Private Const cHKeyVNG As String = "SOFTWARE\lanviZo\VNG\2008"
    ''' <summary>
    ''' The object is shared, so every page instance hands the IDE the same properties object.
    ''' </summary>
    Private Shared optionPagePropertiesObject As New OptionPageProperties
    ''' <summary>
    ''' These are shared and set once per process, so pages created later reuse the first
    ''' measurement.
    ''' </summary>
    Private Shared topSize As Size
    Private Shared topSizeFound As Boolean

    Private App As EnvDTE80.DTE2
    Private AddIn As EnvDTE.AddIn
    Private AppCultureInfo As System.Globalization.CultureInfo
    Private StringResources As Resources.ResourceManager
    ''' <summary>
    ''' Index 0 belongs to the Default item, which means the IDE locale and is never read from this
    ''' array. Each later index holds the LCID of the combo item at the same position.
    ''' </summary>
    Private ciItems(1) As Integer

#End Region

#Region "Methodes"

    Public Shared Function GetPreferredUILanguage() As String
        Dim DefaultMUILanguage() As String = New String(0) {Globalization.CultureInfo.InstalledUICulture.Name}

        Dim RegKeyObj As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\Desktop")

        ' The value is a multi-string list. When it is missing, the one-element default holding
        ' the installed UI culture name is used, and the first entry is returned in either case.
        Dim MUILanguages() As String = CType(RegKeyObj.GetValue("PreferredUILanguages", DefaultMUILanguage), String())
        RegKeyObj.Close()

        Return MUILanguages(0)

    End Function


    Public Shared Function GetLCID() As Integer

        Dim RegKeyObj As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cHKeyVNG)

        ' A missing value reads as 0, which callers treat as following the IDE language.
        Dim registryValue As Int32 = CType(RegKeyObj.GetValue("LCID", 0), Int32)
        RegKeyObj.Close()

        Return registryValue

    End Function

    Public Shared Sub SetLCID(ByVal registryValue As Integer)

        Dim RegKeyObj As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cHKeyVNG)

        RegKeyObj.SetValue("LCID", registryValue, Microsoft.Win32.RegistryValueKind.DWord)
        RegKeyObj.Close()

    End Sub

    Public Shared Function GetMenuState() As Integer

        Dim RegKeyObj As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cHKeyVNG)

        ' A missing value reads as 15, which enables every menu entry except the Tools menu (bit
        ' 16).
        Dim registryValue As Int32 = CType(RegKeyObj.GetValue("Menu", 15), Int32)
        RegKeyObj.Close()

        Return registryValue

    End Function

    Public Shared Sub SetMenuState(ByVal registryValue As Integer)

        Dim RegKeyObj As Microsoft.Win32.RegistryKey = _
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(cHKeyVNG)

        RegKeyObj.SetValue("Menu", registryValue, Microsoft.Win32.RegistryValueKind.DWord)
        RegKeyObj.Close()

    End Sub

#End Region

    Private Sub comboBoxLanguages_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles comboBoxLanguages.SelectedIndexChanged
        Dim cbo As Windows.Forms.ComboBox = CType(sender, Windows.Forms.ComboBox)
        Dim LCID As Integer = App.LocaleID

        If Not (cbo.SelectedIndex = 0) Then
            ' Any index above 0 is mapped through ciItems, which OnAfterCreated keeps aligned with
            ' the combo items.
            LCID = ciItems(cbo.SelectedIndex)
        End If

        Dim translatorInfo As String = StringResources.GetString("strHDTranslatorInfo", New System.Globalization.CultureInfo(LCID))

        labelTranslatorInfo.Text = ""
        ' The label stays empty unless the chosen culture's resources contain translator text, and
        ' that text is prefixed with a caption in the IDE language.
        If Not (translatorInfo = "") Then
            labelTranslatorInfo.Text = String.Concat(StringResources.GetString("strHDTranslation", AppCultureInfo), " ", translatorInfo)
        End If
    End Sub

    Private Sub checkBoxMenuContext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles checkBoxMenuContext.Click
        Dim chk As Windows.Forms.CheckBox = CType(sender, Windows.Forms.CheckBox)
        ' Because AutoCheck is off, clicks only cycle through (state+1) Mod 2. Unchecked (0)
        ' becomes Checked (1), Checked becomes Unchecked, and Indeterminate (2) becomes Checked,
        ' so a click never returns to Indeterminate.
        chk.CheckState = CType((chk.CheckState + 1) Mod (2), CheckState)
    End Sub


    Public Sub GetProperties(ByRef PropertiesObject As Object) Implements EnvDTE.IDTToolsOptionsPage.GetProperties

        ' The IDE reads the page's properties from this shared object.
        PropertiesObject = optionPagePropertiesObject

    End Sub

    Public Sub OnAfterCreated(ByVal DTEObject As EnvDTE.DTE) Implements EnvDTE.IDTToolsOptionsPage.OnAfterCreated

        App = CType(DTEObject, EnvDTE80.DTE2)

        If Not topSizeFound Then
            Dim hwnd As IntPtr = GetForegroundWindow()
            ' #32770 is the standard Win32 dialog window class, and the first such child of the
            ' foreground window is taken as the area that hosts the page.
            hwnd = FindWindowEx(hwnd, IntPtr.Zero, "#32770", String.Empty)
            If hwnd <> IntPtr.Zero Then
                Dim clientRect As RECT
                GetClientRect(hwnd, clientRect)
                ' Client rectangles always start at 0,0, so Right and Bottom give the width and
                ' height directly.
                topSize.Width = clientRect.Right
                topSize.Height = clientRect.Bottom
                topSizeFound = True
            End If
        End If

        AppCultureInfo = New System.Globalization.CultureInfo(App.LocaleID)
        StringResources = New Resources.ResourceManager("VersionNumberGenerator.Resource", System.Reflection.Assembly.GetExecutingAssembly)

        Dim messageFont As System.Drawing.Font = System.Drawing.SystemFonts.MessageBoxFont
        Dim PreferredUILanguage As New System.Globalization.CultureInfo(GetPreferredUILanguage)

        Me.SuspendLayout()
        Me.Width = topSize.Width
        Me.Height = topSize.Height


        labelLanguages.Left = -3
        labelLanguages.Top = 0
        labelLanguages.Width = Me.Width + 3

        ' The vertical offsets depend on the OS major version (6 or later versus earlier) and on
        ' whether the preferred UI language is zh-CN.
        If Environment.OSVersion.Version.Major >= 6 Then
            If PreferredUILanguage.Name.Equals("zh-CN") Then
                comboBoxLanguages.Top = 21
            Else
                comboBoxLanguages.Top = 19
            End If
        Else
            If PreferredUILanguage.Name.Equals("zh-CN") Then
                labelLanguages.Top = -1
                comboBoxLanguages.Top = 15
            Else
                comboBoxLanguages.Top = 16
            End If
        End If

        ' The label is stretched down to the combo's top so it fills the gap above it exactly.
        labelLanguages.Height = comboBoxLanguages.Top
        labelLanguages.Font = messageFont

        comboBoxLanguages.Width = Me.Width
        comboBoxLanguages.Font = messageFont
        comboBoxLanguages.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDownList

        labelTranslatorInfo.Left = -3
        labelTranslatorInfo.Top = comboBoxLanguages.Bottom + 15
        labelTranslatorInfo.Width = Me.Width + 3
        labelTranslatorInfo.Font = messageFont


        groupBoxMenu.Left = 0
        groupBoxMenu.Top = labelTranslatorInfo.Bottom + 10
        groupBoxMenu.Width = Me.Width
        groupBoxMenu.Height = 90

        groupBoxMenu.Font = messageFont
        groupBoxMenu.Text = StringResources.GetString("strTOPMenuSettings", AppCultureInfo)


        checkBoxMenuProject.Left = 15
        checkBoxMenuProject.Top = 20
        checkBoxMenuProject.AutoSize = True
        checkBoxMenuProject.Height = 20

        checkBoxMenuProject.Font = messageFont
        checkBoxMenuProject.Text = StringResources.GetString("strTOPMenuProject", AppCultureInfo)

        checkBoxMenuTools.Left = checkBoxMenuProject.Left
        checkBoxMenuTools.Top = checkBoxMenuProject.Bottom + 0
        checkBoxMenuTools.AutoSize = True
        checkBoxMenuTools.Height = checkBoxMenuProject.Height

        checkBoxMenuTools.Font = messageFont
        checkBoxMenuTools.Text = StringResources.GetString("strTOPMenuTools", AppCultureInfo)

        checkBoxMenuContext.Left = checkBoxMenuTools.Left
        checkBoxMenuContext.Top = checkBoxMenuTools.Bottom + 0
        checkBoxMenuContext.AutoSize = True
        checkBoxMenuContext.Height = checkBoxMenuTools.Height

        checkBoxMenuContext.Font = messageFont
        ' Three-state display lets the single context checkbox show when only some of the three
        ' context-menu bits are set.
        checkBoxMenuContext.ThreeState = True
        checkBoxMenuContext.AutoCheck = False
        checkBoxMenuContext.Text = StringResources.GetString("strTOPMenuContext", AppCultureInfo)

        Dim menuState As Integer = GetMenuState()
        checkBoxMenuProject.Checked = ((menuState And 1) = 1)
        checkBoxMenuTools.Checked = ((menuState And 16) = 16)
        ' 14 is 2+4+8, all three context menus. A state of 11 (1+2+8), for example, shows
        ' Indeterminate.
        If (menuState And 14) = 14 Then
            checkBoxMenuContext.CheckState = CheckState.Checked
        ElseIf ((menuState And 2) = 2 Or (menuState And 4) = 4 Or (menuState And 8) = 8) Then
            checkBoxMenuContext.CheckState = CheckState.Indeterminate
        Else
            checkBoxMenuContext.CheckState = CheckState.Unchecked
        End If

        labelInfo.AutoSize = True
        labelInfo.Left = -3
        labelInfo.Font = messageFont

        Me.Controls.Add(labelLanguages)
        Me.Controls.Add(comboBoxLanguages)
        Me.Controls.Add(labelTranslatorInfo)
        Me.Controls.Add(groupBoxMenu)
        groupBoxMenu.Controls.Add(checkBoxMenuProject)
        groupBoxMenu.Controls.Add(checkBoxMenuTools)
        groupBoxMenu.Controls.Add(checkBoxMenuContext)
        Me.Controls.Add(labelInfo)

        labelLanguages.Text = StringResources.GetString("strTOPLanguage", AppCultureInfo)

        comboBoxLanguages.Items.Clear()
        comboBoxLanguages.Items.Add(StringResources.GetString("strTOPDefault", AppCultureInfo))
        ' Setting the index raises SelectedIndexChanged, which fills the translator label, so App
        ' and StringResources must already be set here.
        comboBoxLanguages.SelectedIndex = 0


        labelInfo.Text = StringResources.GetString("strHDVersion", AppCultureInfo) & " " & Tools.AddinVer & vbNewLine & vbNewLine
        labelInfo.Text &= StringResources.GetString("addinDetails", AppCultureInfo).Replace("\r\n", vbNewLine)

        ' AutoSize has already computed the height from the text, so the label ends flush with the
        ' bottom of the page.
        labelInfo.Top = Me.Height - labelInfo.Height


        ' With a nonzero value, the matching language is selected in the loop below. If no folder
        ' matches, Default stays selected.
        Dim currentLCID As Integer = GetLCID()
        If (currentLCID = 0) Then
            comboBoxLanguages.SelectedIndex = 0
        End If


        Dim path As String = ""
        Dim i As Integer
        For i = 1 To App.AddIns.Count
            ' The add-in is found by comparing its name with the localized addinName resource.
            If (App.AddIns.Item(i).Name = StringResources.GetString("addinName", AppCultureInfo)) Then
                AddIn = App.AddIns.Item(i)
                path = AddIn.SatelliteDllPath
                Exit For
            End If
        Next

        Dim dllSatellit As String = Tools.AddinFileName & ".resources.dll"

        ' For a path like <dir>\<culture>\<AddinFileName>.resources.dll, going up twice yields
        ' <dir>, the folder that holds one subfolder per culture.
        If path.EndsWith(dllSatellit) Then
            path = IO.Directory.GetParent(IO.Directory.GetParent(path).FullName).FullName
        Else
            path = IO.Path.GetDirectoryName(path)
        End If

        Dim directories As String() = IO.Directory.GetDirectories(path)

        For Each directory As String In directories
            Try
                ' The CultureInfo constructor throws for folder names that are not cultures, and
                ' the empty Catch skips those folders.
                Dim ci As New System.Globalization.CultureInfo(IO.Path.GetFileName(directory))

                If IO.File.Exists(directory & "\" & dllSatellit) Then
                    If comboBoxLanguages.Items.Count > 1 Then
                        ' Trace: the array starts with slots 0 and 1. The first language goes into
                        ' slot 1 with no resize. Before the second, Count is 2, so the array grows
                        ' to index 3 and slot 2 is filled, keeping each slot equal to its combo
                        ' index.
                        ReDim Preserve ciItems(comboBoxLanguages.Items.Count + 1)
                    End If
                    Me.ciItems(comboBoxLanguages.Items.Count) = ci.LCID
                    comboBoxLanguages.Items.Add(ci.NativeName)

                    If ci.LCID = currentLCID Then
                        comboBoxLanguages.SelectedIndex = comboBoxLanguages.Items.Count - 1
                    End If
                End If

            Catch ex As Exception
            End Try
        Next

        Me.ResumeLayout()
    End Sub

    Public Sub OnCancel() Implements EnvDTE.IDTToolsOptionsPage.OnCancel
    End Sub

    Public Sub OnHelp() Implements EnvDTE.IDTToolsOptionsPage.OnHelp
        ' The help page opens in the default browser, with the host part chosen by whether the IDE
        ' locale is 1045.
        System.Diagnostics.Process.Start("http://vng-help." & Tools.IIf(App.LocaleID = 1045, "pl", "com") & ".example/programs.html?display=vng")
    End Sub

    Public Sub OnOK() Implements EnvDTE.IDTToolsOptionsPage.OnOK

        Dim LCID As Int32

        ' Default stores 0 rather than the IDE's current LCID, so the language keeps following the
        ' IDE if its locale changes later.
        If (comboBoxLanguages.SelectedIndex = 0) Then
            LCID = App.LocaleID
            SetLCID(0)
        Else
            LCID = ciItems(comboBoxLanguages.SelectedIndex)
            SetLCID(LCID)
        End If

        Dim menustate As Integer = 0

        If (checkBoxMenuProject.Checked = True) Then
            menustate += 1
        End If
        If (checkBoxMenuTools.Checked = True) Then
            menustate += 16
        End If
        ' Checked turns on all three context bits (2+4+8).
        If (checkBoxMenuContext.CheckState = CheckState.Checked) Then
            menustate += 14
        End If
        If (checkBoxMenuContext.CheckState = CheckState.Indeterminate) Then
            ' Indeterminate keeps whichever context bits were saved before. With a stored 11 and
            ' the project box checked, for example, the result is 1 + (11 And 14) = 11.
            menustate += GetMenuState() And 14
        End If

        SetMenuState(menustate)

        ' Toggling Connected runs OnDisconnection and then OnConnection, which rebuild the menus
        ' and captions from the values just written.
        If (AddIn.Connected) Then
            AddIn.Connected = False
            AddIn.Connected = True
        End If


    End Sub

End Class

''' <summary>
''' COM visibility with an AutoDual interface lets the IDE reach these properties through late
''' binding.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class OptionPageProperties

    ''' <summary>
    ''' Nothing is cached: every get and set goes straight to the registry, so values written by
    ''' OnOK are visible here immediately.
    ''' </summary>
    Public Property LCID() As Integer
        Get
            Return General.GetLCID()
        End Get
        Set(ByVal Value As Integer)
            General.SetLCID(Value)
        End Set
    End Property

    Public Property Menu() As Integer
        Get
            Return General.GetMenuState()
        End Get
        Set(ByVal Value As Integer)
            General.SetMenuState(Value)
        End Set
    End Property
End Class
