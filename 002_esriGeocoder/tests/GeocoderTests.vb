' Calls the library's Public functions as a caller does, on folders made in a temp folder and keys
' written into Mono's registry.
Public Class GeocoderTests
    Implements IDisposable

    ''' <summary>
    ''' Per-test temp folder, deleted with its contents in Dispose; registry keys are removed inside
    ''' the test that writes them.
    ''' </summary>
    Private ReadOnly root As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub SplittingTakesFieldsOffEitherEnd()
        Dim sLine = "a,b,c"
        ' The line is passed by reference: each call returns the field it takes off and leaves the
        ' rest, so "a,b,c" gives "a" and leaves "b,c".
        Assert.Equal("a", RemoveFirstPhrase(sLine))
        Assert.Equal("b,c", sLine)
        Assert.Equal("c", RemoveLastPhrase(sLine))
        ' With no comma left, the last field is the whole remainder, so the line ends empty.
        Assert.Equal("b", RemoveLastPhrase(sLine))
        Assert.Equal("", sLine)
        sLine = ",b"
        ' A leading comma yields an empty first field.
        Assert.Equal("", RemoveFirstPhrase(sLine))
        Assert.Equal("b", sLine)
        sLine = """x,y"",z"
        ' A comma inside the quote character stays in the field, which comes back quoted;
        ' RemoveQuotes strips the quotes, and a lone quote gives an empty string.
        Assert.Equal("""x,y""", RemoveFirstString(sLine, ",", """"))
        Assert.Equal("z", sLine)
        Assert.Equal("z", RemoveFirstString(sLine, ",", """"))
        Assert.Equal("x,y", RemoveQuotes("""x,y""", """"))
        Assert.Equal("", RemoveQuotes("""", """"))
    End Sub

    <Fact>
    Public Sub TextHelpersCountSplitAndCheck()
        ' Matches don't overlap: "aaa" holds "aa" once.
        Assert.Equal(1, OccurancesOfString("aaa", "aa"))
        Assert.Equal(0, OccurancesOfString("abc", "x"))
        Assert.Equal("7", GetAttribute("<a id=""7"" name=""b"">", "id"))
        Assert.Equal("", GetAttribute("<a>", "id"))
        Assert.Equal("Is Not Stupid", SplitWords("IsNotStupid"))
        Assert.Equal("abc", MakeValidFileName("a.b:c"))
        ' Underscore counts as alphanumeric and hyphen doesn't; digits don't break IsLower or
        ' IsUpper.
        Assert.True(IsAlphaNumeric("a_1"))
        Assert.False(IsAlphaNumeric("a-1"))
        Assert.True(IsLower("ab1"))
        Assert.False(IsLower("aB"))
        Assert.True(IsUpper("AB1"))
        Assert.Equal(25, CalcPercent(1, 4))
        ' A zero total gives 0, not a division error.
        Assert.Equal(0, CalcPercent(1, 0))
        Assert.Matches("^[A-Z][A-Za-z0-9_]{7}$", RandomString(8))
    End Sub

    <Fact>
    Public Sub PathHelpersNameTheParts()
        ' A path inside a .gdb resolves to the .gdb folder, and each result here ends in a
        ' backslash even though the input uses forward slashes.
        Assert.Equal("/d/x.gdb\", Get_DirName("/d/x.gdb/fd/t"))
        Assert.Equal("/d/x.gdb\", Get_DirName("/d/x.gdb"))
        Assert.Equal("/d\", Get_DirName("/d/a.txt"))
        ' Only the last extension is dropped, so "a.b.txt" names "a.b".
        Assert.Equal("a.b", Get_Name("/d/a.b.txt"))
        Assert.Equal("a.txt", Get_FileName("/d/a.txt"))
        Assert.Equal(".txt", Get_Extension("/d/a.txt"))
        Assert.Equal("/d/a.csv", Change_Extension("/d/a.txt", "csv"))
        Assert.Equal("d\", AddBackslash("d"))
        Assert.Equal("d\", AddBackslash("d\"))
    End Sub

    <Fact>
    Public Sub FileHelpersCopyRenameAndDelete()
        Dim sDir = GetTempFolder(root)
        Create_Directory(sDir)
        Dim sFile = Path.Combine(sDir, "a.txt")
        File.WriteAllText(sFile, "first")
        Dim sCopy = GetTempFile(sDir, "txt")
        Copy_File(sFile, sCopy)
        File.WriteAllText(sFile, "second")
        ' False leaves the existing copy alone, so it still reads "first" after the source
        ' changed.
        Copy_File(sFile, sCopy, False)
        Assert.Equal("first", File.ReadAllText(sCopy))
        ' Only the file name of the new name counts; its folder part is dropped and the file stays
        ' in sDir.
        Rename_File(sCopy, "\elsewhere\b.txt")
        Assert.Equal("first", File.ReadAllText(Path.Combine(sDir, "b.txt")))
        Assert.Equal(2, GetFileCount(sDir))
        Assert.Equal(2, GetFileNames(sDir, "*.txt").Length)
        Assert.EndsWith("b.txt", GetFilesInFolder(sDir, "b*"))

        Copy_Directory(sDir, Path.Combine(root, "copy"))
        ' Takes a new name, not a path, so the folder stays under root.
        Rename_Directory(Path.Combine(root, "copy"), "renamed")
        Assert.True(File_Exists(Path.Combine(root, "renamed", "a.txt")))
        Assert.Contains("does not exist", Assert.Throws(Of Exception)(Sub() Rename_Directory(Path.Combine(root, "missing"), "x")).Message)
        ' With True the search recurses and the paths come back joined by commas: a.txt and b.txt
        ' in sDir and in the renamed copy make four.
        Assert.Equal(4, GetFilesInFolder(root, "*.txt", True).Split(","c).Length)

        Delete_File(sFile)
        ' Deleting a file that is already gone doesn't throw.
        Delete_File(sFile)
        Assert.False(File_Exists(sFile))
        Delete_Directory(sDir, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Assert.False(Directory_Exists(sDir))
    End Sub

    <Fact>
    Public Sub ArcGISSetUpIsReadFromTheRegistry()
        Try
            Registry.LocalMachine.CreateSubKey("SOFTWARE\ESRI\ArcGIS").SetValue("RealVersion", "10.8.1")
            Registry.LocalMachine.CreateSubKey("SOFTWARE\ESRI\Python10.8").SetValue("PythonDir", root)
            Registry.LocalMachine.CreateSubKey("SOFTWARE\ESRI\Desktop10.8").SetValue("InstallDir", "/arc")
            ' The version is the first two parts of RealVersion, and it picks the Python10.8 and
            ' Desktop10.8 keys.
            Assert.Equal("10.8", GetArcGISVersion())
            Assert.Contains("Python.exe not located", Assert.Throws(Of Exception)(Function() GetPythonExe()).Message)

            ' The interpreter is looked for in ArcGISx64 plus the version under PythonDir, joined
            ' with a backslash.
            File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(root, "ArcGISx6410.8")).FullName, "python.exe"), "")
            Assert.Equal(root & "\ArcGISx6410.8\python.exe", GetPythonExe())
            SetPython64EnvironmentVars()
            ' PYTHONPATH is the Desktop InstallDir plus bin64, and PYTHONHOME is the interpreter's
            ' folder with a trailing backslash.
            Assert.Equal("/arc\bin64", Environment.GetEnvironmentVariable("PYTHONPATH"))
            Assert.Equal(Path.Combine(root, "ArcGISx6410.8") & "\", Environment.GetEnvironmentVariable("PYTHONHOME"))
        Finally
            ' Runs even when an assertion fails, so no later test sees these keys.
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\ESRI", False)
        End Try
    End Sub

    <Fact>
    Public Sub LicenceStartUpEndsInItsOwnException()
        Dim pInit As IAoInitialize = Nothing
        ' The licence stub refuses every product, so start-up fails and ends in an
        ' ArgumentException.
        Assert.StartsWith("Failed to initialize ArcObjects", Assert.Throws(Of ArgumentException)(Sub() InitializeArcObjects(pInit, True)).Message)
    End Sub

    <Fact>
    Public Sub TablesOpenFromAFileGeodatabase()
        Dim sGdb = Directory.CreateDirectory(Path.Combine(root, "x.gdb")).FullName
        File.WriteAllText(Path.Combine(sGdb, "T"), "")
        Dim pWSF As IWorkspaceFactory = Nothing, pWS As IWorkspace = Nothing, pST As ITable = Nothing
        Assert.True(OpenFGDBTable(sGdb & "\T", pWSF, pWS, pST))
        Assert.NotNull(pST)
        ' Passing False turns a missing table into a False result; by default it throws with this
        ' message.
        Assert.False(OpenFGDBTable(sGdb & "\U", pWSF, pWS, pST, False))
        Assert.StartsWith("OpenFGDBTable.OpenFromFile failed.", Assert.Throws(Of Exception)(Function() OpenFGDBTable(sGdb & "\U", pWSF, pWS, pST)).Message)
    End Sub

    <Fact>
    Public Sub CreateFGDBReplacesAFolderAtItsPath()
        Dim sGdb = Directory.CreateDirectory(Path.Combine(root, "new.gdb")).FullName
        File.WriteAllText(Path.Combine(sGdb, "old"), "")
        ' A folder already at the path is removed and an empty one made in its place; a missing
        ' parent folder throws.
        CreateFGDB(sGdb)
        Assert.True(Directory.Exists(sGdb))
        Assert.Empty(Directory.GetFileSystemEntries(sGdb))
        Assert.Throws(Of Exception)(Sub() CreateFGDB(Path.Combine(root, "missing", "x.gdb")))
    End Sub
End Class
