Option Strict On
Option Explicit On

Imports ZenleNor.Components

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Menu relations: which triggers open the menu and list floats, and which floats reuse the
    ''' drop-down menu path. The WinForms menu button is outside the registry, so its edge is
    ''' external.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuComponentRelationProvider
        Implements IMASComponentRelationProvider

        ''' <summary>
        ''' Four edges, each listing the source type first and the target second. Three of them end
        ''' at DRAVOLIODropDownMenuFloatContract: one Opens edge from the menu button and two Uses
        ''' edges from the context menu and the view-mode menu. Only the menu-button edge goes
        ''' through CreateExternal. The combo box edge is the only one here that ends at the list
        ''' float.
        ''' </summary>
        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOComboBox), GetType(ListPopup.DRAVOLIODropDownListFloatContract), DRAVOLIOComponentRelationKind.Opens, "ComboBox opens the drop-down list float contract."),
                DRAVOLIOComponentRelationDeclaration.CreateExternal(GetType(WinForms.DRAVOLIOMenuButton), GetType(DRAVOLIODropDownMenuFloatContract), DRAVOLIOComponentRelationKind.Opens, "WinForms DRAVOLIOMenuButton trigger opens the drop-down menu float contract."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOContextMenuFloatContract), GetType(DRAVOLIODropDownMenuFloatContract), DRAVOLIOComponentRelationKind.Uses, "Context menu uses the drop-down menu float rendering/runtime path."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(FloatRuntime.DRAVOLIOFileExplorerViewModeMenuFloatContract), GetType(DRAVOLIODropDownMenuFloatContract), DRAVOLIOComponentRelationKind.Uses, "File explorer view-mode menu is built on the drop-down menu float path.")}
        End Function

    End Class

    ''' <summary>
    ''' Navigation relations: the file browsing composites and the navigation parts they contain.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIONavigationComponentRelationProvider
        Implements IMASComponentRelationProvider

        ''' <summary>
        ''' Six edges. The picker's parts are CompositeChild, while the explorer's tree and list
        ''' views are Contains even though its navigation bar is CompositeChild, so the kind is
        ''' chosen per edge, not per parent. DRAVOLIOListView is the target of two edges, from the
        ''' browser and from the explorer; the picker reaches it only through the browser.
        ''' </summary>
        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFileBrowser), GetType(DRAVOLIOListView), DRAVOLIOComponentRelationKind.Contains, "File browser contains list view."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFilePickerControl), GetType(DRAVOLIOFileBrowser), DRAVOLIOComponentRelationKind.CompositeChild, "Picker contains browser."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFilePickerControl), GetType(DRAVOLIOFilePickerNavigationBar), DRAVOLIOComponentRelationKind.CompositeChild, "Picker contains navigation bar."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFileExplorerView), GetType(DRAVOLIOFileExplorerNavigationBar), DRAVOLIOComponentRelationKind.CompositeChild, "Explorer contains navigation bar."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFileExplorerView), GetType(DRAVOLIOTreeView), DRAVOLIOComponentRelationKind.Contains, "Explorer contains folder tree view."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFileExplorerView), GetType(DRAVOLIOListView), DRAVOLIOComponentRelationKind.Contains, "Explorer contains item list view.")}
        End Function

    End Class

    ''' <summary>
    ''' Media relations: the image viewer draws its outer chrome through the panel shell contract.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaComponentRelationProvider
        Implements IMASComponentRelationProvider

        ''' <summary>
        ''' One Uses edge from the viewer to the shell contract.
        ''' </summary>
        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOImageViewer), GetType(Rendering.DRAVOLIOPanelShellContract), DRAVOLIOComponentRelationKind.Uses, "Image viewer uses the panel shell contract for its outer chrome.")}
        End Function

    End Class

    ''' <summary>
    ''' Float relations: the dialog float contracts host their content roots.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatComponentRelationProvider
        Implements IMASComponentRelationProvider

        ''' <summary>
        ''' Two Hosts edges from float contracts to their content roots. With the navigation edges
        ''' they form two chains: picker float to picker, browser and list view; and explorer float
        ''' to explorer view, then its tree and list views.
        ''' </summary>
        Public Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration) Implements IMASComponentRelationProvider.GetRelations
            Return New List(Of DRAVOLIOComponentRelationDeclaration) From {
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFilePickerFloatContract), GetType(DRAVOLIOFilePickerControl), DRAVOLIOComponentRelationKind.Hosts, "Float architecture contract hosts the file picker control as its content root."),
                DRAVOLIOComponentRelationDeclaration.Create(GetType(DRAVOLIOFileExplorerFloatContract), GetType(DRAVOLIOFileExplorerView), DRAVOLIOComponentRelationKind.Hosts, "Float architecture contract hosts the file explorer view as its content root.")}
        End Function

    End Class

End Namespace
