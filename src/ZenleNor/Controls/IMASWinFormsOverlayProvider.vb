Imports System.ComponentModel
Imports System.Windows.Forms

Namespace ZenleNor.Controls

  ''' <summary>
  ''' Legacy overlay control contract kept as factory support only.
  ''' Float-capable overlays must be migrated to IMASFloatContent while the DRAVOLIO shell
  ''' owns this lifecycle through the FloatRuntime.
  ''' This is not the official public overlay lifecycle contract.
  ''' </summary>
  <Obsolete("Use ZenleNor.Host.IMASWinFormsNativeControlHost for native child controls. Float surfaces are owned by DRAVOLIOFloatRuntime.", False)>
  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Interface IMASWinFormsOverlayProvider

    ''' <summary>
    ''' Obsolete with False raises only a compiler warning at use sites, so existing implementers
    ''' still build.
    ''' </summary>
    ReadOnly Property OverlayControls As IEnumerable(Of Control)

    ''' <summary>
    ''' The theme context is passed on every layout update, not cached by the interface.
    ''' </summary>
    Sub UpdateOverlayLayout(ctx As ZenleNor.Theming.JalriRexContext,
                            hostSurface As Control)

  End Interface

End Namespace
