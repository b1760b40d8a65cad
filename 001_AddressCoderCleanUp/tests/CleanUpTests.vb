' Runs the cleanup against keys written into Mono's registry and folders made in a temp folder.
Public Class CleanUpTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own randomly named folder under the temp path, since xUnit builds a new
    ''' instance per test; Dispose deletes it with everything in it.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
        ' False lets a missing tree pass without an exception, which matters because the cleanup
        ' under test may already have deleted these keys.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\WOW6432Node\Esri", False)
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\ESRI", False)
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\ESRI", False)
    End Sub

    ''' <summary>
    ''' Values come as name, value pairs: ("A", "x", "B", "y") sets A to x and B to y; an odd count
    ''' runs past the end of the array.
    ''' </summary>
    Private Sub SetValues(hive As RegistryKey, sKey As String, ParamArray values() As String)
        Using key = hive.CreateSubKey(sKey)
            For i = 0 To values.Length - 1 Step 2
                key.SetValue(values(i), values(i + 1))
            Next
        End Using
    End Sub

    Private Function MakeDir(ParamArray parts() As String) As String
        ' Parts nest under root, so ("coder", "2019", "data") gives root/coder/2019/data, and a
        ' folder that already exists is reused.
        Return Directory.CreateDirectory(Path.Combine(root, Path.Combine(parts))).FullName
    End Function

    <Fact>
    Public Sub StartRemovesWhatTheInstallLeftAndExits()
        Dim sCoder = MakeDir("coder")
        For Each sName In {"a.tlb", "b.tlb", "keep.dll"}
            File.WriteAllText(Path.Combine(sCoder, sName), "")
        Next
        File.WriteAllText(Path.Combine(MakeDir("coder", "2019", "data"), "x.dat"), "")
        Dim sMachineData = MakeDir("machine")
        Dim sUserData = MakeDir("user")
        File.WriteAllText(Path.Combine(sUserData, "settings.xml"), "")
        SetValues(Registry.LocalMachine, "SOFTWARE\WOW6432Node\Esri\Address Coder", "AddressCoderPath", sCoder, "UserAppData", sMachineData)
        SetValues(Registry.LocalMachine, "SOFTWARE\ESRI\Address Coder", "AddressCoderPath", sCoder, "InstallPath", sCoder, "Last Update", "2019", "License File", "x.lic", "Other", "kept")
        SetValues(Registry.CurrentUser, "SOFTWARE\ESRI\Address Coder", "UserAppData", sUserData)
        SetValues(Registry.CurrentUser, "SOFTWARE\ESRI\Address Coder Install Progress", "Step", "9")
        SetValues(Registry.CurrentUser, "SOFTWARE\ESRI\BusinessAnalyst", "Version", "10.2")

        ' Runs the cleanup program's entry point in this process against the keys above and
        ' expects exit code 0.
        Assert.Equal(0, AppDomain.CurrentDomain.ExecuteAssembly(GetType(AddressCoderCleanUp.Form1).Assembly.Location))

        ' Of the coder folder only keep.dll survives: both .tlb files and the 2019 folder go, and
        ' the machine data folder goes while the user one stays.
        Assert.Equal({Path.Combine(sCoder, "keep.dll")}, Directory.GetFileSystemEntries(sCoder))
        Assert.False(Directory.Exists(sMachineData))
        Assert.True(Directory.Exists(sUserData))
        Assert.Equal({"Other"}, Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\Address Coder").GetValueNames())
        Assert.Empty(Registry.CurrentUser.OpenSubKey("SOFTWARE\ESRI").GetSubKeyNames())
    End Sub

    <Theory>
    <InlineData("10.2", True)>
    <InlineData("10.1", False)>
    Public Sub BusinessAnalystStaysWithArcGISInstalledWhenLaterThan10_1(sVersion As String, bKept As Boolean)
        Dim sArc = MakeDir("arc")
        File.WriteAllText(Path.Combine(MakeDir("arc", "bin"), "arcmap.exe"), "")
        SetValues(Registry.LocalMachine, "SOFTWARE\ESRI\ArcGIS", "RealVersion", "10.8.1", "InstallDir", sArc)
        SetValues(Registry.LocalMachine, "SOFTWARE\ESRI\BusinessAnalyst\GlobalProperties", "CurrentVersion", sVersion)
        SetValues(Registry.CurrentUser, "SOFTWARE\ESRI\BusinessAnalyst", "Version", "10.2")

        ' Runs the form itself rather than the entry point; Application.Run returns only once the
        ' form closes.
        Application.Run(New AddressCoderCleanUp.Form1)

        ' With 10.2 the user's BusinessAnalyst key stays; with 10.1 it goes, as it does in the
        ' first test, where no ArcGIS key is written.
        Assert.Equal(bKept, Registry.CurrentUser.OpenSubKey("SOFTWARE\ESRI\BusinessAnalyst") IsNot Nothing)
    End Sub
End Class
