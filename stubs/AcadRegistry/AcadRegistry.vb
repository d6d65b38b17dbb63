' Stand-in for the host, not a part of the program: AutoCAD is not rebuilt. This writes the
' registry entries that its installs and the add-on's installer leave, as the configurator reads
' them, into the registry of the running user (under Mono: HKLM under $MONO_REGISTRY_PATH, HKCU
' under $HOME/.mono/registry), and the add-on's install folder and user data that it names.
' Usage: AcadRegistry.exe [install folder]
Imports System.IO
Imports Microsoft.Win32

Public Module AcadRegistry

    Public Const AcadKey As String = "Software\Autodesk\AutoCAD\"
    Public Const AddOnKey As String = "Software\daldeRo\5D.AutoCAD.Tools"
    Public Const Profile As String = "\Profiles\<<Unnamed Profile>>"
    ' A folder of another program, on the same search lists as the add-on's.
    Public Const OtherFolder As String = "/opt/OtherApp/Support"
    ' The menu's user data that AutoCAD writes under the application data folder.
    Public ReadOnly UserData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "daldeRo", "5D.AutoCAD.Tools")

    ' Release, product key and ProductName; R17.2 lies below the releases the configurator lists.
    Public ReadOnly Products As String(,) = {
        {"R17.2", "ACAD-7001:409", "AutoCAD 2009"},
        {"R18.0", "ACAD-8001:409", "AutoCAD 2010"},
        {"R19.1", "ACAD-D001:409", "AutoCAD 2014"}}

    Sub Main(ByVal args As String())
        Dim location As String = Seed(If(args.Length > 0, args(0), "5DTools"))
        Console.WriteLine("Seeded AutoCAD releases R17.2, R18.0, R19.1; add-on installed at " & location)
    End Sub

    ''' <summary>Writes the entries, creates the install folder and returns its Location.</summary>
    Public Function Seed(ByVal installFolder As String) As String
        Dim location As String = Path.GetFullPath(installFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

        For i As Integer = 0 To Products.GetUpperBound(0)
            Dim productKey As String = AcadKey & Products(i, 0) & "\" & Products(i, 1)
            Using product As RegistryKey = Registry.LocalMachine.CreateSubKey(productKey)
                product.SetValue("ProductName", Products(i, 2))
                product.CreateSubKey("Applications").Close()
            End Using
            Using variables As RegistryKey = Registry.CurrentUser.CreateSubKey(productKey & Profile & "\Variables")
                variables.SetValue("TRUSTEDPATHS", String.Join(";", OtherFolder, location & "Bin", location & "Data", location & "Support"))
            End Using
            Using general As RegistryKey = Registry.CurrentUser.CreateSubKey(productKey & Profile & "\General")
                general.SetValue("ACAD", String.Join(";", location & "Plotters", OtherFolder, location & "Support"))
            End Using
        Next
        ' A language pack that was removed leaves its key without a ProductName.
        Registry.LocalMachine.CreateSubKey(AcadKey & "R19.1\ACAD-D001:407").Close()

        Using addOn As RegistryKey = Registry.LocalMachine.CreateSubKey(AddOnKey)
            addOn.SetValue("Location", location)
        End Using
        Directory.CreateDirectory(location & "Support")
        File.WriteAllText(Path.Combine(location & "Support", "5DTools.mnr"), "")
        Directory.CreateDirectory(UserData)
        File.WriteAllText(Path.Combine(UserData, "5DTools.mnr"), "")
        Return location
    End Function

End Module
