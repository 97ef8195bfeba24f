' Tracks the one drop-down float that is currently open and the owner that opened it. ShowOwned
' closes whatever is open and asks the show delegate for a new float. It then records the owner
' object, its string key, the content and the returned handle. CloseAny and CloseIfOwnedBy clear
' that record and close the float through the is-open and close delegates. These delegates either
' wrap a float runtime or are passed in directly, so callers can substitute their own behaviour.
Imports System.Globalization
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Values
Imports JalriRex.FloatRuntime

Namespace JalriRex.Components.ListPopup
    Friend NotInheritable Class DropDownService
        Private ReadOnly _hasOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean)
        Private ReadOnly _closeOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean)
        Private ReadOnly _showFloat As Func(Of String, IMASFloatContent, SKRect, DRAVOLIOFloatHandle)

        ''' <summary>
        ''' The owner is compared by reference, while _ownerKey is the string form sent with each
        ''' show request.
        ''' </summary>
        Private _owner As Object = Nothing
        Private _ownerKey As String = String.Empty
        Private _content As IMASFloatContent = Nothing
        Private _handle As DRAVOLIOFloatHandle = Nothing
        ''' <summary>
        ''' Set while CloseAny is closing a float, so a re-entrant call made during the close
        ''' returns at once.
        ''' </summary>
        Private _closing As Boolean = False

        Public Sub New(runtime As DRAVOLIOFloatRuntime, Optional floatKey As String = "DRAVOLIO.DropDownMenu")
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If String.IsNullOrWhiteSpace(floatKey) Then floatKey = "DRAVOLIO.DropDownMenu"

            ' An exception from IsOpen counts as not open, which makes CloseAny skip the close.
            _hasOwnedFloat = Function(h) As Boolean
                                 If h Is Nothing Then Return False
                                 Try
                                     Return runtime.IsOpen(h)
                                 Catch
                                     Return False
                                 End Try
                             End Function

            ' Close failures go to the exception silencer and come back as False instead of
            ' propagating.
            _closeOwnedFloat = Function(h) As Boolean
                                   If h Is Nothing Then Return False
                                   Try
                                       Return runtime.Close(h, DRAVOLIOFloatCloseReason.Programmatic)
                                   Catch ex As Exception
                                       JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, ".ctor", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\Reusable\ListPopup\PopupListSupport.vb", 187)
                                       Return False
                                   End Try
                               End Function

            ' Each request reuses one float key and asks the runtime to close any float of the
            ' same owner first. The bounds serve as both anchor and initial bounds, with
            ' fullscreen placement, an 80 ms fade in and out, and no dimming.
            _showFloat = Function(ownerKeyString As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
                             Dim request = New DRAVOLIOFloatRequest() With {
                                 .FloatKey = floatKey,
                                 .Content = content,
                                 .OwnerKey = ownerKeyString,
                                 .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                                 .RequestedScope = DRAVOLIOFloatScope.Owner,
                                 .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                                 .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 .AnchorRectPx = boundsPx,
                                 .InitialBoundsPx = boundsPx,
                                 .RequestedPresentation = New DRAVOLIOFloatPresentation() With {
                                     .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                                     .Transition = DRAVOLIOFloatTransitionKind.Fade,
                                     .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                                     .DurationMs = 80,
                                     .Easing = DRAVOLIOFloatEasing.Standard,
                                     .DimBackground = False,
                                     .DimOpacity = 0.0F
                                 }
                             }
                             Return runtime.Show(request)
                         End Function
        End Sub

        ''' <summary>
        ''' Any null delegate becomes a no-op: nothing reports as open, closes return False, and
        ''' show returns a null handle.
        ''' </summary>
        Public Sub New(hasOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean), closeOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean), showFloat As Func(Of String, IMASFloatContent, SKRect, DRAVOLIOFloatHandle))
            _hasOwnedFloat = If(hasOwnedFloat, Function(h As DRAVOLIOFloatHandle) False)
            _closeOwnedFloat = If(closeOwnedFloat, Function(h As DRAVOLIOFloatHandle) False)
            _showFloat = If(showFloat, Function(ownerKeyString As String, content As IMASFloatContent, boundsPx As SKRect) CType(Nothing, DRAVOLIOFloatHandle))
        End Sub

        Public ReadOnly Property CurrentHandle As DRAVOLIOFloatHandle
            Get
                Return _handle
            End Get
        End Property

        Public ReadOnly Property CurrentContent As IMASFloatContent
            Get
                Return _content
            End Get
        End Property

        ''' <summary>
        ''' The record is cleared before the float is touched, so the service reads as empty even
        ''' when the close throws or re-enters.
        ''' </summary>
        Public Sub CloseAny()
            If _closing Then Return
            Dim oldHandle = _handle
            _owner = Nothing
            _ownerKey = String.Empty
            _content = Nothing
            _handle = Nothing
            If oldHandle Is Nothing Then Return
            _closing = True
            Try
                Dim isOpen = False
                Try
                    isOpen = _hasOwnedFloat(oldHandle)
                Catch
                    isOpen = False
                End Try
                ' A float the delegate reports as already closed is not closed again.
                If Not isOpen Then Return
                Try
                    _closeOwnedFloat(oldHandle)
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "CloseAny", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\Reusable\ListPopup\PopupListSupport.vb", 275)
                End Try
            Finally
                _closing = False
            End Try
        End Sub

        Public Sub CloseIfOwnedBy(ownerKey As Object)
            If ownerKey Is Nothing OrElse _owner Is Nothing Then Return
            ' This is a reference check, so an equal string held in a different instance does not
            ' match the stored owner.
            If Object.ReferenceEquals(_owner, ownerKey) Then CloseAny()
        End Sub

        Public Sub ShowOwned(ownerKey As Object, content As IMASFloatContent, boundsPx As SKRect)
            ' Bounds of 1 px or less in either direction, or null content, are ignored and leave
            ' the current float open.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F OrElse content Is Nothing Then Return
            ' A null owner makes the service itself the owner.
            If ownerKey Is Nothing Then ownerKey = Me
            CloseAny()
            Dim ownerKeyString = BuildOwnerKey(ownerKey)
            Try
                ' State is recorded only after the show delegate returns. If the delegate throws,
                ' everything is reset and the exception is rethrown, so no stale handle remains.
                Dim handle = _showFloat(ownerKeyString, content, boundsPx)
                _owner = ownerKey
                _ownerKey = ownerKeyString
                _content = content
                _handle = handle
            Catch
                _owner = Nothing
                _ownerKey = String.Empty
                _content = Nothing
                _handle = Nothing
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' A non-blank string owner is used as is. Any other object becomes its type's full name,
        ''' or short name, joined by "@" to its identity hash code, such as "Namespace.Type@4321",
        ''' so separate instances of one type usually get separate keys.
        ''' </summary>
        Private Shared Function BuildOwnerKey(ownerKey As Object) As String
            If ownerKey Is Nothing Then Return "DRAVOLIO.DropDownList.Owner.Null"
            Dim k = TryCast(ownerKey, String)
            If Not String.IsNullOrWhiteSpace(k) Then Return k
            Dim t = ownerKey.GetType()
            Dim tn = t.FullName
            If String.IsNullOrWhiteSpace(tn) Then tn = t.Name
            Dim h = System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(ownerKey)
            Return String.Format(CultureInfo.InvariantCulture, "{0}@{1}", tn, h)
        End Function
    End Class

    ''' <summary>
    ''' Declares no members and has only a private constructor, so it can't be instantiated from
    ''' outside and is used purely as a type.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODropDownListFloatContract
        Implements JalriRex.Architecture.IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class
End Namespace
