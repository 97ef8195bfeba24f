' Contract that turns a text string into a read-only list of syntax spans.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic

Namespace JalriRex.TextInput
Public Interface IMASTextSyntaxHighlighter
    Function GetSpans(text As String) As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan)
End Interface
End Namespace
