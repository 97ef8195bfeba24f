' Maps the kind of object in a request to one of three built-in icon kinds. Drives and the
' computer get their own icons, and folder-like and shell locations get the folder icon. Files,
' any unlisted kind and a null request get the file icon.
Namespace ZenleNor.Icons
	Friend NotInheritable Class DRAVOLIOBuiltInIconResolver
		Implements IMASIconResolver

		Public Function ResolveIcon(request As DRAVOLIOIconRequest) As DRAVOLIOIconResult Implements IMASIconResolver.ResolveIcon
			If request Is Nothing Then Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)

			Select Case request.Kind
				Case DRAVOLIOIconObjectKind.Drive
					Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Drive)
				Case DRAVOLIOIconObjectKind.Computer
					Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Computer)
				Case DRAVOLIOIconObjectKind.Folder,
					 DRAVOLIOIconObjectKind.Special,
					 DRAVOLIOIconObjectKind.UserProfile,
					 DRAVOLIOIconObjectKind.Desktop,
					 DRAVOLIOIconObjectKind.Documents,
					 DRAVOLIOIconObjectKind.Downloads
					Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)
				' Recycle bin, control panel and network have no dedicated icon here and use the
				' plain folder icon.
				Case DRAVOLIOIconObjectKind.RecycleBin,
					 DRAVOLIOIconObjectKind.ControlPanel,
					 DRAVOLIOIconObjectKind.Network
					Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder)
				Case DRAVOLIOIconObjectKind.File
					Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
				' Any other enum value also maps to the file icon.
				Case Else
					Return DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File)
			End Select
		End Function
	End Class
End Namespace
