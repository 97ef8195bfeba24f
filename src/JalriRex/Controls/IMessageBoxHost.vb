' Defines how callers show and close a message box and get its result back through an optional
' onClosed callback. A request is shown either at the host's own placement through Show or at a
' given point through ShowAt. Convenience methods build common boxes from plain text with preset
' titles. UpdateViewport is part of the same contract.
Imports JalriRex.Components

Namespace JalriRex.Controls


Friend Interface IMessageBoxHost
    ReadOnly Property IsOpen As Boolean

    Sub Show(request As MessageBoxRequest, Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    Sub ShowAt(request As MessageBoxRequest, xLogical As Single, yLogical As Single, Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    ''' <summary>
    ''' With no argument the box closes with MessageBoxResult.None.
    ''' </summary>
    Sub Close(Optional result As MessageBoxResult = MessageBoxResult.None)
    Sub CloseCurrent()
    Sub UpdateViewport()


    Sub ShowInfo(message As String, Optional title As String = "Information", Optional detail As String = "", Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    Sub ShowSuccess(message As String, Optional title As String = "Success", Optional detail As String = "", Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    Sub ShowWarning(message As String, Optional title As String = "Warning", Optional detail As String = "", Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    Sub ShowError(message As String, Optional title As String = "Error", Optional detail As String = "", Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    ''' <summary>
    ''' Unlike ShowInfo through ShowError, the question methods take title before message and have
    ''' no default title, so swapping the argument order compiles but shows the text in the wrong
    ''' places.
    ''' </summary>
    Sub ShowQuestion(title As String, message As String, Optional detail As String = "", Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    Sub ShowQuestionYesNoCancel(title As String, message As String, Optional detail As String = "", Optional onClosed As Action(Of MessageBoxResult) = Nothing)
    Sub ShowConfirmDelete(itemName As String, Optional onClosed As Action(Of MessageBoxResult) = Nothing)
End Interface


End Namespace
