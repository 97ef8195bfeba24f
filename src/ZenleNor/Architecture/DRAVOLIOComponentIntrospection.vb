Option Strict On
Option Explicit On

Namespace ZenleNor.Architecture

	''' <summary>
	''' Minimal reflection helpers for internal architectural component metadata.
	''' This is not a lookup shortcut and it does not decide visual, material, capability or policy behavior.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOComponentIntrospection

		Private Sub New()
		End Sub

		''' <summary>
		''' Nothing gives False rather than throwing.
		''' </summary>
		Friend Shared Function IsArchitecturalType(componentType As Type) As Boolean
			If componentType Is Nothing Then Return False
			Return GetType(IMASArchitecturalComponent).IsAssignableFrom(componentType)
		End Function

		''' <summary>
		''' Excludes abstract classes and interfaces that implement the contract, leaving only types
		''' that could be instantiated.
		''' </summary>
		Friend Shared Function IsConcreteArchitecturalType(componentType As Type) As Boolean
			If componentType Is Nothing Then Return False
			Return IsArchitecturalType(componentType) AndAlso
			componentType.IsAbstract = False AndAlso
			componentType.IsInterface = False
		End Function

		''' <summary>
		''' Argument order is (derived, base). Swapping them inverts the answer.
		''' </summary>
		Friend Shared Function ImplementsOrInherits(componentType As Type, baseType As Type) As Boolean
			If componentType Is Nothing OrElse baseType Is Nothing Then Return False
			Return baseType.IsAssignableFrom(componentType)
		End Function

		''' <summary>
		''' The placeholder lets callers build error messages without a null check. FullName itself
		''' can be Nothing, for example for generic type parameters.
		''' </summary>
		Friend Shared Function GetFriendlyName(componentType As Type) As String
			If componentType Is Nothing Then Return "<null>"
			Return componentType.FullName
		End Function

	End Class

End Namespace
