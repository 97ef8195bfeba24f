' Assembles environment stamps step by step through chained With calls, and Build turns the result
' into an immutable stamp. A builder comes only from Create, which starts every field at zero, or
' from FromStamp, which copies an existing stamp so a caller can change one counter and keep the
' rest. Each With method overwrites one field on this same builder and returns it. The builder is
' therefore mutable, and Build can run repeatedly, each time yielding a new stamp from the current
' values.
Imports System

Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationEnvironmentStampBuilder
        Private _themeRevision As Integer = 0
        Private _dpiRevision As Integer = 0
        Private _densityRevision As Integer = 0
        Private _fontRevision As Integer = 0
        Private _localizationRevision As Integer = 0
        Private _rtlRevision As Integer = 0
        Private _itemCollectionRevision As Integer = 0
        Private _controlSizeRevision As Integer = 0
        Private _viewportExtentPx As Single = 0F

        ''' <summary>
        ''' The constructor is private so that callers go through Create or FromStamp.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIOVirtualizationEnvironmentStampBuilder
            Return New DRAVOLIOVirtualizationEnvironmentStampBuilder()
        End Function

        Friend Shared Function FromStamp(stamp As DRAVOLIOVirtualizationEnvironmentStamp) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            Dim builder = Create()
            ' A Nothing stamp is treated as Empty, so the builder starts from all zeros and a zero
            ' extent, just as with Create.
            Dim currentStamp = If(stamp, DRAVOLIOVirtualizationEnvironmentStamp.Empty)
            builder._themeRevision = currentStamp.ThemeRevision
            builder._dpiRevision = currentStamp.DpiRevision
            builder._densityRevision = currentStamp.DensityRevision
            builder._fontRevision = currentStamp.FontRevision
            builder._localizationRevision = currentStamp.LocalizationRevision
            builder._rtlRevision = currentStamp.RtlRevision
            builder._itemCollectionRevision = currentStamp.ItemCollectionRevision
            builder._controlSizeRevision = currentStamp.ControlSizeRevision
            builder._viewportExtentPx = currentStamp.ViewportExtentPx
            Return builder
        End Function

        Friend Function WithThemeRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            ' Negative input is clamped at zero here and again in the stamp constructor, so
            ' WithThemeRevision(-3) stores 0.
            _themeRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithDpiRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            _dpiRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithDensityRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            _densityRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithFontRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            _fontRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithLocalizationRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            _localizationRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithRtlRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            _rtlRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithItemCollectionRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            _itemCollectionRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithControlSizeRevision(value As Integer) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            _controlSizeRevision = Math.Max(0, value)
            Return Me
        End Function

        Friend Function WithViewportExtentPx(value As Single) As DRAVOLIOVirtualizationEnvironmentStampBuilder
            ' The extent passes through the same numeric guard as in the stamp constructor, so
            ' values set here and values copied by FromStamp are normalized the same way.
            _viewportExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(value)
            Return Me
        End Function

        ''' <summary>
        ''' Build does not reset the builder. Bump a counter and call Build again to get a successor
        ''' stamp that the coordinator will see as changed.
        ''' </summary>
        Friend Function Build() As DRAVOLIOVirtualizationEnvironmentStamp
            Return New DRAVOLIOVirtualizationEnvironmentStamp(
                _themeRevision,
                _dpiRevision,
                _densityRevision,
                _fontRevision,
                _localizationRevision,
                _rtlRevision,
                _itemCollectionRevision,
                _controlSizeRevision,
                _viewportExtentPx)
        End Function
    End Class
End Namespace
