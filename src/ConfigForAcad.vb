' Finds each installed release and language product of a CAD application in the local-machine
' registry, and registers or removes this plugin's command modules under each product's registry
' branch. CollectAcApps refills the shared myAcApps list. FillAppList shows that list as checkable
' items on ConfigForm, and ConfigApps reads the items back to configure or unconfigure each one.
' ConfigAllApps and UnconfigAllApps do the same without the form. Helpers edit per-user profile
' settings in the current-user hive by splitting and rejoining semicolon lists. Option Compare
' Text makes every string =, <> and >= here case-insensitive.
Option Compare Text

Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.IO

Public Module ConfigForAcad

#Region "Structures"
    ''' <summary>
    ''' One detected product. The name comes from ProductName, release is the release subkey name
    ''' such as "R19.1", and bit is the pointer width of the running process. regpath is the key
    ''' path under HKLM. isConfigured records whether the plugin's Applications subkey existed when
    ''' the list was collected.
    ''' </summary>
    Public Structure acApp
        Dim name As String
        Dim release As String
        Dim bit As Integer
        Dim isConfigured As Boolean
        Dim regpath As String

    End Structure
#End Region

#Region "Public Members"
    ''' <summary>
    ''' Shared between the public entry points. CollectAcApps clears and refills it, so every caller
    ''' rescans before using it.
    ''' </summary>
    Public myAcApps As New List(Of acApp)

    ''' <summary>
    ''' Rescans the registry before filling the list, so the checkboxes show the current
    ''' registration state. ConfigApps later reads these items back.
    ''' </summary>
    Public Sub FillAppList()

        CollectAcApps()

        ConfigForm.AppList.Items.Clear()

        For Each appl As acApp In myAcApps
            Dim li As ListViewItem = ConfigForm.AppList.Items.Add(appl.name)
            ' The Tag keeps a copy of the structure, so ConfigApps sees the isConfigured value as
            ' it was when the list was filled.
            li.Tag = appl
            li.Checked = appl.isConfigured
        Next

    End Sub

    ''' <summary>
    ''' Applies the checkbox state of each list item and reports the result in one message box. An
    ''' exception from ConfigPlugin, such as a missing install location, leaves this loop and skips
    ''' both the message and the user-data cleanup.
    ''' </summary>
    Public Sub ConfigApps()

        Dim returnstring As String = ""
        Dim configapps As String = ""
        Dim unconfigapps As String = ""

        For Each li As ListViewItem In ConfigForm.AppList.Items

            Dim myAcApp As acApp = CType(li.Tag, acApp)

            If li.Checked Then
                'Choose to configure
                ConfigPlugin(myAcApp)
                ' Every checked item is listed, including items that were already configured
                ' before.
                configapps = configapps & "  " & myAcApp.name & vbCr
            Else
                'Choose to unconfigure
                UnconfigPlugin(myAcApp)
                ' Only items that were configured at collection time count as unconfigured in the
                ' report, although UnconfigPlugin runs for every unchecked item.
                If myAcApp.isConfigured Then
                    unconfigapps = unconfigapps & "  " & myAcApp.name & vbCr
                End If
            End If
        Next

        If configapps <> "" Then
            ' Example: with A checked and B unchecked but previously configured, the message is
            ' the "Configured" header, then "  A", a blank line, the "Unconfigured" header and "
            ' B".
            returnstring = returnstring & "Configured 5D.Tools for " & vbCr & configapps
        End If

        If configapps <> "" And unconfigapps <> "" Then
            returnstring = returnstring & vbCr
        End If

        If unconfigapps <> "" Then
            returnstring = returnstring & "Unconfigured 5D.Tools for " & vbCr & unconfigapps
        End If

        'Remove userdata (mnr file in appdata directory for matching menu update
        If configapps = "" Then
            'Only if no apps are configured anymore
            RemoveUserData()
        End If

        ' When nothing was checked and nothing was previously configured, no message is shown.
        If Not returnstring = "" Then
            MsgBox(returnstring, MsgBoxStyle.OkOnly, "5D.Tools Configuration")
        End If

    End Sub

    ''' <summary>
    ''' Same as checking every item in ConfigApps, but with no message. The first failing
    ''' ConfigPlugin call ends the loop with an exception.
    ''' </summary>
    Public Sub ConfigAllApps()

        CollectAcApps()

        For Each myAcApp As acApp In myAcApps
            ConfigPlugin(myAcApp)
        Next

    End Sub

    ''' <summary>
    ''' Removes the plugin from every detected product and then deletes the per-user and common
    ''' app-data folders unconditionally.
    ''' </summary>
    Public Sub UnconfigAllApps()

        CollectAcApps()

        For Each myAcApp As acApp In myAcApps
            UnconfigPlugin(myAcApp)
        Next

        RemoveUserData()

    End Sub

#End Region

#Region "Private Members"
    ''' <summary>
    ''' Errors are ignored, so a missing registry root leaves installedreleases as Nothing and the
    ''' list stays empty.
    ''' </summary>
    Private Sub CollectAcApps()

        On Error Resume Next

        myAcApps.Clear()

        Dim acadpath As String
        Dim bit As Integer

        ' The registry view follows the process bitness: 4-byte pointers mean 32 and 8-byte
        ' pointers mean 64. This value is later passed to ReadSoftwareKeyValue.
        If IntPtr.Size = 4 Then
            bit = 32
        ElseIf IntPtr.Size = 8 Then
            bit = 64
        End If

        acadpath = "Software\\Autodesk\\AutoCAD"

        'Get installed AutoCAD releases (mask for R18 and higher)
        Dim installedreleases As String() = Registry.LocalMachine.OpenSubKey(acadpath).GetSubKeyNames
        'Go throug each installed release
        If Not installedreleases Is Nothing Then

            For Each installedrelease As String In installedreleases

                ' This is a text comparison, not a numeric one. "R19.1" and "R20.0" pass because
                ' "R1" equals "R1" and then '9' > '8', or because '2' > '1' at the second
                ' character. Names below "R18.0" are skipped.
                If installedrelease >= "R18.0" Then

                    Dim releasekey As RegistryKey = Registry.LocalMachine.OpenSubKey(acadpath & "\\" & installedrelease)
                    Dim productkeys As String() = releasekey.GetSubKeyNames

                    For Each product As String In productkeys

                        Dim langpath As String = acadpath & "\\" & installedrelease & "\\" & product

                        Dim productkey As RegistryKey = Registry.LocalMachine.OpenSubKey(langpath)
                        Dim name As Object = productkey.GetValue("ProductName")

                        ' Subkeys without a non-empty ProductName are not products and are
                        ' skipped.
                        If Not name Is Nothing AndAlso Not name = "" Then

                            Dim appnamekey As RegistryKey = Registry.LocalMachine.OpenSubKey(langpath & "\\Applications\\5DTools")
                            ' Registration is detected only by the existence of the Applications
                            ' subkey that RegisterCommands creates under the same product path.
                            Dim isconfigured As Boolean = Not appnamekey Is Nothing
                            If isconfigured Then appnamekey.Close()
                            Dim appstruct As New acApp

                            appstruct.name = name
                            appstruct.release = installedrelease
                            appstruct.bit = bit
                            appstruct.regpath = langpath
                            appstruct.isConfigured = isconfigured

                            myAcApps.Add(appstruct)
                        End If
                        productkey.Close()
                    Next
                    releasekey.Close()
                End If


            Next

        End If

    End Sub

    ''' <summary>
    ''' Writes two command modules into the product's HKLM Applications key and then deletes the
    ''' installed mnr file. There is no error handler here, so failures reach the caller.
    ''' </summary>
    Private Sub ConfigPlugin(ByVal a As acApp)


        ' Takes two characters from the second position of the release name. For example, "R19.1"
        ' gives "19", which selects the DLL built for that release.
        Dim Release As String = Mid(a.release, 2, 2)
        Dim loaderfile As String
        Dim commands As String()
        Dim sheetsetcommands As String()
        Dim installdir As String


        'Get installdir
        installdir = RegistryFuncs.ReadSoftwareKeyValue("daldeRo\\5D.AutoCAD.Tools", "Location", a.bit)
        If installdir Is Nothing Then
            ' Thrown before any registry change, so a product is never left partly configured for
            ' this reason.
            Throw New Exception("5D Tools for AutoCAD is not installed. Please install first before configuring AutoCAD")
        End If

        'Regsitrera commands
        loaderfile = String.Concat( _
            installdir, "Bin", _
            Path.DirectorySeparatorChar, _
            "5DAcadTools", Release, ".dll")
        ' Each command name is written as both value name and value under the module's Commands
        ' subkey. Dash-prefixed names are the command-line variants.
        commands = New String() {"5DMENU", "5DHELP", "5DLANGUAGE", "5DABOUT", "5DUPDATE", _
            "5DLOAD", "-5DLOAD", _
            "5DBLOCK", "-5DBLOCK", _
            "5DEQUIP", "-5DEQUIP", _
            "5DXREF", "-5DXREF", _
             "5DDWG", "-5DDWG", _
            "5DSECTION", "-5DSECTION", _
            "5DEXPORT"}
        ' The "5DTools" subkey name is the one CollectAcApps checks for isConfigured, so renaming
        ' it changes detection.
        RegisterCommands(a.regpath, "5DTools", "5D.AutoCAD.Tools - Command Module", loaderfile, commands)

        'Registrera commands för sheetset
        loaderfile = String.Concat( _
            installdir, "Bin", _
            Path.DirectorySeparatorChar, _
            "5DAcadSheetSet", Release, ".dll")
        sheetsetcommands = New String() {"5DSHEETSET"}
        ' A second, separate module entry with its own loader DLL and a single command.
        RegisterCommands(a.regpath, "5DToolsSheetSet", "5D.AutoCAD.Tools - SheetSet Command Module", loaderfile, sheetsetcommands)

        'Remove old mnr file
        RemoveMnrFile()

    End Sub

    ''' <summary>
    ''' Undoes registration for one product. The profile cleanups run only if the install location
    ''' is known, because every path is built from it.
    ''' </summary>
    Private Sub UnconfigPlugin(ByVal a As acApp)
        On Error Resume Next

        Dim installdir As String = RegistryFuncs.ReadSoftwareKeyValue("daldeRo\\5D.AutoCAD.Tools", "Location", a.bit)
        If installdir Is Nothing Then
            Throw New Exception("5D Tools for AutoCAD is not installed.")
        End If

        'remove trustedpaths (only if nr release > R191)
        If a.release >= "R19.1" Then
            UnregisterTrustedpaths(a.regpath, String.Concat(installdir, "Bin"))
            UnregisterTrustedpaths(a.regpath, String.Concat(installdir, "Data"))
            UnregisterTrustedpaths(a.regpath, String.Concat(installdir, "Support"))
        End If

        'Remove searchpaths
        UnregisterSearchpaths(a.regpath, String.Concat(installdir, "Plotters"))
        UnregisterSearchpaths(a.regpath, String.Concat(installdir, "Support"))

        'Unregister commands
        UnregisterCommands(a.regpath, "5DTools")
        UnregisterCommands(a.regpath, "5DToolsSheetSet")

    End Sub

    ''' <summary>
    ''' Appends a folder to the TRUSTEDPATHS value of every profile of the product, once per
    ''' profile. If the Profiles key is missing, no profile is visited.
    ''' </summary>
    Private Sub RegisterTrustedpaths(ByVal AppPath As String, ByVal folder As String)
        On Error Resume Next

        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim VariablesKey As RegistryKey
        Dim FolderListed As Boolean

        For Each CurrentProfile In Profiles
            VariablesKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\Variables"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            If Not VariablesKey Is Nothing Then
                FolderListed = False
                ' CStr of a missing value gives "". Split then yields one empty item, the
                ' separator check adds ";", and the stored value becomes ";folder".
                Dim TrustedNode As String = CStr(VariablesKey.GetValue("TRUSTEDPATHS"))
                Dim TrustedItems As String() = Split(TrustedNode, ";", , CompareMethod.Text)
                Dim CurrentPath As String
                For Each CurrentPath In TrustedItems
                    ' The comparison is case-insensitive, so "C:\X\Bin" already counts as listed
                    ' when "c:\x\bin" is present.
                    If CurrentPath = folder Then FolderListed = True
                Next

                If Not FolderListed Then
                    If Right(TrustedNode, 1) <> ";" Then TrustedNode = TrustedNode & ";"
                    TrustedNode = TrustedNode & folder
                    VariablesKey.SetValue("TRUSTEDPATHS", TrustedNode)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Removes a folder from each profile's TRUSTEDPATHS. The list is rebuilt from the remaining
    ''' non-empty entries.
    ''' </summary>
    Private Sub UnregisterTrustedpaths(ByVal AppPath As String, ByVal folder As String)
        On Error Resume Next

        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim VariablesKey As RegistryKey
        Dim RemoveFolder As Boolean

        For Each CurrentProfile In Profiles
            VariablesKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\Variables"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            If Not VariablesKey Is Nothing Then
                RemoveFolder = False
                Dim TrustedNode As String = CStr(VariablesKey.GetValue("TRUSTEDPATHS"))
                Dim TrustedItems As String() = Split(TrustedNode, ";", , CompareMethod.Text)
                Dim CurrentPath As String
                Dim NewNode As String = ""
                For Each CurrentPath In TrustedItems
                    If CurrentPath = folder Then
                        RemoveFolder = True
                    Else
                        If Not CurrentPath = "" Then
                            If NewNode = "" Then
                                NewNode = CurrentPath
                            Else
                                NewNode = String.Concat(NewNode, ";", CurrentPath)
                            End If
                        End If
                    End If
                Next
                ' Only written when the folder was found. For example, "a;;b;folder" becomes
                ' "a;b", and a list without the folder keeps its empty entries untouched.
                If RemoveFolder Then
                    VariablesKey.SetValue("TRUSTEDPATHS", NewNode)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Same append-once logic as RegisterTrustedpaths, applied to the ACAD search-path value under
    ''' each profile's General key.
    ''' </summary>
    Private Sub RegisterSearchpaths(ByVal AppPath As String, ByVal folder As String)
        On Error Resume Next

        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim GeneralKey As RegistryKey
        Dim FolderListed As Boolean

        For Each CurrentProfile In Profiles
            GeneralKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\General"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            If Not GeneralKey Is Nothing Then
                FolderListed = False
                Dim SearchNode As String = CStr(GeneralKey.GetValue("ACAD"))
                Dim SearchItems As String() = Split(SearchNode, ";", , CompareMethod.Text)
                Dim CurrentPath As String
                For Each CurrentPath In SearchItems
                    If CurrentPath = folder Then FolderListed = True
                Next

                If Not FolderListed Then
                    If Right(SearchNode, 1) <> ";" Then SearchNode = SearchNode & ";"
                    SearchNode = SearchNode & folder
                    GeneralKey.SetValue("ACAD", SearchNode)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Same rebuild logic as UnregisterTrustedpaths, applied to the ACAD search-path value under
    ''' each profile's General key.
    ''' </summary>
    Private Sub UnregisterSearchpaths(ByVal AppPath As String, ByVal folder As String)
        On Error Resume Next
        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim GeneralKey As RegistryKey
        Dim RemoveFolder As Boolean

        For Each CurrentProfile In Profiles
            GeneralKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\General"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            If Not GeneralKey Is Nothing Then
                RemoveFolder = False
                Dim SearchNode As String = CStr(GeneralKey.GetValue("ACAD"))
                Dim SearchItems As String() = Split(SearchNode, ";", , CompareMethod.Text)
                Dim CurrentPath As String
                Dim NewNode As String = ""
                For Each CurrentPath In SearchItems
                    If CurrentPath = folder Then
                        RemoveFolder = True
                    Else
                        If Not CurrentPath = "" Then
                            If NewNode = "" Then
                                NewNode = CurrentPath
                            Else
                                NewNode = String.Concat(NewNode, ";", CurrentPath)
                            End If
                        End If
                    End If
                Next
                If RemoveFolder Then
                    GeneralKey.SetValue("ACAD", NewNode)
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Copies the given files into every existing directory listed in each profile's
    ''' PrinterStyleSheetDir, overwriting same-named files. The Boolean result is never assigned.
    ''' </summary>
    Private Function CopyPlotStyles(ByVal AppPath As String, ByVal files As String()) As Boolean
        On Error Resume Next

        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim GeneralKey As RegistryKey

        For Each CurrentProfile In Profiles

            GeneralKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\General"), RegistryKeyPermissionCheck.ReadWriteSubTree)

            If Not GeneralKey Is Nothing Then

                Dim pstyleinstall As String = CStr(GeneralKey.GetValue("PrinterStyleSheetDir"))
                Dim psdirs As String() = Split(pstyleinstall, ";", , CompareMethod.Text)

                For Each pstyledir As String In psdirs

                    ' Entries that are empty or point to missing folders are skipped by this
                    ' check.
                    If Directory.Exists(pstyledir) Then

                        For Each pstylefile As String In files
                            Dim newfile As String = Path.Combine(pstyledir, Path.GetFileName(pstylefile))
                            File.Copy(pstylefile, newfile, True)

                        Next

                    End If

                Next

            End If

        Next

    End Function

    ''' <summary>
    ''' Deletes .ctb files whose bare file name is in filenames from each profile's plot style
    ''' folders. List.Contains is case-sensitive, unlike the module's string comparisons.
    ''' </summary>
    Private Function RemovePlotStyles(ByVal AppPath As String, ByVal filenames As List(Of String)) As Boolean
        On Error Resume Next

        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim GeneralKey As RegistryKey

        For Each CurrentProfile In Profiles

            GeneralKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\General"), RegistryKeyPermissionCheck.ReadWriteSubTree)

            If Not GeneralKey Is Nothing Then

                Dim pstyleinstall As String = CStr(GeneralKey.GetValue("PrinterStyleSheetDir"))
                Dim psdirs As String() = Split(pstyleinstall, ";", , CompareMethod.Text)

                For Each pstyledir As String In psdirs

                    If Directory.Exists(pstyledir) Then

                        For Each ctb As String In Directory.GetFiles(pstyledir, "*.ctb")
                            If filenames.Contains(Path.GetFileName(ctb)) Then File.Delete(ctb)
                        Next

                    End If

                Next

            End If

        Next


    End Function

    ''' <summary>
    ''' Adds a menu value that points to name in each profile's Menus key, unless some value already
    ''' points to it.
    ''' </summary>
    Private Sub RegisterMenu(ByVal AppPath As String, ByVal name As String)
        On Error Resume Next

        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim MenuKey As RegistryKey
        Dim menuexists As Boolean

        For Each CurrentProfile In Profiles
            MenuKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\Menus"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            If Not MenuKey Is Nothing Then
                menuexists = False
                'Read value names
                Dim menuvals As String() = MenuKey.GetValueNames
                Dim lcmenuvals As New List(Of String)
                For Each m As String In menuvals
                    ' Value names are lowercased because List.Contains below compares exactly and
                    ' the generated names are lowercase.
                    lcmenuvals.Add(LCase(m))
                    'Chech if value link to menufile
                    Dim menudocfile As String = MenuKey.GetValue(m)
                    If menudocfile = name Then menuexists = True
                Next

                If Not menuexists Then 'Add 5DTools menu
                    Dim n As Integer = 20
                    Dim t As String
                    'find first number from 20 that is free
                    Do
                        t = "pop" & n
                        If Not lcmenuvals.Contains(t) Then
                            MenuKey.SetValue(t, name)
                            Exit Do
                        End If
                        n += 1
                    Loop

                End If

            End If

        Next
    End Sub

    ''' <summary>
    ''' Deletes every value in each profile's Menus key whose data equals name, compared
    ''' case-insensitively. This is the reverse of RegisterMenu.
    ''' </summary>
    Private Sub UnregisterMenu(ByVal AppPath As String, ByVal name As String)
        On Error Resume Next

        Dim Profiles As String() = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles")).GetSubKeyNames

        Dim CurrentProfile As String
        Dim MenuKey As RegistryKey
        For Each CurrentProfile In Profiles
            MenuKey = Registry.CurrentUser.OpenSubKey(String.Concat(AppPath, "\\Profiles\\", CurrentProfile, "\\Menus"), RegistryKeyPermissionCheck.ReadWriteSubTree)
            If Not MenuKey Is Nothing Then
                'Read value names
                Dim menuvals As String() = MenuKey.GetValueNames
                For Each m As String In menuvals
                    'Chech if value link to menufile
                    Dim menudocfile As String = MenuKey.GetValue(m)
                    If menudocfile = name Then
                        MenuKey.DeleteValue(m)
                    End If
                Next

            End If

        Next
    End Sub

    ''' <summary>
    ''' Always reads the install location from the 64-bit view, regardless of the process bitness.
    ''' If Location is missing, Path.Combine fails, and with no handler the exception reaches
    ''' ConfigPlugin's caller.
    ''' </summary>
    Private Sub RemoveMnrFile()
        Dim mnrfile As String
        Dim installdir As String = RegistryFuncs.ReadSoftwareKeyValue("daldeRo\\5D.AutoCAD.Tools", "Location", 64)
        mnrfile = Path.Combine(Path.Combine(installdir, "Support"), "5DTools.mnr")
        If File.Exists(mnrfile) Then
            File.Delete(mnrfile)
        End If
    End Sub

    ''' <summary>
    ''' Needs write access to the HKLM Applications key. If that key is missing, nothing is written.
    ''' Errors are swallowed, and the Boolean result is never assigned.
    ''' </summary>
    Private Function RegisterCommands(ByVal AppPath As String, ByVal name As String, ByVal descr As String, ByVal loaderfile As String, ByVal commands As String()) As Boolean
        On Error Resume Next

        Dim AppKey As RegistryKey = Registry.LocalMachine.OpenSubKey(String.Concat(AppPath, "\\Applications"), RegistryKeyPermissionCheck.ReadWriteSubTree)


        If Not AppKey Is Nothing Then

            ' CreateSubKey opens an existing key too, so re-running overwrites the values and adds
            ' commands without removing old ones.
            Dim mineKey As RegistryKey = AppKey.CreateSubKey(name)
            mineKey.SetValue("DESCRIPTION", descr, RegistryValueKind.String)
            mineKey.SetValue("LOADER", loaderfile, RegistryValueKind.String)
            mineKey.SetValue("LOADCTRLS", 2, RegistryValueKind.DWord)
            mineKey.SetValue("MANAGED", 1, RegistryValueKind.DWord)

            Dim CmdListKey As RegistryKey = mineKey.CreateSubKey("Commands")

            For Each command As String In commands
                CmdListKey.SetValue(command, command, RegistryValueKind.String)
            Next
            CmdListKey.Close()
            mineKey.Close()
            AppKey.Close()
        End If

    End Function

    ''' <summary>
    ''' DeleteSubKeyTree fails when the subkey is absent, and that error is ignored, so
    ''' unconfiguring an unconfigured product does nothing.
    ''' </summary>
    Private Function UnregisterCommands(ByVal AppPath As String, ByVal name As String) As Boolean
        On Error Resume Next

        Dim AppKey As RegistryKey = Registry.LocalMachine.OpenSubKey(String.Concat(AppPath, "\\Applications"), RegistryKeyPermissionCheck.ReadWriteSubTree)

        If Not AppKey Is Nothing Then

            AppKey.DeleteSubKeyTree(name)
        End If

    End Function

    ''' <summary>
    ''' Recursively deletes the plugin's folder under both the per-user roaming and the all-users
    ''' application data folders. A missing folder is ignored.
    ''' </summary>
    Private Sub RemoveUserData()
        On Error Resume Next

        'delete userfiles (mnr file
        Dim appdatafolder As String
        Dim allappdatafolder As String

        'Remove folder at appdata for menufile)
        Dim subfolderpath As String = String.Concat("daldeRo", Path.DirectorySeparatorChar, "5D.AutoCAD.Tools")

        appdatafolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim mnrfolder = Path.Combine(appdatafolder, subfolderpath)
        Directory.Delete(mnrfolder, True)


        allappdatafolder = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim mnrfolder2 = Path.Combine(allappdatafolder, subfolderpath)
        Directory.Delete(mnrfolder2, True)

    End Sub
#End Region

End Module
