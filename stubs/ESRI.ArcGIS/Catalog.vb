' Stand-in for ArcObjects' catalog browse dialog: a Windows Forms OpenFileDialog whose chosen
' files come back as catalog objects named by their full paths.
Namespace ESRI.ArcGIS.Catalog
    Public Interface IGxObject
        ReadOnly Property FullName As String
    End Interface

    Public Interface IEnumGxObject
        ' Nothing after the last object.
        Function [Next]() As IGxObject
    End Interface

    Public Interface IGxObjectFilter
    End Interface

    Public Class GxFilterFGDBFeatureClasses
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterSDCFeatureClasses
        Implements IGxObjectFilter
    End Class

    Friend Class GxFile
        Implements IGxObject

        Public Sub New(sFullName As String)
            FullName = sFullName
        End Sub

        Public ReadOnly Property FullName As String Implements IGxObject.FullName
    End Class

    Friend Class GxObjectEnum
        Implements IEnumGxObject

        Private ReadOnly names As Queue(Of String)

        Public Sub New(sNames As String())
            names = New Queue(Of String)(sNames)
        End Sub

        Public Function [Next]() As IGxObject Implements IEnumGxObject.Next
            If names.Count = 0 Then Return Nothing
            Return New GxFile(names.Dequeue())
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.CatalogUI
    Public Interface IGxObjectFilterCollection
        Sub AddFilter(filter As Catalog.IGxObjectFilter, bDefault As Boolean)
    End Interface

    Public Interface IGxDialog
        Property Title As String
        Property AllowMultiSelect As Boolean
        Function DoModalOpen(parentWindow As Integer, ByRef selection As Catalog.IEnumGxObject) As Boolean
    End Interface

    Public Class GxDialog
        Implements IGxDialog, IGxObjectFilterCollection

        Public Property Title As String Implements IGxDialog.Title
        Public Property AllowMultiSelect As Boolean Implements IGxDialog.AllowMultiSelect

        ' The file dialog shows every file, so a filter changes nothing.
        Public Sub AddFilter(filter As Catalog.IGxObjectFilter, bDefault As Boolean) Implements IGxObjectFilterCollection.AddFilter
        End Sub

        ''' <summary>
        ''' parentWindow is ignored in this stub, where ArcObjects uses it as the parent window of
        ''' its browser.
        ''' </summary>
        Public Function DoModalOpen(parentWindow As Integer, ByRef selection As Catalog.IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            Using dlg As New OpenFileDialog With {.Title = Title, .Multiselect = AllowMultiSelect}
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                selection = New Catalog.GxObjectEnum(dlg.FileNames)
                Return True
            End Using
        End Function
    End Class
End Namespace
