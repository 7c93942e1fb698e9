' Stand-in for the maker's licence library (ObnorelPublic.XLicense), which no registry serves.
' Only the members that this project calls. A new Lic licenses nothing: no brands, no modules,
' branding off; nothing in the project turns them on.
Namespace ObnorelPublic
Public Class XLicense

    Public Class Enums
        Public Enum Modules
            ACS_Provisioning
        End Enum
    End Class

    Public Class Brand
        Public BrandID As Integer
        Public BrandName As String
        Public Enabled As Boolean
    End Class

    Public Class Lic
        Public Brands As New List(Of Brand)
        Public Modules As New List(Of Enums.Modules)
        Public enableBranding As Boolean
    End Class

    Public Shared Function ModuleIsenabled(license As Lic, [module] As Enums.Modules) As Boolean
        Return license.Modules.Contains([module])
    End Function
End Class
End Namespace
