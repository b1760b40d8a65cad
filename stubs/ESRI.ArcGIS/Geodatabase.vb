' Stand-in for ArcObjects' file geodatabase and geoprocessor: a file geodatabase is a folder whose
' name ends in .gdb, and each table in it is a file of the table's name.
Namespace ESRI.ArcGIS.Geodatabase
    Public Interface IWorkspaceFactory
        Function OpenFromFile(sPath As String, hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IWorkspace
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(sName As String) As ITable
    End Interface

    Public Interface ITable
    End Interface
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    Public Class FileGDBWorkspaceFactory
        Implements Geodatabase.IWorkspaceFactory

        ''' <summary>
        ''' hWnd is ignored in this stub, where ArcObjects uses it as the parent window for any
        ''' prompt.
        ''' </summary>
        Public Function OpenFromFile(sPath As String, hWnd As Integer) As Geodatabase.IWorkspace Implements Geodatabase.IWorkspaceFactory.OpenFromFile
            If Not sPath.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) OrElse Not Directory.Exists(sPath) Then
                Throw New DirectoryNotFoundException("No file geodatabase at " & sPath)
            End If
            Return New FileGDBWorkspace(sPath)
        End Function
    End Class

    Friend Class FileGDBWorkspace
        Implements Geodatabase.IWorkspace, Geodatabase.IFeatureWorkspace

        Private ReadOnly sFolder As String

        Public Sub New(sPath As String)
            sFolder = sPath
        End Sub

        Public Function OpenTable(sName As String) As Geodatabase.ITable Implements Geodatabase.IFeatureWorkspace.OpenTable
            If Not File.Exists(Path.Combine(sFolder, sName)) Then
                Throw New FileNotFoundException("No table " & sName & " in " & sFolder)
            End If
            Return New FileGDBTable
        End Function
    End Class

    Friend Class FileGDBTable
        Implements Geodatabase.ITable
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geoprocessing
    <Runtime.InteropServices.ProgId("esriGeoprocessing.GPDispatch.1")>
    Public Class GPDispatch
        Private sMessages As String = ""

        Public Sub CreateFileGDB(sFolder As String, sName As String)
            If Not Directory.Exists(sFolder) Then
                sMessages = "Failed to create " & sName & ": folder " & sFolder & " does not exist."
                Throw New DirectoryNotFoundException(sMessages)
            End If
            Directory.CreateDirectory(Path.Combine(sFolder, sName))
            sMessages = "Created " & Path.Combine(sFolder, sName)
        End Sub

        Public Function GetMessages() As String
            Return sMessages
        End Function
    End Class
End Namespace
