Imports ZenleNor.Controls.Governance

Namespace ZenleNor.Controls.Governance

    ''' <summary>
    ''' Ozet      : DRAVOLIO validation message readiness kosullarini ve mevcut yuzey sonucunu tasir.
    ''' Ic Mantik : Validation Theming manifest'i tone ve DravolioIcon kaynagini acar; bu manifest ise
    '''             bunlarin CheckBox/Field-level message, general form message ve link spacing/icon/fade
    '''             yuzeylerinde ayni presentation policy ile birlestirilip birlestirilmedigini dogrular.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOValidationMessageReadinessManifest

#Region "State"

        ''' <summary>
        ''' Tek validation message onizleme policy'sinin olup olmadigini tutar.
        ''' </summary>
        Private _HasPresentationPolicy As Boolean

        ''' <summary>
        ''' Severity tone renklerinin semantic theme contract tarafindan kaynaklandigini tutar.
        ''' </summary>
        Private _HasOfficialSemanticToneRoute As Boolean

        ''' <summary>
        ''' Validation iconlarinin DravolioIcon standard render contract'indan kaynaklandigini tutar.
        ''' </summary>
        Private _HasOfficialDravolioIconRoute As Boolean

        ''' <summary>
        ''' Field-level ve general form validation mesajlarinin ayni message boundary'sini kullandigini
        ''' tutar.
        ''' </summary>
        Private _HasOfficialFormValidationBoundary As Boolean

        ''' <summary>
        ''' Validation severity ve tone dilinin tek contract etrafinda toplandigini tutar.
        ''' </summary>
        Private _HasNoDuplicateValidationVocabulary As Boolean

        ''' <summary>
        ''' DRAVOLIO validation hattinda native ErrorProvider tooltip route'unun kullanilmadigini tutar.
        ''' </summary>
        Private _HasNoNativeErrorProviderRoute As Boolean

        ''' <summary>
        ''' Validation message yuzeylerinin low-level paint/cache helper ve render detaylarini public
        ''' API'ye sizdirmadigini tutar.
        ''' </summary>
        Private _HasNoPublicApiLeak As Boolean

#End Region

#Region "Lifetime"

        ''' <summary>
        ''' Ozet      : Validation message readiness manifest olusturur.
        ''' Ic Mantik : Tum degerler false verilirse son readiness durumu ilk blocker status'ine kadar
        '''             uzanir; true verildiginde manifest bu subsystem icin ready sayilir.
        ''' </summary>
        ''' <param name="hasPresentationPolicy">Tek message presentation policy hazirsa True.</param>
        ''' <param name="hasOfficialSemanticToneRoute">Official semantic tone route hazirsa True.</param>
        ''' <param name="hasOfficialDravolioIconRoute">Official DravolioIcon route hazirsa True.</param>
        ''' <param name="hasOfficialFormValidationBoundary">Official field/general/link message boundary hazirsa True.</param>
        ''' <param name="hasNoDuplicateValidationVocabulary">Duplicate vocabulary yoksa True.</param>
        ''' <param name="hasNoNativeErrorProviderRoute">Native ErrorProvider route kaldirilmissa True.</param>
        ''' <param name="hasNoPublicApiLeak">Public API leak yoksa True.</param>
        Friend Sub New(hasPresentationPolicy As Boolean,
                       hasOfficialSemanticToneRoute As Boolean,
                       hasOfficialDravolioIconRoute As Boolean,
                       hasOfficialFormValidationBoundary As Boolean,
                       hasNoDuplicateValidationVocabulary As Boolean,
                       hasNoNativeErrorProviderRoute As Boolean,
                       hasNoPublicApiLeak As Boolean)
            ' The seven flags are stored as given, with no validation, and nothing can change them
            ' afterwards.
            _HasPresentationPolicy = hasPresentationPolicy
            _HasOfficialSemanticToneRoute = hasOfficialSemanticToneRoute
            _HasOfficialDravolioIconRoute = hasOfficialDravolioIconRoute
            _HasOfficialFormValidationBoundary = hasOfficialFormValidationBoundary
            _HasNoDuplicateValidationVocabulary = hasNoDuplicateValidationVocabulary
            _HasNoNativeErrorProviderRoute = hasNoNativeErrorProviderRoute
            _HasNoPublicApiLeak = hasNoPublicApiLeak
        End Sub

        ''' <summary>
        ''' Ozet      : Mevcut DRAVOLIO validation message implementasyonunun beklenen readiness kosullarini
        '''             returns eder.
        ''' Ic Mantik : Bu factory yeni bir davranis kapisi degil; mevcut Validation Theming ve
        '''             DravolioIcon contract'inin Form yuzeylerine incelemesini audit-safe sekilde acik yazar.
        ''' </summary>
        ''' <returns>Current Form validation message readiness manifestini returns eder.</returns>
        Friend Shared Function CreateCurrent() As DRAVOLIOValidationMessageReadinessManifest
            ' All seven flags are True, so a manifest from this factory always has Status Ready
            ' and IsReady True.
            Return New DRAVOLIOValidationMessageReadinessManifest(True,
                                                             True,
                                                             True,
                                                             True,
                                                             True,
                                                             True,
                                                             True)
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Ozet      : Validation message presentation policy hazir mi bilgisini returns eder.
        ''' Ic Mantik : Placement token, icon offset, severity stroke ve focus motion bir policy altinda
        '''             birlesmelidir.
        ''' </summary>
        Friend ReadOnly Property HasPresentationPolicy As Boolean
            Get
                Return _HasPresentationPolicy
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Official semantic tone route hazir mi bilgisini returns eder.
        ''' Ic Mantik : Error/Warning/Success/Info renkleri theme semantic contract'indan alinmalidir.
        ''' </summary>
        Friend ReadOnly Property HasOfficialSemanticToneRoute As Boolean
            Get
                Return _HasOfficialSemanticToneRoute
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Official DravolioIcon route hazir mi bilgisini returns eder.
        ''' Ic Mantik : Validation iconlari icon contract'i olan DravolioIcon standard ResolveIcon/DrawIcon
        '''             render hatti uzerinden cizilmelidir.
        ''' </summary>
        Friend ReadOnly Property HasOfficialDravolioIconRoute As Boolean
            Get
                Return _HasOfficialDravolioIconRoute
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Official field/general/link message boundary hazir mi bilgisini returns eder.
        ''' Ic Mantik : Checkbox link ve field validation mesajlari ayni spacing, placement ve fade
        '''             vocabulary'sini kullanmalidir.
        ''' </summary>
        Friend ReadOnly Property HasOfficialFormValidationBoundary As Boolean
            Get
                Return _HasOfficialFormValidationBoundary
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Duplicate validation vocabulary kalmadi mi bilgisini returns eder.
        ''' Ic Mantik : Shared severity enum'u tek dil olmali; Label/Form lokal success/warning/error
        '''             paketleri ready sayilmaz.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateValidationVocabulary As Boolean
            Get
                Return _HasNoDuplicateValidationVocabulary
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Native ErrorProvider route kaldirilmissa bilgisini returns eder.
        ''' Ic Mantik : DRAVOLIO Form validation hatti tek inline message presentation policy'sini kullanmalidir.
        ''' </summary>
        Friend ReadOnly Property HasNoNativeErrorProviderRoute As Boolean
            Get
                Return _HasNoNativeErrorProviderRoute
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Validation message public API leak olmadigini returns eder.
        ''' Ic Mantik : Low-level icon path/paint, snapshot ve internal render contract'lari
        '''             yalnizca koordinasyon kurallarini disariya acar.
        ''' </summary>
        Friend ReadOnly Property HasNoPublicApiLeak As Boolean
            Get
                Return _HasNoPublicApiLeak
            End Get
        End Property

#End Region

#Region "Status"

        ''' <summary>
        ''' Ozet      : Validation message readiness durumunu returns eder.
        ''' Ic Mantik : Bu readiness duraginin ready sayilmasi icin policy, semantic tone, DravolioIcon,
        '''             field/general/link boundary, vocabulary ownership, native ErrorProvider kaldirma ve
        '''             public API contract'inin birlikte saglanmasi gerekir.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOValidationMessageReadinessStatus
            Get
                ' Only the first False flag in this fixed order is reported. With every flag
                ' False, the status is BlockedByMissingPresentationPolicy. Later gaps such as the
                ' ErrorProvider route only show once every earlier flag is True.
                If Not HasPresentationPolicy Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingPresentationPolicy
                End If

                If Not HasOfficialSemanticToneRoute Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingSemanticToneRoute
                End If

                If Not HasOfficialDravolioIconRoute Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingDravolioIconRoute
                End If

                If Not HasOfficialFormValidationBoundary Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByMissingFormValidationBoundary
                End If

                ' The last three flags are named for an absence. False means duplicate vocabulary,
                ' the native ErrorProvider route or an API leak is still present.
                If Not HasNoDuplicateValidationVocabulary Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByDuplicateValidationVocabulary
                End If

                If Not HasNoNativeErrorProviderRoute Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByNativeErrorProviderRoute
                End If

                If Not HasNoPublicApiLeak Then
                    Return DRAVOLIOValidationMessageReadinessStatus.BlockedByPublicApiLeak
                End If

                ' Ready requires all seven flags to be True. A single False flag always returns
                ' one of the blocked values above.
                Return DRAVOLIOValidationMessageReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Ozet      : Validation message readiness kosullarinin tamamlandigini belirtir.
        ''' Ic Mantik : Tum contract'lar saglanmadikca Form validation message hattini nihai DRAVOLIO
        '''             kalitesinde production-ready kabul etmek yapilmamalidir.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' IsReady follows Status alone. A flag added to the state has no effect here until
                ' Status checks it.
                Return Status = DRAVOLIOValidationMessageReadinessStatus.Ready
            End Get
        End Property

#End Region

    End Class

End Namespace
