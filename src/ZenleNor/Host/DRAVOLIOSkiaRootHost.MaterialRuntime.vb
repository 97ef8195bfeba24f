' Holds the normalized application surface material key, "auto" by default, and opens a material
' scope for it; the render coordinator receives BeginApplicationSurfaceMaterialRuntimeScope as a
' callback.
Option Explicit On
Option Infer Off
Option Strict On

Namespace ZenleNor.Host
    Partial Friend NotInheritable Class DRAVOLIOSkiaRootHost

        Private _applicationSurfaceMaterialKeyCore As String = "auto"

        Friend Property ApplicationSurfaceMaterialKeyCore As String
            Get
                Return _applicationSurfaceMaterialKeyCore
            End Get
            Set(value As String)
                Dim normalizedKey As String = ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                ' The comparison uses the normalized value and ignores case, so a key that differs
                ' only in case changes nothing and triggers no repaint.
                If String.Equals(_applicationSurfaceMaterialKeyCore, normalizedKey, StringComparison.OrdinalIgnoreCase) Then Return
                _applicationSurfaceMaterialKeyCore = normalizedKey
                RequestInvalidate()
            End Set
        End Property

        Friend Function BeginApplicationSurfaceMaterialRuntimeScope() As IDisposable
            Return ZenleNor.Rendering.DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope(_applicationSurfaceMaterialKeyCore)
        End Function

    End Class
End Namespace
