Imports System.ComponentModel

Namespace ZenleNor.Theming
    ''' <summary>
    ''' Foundation part of a theme: colour sets, interaction sets, the shared surface and the button
    ''' surface entries.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IJalriRexFoundation
        ''' <summary>
        ''' Four colour sets, each with its own interface type.
        ''' </summary>
        ReadOnly Property Brand As IMASBrandTheme
        ReadOnly Property Neutrals As IMASNeutralTheme
        ReadOnly Property Semantics As IMASSemanticTheme
        ReadOnly Property TextColors As IMASTextColorTheme

        ''' <summary>
        ''' All three interaction entries share the type IMelneZaTheme, so the property that is
        ''' chosen, not the type, decides which set a caller gets.
        ''' </summary>
        ReadOnly Property Interaction As IMelneZaTheme
        ReadOnly Property TalNeutralInteraction As IMelneZaTheme
        ReadOnly Property TalPrimaryInteraction As IMelneZaTheme

        ''' <summary>
        ''' Surface is typed by an interface, while the five button surface entries below use the
        ''' class DRAVOLIOButtonSurfaceTheme directly.
        ''' </summary>
        ReadOnly Property Surface As IMASFoundationSurfaceTheme
        ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme

        ''' <summary>
        ''' Background is a separate entry from Surface and has its own type.
        ''' </summary>
        ReadOnly Property Background As IMASBackgroundTheme
    End Interface
End Namespace
