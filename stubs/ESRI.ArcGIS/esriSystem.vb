' Stand-in for ArcObjects' runtime binding and licensing. There is no licence manager here, so
' every product and extension is refused.
Namespace ESRI.ArcGIS
    Public Enum ProductCode
        Desktop
    End Enum

    Public NotInheritable Class RuntimeManager
        ' The stand-in is the runtime, so binding to it succeeds.
        Public Shared Function Bind(product As ProductCode) As Boolean
            ' The product is ignored here, whereas ArcObjects' Bind returns False when that
            ' product isn't installed.
            Return True
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Enum esriLicenseStatus
        esriLicenseAvailable
        esriLicenseNotLicensed
        esriLicenseAlreadyInitialized
    End Enum

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeAdvanced
        esriLicenseProductCodeBasic
        esriLicenseProductCodeStandard
        esriLicenseProductCodeEngine
    End Enum

    Public Enum esriLicenseExtensionCode
        esriLicenseExtensionCodeBusiness
    End Enum

    Public Interface IAoInitialize
        Function Initialize(product As esriLicenseProductCode) As esriLicenseStatus
        Function CheckOutExtension(extension As esriLicenseExtensionCode) As esriLicenseStatus
    End Interface

    Public Class AoInitialize
        Implements IAoInitialize

        Public Function Initialize(product As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function

        Public Function CheckOutExtension(extension As esriLicenseExtensionCode) As esriLicenseStatus Implements IAoInitialize.CheckOutExtension
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
    End Class
End Namespace
