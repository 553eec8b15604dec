' Exposes one constant version string directly and through a shared read-only property.
Imports Microsoft.VisualBasic

Public Class BuildInfo
    Public Const buildVersion As String = "v1.20"
    Public Shared ReadOnly Property SiteVersion() As String
        Get
            Return buildVersion
        End Get
    End Property
End Class
