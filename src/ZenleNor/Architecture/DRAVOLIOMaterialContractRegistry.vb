Option Strict On
Option Explicit On

Namespace ZenleNor.Architecture

	''' <summary>
	''' Current material-role presence declaration.
	''' This does not define concrete material behavior.
	''' Unsupported roles must fail loudly when visual/material resolvers are introduced.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOMaterialContractRegistry
		Private Sub New()
		End Sub

		''' <summary>
		''' Allow-list: any value not listed, including enum members added later, returns False, so
		''' an unhandled role is never reported as supported.
		''' </summary>
		Friend Shared Function IsSupported(role As DRAVOLIOMaterialRole) As Boolean
			Select Case role
				Case DRAVOLIOMaterialRole.Control,
					 DRAVOLIOMaterialRole.Action,
					 DRAVOLIOMaterialRole.Input,
					 DRAVOLIOMaterialRole.ListSurface,
					 DRAVOLIOMaterialRole.Popup,
					 DRAVOLIOMaterialRole.Shell,
					 DRAVOLIOMaterialRole.Panel,
					 DRAVOLIOMaterialRole.Dialog,
					 DRAVOLIOMaterialRole.Toast,
					 DRAVOLIOMaterialRole.Tooltip
					Return True
				Case Else
					Return False
			End Select
		End Function
	End Class

End Namespace
