' Groups seven reusable surface and chrome painters so that one owner creates them together and
' releases them together. The constructor builds every painter up front, and the read-only
' properties hand out those same instances. Dispose passes all seven through SafeDisposeObject, so
' a failure in one does not stop the rest from being released.
Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Owns the reusable visual-primitives painters. This holder only
    ''' centralizes their lifetime, so they are disposed together when their
    ''' host releases rendering resources.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualPrimitivesResources
        Implements IDisposable

        ''' <summary>
        ''' Set before any painter is disposed, so a repeated or re-entrant Dispose call returns at
        ''' once.
        ''' </summary>
        Private _disposed As Boolean

        Private ReadOnly _coolAcrylic As DRAVOLIOAcrylicEffectPainter
        Private ReadOnly _chip As DRAVOLIOSoftChipChromePainter
        Private ReadOnly _actionChrome As DRAVOLIOActionChromePainter
        Private ReadOnly _inputField As DRAVOLIOInputFieldChromePainter

        Private ReadOnly _elevatedFill As DRAVOLIOElevatedSurfaceFillPainter
        Private ReadOnly _cardFrame As DRAVOLIOPremiumCardFramePainter
        Private ReadOnly _crystalIce As DRAVOLIOCrystalIceSurfacePainter

        Friend ReadOnly Property CoolAcrylic As DRAVOLIOAcrylicEffectPainter
            Get
                Return _coolAcrylic
            End Get
        End Property

        Friend ReadOnly Property Chip As DRAVOLIOSoftChipChromePainter
            Get
                Return _chip
            End Get
        End Property

        Friend ReadOnly Property ActionChrome As DRAVOLIOActionChromePainter
            Get
                Return _actionChrome
            End Get
        End Property

        Friend ReadOnly Property InputField As DRAVOLIOInputFieldChromePainter
            Get
                Return _inputField
            End Get
        End Property

        Friend ReadOnly Property ElevatedFill As DRAVOLIOElevatedSurfaceFillPainter
            Get
                Return _elevatedFill
            End Get
        End Property

        Friend ReadOnly Property CardFrame As DRAVOLIOPremiumCardFramePainter
            Get
                Return _cardFrame
            End Get
        End Property

        Friend ReadOnly Property CrystalIce As DRAVOLIOCrystalIceSurfacePainter
            Get
                Return _crystalIce
            End Get
        End Property

        ''' <summary>
        ''' Every painter is created here, so the properties never return Nothing.
        ''' </summary>
        Friend Sub New()
            _coolAcrylic = New DRAVOLIOAcrylicEffectPainter()
            _chip = New DRAVOLIOSoftChipChromePainter()
            _actionChrome = New DRAVOLIOActionChromePainter()
            _inputField = New DRAVOLIOInputFieldChromePainter()
            _elevatedFill = New DRAVOLIOElevatedSurfaceFillPainter()
            _cardFrame = New DRAVOLIOPremiumCardFramePainter()
            _crystalIce = New DRAVOLIOCrystalIceSurfacePainter()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' The painters are released in the same order they were created.
            SafeDisposeObject(_coolAcrylic)
            SafeDisposeObject(_chip)
            SafeDisposeObject(_actionChrome)
            SafeDisposeObject(_inputField)
            SafeDisposeObject(_elevatedFill)
            SafeDisposeObject(_cardFrame)
            SafeDisposeObject(_crystalIce)
        End Sub

        ''' <summary>
        ''' A Nothing argument is ignored. Any exception from Dispose is handed to
        ''' SwallowRenderFallback instead of propagating, so the outer Dispose keeps going through
        ''' the remaining painters.
        ''' </summary>
        Private Shared Sub SafeDisposeObject(obj As IDisposable)
            If obj Is Nothing Then Return
            Try
                obj.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, , NameOf(SafeDisposeObject))
            End Try
        End Sub
    End Class
End Namespace
