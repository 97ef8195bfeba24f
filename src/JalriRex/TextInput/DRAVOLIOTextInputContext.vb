' Bundles the flags and callbacks a host control supplies so the pipeline can reach its
' controller, focus, capacity, clipboard and composition handlers without knowing the control
' type. The host assigns the properties, and the pipeline reads the flags and invokes the
' delegates on each input event. The three helper methods wrap the focus, capacity and
' normalization delegates so that an unassigned delegate gives a neutral result instead of a
' null-reference error. Values are stored exactly as assigned, with no validation or
' synchronization.
Imports System

Namespace JalriRex.TextInput
''' <summary>
''' Stable text-input context consumed by the pipeline. TextBox/TextArea map
''' WinForms/SkiaBaseControl concepts into this small, reusable contract.
''' Field and property names remain explicit so the surrounding style does not
''' turn this into a marker-attribute scheme.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextInputContext

    ''' <summary>
    ''' Target of the pipeline's key, text and composition calls; while it is Nothing every pipeline
    ''' entry point returns NotHandled.
    ''' </summary>
    Private _Controller As DRAVOLIOTextInputController
    ''' <summary>
    ''' When False, every pipeline entry point returns NotHandled before touching focus or the
    ''' controller.
    ''' </summary>
    Private _IsEnabled As Boolean
    ''' <summary>
    ''' Only read by EnsureKeyboardFocus and never updated by this class, so the host must keep it
    ''' current or RequestFocus is invoked on every input event.
    ''' </summary>
    Private _HasKeyboardFocus As Boolean
    ''' <summary>
    ''' When True, the pipeline answers editing actions with Consumed and does not call the
    ''' controller or the edit callbacks.
    ''' </summary>
    Private _IsReadOnly As Boolean

    Private _RequestFocus As Action
    ''' <summary>
    ''' Read through RemainingCapacity; the pipeline treats a result of 0 as a full field and
    ''' swallows typed text.
    ''' </summary>
    Private _GetRemainingCapacity As Func(Of Integer)
    ''' <summary>
    ''' Receives the raw text and the remaining capacity and returns the text to insert; read
    ''' through NormalizeText.
    ''' </summary>
    Private _NormalizeIncomingText As Func(Of String, Integer, String)
    Private _CopySelection As Func(Of Boolean)
    Private _CutSelection As Func(Of Boolean)
    Private _PasteClipboard As Func(Of Boolean)
    ''' <summary>
    ''' Called with a direction of -1 or 1 and the Shift state when the pipeline handles visual Left
    ''' and Right.
    ''' </summary>
    Private _MoveVisualCaret As Func(Of Integer, Boolean, Boolean)
    ''' <summary>
    ''' The pipeline calls this composition hook, and the three after it, in place of the matching
    ''' controller method whenever it is assigned.
    ''' </summary>
    Private _BeginComposition As Func(Of String, Integer, Integer, Boolean)
    Private _UpdateComposition As Func(Of String, Integer, Integer, Boolean)
    Private _CommitComposition As Func(Of String, Boolean)
    Private _CancelComposition As Func(Of Boolean)

    Public Property Controller As DRAVOLIOTextInputController
        Get
            Return _Controller
        End Get
        Set(value As DRAVOLIOTextInputController)
            _Controller = value
        End Set
    End Property

    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set(value As Boolean)
            _IsEnabled = value
        End Set
    End Property

    Public Property HasKeyboardFocus As Boolean
        Get
            Return _HasKeyboardFocus
        End Get
        Set(value As Boolean)
            _HasKeyboardFocus = value
        End Set
    End Property

    Public Property IsReadOnly As Boolean
        Get
            Return _IsReadOnly
        End Get
        Set(value As Boolean)
            _IsReadOnly = value
        End Set
    End Property

    Public Property RequestFocus As Action
        Get
            Return _RequestFocus
        End Get
        Set(value As Action)
            _RequestFocus = value
        End Set
    End Property

    Public Property GetRemainingCapacity As Func(Of Integer)
        Get
            Return _GetRemainingCapacity
        End Get
        Set(value As Func(Of Integer))
            _GetRemainingCapacity = value
        End Set
    End Property

    Public Property NormalizeIncomingText As Func(Of String, Integer, String)
        Get
            Return _NormalizeIncomingText
        End Get
        Set(value As Func(Of String, Integer, String))
            _NormalizeIncomingText = value
        End Set
    End Property

    Public Property CopySelection As Func(Of Boolean)
        Get
            Return _CopySelection
        End Get
        Set(value As Func(Of Boolean))
            _CopySelection = value
        End Set
    End Property

    Public Property CutSelection As Func(Of Boolean)
        Get
            Return _CutSelection
        End Get
        Set(value As Func(Of Boolean))
            _CutSelection = value
        End Set
    End Property

    Public Property PasteClipboard As Func(Of Boolean)
        Get
            Return _PasteClipboard
        End Get
        Set(value As Func(Of Boolean))
            _PasteClipboard = value
        End Set
    End Property

    Public Property MoveVisualCaret As Func(Of Integer, Boolean, Boolean)
        Get
            Return _MoveVisualCaret
        End Get
        Set(value As Func(Of Integer, Boolean, Boolean))
            _MoveVisualCaret = value
        End Set
    End Property

    Public Property BeginComposition As Func(Of String, Integer, Integer, Boolean)
        Get
            Return _BeginComposition
        End Get
        Set(value As Func(Of String, Integer, Integer, Boolean))
            _BeginComposition = value
        End Set
    End Property

    Public Property UpdateComposition As Func(Of String, Integer, Integer, Boolean)
        Get
            Return _UpdateComposition
        End Get
        Set(value As Func(Of String, Integer, Integer, Boolean))
            _UpdateComposition = value
        End Set
    End Property

    Public Property CommitComposition As Func(Of String, Boolean)
        Get
            Return _CommitComposition
        End Get
        Set(value As Func(Of String, Boolean))
            _CommitComposition = value
        End Set
    End Property

    Public Property CancelComposition As Func(Of Boolean)
        Get
            Return _CancelComposition
        End Get
        Set(value As Func(Of Boolean))
            _CancelComposition = value
        End Set
    End Property

    Public Sub EnsureKeyboardFocus()
        ' Focus is requested only when the flag says it is missing and a callback exists;
        ' otherwise this does nothing.
        If Not HasKeyboardFocus AndAlso RequestFocus IsNot Nothing Then RequestFocus.Invoke()
    End Sub

    Public Function RemainingCapacity() As Integer
        ' An unassigned capacity delegate reports 0, so ProcessTextInput consumes typed text
        ' without inserting anything.
        If GetRemainingCapacity Is Nothing Then Return 0
        Return GetRemainingCapacity.Invoke()
    End Function

    Public Function NormalizeText(value As String, allowedSpace As Integer) As String
        ' A missing normalizer, or one that returns Nothing, yields an empty string, which
        ' ProcessTextInput reports as NotHandled.
        If NormalizeIncomingText Is Nothing Then Return String.Empty
        Return If(NormalizeIncomingText.Invoke(value, allowedSpace), String.Empty)
    End Function

End Class
End Namespace
