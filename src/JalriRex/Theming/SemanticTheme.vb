Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace JalriRex.Theming
    ''' <summary>
    ''' Immutable set of four surface levels, three border weights and two metallic tones. Each
    ''' colour is checked before any field is set, so a failing argument throws and no partly filled
    ''' instance exists.
    ''' </summary>
    Public NotInheritable Class NeutralTheme
        Implements INeutralTheme

        ''' <summary>
        ''' Nothing here compares the four surface levels, so any ordering between them is left to
        ''' the caller.
        ''' </summary>
        Private ReadOnly _surface0 As SKColor
        Private ReadOnly _surface1 As SKColor
        Private ReadOnly _surface2 As SKColor
        Private ReadOnly _surface3 As SKColor
        ''' <summary>
        ''' The three border weights are checked one by one and never against each other, so
        ''' identical values for all three are accepted.
        ''' </summary>
        Private ReadOnly _borderSubtle As SKColor
        Private ReadOnly _borderDefault As SKColor
        Private ReadOnly _borderStrong As SKColor
        ''' <summary>
        ''' The metallic tones pass through the same non-empty check as every other colour in this
        ''' class.
        ''' </summary>
        Private ReadOnly _metallicSoft As SKColor
        Private ReadOnly _metallicEdge As SKColor

        ''' <summary>
        ''' SKColor is a structure, so each argument arrives as its own copy, and the value checked
        ''' is the value stored.
        ''' </summary>
        Public Sub New(
            surface0 As SKColor,
            surface1 As SKColor,
            surface2 As SKColor,
            surface3 As SKColor,
            borderSubtle As SKColor,
            borderDefault As SKColor,
            borderStrong As SKColor,
            metallicSoft As SKColor,
            metallicEdge As SKColor
        )
            ' Checks run in parameter order, so when several colours are bad the exception names
            ' the first one.
            ValidateRequiredColor(surface0, NameOf(surface0))
            ' Each call either returns normally or throws ArgumentException, and none of them
            ' alters its argument.
            ValidateRequiredColor(surface1, NameOf(surface1))
            ValidateRequiredColor(surface2, NameOf(surface2))
            ValidateRequiredColor(surface3, NameOf(surface3))
            ValidateRequiredColor(borderSubtle, NameOf(borderSubtle))
            ValidateRequiredColor(borderDefault, NameOf(borderDefault))
            ValidateRequiredColor(borderStrong, NameOf(borderStrong))
            ValidateRequiredColor(metallicSoft, NameOf(metallicSoft))
            ValidateRequiredColor(metallicEdge, NameOf(metallicEdge))

            ' These assignments run only after all nine checks have passed, and they are the only
            ' writes to these ReadOnly fields.
            _surface0 = surface0
            _surface1 = surface1
            _surface2 = surface2
            _surface3 = surface3
            _borderSubtle = borderSubtle
            _borderDefault = borderDefault
            _borderStrong = borderStrong
            _metallicSoft = metallicSoft
            _metallicEdge = metallicEdge
        End Sub

        ''' <summary>
        ''' SKColor is a value type, so the caller receives a copy and cannot change the stored
        ''' colour through it.
        ''' </summary>
        Public ReadOnly Property Surface0 As SKColor Implements INeutralTheme.Surface0
            Get
                Return _surface0
            End Get
        End Property

        Public ReadOnly Property Surface1 As SKColor Implements INeutralTheme.Surface1
            Get
                Return _surface1
            End Get
        End Property

        Public ReadOnly Property Surface2 As SKColor Implements INeutralTheme.Surface2
            Get
                Return _surface2
            End Get
        End Property

        Public ReadOnly Property Surface3 As SKColor Implements INeutralTheme.Surface3
            Get
                Return _surface3
            End Get
        End Property

        ''' <summary>
        ''' All three border properties return their own field, so BorderDefault is never derived
        ''' from BorderSubtle or BorderStrong.
        ''' </summary>
        Public ReadOnly Property BorderSubtle As SKColor Implements INeutralTheme.BorderSubtle
            Get
                Return _borderSubtle
            End Get
        End Property

        Public ReadOnly Property BorderDefault As SKColor Implements INeutralTheme.BorderDefault
            Get
                Return _borderDefault
            End Get
        End Property

        Public ReadOnly Property BorderStrong As SKColor Implements INeutralTheme.BorderStrong
            Get
                Return _borderStrong
            End Get
        End Property

        Public ReadOnly Property MetallicSoft As SKColor Implements INeutralTheme.MetallicSoft
            Get
                Return _metallicSoft
            End Get
        End Property

        Public ReadOnly Property MetallicEdge As SKColor Implements INeutralTheme.MetallicEdge
            Get
                Return _metallicEdge
            End Get
        End Property

        ''' <summary>
        ''' Rejects only the all-zero colour (alpha, red, green and blue all 0), which is the value
        ''' of an unassigned SKColor. A fully transparent colour with any nonzero channel, such as
        ''' alpha 0 with red 255, passes. Each colour set here carries its own copy of this rule.
        ''' </summary>
        Private Shared Sub ValidateRequiredColor(color As SKColor, paramName As String)
            ' Each channel is a byte, so this condition holds for just one combination. Opaque
            ' black (alpha 255, RGB 0) passes because Alpha is 255, and alpha 0 with blue 1 also
            ' passes.
            If color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0 Then
                ' In SKColor, "empty" and "fully transparent black" are the same value, and
                ' paramName sets the exception's ParamName to the argument that failed.
                Throw New ArgumentException("Color cannot be empty or fully transparent black.", paramName)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Status, state and accent colours, stored once and exposed read-only.
    ''' </summary>
    Public NotInheritable Class SemanticTheme
        Implements ISemanticTheme

        ''' <summary>
        ''' The constructor requires all nine of these colours to be non-empty before any of them is
        ''' stored.
        ''' </summary>
        Private ReadOnly _success As SKColor
        Private ReadOnly _warning As SKColor
        Private ReadOnly _danger As SKColor
        Private ReadOnly _info As SKColor
        Private ReadOnly _muted As SKColor
        Private ReadOnly _disabled As SKColor
        Private ReadOnly _focusStrong As SKColor
        Private ReadOnly _selectionSoft As SKColor
        Private ReadOnly _navigationAccent As SKColor

        ''' <summary>
        ''' The parameter order differs from the field order: navigationAccent is seventh, ahead of
        ''' focusStrong and selectionSoft. Positional callers must follow this signature, and a swap
        ''' of these three compiles without error.
        ''' </summary>
        Public Sub New(
        success As SKColor,
        warning As SKColor,
        danger As SKColor,
        info As SKColor,
        muted As SKColor,
        disabled As SKColor,
        navigationAccent As SKColor,
        focusStrong As SKColor,
        selectionSoft As SKColor
    )
            ' Checks follow parameter order, so an empty navigationAccent is reported ahead of an
            ' empty focusStrong.
            ValidateRequiredColor(success, NameOf(success))
            ValidateRequiredColor(warning, NameOf(warning))
            ValidateRequiredColor(danger, NameOf(danger))
            ValidateRequiredColor(info, NameOf(info))
            ValidateRequiredColor(muted, NameOf(muted))
            ValidateRequiredColor(disabled, NameOf(disabled))
            ValidateRequiredColor(navigationAccent, NameOf(navigationAccent))
            ValidateRequiredColor(focusStrong, NameOf(focusStrong))
            ValidateRequiredColor(selectionSoft, NameOf(selectionSoft))

            ' Values are matched by name, so the different order of fields and parameters cannot
            ' send a value to the wrong field.
            _success = success
            _warning = warning
            _danger = danger
            _info = info
            _muted = muted
            _disabled = disabled
            _focusStrong = focusStrong
            _navigationAccent = navigationAccent
            _selectionSoft = selectionSoft
        End Sub

        ''' <summary>
        ''' Although listed first here, this property returns the seventh constructor argument.
        ''' </summary>
        Public ReadOnly Property NavigationAccent As SKColor Implements ISemanticTheme.NavigationAccent
            Get
                Return _navigationAccent
            End Get
        End Property

        ''' <summary>
        ''' Success, Warning and Danger return the first three arguments as given, with no
        ''' distinctness or contrast between them enforced.
        ''' </summary>
        Public ReadOnly Property Success As SKColor Implements ISemanticTheme.Success
            Get
                Return _success
            End Get
        End Property

        Public ReadOnly Property Warning As SKColor Implements ISemanticTheme.Warning
            Get
                Return _warning
            End Get
        End Property

        Public ReadOnly Property Danger As SKColor Implements ISemanticTheme.Danger
            Get
                Return _danger
            End Get
        End Property

        Public ReadOnly Property Info As SKColor Implements ISemanticTheme.Info
            Get
                Return _info
            End Get
        End Property

        Public ReadOnly Property Muted As SKColor Implements ISemanticTheme.Muted
            Get
                Return _muted
            End Get
        End Property

        ''' <summary>
        ''' Disabled and Muted come from separate arguments, and passing the same colour for both is
        ''' accepted.
        ''' </summary>
        Public ReadOnly Property Disabled As SKColor Implements ISemanticTheme.Disabled
            Get
                Return _disabled
            End Get
        End Property

        ''' <summary>
        ''' FocusStrong returns the eighth constructor argument, and SelectionSoft returns the
        ''' ninth.
        ''' </summary>
        Public ReadOnly Property FocusStrong As SKColor Implements ISemanticTheme.FocusStrong
            Get
                Return _focusStrong
            End Get
        End Property

        Public ReadOnly Property SelectionSoft As SKColor Implements ISemanticTheme.SelectionSoft
            Get
                Return _selectionSoft
            End Get
        End Property

        ''' <summary>
        ''' Same rule as the neutral set: only the all-zero colour is refused, so translucent values
        ''' are accepted.
        ''' </summary>
        Private Shared Sub ValidateRequiredColor(color As SKColor, paramName As String)
            ' Out of the 2^32 possible byte combinations, only the single all-zero one is refused.
            If color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0 Then
                ' An ArgumentException is used because an SKColor structure can never be Nothing.
                Throw New ArgumentException("Color cannot be empty or fully transparent black.", paramName)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Top, middle and bottom surface stops plus wash, two borders, shadow and background tint.
    ''' Translucent values are allowed here, because only all-zero colours are refused.
    ''' </summary>
    Public NotInheritable Class AcrylicSurfaceTheme
        Implements IAcrylicSurfaceTheme

        ''' <summary>
        ''' Three surface stops are stored separately, and the class neither blends them nor checks
        ''' their order.
        ''' </summary>
        Private ReadOnly _surfaceTop As SKColor
        Private ReadOnly _surfaceMid As SKColor
        Private ReadOnly _surfaceBot As SKColor
        Private ReadOnly _materialWash As SKColor
        Private ReadOnly _borderOuter As SKColor
        Private ReadOnly _borderInner As SKColor
        ''' <summary>
        ''' A fully transparent black shadow is refused, while a nearly transparent one such as
        ''' alpha 1 with RGB 0 is accepted.
        ''' </summary>
        Private ReadOnly _shadowBase As SKColor
        Private ReadOnly _backgroundColdTint As SKColor

        ''' <summary>
        ''' Here the argument order matches the field order, unlike the SemanticTheme constructor.
        ''' </summary>
        Public Sub New(
            surfaceTop As SKColor,
            surfaceMid As SKColor,
            surfaceBot As SKColor,
            materialWash As SKColor,
            borderOuter As SKColor,
            borderInner As SKColor,
            shadowBase As SKColor,
            backgroundColdTint As SKColor
        )
            ' Every argument is validated before assignment, so an exception leaves nothing
            ' stored.
            ValidateRequiredColor(surfaceTop, NameOf(surfaceTop))
            ' The first failing check ends construction, so the colours after it are never
            ' examined.
            ValidateRequiredColor(surfaceMid, NameOf(surfaceMid))
            ValidateRequiredColor(surfaceBot, NameOf(surfaceBot))
            ValidateRequiredColor(materialWash, NameOf(materialWash))
            ValidateRequiredColor(borderOuter, NameOf(borderOuter))
            ValidateRequiredColor(borderInner, NameOf(borderInner))
            ValidateRequiredColor(shadowBase, NameOf(shadowBase))
            ValidateRequiredColor(backgroundColdTint, NameOf(backgroundColdTint))

            ' Reached only when all eight colours have passed, and these are the only writes to
            ' the ReadOnly fields.
            _surfaceTop = surfaceTop
            _surfaceMid = surfaceMid
            _surfaceBot = surfaceBot
            _materialWash = materialWash
            _borderOuter = borderOuter
            _borderInner = borderInner
            _shadowBase = shadowBase
            _backgroundColdTint = backgroundColdTint
        End Sub

        ''' <summary>
        ''' Like every getter in this file, this returns a copy of the stored structure value.
        ''' </summary>
        Public ReadOnly Property SurfaceTop As SKColor Implements IAcrylicSurfaceTheme.SurfaceTop
            Get
                Return _surfaceTop
            End Get
        End Property

        Public ReadOnly Property SurfaceMid As SKColor Implements IAcrylicSurfaceTheme.SurfaceMid
            Get
                Return _surfaceMid
            End Get
        End Property

        Public ReadOnly Property SurfaceBot As SKColor Implements IAcrylicSurfaceTheme.SurfaceBot
            Get
                Return _surfaceBot
            End Get
        End Property

        ''' <summary>
        ''' MaterialWash and BackgroundColdTint are stored and returned unchanged, with no mixing
        ''' against the surface stops.
        ''' </summary>
        Public ReadOnly Property MaterialWash As SKColor Implements IAcrylicSurfaceTheme.MaterialWash
            Get
                Return _materialWash
            End Get
        End Property

        Public ReadOnly Property BorderOuter As SKColor Implements IAcrylicSurfaceTheme.BorderOuter
            Get
                Return _borderOuter
            End Get
        End Property

        Public ReadOnly Property BorderInner As SKColor Implements IAcrylicSurfaceTheme.BorderInner
            Get
                Return _borderInner
            End Get
        End Property

        Public ReadOnly Property ShadowBase As SKColor Implements IAcrylicSurfaceTheme.ShadowBase
            Get
                Return _shadowBase
            End Get
        End Property

        Public ReadOnly Property BackgroundColdTint As SKColor Implements IAcrylicSurfaceTheme.BackgroundColdTint
            Get
                Return _backgroundColdTint
            End Get
        End Property

        ''' <summary>
        ''' Identical to the other colour sets; changing the rule here does not change theirs.
        ''' </summary>
        Private Shared Sub ValidateRequiredColor(color As SKColor, paramName As String)
            ' For example, alpha 0 with RGB 0 throws for any of the eight parameters, while the
            ' same RGB with alpha 128 passes.
            If color.Alpha = 0 AndAlso color.Red = 0 AndAlso color.Green = 0 AndAlso color.Blue = 0 Then
                ' The parameter name passed in makes the exception point to the exact acrylic
                ' colour that failed.
                Throw New ArgumentException("Color cannot be empty or fully transparent black.", paramName)
            End If
        End Sub
    End Class

End Namespace
