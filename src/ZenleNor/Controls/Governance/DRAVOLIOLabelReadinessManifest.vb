Imports ZenleNor.Controls.Governance

Namespace ZenleNor.Controls.Governance

    ''' <summary>
    ''' Ozet      : Internal Label readiness kosullarini tasir.
    ''' Ic Mantik : Label governance testi bu manifest sayesinde typography, theme role, wrapping, RTL
    '''             ve public API yuzey tutarliligini kontrol eder.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLabelReadinessManifest

#Region "State"

        ''' <summary>
        ''' Label typography kontrati hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasTypographyPolicy As Boolean

        ''' <summary>
        ''' Theme text role renk route'u hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasThemeTextRoleRoute As Boolean

        ''' <summary>
        ''' Merkezi wrapping ve ellipsis kontrati hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasWrappedTextPolicy As Boolean

        ''' <summary>
        ''' RTL/LTR alignment kontrati hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasRtlAlignmentPolicy As Boolean

        ''' <summary>
        ''' Label renderer icinde ad-hoc text measurement kalmamis mi bilgisini tutar.
        ''' </summary>
        Private _HasNoAdHocTextMeasurement As Boolean

        ''' <summary>
        ''' Low-level metin, cizim veya backend nesneleri public API'ye sizmamis mi bilgisini tutar.
        ''' </summary>
        Private _HasNoPublicApiLeak As Boolean

#End Region

#Region "Lifetime"

        ''' <summary>
        ''' Ozet      : Label readiness manifest olusturur.
        ''' Ic Mantik : Her deger, readiness durum makinesinin girdisidir.
        ''' </summary>
        ''' <param name="hasTypographyPolicy">Typography policy hazirsa True.</param>
        ''' <param name="hasThemeTextRoleRoute">Theme text role route hazirsa True.</param>
        ''' <param name="hasWrappedTextPolicy">Wrapped text policy hazirsa True.</param>
        ''' <param name="hasRtlAlignmentPolicy">RTL alignment policy hazirsa True.</param>
        ''' <param name="hasNoAdHocTextMeasurement">Ad-hoc text measurement kalmadiysa True.</param>
        ''' <param name="hasNoPublicApiLeak">Public API leak yoksa True.</param>
        Friend Sub New(hasTypographyPolicy As Boolean,
                       hasThemeTextRoleRoute As Boolean,
                       hasWrappedTextPolicy As Boolean,
                       hasRtlAlignmentPolicy As Boolean,
                       hasNoAdHocTextMeasurement As Boolean,
                       hasNoPublicApiLeak As Boolean)
            ' The six flags are stored unchanged and never checked against each other. They are
            ' private and exposed only through read-only properties, so a manifest cannot change
            ' after construction.
            _HasTypographyPolicy = hasTypographyPolicy
            _HasThemeTextRoleRoute = hasThemeTextRoleRoute
            _HasWrappedTextPolicy = hasWrappedTextPolicy
            _HasRtlAlignmentPolicy = hasRtlAlignmentPolicy
            _HasNoAdHocTextMeasurement = hasNoAdHocTextMeasurement
            _HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        ''' <summary>
        ''' Ozet      : Mevcut Label implementasyonunun beklenen readiness kosullarini returns eder.
        ''' Ic Mantik : Bu factory runtime'da ready sonucu basmak icin degil, governance testinin
        '''             beklenen DRAVOLIO kontratini acik yazmasi icin kullanilir.
        ''' </summary>
        ''' <returns>Current Label readiness manifestini returns eder.</returns>
        Friend Shared Function CreateCurrent() As DRAVOLIOLabelReadinessManifest
            ' Every argument is True, so a manifest from this factory always has Status Ready and
            ' IsReady True.
            Return New DRAVOLIOLabelReadinessManifest(True, True, True, True, True, True)
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Ozet      : Typography policy hazir mi bilgisini returns eder.
        ''' Ic Mantik : Label metin stili, schema ve pixel fallback bu policy uzerinden yurumelidir.
        ''' </summary>
        Friend ReadOnly Property HasTypographyPolicy As Boolean
            Get
                Return _HasTypographyPolicy
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Theme text role route hazir mi bilgisini returns eder.
        ''' Ic Mantik : Label rengi current theme text role havuzundan gelmelidir.
        ''' </summary>
        Friend ReadOnly Property HasThemeTextRoleRoute As Boolean
            Get
                Return _HasThemeTextRoleRoute
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Wrapped text policy hazir mi bilgisini returns eder.
        ''' Ic Mantik : Cok satirli etiketler DRAVOLIOTextCore merkezi wrap/ellipsis route'u ile satirlara ayrilir.
        ''' </summary>
        Friend ReadOnly Property HasWrappedTextPolicy As Boolean
            Get
                Return _HasWrappedTextPolicy
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : RTL alignment policy hazir mi bilgisini returns eder.
        ''' Ic Mantik : DRAVOLIO Label semantik Left/Right girdisini current text direction'a gore cozmelidir.
        ''' </summary>
        Friend ReadOnly Property HasRtlAlignmentPolicy As Boolean
            Get
                Return _HasRtlAlignmentPolicy
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Ad-hoc text measurement kalmadi mi bilgisini returns eder.
        ''' Ic Mantik : Label divider ve content halign icin kucuk text measurement fallback'i tutmaz.
        ''' </summary>
        Friend ReadOnly Property HasNoAdHocTextMeasurement As Boolean
            Get
                Return _HasNoAdHocTextMeasurement
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Public API leak yok mu bilgisini returns eder.
        ''' Ic Mantik : Low-level metin cizim, texture veya backend detaylari DRAVOLIOLabel public yuzeyine sizmamalidir.
        ''' </summary>
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean
            Get
                Return _HasNoPublicApiLeak
            End Get
        End Property

#End Region

#Region "Status"

        ''' <summary>
        ''' Ozet      : Label readiness durumunu returns eder.
        ''' Ic Mantik : Bu readiness duraginin Label governance testinde ready kabul edilmesi icin
        '''             typography, theme text role, wrapping, RTL alignment, ad-hoc measurement kaldirma
        '''             ve public API leak kapanisi birlikte dogrulanmalidir.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOLabelReadinessStatus
            Get
                ' The checks run in a fixed order and the first False flag decides the result.
                ' With both typography and RTL False, the status is
                ' BlockedByMissingTypographyPolicy, and the RTL gap is not reported until
                ' typography is True.
                If Not HasTypographyPolicy Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingTypographyPolicy
                End If

                If Not HasThemeTextRoleRoute Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingThemeTextRoleRoute
                End If

                If Not HasWrappedTextPolicy Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingWrappedTextPolicy
                End If

                If Not HasRtlAlignmentPolicy Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByMissingRtlAlignmentPolicy
                End If

                ' This flag and the next one are named for an absence. False means the ad-hoc
                ' measurement or the API leak is still present.
                If Not HasNoAdHocTextMeasurement Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByAdHocTextMeasurement
                End If

                If Not HasNoPublicApiLeak Then
                    Return DRAVOLIOLabelReadinessStatus.BlockedByPublicApiLeak
                End If

                ' Ready is reached only when all six flags are True.
                Return DRAVOLIOLabelReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Label readiness kosullarinin tamamlandigini belirtir.
        ''' Ic Mantik : Typography policy, theme text role route, wrapping, RTL alignment, ad-hoc measurement
        '''             kapanisi ve public API leak kontrolu gecilmedikce Label yalnizca partial/manual parity kabul edilir.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' IsReady is derived from Status only. A new flag has no effect on IsReady unless
                ' it also gets a check in Status.
                Return Status = DRAVOLIOLabelReadinessStatus.Ready
            End Get
        End Property

#End Region

    End Class

End Namespace
