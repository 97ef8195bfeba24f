Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.FileSystem

    ''' <summary>
    ''' Result payload returned by file picker dialogs.
    ''' </summary>
    Public NotInheritable Class FilePickerResult

        ''' <summary>
        ''' Gets or sets whether user confirmed the dialog.
        ''' </summary>
        Public Property Accepted As Boolean = False

        ''' <summary>
        ''' Gets or sets first selected path.
        ''' </summary>
        Public Property SelectedPath As String = String.Empty

        ''' <summary>
        ''' Gets or sets all selected paths.
        ''' </summary>
        Public Property SelectedPaths As New List(Of String)()

        ''' <summary>
        ''' Gets whether one or more paths are selected.
        ''' </summary>
        Public ReadOnly Property HasSelection As Boolean
            Get
                ' Blank strings do not count as a selection. SelectedPaths is settable, so it may
                ' be Nothing or hold blanks.
                Return Me.SelectedPaths IsNot Nothing AndAlso
                       Me.SelectedPaths.Any(
                           Function(path) Not String.IsNullOrWhiteSpace(path))
            End Get
        End Property

        ''' <summary>
        ''' Creates cancelled result.
        ''' </summary>
        Public Shared Function Cancelled() As FilePickerResult
            ' A new list is created on each call, so cancelled results never share a list.
            Return New FilePickerResult() With {
                .Accepted = False,
                .SelectedPath = String.Empty,
                .SelectedPaths = New List(Of String)()
            }
        End Function

        ''' <summary>
        ''' Creates accepted result from one path.
        ''' </summary>
        Public Shared Function FromPath(ByVal path As String) As FilePickerResult
            Dim resultPicker As New FilePickerResult()
            Dim normalizedPath As String = NormalizePath(path)

            ' A blank or Nothing path gives a not-accepted result that looks the same as
            ' Cancelled.
            If String.IsNullOrWhiteSpace(normalizedPath) Then
                Return resultPicker
            End If

            resultPicker.Accepted = True
            resultPicker.SelectedPath = normalizedPath
            resultPicker.SelectedPaths.Add(normalizedPath)

            Return resultPicker
        End Function

        ''' <summary>
        ''' Creates accepted result from multiple paths.
        ''' </summary>
        Public Shared Function FromPaths(ByVal paths As IEnumerable(Of String)) As FilePickerResult
            Dim resultPicker As New FilePickerResult()
            If paths Is Nothing Then
                Return resultPicker
            End If

            ' Paths are only trimmed, so duplicates are matched ignoring case but without
            ' resolving the path. Example: {" C:\A ", "c:\a", ""} gives ["C:\A"]. However, "C:\a\"
            ' and "C:\a" both stay.
            Dim hsNormalized As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each rawPath As String In paths
                Dim normalizedPath As String = NormalizePath(rawPath)
                If String.IsNullOrWhiteSpace(normalizedPath) Then
                    Continue For
                End If

                If hsNormalized.Add(normalizedPath) Then
                    resultPicker.SelectedPaths.Add(normalizedPath)
                End If
            Next

            ' The result is accepted only if at least one non-blank path remains. SelectedPath is
            ' the first such path in input order.
            If resultPicker.SelectedPaths.Count > 0 Then
                resultPicker.Accepted = True
                resultPicker.SelectedPath = resultPicker.SelectedPaths(0)
            End If

            Return resultPicker
        End Function

        ''' <summary>
        ''' Only trims whitespace. No full-path resolution or existence check is done here.
        ''' </summary>
        Private Shared Function NormalizePath(ByVal path As String) As String
            If String.IsNullOrWhiteSpace(path) Then
                Return String.Empty
            End If

            Return path.Trim()
        End Function

    End Class

End Namespace
