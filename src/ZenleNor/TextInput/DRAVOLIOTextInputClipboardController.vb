' Moves text between a text input's selection and the clipboard through a replaceable clipboard
' service. Copy and cut read the state's selected text, cut and paste edit through the text input
' controller, and paste runs the clipboard text through the caller's capacity and normalization
' callbacks first.
Imports System
Imports ZenleNor.Services

Namespace ZenleNor.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputClipboardController

        Private _service As IMASClipboardService = New DRAVOLIOWinFormsClipboardService()

        Friend Sub New()
        End Sub

        Friend Property Service As IMASClipboardService
            Get
                Return _service
            End Get
            Set(value As IMASClipboardService)
                ' Assigning Nothing installs a new WinForms clipboard service, so Service never
                ' returns Nothing.
                _service = If(value, New DRAVOLIOWinFormsClipboardService())
            End Set
        End Property

        Friend Function CopySelection(state As DRAVOLIOTextInputState) As Boolean

            If state Is Nothing Then Return False

            Dim selectedText = If(state.SelectedText, String.Empty)
            If String.IsNullOrEmpty(selectedText) Then Return False

            If _service IsNot Nothing Then
                _service.SetText(selectedText)
            End If

            Return False

        End Function

        Friend Function CutSelection(state As DRAVOLIOTextInputState,
                                     controller As DRAVOLIOTextInputController,
                                     isReadOnly As Boolean) As Boolean

            If state Is Nothing OrElse controller Is Nothing Then Return False
            ' Read-only inputs refuse cut, although CopySelection still copies from them.
            If isReadOnly Then Return False

            Dim selectedText = If(state.SelectedText, String.Empty)
            If String.IsNullOrEmpty(selectedText) Then Return False

            If _service IsNot Nothing Then
                _service.SetText(selectedText)
            End If

            ' The text is placed on the clipboard before the selection is deleted, and the result
            ' is whatever DeleteSelection reports.
            Return controller.DeleteSelection()

        End Function

        Friend Function PasteClipboard(controller As DRAVOLIOTextInputController,
                                       isReadOnly As Boolean,
                                       getRemainingCapacity As Func(Of Integer),
                                       normalizeIncomingText As Func(Of String, Integer, String)) As Boolean

            If controller Is Nothing OrElse isReadOnly Then Return False
            If _service Is Nothing OrElse Not _service.HasText() Then Return False

            ' A missing capacity callback counts as zero capacity, so paste is refused.
            Dim remainingCapacity = If(getRemainingCapacity Is Nothing, 0, getRemainingCapacity())
            If remainingCapacity = 0 Then Return False

            Dim rawText = If(_service.GetText(), String.Empty)
            ' Capacity is passed only to the normalizer. Without one, the raw clipboard text goes
            ' to PasteText as is. A Nothing from the normalizer becomes empty, and the paste is
            ' then refused.
            Dim normalizedText = If(normalizeIncomingText Is Nothing,
                                    If(rawText, String.Empty),
                                    If(normalizeIncomingText(rawText, remainingCapacity), String.Empty))

            If normalizedText.Length = 0 Then Return False

            Return controller.PasteText(normalizedText)

        End Function

    End Class

End Namespace
