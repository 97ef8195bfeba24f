Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Composition

  ''' <summary>
  ''' Optional layout participant contract.
  ''' This is not the default institutional layout doctrine.
  ''' </summary>
  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Interface IMASLayoutParticipant

    ''' <summary>
    ''' Preferred and minimum sizes are separate queries over the same measure context type.
    ''' </summary>
    Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize

    Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize

  End Interface

End Namespace
