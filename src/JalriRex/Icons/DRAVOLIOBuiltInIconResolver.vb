' Maps a request's object kind onto one of a few built-in icon kinds, with every path returning a
' result built from a built-in kind and none depending on the file system.
Option Strict On
Option Explicit On

Namespace JalriRex.Icons

    Friend NotInheritable Class DRAVOLIOBuiltInIconResolver
        Implements IMASIconResolver

        Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
            ' A missing request gets the generic file icon instead of an error.
            If request Is Nothing Then
                Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
            End If

            Select Case request.Kind
                Case DRAVOLIOIconObjectKind.Drive
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Drive)

                ' Named locations such as Desktop, Documents or Downloads all share the plain
                ' folder icon.
                Case DRAVOLIOIconObjectKind.Folder,
                     DRAVOLIOIconObjectKind.Special,
                     DRAVOLIOIconObjectKind.UserProfile,
                     DRAVOLIOIconObjectKind.Desktop,
                     DRAVOLIOIconObjectKind.Documents,
                     DRAVOLIOIconObjectKind.Downloads
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)

                Case DRAVOLIOIconObjectKind.Computer
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Computer)

                ' These virtual locations have no dedicated built-in kind here, so they also fall
                ' back to the folder icon.
                Case DRAVOLIOIconObjectKind.RecycleBin,
                     DRAVOLIOIconObjectKind.ControlPanel,
                     DRAVOLIOIconObjectKind.Network
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)

                Case DRAVOLIOIconObjectKind.File
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)

                ' Any enum value not listed above gets the file icon, the same as a null request.
                Case Else
                    Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
            End Select
        End Function

    End Class

End Namespace
