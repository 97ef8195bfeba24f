Imports ZenleNor.Controls.Governance

Namespace ZenleNor.Controls.Governance

    ''' <summary>
    ''' Ozet      : Title Panel readiness kosullarini tasir.
    ''' Ic Mantik : Title panel yuzeyinin DRAVOLIO hizasina tasinmadan once kapatilmasi gereken
    '''             kontratlari degerlendirir. Bu manifest runtime davranis aktivasyonu
    '''             degildir; implementasyon sirasinda cikartilacak blocker riskini audit sonucuna
    '''             indirgemek icin reserve edilir.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTitleReadinessManifest

#Region "State"

        ''' <summary>
        ''' Title/subtitle typography policy hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasTitleTypographyPolicy As Boolean

        ''' <summary>
        ''' Separator policy hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasSeparatorPolicy As Boolean

        ''' <summary>
        ''' DRAVOLIOShapedText route'unun Title baslik cizimi icin hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasRtlShapedTextRoute As Boolean

        ''' <summary>
        ''' Theme primary/secondary title hiyerarsi route'unun hazir mi bilgisini tutar.
        ''' </summary>
        Private _HasThemeHierarchyRoute As Boolean

        ''' <summary>
        ''' Public API leak kapisi kapandi mi bilgisini tutar.
        ''' </summary>
        Private _HasNoPublicApiLeak As Boolean

#End Region

#Region "Lifetime"

        ''' <summary>
        ''' Ozet      : Title readiness manifest olusturur.
        ''' Ic Mantik : Her boolean implementasyonla kapatilmasi gereken tek bir kontrati temsil eder.
        ''' </summary>
        ''' <param name="hasTitleTypographyPolicy">Title typography policy hazirsa True.</param>
        ''' <param name="hasSeparatorPolicy">Separator policy hazirsa True.</param>
        ''' <param name="hasRtlShapedTextRoute">RTL shaped text route hazirsa True.</param>
        ''' <param name="hasThemeHierarchyRoute">Theme hierarchy route hazirsa True.</param>
        ''' <param name="hasNoPublicApiLeak">Public API leak yoksa True.</param>
        Friend Sub New(hasTitleTypographyPolicy As Boolean,
                       hasSeparatorPolicy As Boolean,
                       hasRtlShapedTextRoute As Boolean,
                       hasThemeHierarchyRoute As Boolean,
                       hasNoPublicApiLeak As Boolean)
            ' The five flags are stored unchanged and are read-only afterwards.
            _HasTitleTypographyPolicy = hasTitleTypographyPolicy
            _HasSeparatorPolicy = hasSeparatorPolicy
            _HasRtlShapedTextRoute = hasRtlShapedTextRoute
            _HasThemeHierarchyRoute = hasThemeHierarchyRoute
            _HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        ''' <summary>
        ''' Ozet      : Mevcut Title Panel implementasyonunun beklenen readiness kosullarini returns eder.
        ''' Ic Mantik : Title policy, separator, RTL text route, theme hierarchy ve public API leak
        '''             kapilarinin tamami hazir olarak bildirilir.
        ''' </summary>
        ''' <returns>Current Title readiness manifestini returns eder.</returns>
        Friend Shared Function CreateCurrent() As DRAVOLIOTitleReadinessManifest
            ' All five flags are True, so a manifest from this factory always reports Ready.
            Return New DRAVOLIOTitleReadinessManifest(True, True, True, True, True)
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Ozet      : Title typography policy hazir mi bilgisini returns eder.
        ''' Ic Mantik : Title/subtitle font size, semibold request ve unsupported font fallback
        '''             davranisi tek policy altinda takip edilmelidir.
        ''' </summary>
        Friend ReadOnly Property HasTitleTypographyPolicy As Boolean
            Get
                Return _HasTitleTypographyPolicy
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Separator policy hazir mi bilgisini returns eder.
        ''' Ic Mantik : Border/line yerlesimi DRAVOLIO theme contract'i uzerinden cizilmelidir.
        ''' </summary>
        Friend ReadOnly Property HasSeparatorPolicy As Boolean
            Get
                Return _HasSeparatorPolicy
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : RTL shaped text route hazir mi bilgisini returns eder.
        ''' Ic Mantik : Title baslik ve subtitle cizimi RTL metinleri parcalamadan DRAVOLIOShapedText
        '''             uzerinden yapilmalidir.
        ''' </summary>
        Friend ReadOnly Property HasRtlShapedTextRoute As Boolean
            Get
                Return _HasRtlShapedTextRoute
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Theme hierarchy route hazir mi bilgisini returns eder.
        ''' Ic Mantik : Title primary ve secondary renkleri JalriRexContext text color contract'i
        '''             uzerinden cozulmelidir.
        ''' </summary>
        Friend ReadOnly Property HasThemeHierarchyRoute As Boolean
            Get
                Return _HasThemeHierarchyRoute
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Public API leak yok mu bilgisini returns eder.
        ''' Ic Mantik : Internal render detaylari public API'ye sizmamalidir.
        ''' </summary>
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean
            Get
                Return _HasNoPublicApiLeak
            End Get
        End Property

#End Region

#Region "Status"

        ''' <summary>
        ''' Ozet      : Title readiness durumunu returns eder.
        ''' Ic Mantik : Typography, separator, RTL shaped text, theme hierarchy ve public API leak
        '''             kontratlari sirayla kontrol edilir; ilk eksik kontrat blocker olarak doner. Tum
        '''             readiness flag'leri kapaninca Title ready olur.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOTitleReadinessStatus
            Get
                ' The first False flag in this order is the only blocker reported. With separator
                ' and theme hierarchy both False, the result is BlockedByMissingSeparatorPolicy.
                If Not HasTitleTypographyPolicy Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingTitleTypographyPolicy
                End If

                If Not HasSeparatorPolicy Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingSeparatorPolicy
                End If

                If Not HasRtlShapedTextRoute Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingRtlShapedTextRoute
                End If

                If Not HasThemeHierarchyRoute Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByMissingThemeHierarchyRoute
                End If

                ' This flag is named for an absence, so False means internal render details still
                ' reach the public API.
                If Not HasNoPublicApiLeak Then
                    Return DRAVOLIOTitleReadinessStatus.BlockedByPublicApiLeak
                End If

                ' Ready is returned only when all five flags are True.
                Return DRAVOLIOTitleReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Title readiness kosullarinin tamamlandigini belirtir.
        ''' Ic Mantik : Implementasyon tamamlanmadan Title icin native/manual parity disinda final DRAVOLIO
        '''             kalitesi kabul edilmez.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' IsReady depends only on Status. A new flag needs its own check in Status before
                ' it can block IsReady.
                Return Status = DRAVOLIOTitleReadinessStatus.Ready
            End Get
        End Property

#End Region

    End Class

End Namespace
