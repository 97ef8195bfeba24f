Namespace ZenleNor.Layout
    ''' <summary>
    ''' محلل قيم التباعد (Spacing) - يحول DRAVOLIOLayoutSpacing enum إلى قيم DIP رقمية
    ''' يدعم: ResolveBase | Resolve | ResolveInset | ScaleLength | ScaleHeight | ScaleInset
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSpacingResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' ينتج المسافة الأساسية (Base Spacing) من المحدد - قبل حل Profile
        ''' </summary>
        Friend Shared Function ResolveBase(space As DRAVOLIOLayoutSpacing) As Single
            ' Undefined enum values become None and fall to Case Else, so they give 0.
            Select Case Normalize(space)
                Case DRAVOLIOLayoutSpacing.Tight
                    Return 4.0F
                Case DRAVOLIOLayoutSpacing.Small
                    Return 8.0F
                Case DRAVOLIOLayoutSpacing.Medium
                    Return 12.0F
                Case DRAVOLIOLayoutSpacing.Large
                    Return 16.0F
                Case DRAVOLIOLayoutSpacing.Spacious
                    Return 24.0F
                Case Else
                    Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' ينتج المسافة النهائية (ملي في الـ DIP) بعد حل Profile والدقة
        ''' </summary>
        Friend Shared Function Resolve(space As DRAVOLIOLayoutSpacing, profile As DRAVOLIOSizeProfile) As Single
            ' المسافة الأساسية × معامل الفراغ (GapScale) من Profile
            Return ResolveBase(space) * DRAVOLIOSizeProfile.Normalize(profile).GapScale
        End Function

        ''' <summary>
        ''' ينتج إدراج أساسي (Base Inset) من DRAVOLIOLayoutSpacing
        ''' </summary>
        Friend Shared Function ResolveInsetBase(space As DRAVOLIOLayoutSpacing) As DRAVOLIOLayoutInset
            ' No profile is applied here, so the result is the raw base step.
            Return New DRAVOLIOLayoutInset(ResolveBase(space))
        End Function

        ''' <summary>
        ''' ينتج إدراج (Inset) من Spacing مع تحجيم Profile
        ''' </summary>
        Friend Shared Function ResolveInset(space As DRAVOLIOLayoutSpacing, profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutInset
            Return New DRAVOLIOLayoutInset(Resolve(space, profile))
        End Function

        ''' <summary>
        ''' يحجم قيمة مسافة رقمية مع Profile Gap Scale
        ''' </summary>
        Friend Shared Function ScaleLength(value As Single, profile As DRAVOLIOSizeProfile) As Single
            ' Invalid or negative input is turned into 0 before scaling.
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).GapScale
        End Function

        ''' <summary>
        ''' يحجم قيمة عرضية مع Profile Width Scale
        ''' </summary>
        Friend Shared Function ScaleWidth(value As Single, profile As DRAVOLIOSizeProfile) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).WidthScale
        End Function

        ''' <summary>
        ''' يحجم قيمة ارتفاع مع Profile Height Scale
        ''' </summary>
        Friend Shared Function ScaleHeight(value As Single, profile As DRAVOLIOSizeProfile) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        End Function

        ''' <summary>
        ''' يحجم إدراج كامل مع Profile Gap Scale
        ''' </summary>
        Friend Shared Function ScaleInset(value As DRAVOLIOLayoutInset, profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutInset
            ' Only the gap scale is used for all four sides; the width and height scales do not
            ' apply to insets.
            Dim safeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Dim gapScale As Single = safeProfile.GapScale

            Return New DRAVOLIOLayoutInset(
                value.Left * gapScale,
                value.Top * gapScale,
                value.Right * gapScale,
                value.Bottom * gapScale)
        End Function

        ''' <summary>
        ''' يضمن أن DRAVOLIOLayoutSpacing ذو قيمة صالحة
        ''' </summary>
        Friend Shared Function Normalize(space As DRAVOLIOLayoutSpacing) As DRAVOLIOLayoutSpacing
            ' An integer cast to the enum that is not a declared member is returned as None, so
            ' ResolveBase gives 0 for it.
            If [Enum].IsDefined(GetType(DRAVOLIOLayoutSpacing), space) Then
                Return space
            End If

            Return DRAVOLIOLayoutSpacing.None
        End Function

    End Class

End Namespace
