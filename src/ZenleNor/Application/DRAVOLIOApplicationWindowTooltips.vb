' Gives the application a registration surface for tooltip targets on top of a single
' DRAVOLIOTooltips instance. Each Register overload validates its arguments, asks that instance to
' add a rectangle-based or control-based target, and wraps the result in a
' DRAVOLIOApplicationTooltipTarget handle whose Dispose or Remove unregisters it. Surface material
' reads and writes pass straight through to the same instance.
Imports ZenleNor.Controls
Imports ZenleNor.Host

Namespace ZenleNor.Application

    ''' <summary>
    ''' Application-level compatibility facade for host/window tooltip targets.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowTooltips

        Private ReadOnly _tooltips As DRAVOLIOTooltips

        Friend Sub New(tooltips As DRAVOLIOTooltips)
            If tooltips Is Nothing Then Throw New ArgumentNullException(NameOf(tooltips))
            _tooltips = tooltips
        End Sub

        Public Property SurfaceMaterial As String
            Get
                Return _tooltips.SurfaceMaterial
            End Get
            Set(value As String)
                _tooltips.SurfaceMaterial = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the same instance, so the material can be set inline while chaining calls.
        ''' </summary>
        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindowTooltips
            SurfaceMaterial = materialKey
            Return Me
        End Function

        Friend Function Register(rectProvider As Func(Of SkiaSharp.SKRect), text As String) As DRAVOLIOApplicationTooltipTarget
            ' Blank or whitespace text is rejected here; the text is then captured in a lambda so
            ' that both overloads share the provider path.
            If String.IsNullOrWhiteSpace(text) Then Throw New ArgumentException("Tooltip text cannot be empty.", NameOf(text))
            Return Register(rectProvider, Function() text)
        End Function

        ''' <summary>
        ''' Both providers must be non-null; the returned handle wraps whatever target AddTarget
        ''' produces.
        ''' </summary>
        Friend Function Register(rectProvider As Func(Of SkiaSharp.SKRect), textProvider As Func(Of String)) As DRAVOLIOApplicationTooltipTarget
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))
            If textProvider Is Nothing Then Throw New ArgumentNullException(NameOf(textProvider))

            Dim target As DRAVOLIOTooltipTarget = _tooltips.AddTarget(rectProvider, textProvider)
            Return New DRAVOLIOApplicationTooltipTarget(target)
        End Function

        Public Function Register(control As DRAVOLIOControlBase) As DRAVOLIOApplicationTooltipTarget
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

            Dim target As DRAVOLIOTooltipTarget = _tooltips.AddControlTarget(control)
            Return New DRAVOLIOApplicationTooltipTarget(target)
        End Function

        Friend Function Register(control As DRAVOLIOControlBase, rectProvider As Func(Of SkiaSharp.SKRect)) As DRAVOLIOApplicationTooltipTarget
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If rectProvider Is Nothing Then Throw New ArgumentNullException(NameOf(rectProvider))

            Dim target As DRAVOLIOTooltipTarget = _tooltips.AddControlTarget(control, rectProvider)
            Return New DRAVOLIOApplicationTooltipTarget(target)
        End Function

        Public Sub Remove(target As DRAVOLIOApplicationTooltipTarget)
            ' A null handle is ignored, and removing a handle that was already removed does
            ' nothing, because the handle guards itself.
            If target Is Nothing Then Return
            target.Remove()
        End Sub

        Public Sub Clear()
            ' Clears the targets on the tooltips object directly. Handles returned earlier are not
            ' marked disposed, so their IsRegistered still reads True.
            _tooltips.ClearTargets()
        End Sub

        ''' <summary>
        ''' Marked Obsolete with the error flag set, so any code that references this property fails
        ''' to compile.
        ''' </summary>
        <Obsolete("AdvancedTooltips is an internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.Tooltips.Register/Remove/Clear for new SDK code.", True)>
        Friend ReadOnly Property AdvancedTooltips As DRAVOLIOTooltips
            Get
                Return _tooltips
            End Get
        End Property

    End Class

End Namespace
