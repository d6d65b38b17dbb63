Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports AcadRegistry.AcadRegistry
Imports Microsoft.Win32
Imports Xunit

' The tests share one throwaway registry and home folder, wiped before each.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the window showed while a test drove it.</summary>
<Serializable()> Public Class Outcome
    ''' <summary>
    ''' Outcome is Serializable so that DriveForm can hand it back from its own AppDomain through
    ''' SetData and GetData. Listed holds each row's text followed by " [x]" or " [ ]", sorted by
    ''' text and taken before the test changes any check.
    ''' </summary>
    Public Listed As String()
    ''' <summary>
    ''' The message box's title and its non-public msgbox_text, joined by ": ". It stays Nothing
    ''' when no box opens during the click.
    ''' </summary>
    Public Message As String
    ''' <summary>
    ''' Whether the click disposed the form. It is read before DriveForm disposes the form itself.
    ''' </summary>
    Public Closed As Boolean
End Class

''' <summary>
''' xUnit builds a new instance for each Fact, so the constructor clears Home and reseeds before
''' every test.
''' </summary>
Public Class ConfiguratorTests

    ''' <summary>
    ''' The product keys exactly as Seed writes them. Each has Applications below it in HKLM and the
    ''' profile keys below it in HKCU.
    ''' </summary>
    Private Const R180 As String = AcadKey & "R18.0\ACAD-8001:409"
    Private Const R191 As String = AcadKey & "R19.1\ACAD-D001:409"
    Private Const R172 As String = AcadKey & "R17.2\ACAD-7001:409"
    Private Shared ReadOnly Home As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    Private ReadOnly Location As String

    Public Sub New()
        ' The constructor deletes Home recursively and writes registry hives, so it refuses to run
        ' unless Mono's registry path is set and Home lies under the temp folder.
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing OrElse Not Home.StartsWith(Path.GetTempPath()) Then
            Throw New InvalidOperationException("Run the tests with tests/run, on a throwaway registry.")
        End If
        ' Deleting Home clears what earlier tests left under it, such as the per-user hive Mono
        ' keeps in $HOME/.mono/registry.
        If Directory.Exists(Home) Then Directory.Delete(Home, True)
        ' Seed returns the full install path with a trailing separator, so Location & "Bin" names
        ' a subfolder.
        Location = Seed(Path.Combine(Home, "5DTools"))
    End Sub

    <Fact()> Public Sub StartListsTheProductsFromR18WithTheirState()
        Configure(R191)
        ' With Nothing as the button, neither case in DriveForm matches, so only the listing is
        ' taken. R17.2 and the key without a ProductName yield no row.
        Assert.Equal({"AutoCAD 2010 [ ]", "AutoCAD 2014 [x]"}, Drive(Nothing).Listed)
    End Sub

    <Fact()> Public Sub OkConfiguresTheCheckedAndUnconfiguresTheOthers()
        Configure(R191)
        ' Only 2010 is checked, so R18.0 gets configured and the R19.1 that Configure marked gets
        ' unconfigured.
        Dim outcome As Outcome = Drive("OK", "AutoCAD 2010")

        Dim tools As String = R180 & "\Applications\5DTools"
        Assert.Equal("5D.AutoCAD.Tools - Command Module", Value(Registry.LocalMachine, tools, "DESCRIPTION"))
        Assert.Equal(Path.Combine(Location & "Bin", "5DAcadTools18.dll"), Value(Registry.LocalMachine, tools, "LOADER"))
        ' The value is compared with the boxed Integer 2, so it must have been stored as a number,
        ' not as text.
        Assert.Equal(2, Value(Registry.LocalMachine, tools, "LOADCTRLS"))
        Assert.Equal(1, Value(Registry.LocalMachine, tools, "MANAGED"))
        Using commands As RegistryKey = Registry.LocalMachine.OpenSubKey(tools & "\Commands")
            ' Each command is a value whose name and data are both the command, as -5DSECTION
            ' shows.
            Assert.Equal(18, commands.ValueCount)
            Assert.Equal("-5DSECTION", commands.GetValue("-5DSECTION"))
        End Using
        Assert.Equal(Path.Combine(Location & "Bin", "5DAcadSheetSet18.dll"), Value(Registry.LocalMachine, R180 & "\Applications\5DToolsSheetSet", "LOADER"))
        Assert.Equal("5DSHEETSET", Value(Registry.LocalMachine, R180 & "\Applications\5DToolsSheetSet\Commands", "5DSHEETSET"))
        Assert.False(File.Exists(Path.Combine(Location & "Support", "5DTools.mnr")))

        Assert.False(Configured(R191))
        ' Unconfiguring strips every entry under the install folder from both lists, leaving only
        ' the other program's folder.
        Assert.Equal(OtherFolder, Value(Registry.CurrentUser, R191 & Profile & "\General", "ACAD"))
        Assert.Equal(OtherFolder, Value(Registry.CurrentUser, R191 & Profile & "\Variables", "TRUSTEDPATHS"))
        ' The user data stays because a product is still configured.
        Assert.True(Directory.Exists(UserData))
        Assert.Equal("5D.Tools Configuration: Configured 5D.Tools for " & vbCr & "  AutoCAD 2010" & vbCr & vbCr &
                     "Unconfigured 5D.Tools for " & vbCr & "  AutoCAD 2014" & vbCr, outcome.Message)
        Assert.True(outcome.Closed)
    End Sub

    <Fact()> Public Sub OkWithNothingCheckedAlsoRemovesTheUserData()
        ' The list is read before the click so the test can check it later.
        Dim trusted As Object = Value(Registry.CurrentUser, R180 & Profile & "\Variables", "TRUSTEDPATHS")
        Dim outcome As Outcome = Drive("OK")

        Assert.False(Directory.Exists(UserData))
        Assert.Equal(OtherFolder, Value(Registry.CurrentUser, R180 & Profile & "\General", "ACAD"))
        ' Trusted paths are left alone below R19.1.
        Assert.Equal(trusted, Value(Registry.CurrentUser, R180 & Profile & "\Variables", "TRUSTEDPATHS"))
        ' Nothing was configured and no box was shown, so Message is still Nothing.
        Assert.Null(outcome.Message)
        Assert.True(outcome.Closed)
    End Sub

    <Fact()> Public Sub OkWithoutTheAddOnInstalledShowsWhyAndRegistersNothing()
        ' The key is opened writable. Without its Location value, the add-on counts as not
        ' installed.
        Using addOn As RegistryKey = Registry.LocalMachine.OpenSubKey(AddOnKey, True)
            addOn.DeleteValue("Location")
        End Using
        Dim outcome As Outcome = Drive("OK", "AutoCAD 2010", "AutoCAD 2014")

        Assert.Equal("TALNETIX.Tools Configuration: 5D Tools for AutoCAD is not installed. Please install first before configuring AutoCAD", outcome.Message)
        Assert.False(Configured(R180) Or Configured(R191))
        Assert.True(outcome.Closed)
    End Sub

    <Fact()> Public Sub CancelClosesAndChangesNothing()
        Dim outcome As Outcome = Drive("Cancel", "AutoCAD 2014")

        Assert.True(outcome.Closed)
        Assert.False(Configured(R191))
        ' R18.0's ACAD list still holds the install folder entries.
        Assert.NotEqual(OtherFolder, Value(Registry.CurrentUser, R180 & Profile & "\General", "ACAD"))
        Assert.True(File.Exists(Path.Combine(Location & "Support", "5DTools.mnr")))
    End Sub

    <Fact()> Public Sub SwitchesConfigureThenUnconfigureEveryListedProduct()
        ' R17.2's list is taken first, so the test can prove that /u leaves releases below R18.0
        ' unchanged.
        Dim r172Paths As Object = Value(Registry.CurrentUser, R172 & Profile & "\General", "ACAD")
        RunProgram("/c")
        Assert.True(Configured(R180) And Configured(R191))
        Assert.False(Configured(R172))

        RunProgram("/u")
        Assert.False(Configured(R180) Or Configured(R191))
        Assert.Equal(OtherFolder, Value(Registry.CurrentUser, R191 & Profile & "\Variables", "TRUSTEDPATHS"))
        Assert.Equal(r172Paths, Value(Registry.CurrentUser, R172 & Profile & "\General", "ACAD"))
        Assert.False(Directory.Exists(UserData))
    End Sub

    <Fact()> Public Sub UnconfiguringRebuildsTheListsWithoutTheFolderAndEmptyEntries()
        ' The list has empty entries, leading and trailing semicolons and the install folder in
        ' upper case. Removal must therefore be case-insensitive.
        SetValue(R191 & Profile & "\Variables", "TRUSTEDPATHS", ";/opt/A;;" & UCase(Location) & "BIN;/opt/B;")
        SetValue(R191 & Profile & "\General", "ACAD", "/opt/B;" & Location & "Plotters;;/opt/A;")
        ' UnconfigAllApps runs in a domain of its own, so its open keys are written out when that
        ' domain unloads, before the asserts read them.
        InOwnDomain(AddressOf UnconfigAll)

        ' ";/opt/A;;LOC/BIN;/opt/B;" loses its empty entries and the BIN entry, giving
        ' "/opt/A;/opt/B".
        Assert.Equal("/opt/A;/opt/B", Value(Registry.CurrentUser, R191 & Profile & "\Variables", "TRUSTEDPATHS"))
        ' "/opt/B;LOC/Plotters;;/opt/A;" becomes "/opt/B;/opt/A". The order of the remaining
        ' entries is kept.
        Assert.Equal("/opt/B;/opt/A", Value(Registry.CurrentUser, R191 & Profile & "\General", "ACAD"))
    End Sub

    ' As an earlier configuration leaves the product.
    Private Shared Sub Configure(ByVal product As String)
        ' Empty Applications subkeys are enough for Configured to count the product as configured.
        Registry.LocalMachine.CreateSubKey(product & "\Applications\5DTools").Close()
        Registry.LocalMachine.CreateSubKey(product & "\Applications\5DToolsSheetSet").Close()
    End Sub

    Private Shared Function Configured(ByVal product As String) As Boolean
        Using tools As RegistryKey = Registry.LocalMachine.OpenSubKey(product & "\Applications\5DTools"),
              sheetSet As RegistryKey = Registry.LocalMachine.OpenSubKey(product & "\Applications\5DToolsSheetSet")
            ' Either key being present counts. Using skips disposing a key that came back Nothing.
            Return tools IsNot Nothing Or sheetSet IsNot Nothing
        End Using
    End Function

    ' Every key is closed at once, so that the next read finds what another domain or process wrote.
    Private Shared Function Value(ByVal hive As RegistryKey, ByVal key As String, ByVal name As String) As Object
        Using k As RegistryKey = hive.OpenSubKey(key)
            ' A missing key gives Nothing instead of an exception.
            Return If(k Is Nothing, Nothing, k.GetValue(name))
        End Using
    End Function

    Private Shared Sub SetValue(ByVal key As String, ByVal name As String, ByVal data As String)
        ' The key must already exist, as Seed creates the Variables and General keys.
        Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(key, True)
            k.SetValue(name, data)
        End Using
    End Sub

    Private Shared Sub RunProgram(ByVal switch As String)
        Dim program As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "C5DT.exe")
        ' The path is quoted in case it contains spaces. Mono is started directly, without the
        ' shell.
        Using child As Process = Process.Start(New ProcessStartInfo("mono", """" & program & """ " & switch) With {.UseShellExecute = False})
            Dim exited As Boolean = child.WaitForExit(20000)
            ' After 20 seconds the child is killed, and the assert then names the switch that
            ' hung.
            If Not exited Then child.Kill()
            Assert.True(exited, "C5DT.exe " & switch & " did not end")
            Assert.Equal(0, child.ExitCode)
        End Using
    End Sub

    ' The program leaves some of its registry keys open, and Mono keeps them, and the default instance of
    ' the form, for as long as the AppDomain lives; unloading it writes them out.
    Private Shared Function InOwnDomain(ByVal body As CrossAppDomainDelegate, Optional ByVal button As String = Nothing, Optional ByVal checked As String() = Nothing) As Outcome
        ' Reusing the current setup lets the new domain load the program and the test assembly
        ' from the same base directory.
        Dim domain As AppDomain = AppDomain.CreateDomain("program", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            domain.SetData("button", button)
            domain.SetData("checked", checked)
            ' The body runs inside the new domain and reads button and checked from that domain's
            ' data.
            domain.DoCallBack(body)
            Return CType(domain.GetData("outcome"), Outcome)
        Finally
            ' Unloading happens in Finally, so the keys are written out and the default form is
            ' dropped even when the body throws.
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Shared Function Drive(ByVal button As String, ByVal ParamArray checked As String()) As Outcome
        Return InOwnDomain(AddressOf DriveForm, button, checked)
    End Function

    Private Shared Sub UnconfigAll()
        ConfigForAcad.UnconfigAllApps()
    End Sub

    ' Shows the default instance, checks the named products alone, clicks the button and closes the
    ' message box that it shows.
    Private Shared Sub DriveForm()
        Dim domain As AppDomain = AppDomain.CurrentDomain
        Dim outcome As New Outcome
        ' The form's default instance, which is fresh in each new domain.
        Dim form As ConfigForm = ConfigForm
        form.Show()
        ' Sorting makes Listed independent of the order in which the rows were added.
        outcome.Listed = (From item As ListViewItem In form.AppList.Items
                          Order By item.Text Select item.Text & If(item.Checked, " [x]", " [ ]")).ToArray()
        For Each item As ListViewItem In form.AppList.Items
            item.Checked = CType(domain.GetData("checked"), String()).Contains(item.Text)
        Next

        ' A forms timer ticks from the message loop. The message box's modal loop runs during
        ' PerformClick, so the timer closes the box and the click can return.
        Dim closer As New Timer With {.Interval = 50}
        AddHandler closer.Tick, Sub()
                                    ' Any open form other than the configuration form is taken as
                                    ' the message box.
                                    Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(open) open IsNot form)
                                    If box Is Nothing Then Return
                                    outcome.Message = box.Text & ": " & box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)
                                    box.Close()
                                End Sub
        closer.Start()
        ' CStr(Nothing) matches neither case, so no button is clicked.
        Select Case CStr(domain.GetData("button"))
            Case "OK" : form.OK.PerformClick()
            Case "Cancel" : form.Cancel.PerformClick()
        End Select
        ' The timer is disposed first so that it can't tick once the click has returned.
        closer.Dispose()
        outcome.Closed = form.IsDisposed
        form.Dispose()
        ' The Outcome is stored for InOwnDomain, which reads it back before unloading the domain.
        domain.SetData("outcome", outcome)
    End Sub

End Class
