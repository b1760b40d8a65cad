' Binds the ArcGIS runtime to Desktop, creates the AoInitialize object and hands it back through
' the ByRef parameter, so the caller holds the licensing object afterwards. It then tries product
' licenses in a fixed order, Advanced, Basic, Standard and then Engine, and stops at the first one
' that is available or already initialized. If no level succeeds, it throws. Only after a license
' is in place does it optionally check out the Business extension.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem

Public Module InitAO
    Public Sub InitializeArcObjects(ByRef m_pAoInitialize As IAoInitialize, Optional ByRef bInitBAExt As Boolean = False)

        Dim esriStatus As esriLicenseStatus

        ' Bind to the RuntimeManager.
        If Not RuntimeManager.Bind(ProductCode.Desktop) Then
            ' Binding must come first, because AoInitialize cannot be created until the runtime is
            ' bound, so the method stops here instead of attempting a license.
            Throw (New System.Exception("InitializeArcObjects: RuntimeManager.Bind failed."))
        End If

        ' Create the object.
        Try
            m_pAoInitialize = New AoInitialize

            ' Check out license.
            esriStatus = m_pAoInitialize.Initialize(esriLicenseProductCode.esriLicenseProductCodeAdvanced)
            ' Both statuses count as success: AlreadyInitialized means a product is already set
            ' for this process, so Exit Try skips the lower levels.
            If esriStatus = esriLicenseStatus.esriLicenseAlreadyInitialized Or esriStatus = esriLicenseStatus.esriLicenseAvailable Then
                Exit Try
            End If
            esriStatus = m_pAoInitialize.Initialize(esriLicenseProductCode.esriLicenseProductCodeBasic)
            If esriStatus = esriLicenseStatus.esriLicenseAlreadyInitialized Or esriStatus = esriLicenseStatus.esriLicenseAvailable Then
                Exit Try
            End If
            esriStatus = m_pAoInitialize.Initialize(esriLicenseProductCode.esriLicenseProductCodeStandard)
            If esriStatus = esriLicenseStatus.esriLicenseAlreadyInitialized Or esriStatus = esriLicenseStatus.esriLicenseAvailable Then
                Exit Try
            End If
            esriStatus = m_pAoInitialize.Initialize(esriLicenseProductCode.esriLicenseProductCodeEngine)
            If esriStatus = esriLicenseStatus.esriLicenseAlreadyInitialized Or esriStatus = esriLicenseStatus.esriLicenseAvailable Then
                Exit Try
            End If
            ' This Throw is raised inside the Try, so the Catch below replaces it with an
            ' ArgumentException carrying the same text. Callers see the same exception type
            ' whether every level was refused or a call threw, and esriStatus holds the last
            ' status reached.
            Throw New System.ArgumentException("Failed to initialize ArcObjects.  Check license authorization.  esriStatus =" + esriStatus.ToString)
        Catch ex As Exception
            Throw (New System.ArgumentException("Failed to initialize ArcObjects.  Check license authorization.  esriStatus =" + esriStatus.ToString))
        End Try

        ' The extension is requested only when the caller opts in, and only after some product
        ' license succeeded, because every failure path above has already thrown.
        If bInitBAExt Then esriStatus = m_pAoInitialize.CheckOutExtension(esriLicenseExtensionCode.esriLicenseExtensionCodeBusiness)

    End Sub
End Module
