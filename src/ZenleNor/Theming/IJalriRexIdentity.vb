' A read-only identity contract with a string id, a display name and an integer version. As a
' Friend interface it is visible only inside this assembly.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IJalriRexIdentity
        ReadOnly Property Id As String
        ReadOnly Property DisplayName As String
        ReadOnly Property Version As Integer
    End Interface
End Namespace
