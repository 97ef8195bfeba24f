Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Composition


    ''' <summary>
    ''' Function: DRAVOLIOLayoutPlacement
    ''' Summary: Represents the bounds and optional clip rectangle assigned to one concrete control by a layout node.
    '''          Represena los límites y el rectángulo de recorte opcional asignado a un control concreto por un nodo de layout.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutPlacement

        Private _Control As DRAVOLIOControlBase
        Private _BoundsLogical As SKRect
        Private _ClipLogical As Nullable(Of SKRect)
        Private _Slot As DRAVOLIOLayoutSlot

        ''' <summary>
        ''' Function: DRAVOLIOLayoutPlacement class constructor
        ''' Summary: Initializes a layout placement with a control and bounds.
        '''          Inicializa un posicionamiento de layout con un control y límites.
        ''' </summary>
        ''' <param name="control">Concrete control to receive the placement.</param>
        ''' <param name="boundsLogical">Logical bounds calculated by a node.</param>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub New(control As DRAVOLIOControlBase, boundsLogical As SKRect)
            ' Passes no clip and no slot, so the slot always comes from the control for these
            ' bounds.
            Me.New(control, boundsLogical, Nothing)
        End Sub

        ''' <summary>
        ''' Function: DRAVOLIOLayoutPlacement class constructor
        ''' Summary: Initializes a layout placement with a control, bounds and optional clip.
        '''          Inicializa un posicionamiento de layout con un control, límites y recorte opcional.
        ''' </summary>
        ''' <param name="control">Concrete control to receive the placement.</param>
        ''' <param name="boundsLogical">Logical bounds calculated by a node.</param>
        ''' <param name="clipLogical">Optional logical clipping rectangle.</param>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub New(control As DRAVOLIOControlBase, boundsLogical As SKRect, clipLogical As Nullable(Of SKRect))
            ' Passes no slot, so the control builds one from boundsLogical no matter what clip is
            ' given.
            Me.New(control, boundsLogical, clipLogical, Nothing)
        End Sub

        ''' <summary>
        ''' Full constructor. A null control throws ArgumentNullException before any field is set. A
        ''' null slot is replaced by one the control builds from boundsLogical, so Slot is never
        ''' Nothing once the object exists.
        ''' </summary>
        Friend Sub New(control As DRAVOLIOControlBase, boundsLogical As SKRect, clipLogical As Nullable(Of SKRect), slot As DRAVOLIOLayoutSlot)
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

            Me._Control = control
            Me._BoundsLogical = boundsLogical
            Me._ClipLogical = clipLogical
            If slot Is Nothing Then
                Me._Slot = control.CreateLayoutSlotForBoundsInternal(boundsLogical)
            Else
                Me._Slot = slot
            End If
        End Sub

        ''' <summary>
        ''' Function: Control
        ''' Summary: Gets the concrete destination control.
        '''          Obtiene el control destino concreto.
        ''' </summary>
        ''' <returns>Destination control.</returns>
        Friend ReadOnly Property Control As DRAVOLIOControlBase
            Get
                Return Me._Control
            End Get
        End Property

        ''' <summary>
        ''' Function: BoundsLogical
        ''' Summary: Gets the assigned logical bounds.
        '''          Obtiene los límites lógicos asignados.
        ''' </summary>
        ''' <returns>Logical bounds.</returns>
        Friend ReadOnly Property BoundsLogical As SKRect
            Get
                Return Me._BoundsLogical
            End Get
        End Property

        ''' <summary>
        ''' Function: ClipLogical
        ''' Summary: Gets the optional logical clipping rectangle.
        '''          Obtiene el rectángulo lógico de recorte opcional.
        ''' </summary>
        ''' <returns>Logical clipping rectangle when present.</returns>
        Friend ReadOnly Property ClipLogical As Nullable(Of SKRect)
            Get
                Return Me._ClipLogical
            End Get
        End Property

        ''' <summary>
        ''' Either the slot given to the constructor or the one derived from BoundsLogical there. It
        ''' is not rebuilt later.
        ''' </summary>
        Friend ReadOnly Property Slot As DRAVOLIOLayoutSlot
            Get
                Return Me._Slot
            End Get
        End Property

        ''' <summary>
        ''' Returns a new placement and leaves this one unchanged. Control, bounds and the existing
        ''' Slot carry over, so the slot is not rebuilt from the bounds. Passing Nothing gives a
        ''' placement without a clip.
        ''' </summary>
        Friend Function WithClipLogical(clipLogical As Nullable(Of SKRect)) As DRAVOLIOLayoutPlacement
            Return New DRAVOLIOLayoutPlacement(Me.Control, Me.BoundsLogical, clipLogical, Me.Slot)
        End Function

    End Class

End Namespace
