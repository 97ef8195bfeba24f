' Gives SDK code register, remove and clear operations over a DRAVOLIOTooltips runtime that it
' receives but never disposes. Each Register call validates its arguments, adds a target to the
' runtime and wraps the result in a DRAVOLIOApplicationTooltipTarget handle. That handle's Remove
' or Dispose takes out its one tooltip.
Imports JalriRex.Controls
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.Application
    ''' <summary>
    ''' Unified tooltip access exposed as DRAVOLIOApplicationWindow.Tooltips.
    ''' It wraps the existing DRAVOLIOTooltips runtime and does not add app semantics.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowTooltips

        Private ReadOnly _tooltips As DRAVOLIOTooltips

        Friend Sub New(tooltips As DRAVOLIOTooltips)
            If tooltips Is Nothing Then Throw New ArgumentNullException(NameOf(tooltips))
            _tooltips = tooltips
        End Sub

        Public Function Register(rectProvider As Func(Of SKRect), text As String) As DRAVOLIOApplicationTooltipTarget
            ' The tooltip shows this string as passed. A Nothing text is not rejected, because the
            ' wrapping function handed to the other overload is never Nothing.
            Dim currentText = text
            Return Register(rectProvider, Function() currentText)
        End Function

        Public Function Register(rectProvider As Func(Of SKRect), textProvider As Func(Of String)) As DRAVOLIOApplicationTooltipTarget
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
            If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))

            Dim target = _tooltips.AddTarget(rectProvider, textProvider)
            Return New DRAVOLIOApplicationTooltipTarget(target)
        End Function

        Public Function Register(control As ControlsBase,
                                 rectProvider As Func(Of SKRect)) As DRAVOLIOApplicationTooltipTarget
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))

            Dim target = _tooltips.AddControlTarget(control, rectProvider)
            Return New DRAVOLIOApplicationTooltipTarget(target)
        End Function

        ''' <summary>
        ''' A Nothing handle is ignored. Removing the same handle again does nothing after the first
        ''' time, because the handle guards itself.
        ''' </summary>
        Public Sub Remove(target As DRAVOLIOApplicationTooltipTarget)
            If target Is Nothing Then Return
            target.Remove()
        End Sub

        Public Sub Clear()
            ' Removes targets in the runtime only. Handles returned earlier are not marked
            ' disposed, so their IsRegistered still reports True afterwards.
            _tooltips.ClearTargets()
        End Sub

        ''' <summary>
        ''' Returns the same runtime instance this wrapper uses, so targets added or cleared through
        ''' it are not tracked by any handle.
        ''' </summary>
        <Obsolete("AdvancedTooltips is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.Tooltips.Register/Remove/Clear for new SDK code.", False)>
        Friend ReadOnly Property AdvancedTooltips As DRAVOLIOTooltips
            Get
                Return _tooltips
            End Get
        End Property

    End Class
End Namespace
