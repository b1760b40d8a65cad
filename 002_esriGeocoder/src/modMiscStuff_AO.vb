' ArcObjects helpers: a catalog browse dialog that returns selected dataset paths, opening and
' releasing a file geodatabase table, and creating a file geodatabase through late-bound
' geoprocessing. OpenFGDBTable hands back the factory, workspace and table ByRef, and
' CloseFGDBTable takes those same three references to release them and clear the caller's
' variables. The COM cleanup ends with forced garbage collection so that wrappers waiting for
' finalization are processed before returning.
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase



Public Module modMiscStuff_AO

    ''' <summary>
    ''' Returns False and an empty string when the dialog is cancelled. Otherwise it returns True
    ''' with the full names of the selected items joined by semicolons.
    ''' </summary>
    Public Function GxDlg(ByRef bUseSDC As Boolean, ByRef bMulti As Boolean, ByRef sSelectedDataset As String) As Boolean

        Dim dlg As IGxDialog
        Dim objFilter As IGxObjectFilter
        Dim objFilters As IGxObjectFilterCollection
        Dim enumerator As IEnumGxObject

        Try
            dlg = New GxDialog
            objFilters = dlg

            ' Only one filter is added, and it is made the default, so the dialog shows either SDC
            ' feature classes or file geodatabase data, never both.
            If bUseSDC Then
                objFilter = New GxFilterSDCFeatureClasses
                objFilters.AddFilter(objFilter, True)
                dlg.Title = "Browse for SDC Data"
            Else
                objFilter = New GxFilterFGDBFeatureClasses
                objFilters.AddFilter(objFilter, True)
                dlg.Title = "Browse for File Geodatabase Feature Class or Table"
            End If
            dlg.AllowMultiSelect = bMulti

            If dlg.DoModalOpen(0, enumerator) = False Then
                sSelectedDataset = ""
                GxDlg = False
                Exit Function
            End If
            GxDlg = True

        Catch ex As Exception
            Throw (New ArgumentException("GxDialog failed.  ArcObjects initialized?" & vbCrLf & vbCrLf & ex.Message))
        End Try

        sSelectedDataset = ""
        Dim objGxObject As IGxObject
        objGxObject = enumerator.Next
        Dim sTemp As String = objGxObject.FullName
        Do While sTemp.Length > 0
            sSelectedDataset = sSelectedDataset + sTemp + ";"
            Try
                ' When the enumerator runs out, Next returns Nothing and reading FullName throws.
                ' The Catch turns that into the loop exit.
                sTemp = enumerator.Next.FullName
            Catch
                Exit Do
            End Try
        Loop
        ' Removes the trailing semicolon added after the last name.
        sSelectedDataset = sSelectedDataset.Substring(0, sSelectedDataset.Length - 1)


    End Function

    Function OpenFGDBTable(ByVal sFGDB As String, ByRef pWSF As IWorkspaceFactory,
                           ByRef pWS As IWorkspace,
                           ByRef pST As ITable,
                           Optional ByVal bThrowEx As Boolean = True) As Boolean
        'sFGDB should be trim and never null
        'sFGDB = "c:\ProjectData\SOMETHING.gdb\SOMETABLE"

        OpenFGDBTable = True

        ' The workspace path runs up to and including the first ".gdb", matched without regard to
        ' case. The table name is the text after the last backslash.
        Dim iLoc As Integer = sFGDB.ToLower.IndexOf(".gdb") + 4
        Dim sArcFGDB As String = sFGDB.Substring(0, iLoc)
        Dim sTableName As String = sFGDB.Substring(sFGDB.LastIndexOf("\") + 1)

        Try
            pWSF = New FileGDBWorkspaceFactory
            pWS = pWSF.OpenFromFile(sArcFGDB, 0)
            pST = CType(pWS, IFeatureWorkspace).OpenTable(sTableName)
        Catch ex As Exception
            ' With bThrowEx False, a failure only returns False, and the ByRef outputs may be
            ' partly set.
            OpenFGDBTable = False
            If bThrowEx Then Throw New Exception("OpenFGDBTable.OpenFromFile failed." & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Releases the table, then the factory, then the workspace, and sets the caller's three
    ''' variables to Nothing through ByRef.
    ''' </summary>
    Sub CloseFGDBTable(ByRef pWSF As IWorkspaceFactory, ByRef pWS As IWorkspace, ByRef pST As ITable)

        Try
            Marshal.ReleaseComObject(pST)
            Marshal.ReleaseComObject(pWSF)
            Marshal.ReleaseComObject(pWS)
        Catch ex As Exception
            Throw New Exception("CloseFGDBTable.Marshaling Failed" & vbCrLf & vbCrLf & ex.Message)
        End Try

        pST = Nothing
        pWSF = Nothing
        pWS = Nothing

        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

    Public Sub CreateFGDB(ByVal sFGDB As String)

        ' geoprocessing libraries.
        Dim dispGP As Object = CreateObject("esriGeoprocessing.GPDispatch.1")
        ' Any existing folder at sFGDB is deleted with all its contents first, so the call
        ' replaces rather than adds to an existing geodatabase.
        Delete_Directory(sFGDB, FileIO.DeleteDirectoryOption.DeleteAllContents)
        Try
            ' for tool names https://pro.arcgis.com/en/pro-app/latest/tool-reference/data-management/create-file-geodatabase.htm
            dispGP.CreateFileGDB(Path.GetDirectoryName(sFGDB), Get_FileName(sFGDB))
        Catch ex As Exception
            ' The geoprocessor's own messages are added to the exception text, because ex.Message
            ' alone may not describe the tool failure.
            Throw New Exception(ex.Message + vbCrLf + vbCrLf + "CreateFGDB Error Message " + dispGP.GetMessages)
        End Try


        ' released retained COM reference
        dispGP = Nothing

        ' force dispose of object
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub



End Module
