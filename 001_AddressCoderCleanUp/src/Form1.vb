Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.IO


Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'get type library names from registry and delete
        'Remove type library files
        Try
            Dim sKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Esri\Address Coder", False)
            Dim sPath As String
            Try
                sPath = AddBackslash(sKey.GetValue("AddressCoderPath", "").ToString)
                For Each sFile As String In My.Computer.FileSystem.GetFiles(sPath, FileIO.SearchOption.SearchTopLevelOnly, "*.tlb")
                    My.Computer.FileSystem.DeleteFile(sFile)
                Next
            Catch ex As Exception

            End Try

            'Remove the data path
            ' Each step has its own Try so one failure skips only that step.
            Try
                sPath = AddBackslash(sKey.GetValue("AddressCoderPath", "").ToString)
                If DirExists(sPath + "2019") Then
                    My.Computer.FileSystem.DeleteDirectory(sPath + "2019", FileIO.DeleteDirectoryOption.DeleteAllContents)
                End If
            Catch ex As Exception

            End Try

            Try
                sPath = AddBackslash(sKey.GetValue("UserAppData", "").ToString)
                ' ThrowIfDirectoryNonEmpty removes the folder only when it is empty.
                My.Computer.FileSystem.DeleteDirectory(sPath, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            Catch ex As Exception

            End Try
            ' If the WOW6432Node Address Coder key was missing, sKey is Nothing and this Close
            ' throws, so the HKLM values below are not deleted.
            sKey.Close()

            sKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\Address Coder", True)
            sKey.DeleteValue("AddressCoderPath", False)
            sKey.DeleteValue("InstallPath", False)
            sKey.DeleteValue("Last Update", False)
            sKey.DeleteValue("License File", False)
            sKey.Close()

        Catch ex As Exception
        End Try

        'Remove user data
        Try
            Dim sKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\ESRI\Address Coder", False)
            Dim sPath As String

            Try
                sPath = AddBackslash(sKey.GetValue("UserAppData", "").ToString)
                My.Computer.FileSystem.DeleteDirectory(sPath, FileIO.DeleteDirectoryOption.ThrowIfDirectoryNonEmpty)
            Catch ex As Exception

            End Try
            sKey.Close()

            ' Own Try, because DeleteSubKeyTree throws on a missing subkey and the progress tree
            ' below must still be tried.
            Try
                sKey = Registry.CurrentUser.OpenSubKey("Software\ESRI", True)
                sKey.DeleteSubKeyTree("Address Coder")
            Catch ex As Exception

            End Try
            sKey.DeleteSubKeyTree("Address Coder Install Progress", False)
            sKey.Close()


        Catch ex As Exception
        End Try

        'Remove businessanalyst key.  First verify Arc is installed.
        'If not installed, Business Analyst should not be either.
        '#COR-376 suggests that The businessanalyst key only exist if Arc was 
        'installed at the same time as BA.  If Arc is installed after BA, then
        'BA will run as an extension and ESRI does not see a need to add
        'the businessanalyst key.  Don't delete the key if Arc is not 10.1 or later
        Dim bRemoveBAKey As Boolean
        bRemoveBAKey = False
        Try
            'ESRI no longer uses the GDBVersion value.  Use RealVersion to get GDB version
            Dim sKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS")
            Dim sPath, sVersion As String
            sVersion = sKey.GetValue("RealVersion", "")
            ' Keeps the text before the last dot, e.g. "10.8.1" gives "10.8". A value with no dot
            ' throws here, leaving bRemoveBAKey False.
            sVersion = sVersion.Substring(0, sVersion.LastIndexOf("."))

            sPath = AddBackslash(sKey.GetValue("InstallDir", "").ToString)

            ' Falls back to the per-version key, e.g. "Desktop10.8".
            If Not FileExists(sPath & "bin\arcmap.exe") Then
                'try desktop subkey
                sKey.Close()
                sKey = Registry.LocalMachine.OpenSubKey("Software\ESRI\Desktop" & sVersion, False)
                sPath = AddBackslash(sKey.GetValue("InstallDir", "").ToString)
            End If
            sKey.Close()

            bRemoveBAKey = False
            If (sPath.Length > 0) Then
                If FileExists(AddBackslash(sPath) + "bin\arcmap.exe") Then
                    'get version of BA
                    sKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\BusinessAnalyst\GlobalProperties", False)
                    sPath = sKey.GetValue("CurrentVersion", "").ToString
                    ' Compares major.minor, so only a version later than 10.1 sets the flag.
                    If New Version(sPath) >= New Version(10, 2) Then
                        bRemoveBAKey = True
                    End If
                    sKey.Close()
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' The BusinessAnalyst tree is deleted only when bRemoveBAKey is still False, which
            ' includes every case where the check above threw.
            If Not bRemoveBAKey Then
                Dim sKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\ESRI", True)
                sKey.DeleteSubKeyTree("BusinessAnalyst")
                sKey.Close()
            End If
        Catch ex As Exception
        End Try

        ' Closing from Load ends the run, and the form stays minimized throughout.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))

    End Sub

    ''' <summary>
    ''' An empty input returns "\". A path already ending in a backslash is returned unchanged.
    ''' </summary>
    Public Function AddBackslash(ByVal sPath As String) As String
        If Microsoft.VisualBasic.Right(sPath, 1) = "\" Then
            Return sPath
        Else
            Return sPath & "\"
        End If
    End Function

    Public Function FileExists(ByVal FName As String) As Boolean
        Return My.Computer.FileSystem.FileExists(FName)
    End Function

    Public Function DirExists(ByVal FName As String) As Boolean
        Return My.Computer.FileSystem.DirectoryExists(FName)
    End Function
End Class
