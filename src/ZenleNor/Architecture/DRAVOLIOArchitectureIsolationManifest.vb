Option Strict On
Option Explicit On

Namespace ZenleNor.Architecture

	''' <summary>
	''' Declares the allowed direction for DRAVOLIO architectural contract dependencies.
	''' This manifest is documentary enforcement data for isolation guards.
	''' </summary>
	Partial Friend NotInheritable Class DRAVOLIOArchitectureIsolationManifest
		''' <summary>
		''' Private constructor keeps this shared-only manifest from being created outside the
		''' class.
		''' </summary>
		Private Sub New()
		End Sub


	End Class

End Namespace
