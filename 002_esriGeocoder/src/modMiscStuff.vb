' General helpers for strings, paths, files and folders, random temporary names, and locating
' ArcGIS and Python from the registry. Most file wrappers treat a missing target as a no-op and
' rethrow errors as a plain Exception that keeps only the inner message. The phrase-splitting
' functions take the string ByRef and shorten it on each call, so callers loop until it is empty.
' GetPythonExe and SetPython64EnvironmentVars both build on GetArcGISVersion.
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.IO
Imports Microsoft.Win32



Public Module modMiscStuff


    ''' <summary>
    ''' Splits off the text after the last separator. With "a,b,c" it returns "c" and leaves "a,b"
    ''' in sString. A separator at index 0, or no separator, returns the whole string and empties
    ''' sString.
    ''' </summary>
    Public Function RemoveLastPhrase(ByRef sString As String, Optional ByVal sSep As String = ",") As String

        Dim iLoc As Integer
        iLoc = sString.LastIndexOf(sSep)
        If iLoc > 0 Then
            RemoveLastPhrase = sString.Substring(iLoc + 1)
            sString = sString.Substring(0, iLoc)
        Else
            RemoveLastPhrase = sString
            sString = ""
        End If

    End Function


    ''' <summary>
    ''' Returns the full paths of matching files joined by commas, with the trailing comma stripped.
    ''' When nothing matches, it returns an empty string.
    ''' </summary>
    Public Function GetFilesInFolder(sFolder As String,
                                     Optional sFilter As String = "*.*",
                                     Optional bSearchSubs As Boolean = False) As String

        Dim sReturn As String = ""

        Dim search As Microsoft.VisualBasic.FileIO.SearchOption
        If bSearchSubs Then
            search = FileIO.SearchOption.SearchAllSubDirectories
        Else
            search = FileIO.SearchOption.SearchTopLevelOnly
        End If

        For Each fi As String In My.Computer.FileSystem.GetFiles(sFolder, search, sFilter)
            sReturn += fi + ","
        Next

        If sReturn.Length = 0 Then Return sReturn
        Return sReturn.Substring(0, sReturn.Length - 1)

    End Function


    ''' <summary>
    ''' Reads RealVersion and drops its last dot-separated part, so "a.b.c" becomes "a.b". The value
    ''' must contain a dot, or the Substring call throws.
    ''' </summary>
    Public Function GetArcGISVersion() As String

        Dim regWinKey As RegistryKey
        regWinKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS")

        ' get version
        GetArcGISVersion = regWinKey.GetValue("RealVersion", "")
        regWinKey.Close()
        GetArcGISVersion = GetArcGISVersion.Substring(0, GetArcGISVersion.LastIndexOf("."))

    End Function

    ''' <summary>
    ''' Busy-waits until the deadline, calling Do_Events on every pass so the UI keeps processing
    ''' messages during the wait.
    ''' </summary>
    Sub Delay(ByVal dblSecs As Double)
        Dim T As Date
        Dim start As DateTime = Now

        start = start.AddSeconds(1.1574074074074073E-05)
        T = start.AddSeconds(dblSecs)

        Do While Now <= T
            Do_Events()
        Loop
    End Sub

    ''' <summary>
    ''' A zero denominator returns 0 instead of dividing. For example, 1 and 4 give 25.
    ''' </summary>
    Function CalcPercent(ByVal Numerator As Double, ByVal Denominator As Double) As Double

        If Denominator <> 0 Then
            Return (Numerator / Denominator) * 100
        Else
            Return (0)
        End If

    End Function

    ''' <summary>
    ''' True when lowercasing leaves the string unchanged, so a string with no letters counts as
    ''' both lower and upper.
    ''' </summary>
    Function IsLower(sStr As String) As Boolean
        Return (StrComp(sStr, sStr.ToLower, vbBinaryCompare) = 0)
    End Function

    Function IsUpper(sStr As String) As Boolean
        Return (StrComp(sStr, sStr.ToUpper, vbBinaryCompare) = 0)
    End Function

    Public Function Change_Extension(ByVal sFile As String, ByVal sExt As String) As String
        Return Path.ChangeExtension(sFile, sExt)
    End Function

    ''' <summary>
    ''' A path ending in .gdb is treated as a folder and returned with a backslash added. Otherwise
    ''' the parent folder is returned, or "" if Path throws.
    ''' </summary>
    Public Function Get_DirName(ByVal sFile As String) As String
        If sFile.ToUpper.EndsWith(".GDB") Then Return sFile & "\"
        Try
            Get_DirName = AddBackslash(System.IO.Path.GetDirectoryName(sFile))
        Catch ex As Exception
            Get_DirName = ""
        End Try

        ' The call with an argument here is recursive. For C:\a\x.gdb\ds\fc the first pass gives
        ' C:\a\x.gdb\ds\, the backslash is trimmed and the recursion yields C:\a\x.gdb\, so the
        ' result always climbs to the geodatabase folder.
        If Get_DirName.ToUpper.Contains(".GDB") And Not Get_DirName.ToUpper.EndsWith(".GDB\") Then
            Dim sTmp As String = Get_DirName.Substring(0, Get_DirName.Length - 1)
            Get_DirName = Get_DirName(sTmp)
        End If

    End Function

    Public Sub Do_Events()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Public Function Get_Extension(ByVal sFile As String) As String ' includes the dot
        Try
            Get_Extension = System.IO.Path.GetExtension(sFile)
        Catch ex As Exception
            Get_Extension = ""
        End Try
    End Function

    Public Function Get_FileName(ByVal sFile As String) As String
        Try
            Get_FileName = System.IO.Path.GetFileName(sFile)
        Catch ex As Exception
            Get_FileName = ""
        End Try
    End Function

    Public Function Get_Name(ByVal sFile As String) As String ' without extension
        Try
            Get_Name = System.IO.Path.GetFileNameWithoutExtension(sFile)
        Catch ex As Exception
            Get_Name = ""
        End Try
    End Function

    ''' <summary>
    ''' Adds a trailing backslash only when it is missing, so calling it twice gives the same
    ''' result.
    ''' </summary>
    Public Function AddBackslash(ByVal str As String) As String
        If str.EndsWith("\") Then
            AddBackslash = str
            Exit Function
        End If
        AddBackslash = str + "\"
    End Function

    Public Sub Copy_File(ByVal sSource As String, ByVal sDest As String, Optional ByVal bOverwrite As Boolean = True)
        ' When bOverwrite is False and the destination exists, the copy is skipped without an
        ' error.
        If Not File_Exists(sDest) Or bOverwrite Then
            Try
                My.Computer.FileSystem.CopyFile(sSource, sDest, bOverwrite)
            Catch ex As Exception
                Throw New Exception("Copy_File Failed: " & ex.Message)
            End Try
        End If


    End Sub

    Public Sub Rename_File(ByVal sSource As String, ByVal sDest As String)
        Dim sFile As String = sDest
        ' RenameFile accepts only a bare name, so any folder part of sDest is discarded and the
        ' file stays in its source folder.
        If sFile.Contains("\") Then sFile = Get_FileName(sFile)

        Try
            My.Computer.FileSystem.RenameFile(sSource, sFile)
        Catch ex As Exception
            Throw New Exception("Rename_File Failed: " & ex.Message)

        End Try
    End Sub

    Public Sub Rename_Directory(ByVal sSource As String, ByVal sDest As String)
        If Directory_Exists(sSource) = False Then
            Throw New Exception("Rename_Directory Failed, Directory " & sSource & " does not exist.")
        End If

        Try
            My.Computer.FileSystem.RenameDirectory(sSource, sDest)
        Catch ex As Exception
            Throw New Exception("Rename_Directory Failed: " & ex.Message)

        End Try
    End Sub


    Public Sub Create_Directory(ByVal sDir As String)

        Try
            If Directory_Exists(sDir) = False Then
                My.Computer.FileSystem.CreateDirectory(sDir)
            End If
        Catch ex As Exception
            Throw New Exception("Create_Directory Failed: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Any exception from the check is reported as False, so callers cannot tell a missing file
    ''' from a path that could not be checked.
    ''' </summary>
    Public Function File_Exists(ByVal FName As String) As Boolean
        Try
            File_Exists = My.Computer.FileSystem.FileExists(FName)
        Catch ex As Exception
            File_Exists = False
        End Try
    End Function

    Public Function Directory_Exists(ByVal FName As String) As Boolean
        Try
            Directory_Exists = My.Computer.FileSystem.DirectoryExists(FName)
        Catch ex As Exception
            Directory_Exists = False
        End Try
    End Function

    Public Sub Delete_File(ByVal FName As String)
        If File_Exists(FName) Then
            Try
                My.Computer.FileSystem.DeleteFile(FName)
            Catch ex As Exception
                Throw New Exception("Delete_File failed: " & ex.Message)
            End Try

        End If
    End Sub

    Public Sub Delete_Directory(ByVal FName As String, ByVal DDO As FileIO.DeleteDirectoryOption)
        If Directory_Exists(FName) Then
            Try
                My.Computer.FileSystem.DeleteDirectory(FName, DDO)
            Catch ex As Exception
                Throw New Exception("Delete_Directory failed: " & ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' True when no character falls outside letters, digits and underscore. An empty string
    ''' therefore returns True.
    ''' </summary>
    Public Function IsAlphaNumeric(sChr As String) As Boolean
        Return (Not Regex.IsMatch(sChr, "[^0-9A-Za-z_]"))
    End Function

    ''' <summary>
    ''' Works on a local copy with 1-based InStr and Mid, then writes the remainder back. With
    ''' "a,b,c" it returns "a" and leaves "b,c". With ",b" it returns "" and leaves "b". Without a
    ''' separator it returns everything and empties the string.
    ''' </summary>
    Public Function RemoveFirstPhrase(ByRef sString As String, Optional ByVal sSep As String = ",") As String

        Dim iLoc As Integer
        Dim sLocString As String = sString
        iLoc = InStr(sLocString, sSep)
        If iLoc = 0 Then
            RemoveFirstPhrase = sLocString
            sLocString = ""
        ElseIf iLoc = 1 Then
            RemoveFirstPhrase = ""
            sLocString = Mid(sLocString, iLoc + 1, Len(sLocString) - iLoc)
        Else
            RemoveFirstPhrase = Mid(sLocString, 1, iLoc - 1)
            sLocString = Mid(sLocString, iLoc + 1, Len(sLocString) - iLoc)
        End If
        sString = sLocString

    End Function

    ''' <summary>
    ''' Like RemoveFirstPhrase, but a field that opens with sDel and is not yet closed is extended
    ''' up to the next sDel. This keeps separators inside delimited text together.
    ''' </summary>
    Public Function RemoveFirstString(ByRef sString As String, sSep As String, sDel As String) As String

        Dim iLoc As Integer
        Dim sLocString As String = sString
        iLoc = InStr(sLocString, sSep)
        If iLoc <= 0 Then
            RemoveFirstString = sLocString
            sLocString = ""
        ElseIf iLoc = 1 Then
            RemoveFirstString = ""
            sLocString = Mid(sLocString, iLoc + 1, Len(sLocString) - iLoc)
        Else
            RemoveFirstString = Mid(sLocString, 1, iLoc - 1)
            sLocString = Mid(sLocString, iLoc + 1, Len(sLocString) - iLoc)
            ' The field needs merging when it starts with sDel and its last character is not sDel.
            ' The iLoc = 2 clause covers a field that is only the opening delimiter, whose last
            ' character is that same delimiter. Trace for "a,b",c with a quote delimiter: the
            ' field is "a and the rest is b",c. sTmp becomes b", the rest becomes c, and the
            ' result is "a,b".
            If (Mid(RemoveFirstString, 1, 1) = sDel And Mid(RemoveFirstString, iLoc - 1, 1) <> sDel) Or (Mid(RemoveFirstString, 1, 1) = sDel And iLoc = 2) Then
                iLoc = InStr(sLocString, sDel)
                If iLoc > 0 Then
                    Dim sTmp As String
                    sTmp = Mid(sLocString, 1, iLoc)
                    sLocString = Mid(sLocString, iLoc + 1, sLocString.Length - iLoc)
                    If sLocString.Length > 0 And Mid(sLocString, 1, 1) = sSep Then
                        sLocString = Mid(sLocString, 2)
                    End If
                    ' The pieces are rejoined with a literal comma whatever sSep is. If no closing
                    ' sDel is found, the partial field is returned and the remainder is left
                    ' unchanged.
                    RemoveFirstString = RemoveFirstString & "," & sTmp
                End If
            End If
        End If
        sString = sLocString
    End Function

    ''' <summary>
    ''' Strips at most one leading and one trailing match of sQuote. A single-quote-character input
    ''' is emptied by the first strip and exits before the end check.
    ''' </summary>
    Public Function RemoveQuotes(ByRef sString As String, ByRef sQuote As String) As String
        RemoveQuotes = sString
        If RemoveQuotes.Length = 0 Then Exit Function
        If RemoveQuotes.StartsWith(sQuote) = True Then RemoveQuotes = RemoveQuotes.Substring(1)
        If RemoveQuotes.Length = 0 Then Exit Function
        If RemoveQuotes.EndsWith(sQuote) Then RemoveQuotes = RemoveQuotes.Substring(0, RemoveQuotes.Length - 1)
    End Function

    ''' <summary>
    ''' Removes every occurrence of each listed character, including the dot, so my.file?.txt
    ''' becomes myfiletxt. The inner loop runs backwards so that each Remove does not shift indexes
    ''' still to be visited.
    ''' </summary>
    Public Function MakeValidFileName(ByVal sStr As String) As String
        Dim I As Integer
        Dim iIdx As Integer
        Dim sInvalid As String = "\/:*?""<>|."
        For iIdx = 0 To sInvalid.Length - 1
            If InStr(sStr, sInvalid.Substring(iIdx, 1)) > 0 Then
                For I = sStr.Length - 1 To 0 Step -1
                    If sStr.Substring(I, 1) = sInvalid.Substring(iIdx, 1) Then
                        sStr = sStr.Remove(I, 1)
                    End If
                Next I
            End If
        Next iIdx
        Return sStr
    End Function

    ''' <summary>
    ''' Draws new 8-character names until one does not exist yet. The name is only checked and not
    ''' created.
    ''' </summary>
    Public Function GetTempFile(ByVal sPath As String, ByVal sExt As String) As String
        Do
            GetTempFile = AddBackslash(sPath) & RandomString(8) & "." & sExt
        Loop While File_Exists(GetTempFile)

    End Function

    Public Function GetTempFolder(ByVal sPath As String) As String
        Do
            GetTempFolder = AddBackslash(sPath) & RandomString(8)
        Loop While Directory_Exists(GetTempFolder)

    End Function


    Function RandomString(ByVal iNum As Integer) As String
        ' Static, so calls made close together do not start from the same time-based seed.
        Static r As Random = New Random
        Dim arrChar As Char() = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789_".ToCharArray()
        Dim I As Integer
        Dim Holder As String = ""

        For I = 1 To iNum
            If I = 1 Then
                ' The upper bound of Next is exclusive, so the first character is always an
                ' uppercase letter, A through Z.
                Holder = Holder & arrChar(r.Next(0, 26))
            Else
                ' Later characters come from all 63 entries, including digits and underscore.
                Holder = Holder & arrChar(r.Next(0, arrChar.Length))
            End If
        Next
        RandomString = Holder
    End Function

    ''' <summary>
    ''' Counts non-overlapping matches by resuming the search just past each one, so "aaaa" with
    ''' "aa" gives 2.
    ''' </summary>
    Function OccurancesOfString(ByVal sSource As String, ByVal sSearchString As String) As Integer
        OccurancesOfString = 0
        If sSource.Contains(sSearchString) = False Then Exit Function
        Dim sTemp As String = sSource
        Dim iPos As Integer
        While (sTemp.Contains(sSearchString))
            OccurancesOfString += 1
            iPos = sTemp.IndexOf(sSearchString) + sSearchString.Length
            sTemp = sTemp.Substring(iPos)
        End While

    End Function

    ''' <summary>
    ''' Expects the form name="value" with a space before the name. Skipping the name length plus 3
    ''' passes the space, the equals sign and the opening quote. For &lt;x id="42"&gt; and "id", the
    ''' match is at 2, the value starts at 7, and "42" is returned up to the closing quote.
    ''' </summary>
    Function GetAttribute(ByVal sLine As String, ByVal sAtt As String) As String

        Dim iLoc As Integer
        iLoc = sLine.IndexOf(" " + sAtt + "=")
        If iLoc = -1 Then Return ""

        iLoc = iLoc + sAtt.Length + 3
        Dim sTmp As String = sLine.Substring(iLoc)
        iLoc = sTmp.IndexOf("""")
        Return sTmp.Substring(0, iLoc)

    End Function
    ' Breaks out a word into its component parts separated by spaces
    ' For example, IsNotStupid becomes Is Not Stupid
    Function SplitWords(ByVal sWord As String) As String
        Dim I As Integer
        ' The input must be non-empty, or Substring(0, 1) throws.
        SplitWords = sWord.Substring(0, 1)
        For I = 1 To sWord.Length - 1
            ' Any character unchanged by ToUpper counts as a word start, so digits and spaces also
            ' get a space before them: ab1 becomes ab 1.
            If sWord.Substring(I, 1) = sWord.Substring(I, 1).ToUpper Then
                SplitWords = SplitWords + " " + sWord.Substring(I, 1)
            Else
                SplitWords = SplitWords + sWord.Substring(I, 1)
            End If
        Next I
    End Function

    Public Function GetFileCount(ByVal strPath As String) As Integer

        Try
            ' Counts only files directly in the folder, not subfolders or their contents.
            GetFileCount = System.IO.Directory.GetFiles(strPath).Length
        Catch ex As Exception
            Throw New System.Exception("Error From GetFileCount Function" & ex.Message, ex)
        End Try
    End Function

    Public Function GetFileNames(ByVal sPath As String, ByVal sFilter As String) As FileInfo()
        Dim di As DirectoryInfo = New DirectoryInfo(sPath)
        'get file as array of IO.FileInfo
        Return di.GetFiles(sFilter)
    End Function

    Public Sub Copy_Directory(ByVal sSource As String, ByVal sDest As String)

        Try
            ' Overwrite is True, so the source is merged into an existing destination and files
            ' with the same names are replaced.
            My.Computer.FileSystem.CopyDirectory(sSource, sDest, True)
        Catch ex As Exception
            Throw New Exception("Copy_Directory Failed: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Reads PythonDir from the Python registry key for the current ArcGIS version and appends
    ''' ArcGIS, the architecture tag ("x64" or nothing) and the version. It throws when no
    ''' python.exe exists at the result.
    ''' </summary>
    Public Function GetPythonExe(Optional b64Bit As Boolean = True) As String
        Dim sArchitecture As String
        If b64Bit Then
            sArchitecture = "x64"
        Else
            sArchitecture = ""
        End If
        Dim sVersion As String = GetArcGISVersion()
        Dim regWinKey As RegistryKey
        regWinKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\Python" & sVersion, False)
        GetPythonExe = AddBackslash(regWinKey.GetValue("PythonDir", "").ToString) & "ArcGIS" & sArchitecture & sVersion & "\python.exe"
        regWinKey.Close()
        'C:\Python27\ArcGISx6410.5\python.exe

        If File_Exists(GetPythonExe) = False Then
            Throw New Exception("GetPythonExe Failed:" & vbCrLf & vbCrLf &
                                "Python.exe not located at: " & GetPythonExe)
        End If


    End Function
    ''' <summary>
    ''' Both variables are set with Process scope only, so they affect this process and any child
    ''' processes it starts afterwards, not the machine or user environment.
    ''' </summary>
    Public Sub SetPython64EnvironmentVars()
        Dim regWinKey As RegistryKey

        Dim sVersion As String = GetArcGISVersion()

        regWinKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\Desktop" & sVersion, False)
        Dim sBin64 As String = AddBackslash(regWinKey.GetValue("InstallDir", "").ToString) & "bin64"
        regWinKey.Close()


        ' PYTHONHOME=C:\Python27\ArcGISx6410.5
        Environment.SetEnvironmentVariable("PYTHONHOME", Get_DirName(GetPythonExe()), EnvironmentVariableTarget.Process)

        'PYTHONPATH=C:\Program Files\ArcGIS\Desktop10.5\bin64
        Environment.SetEnvironmentVariable("PYTHONPATH", sBin64, EnvironmentVariableTarget.Process)

    End Sub

End Module
