' Holds one screen region: a role plus exactly one of a control or a layout node, with optional
' size policies, margin and key. Instances are made only through FromControl or FromNode and are
' read-only afterwards. ToLayoutItem turns the region into a dock item, using the role to choose
' the dock side and to fill in any size policy left unset. A role value outside the declared enum
' members is treated as Content throughout.
Imports System
Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Composition

    ''' <summary>
    ''' Describes one semantic screen region.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOScreenRegion
        ''' <summary>
        ''' Fields are set once in the constructor and only read through the properties below;
        ''' exactly one of _Control and _Node is non-null.
        ''' </summary>
        Private _Role As DRAVOLIOScreenRegionRole
        Private _Control As DRAVOLIOControlBase
        Private _Node As IMASLayoutNode
        Private _WidthPolicy As DRAVOLIOSizePolicy
        Private _HeightPolicy As DRAVOLIOSizePolicy
        ''' <summary>
        ''' May be Nothing; it is passed to the dock item as it is.
        ''' </summary>
        Private _Margin As DRAVOLIOLayoutThickness
        ''' <summary>
        ''' Never Nothing, because the constructor replaces a null key with an empty string.
        ''' </summary>
        Private _Key As String

        ''' <summary>
        ''' Gets the semantic region role.
        ''' </summary>
        Friend ReadOnly Property Role As DRAVOLIOScreenRegionRole
            Get
                Return _Role
            End Get
        End Property

        ''' <summary>
        ''' Gets the control placed into the semantic region.
        ''' </summary>
        Friend ReadOnly Property Control As DRAVOLIOControlBase
            Get
                Return _Control
            End Get
        End Property

        ''' <summary>
        ''' Gets the composition node placed into the semantic region.
        ''' </summary>
        Friend ReadOnly Property Node As IMASLayoutNode
            Get
                Return _Node
            End Get
        End Property

        ''' <summary>
        ''' Gets the width policy used inside the screen dock.
        ''' </summary>
        Friend ReadOnly Property WidthPolicy As DRAVOLIOSizePolicy
            Get
                Return _WidthPolicy
            End Get
        End Property

        ''' <summary>
        ''' Gets the height policy used inside the screen dock.
        ''' </summary>
        Friend ReadOnly Property HeightPolicy As DRAVOLIOSizePolicy
            Get
                Return _HeightPolicy
            End Get
        End Property

        ''' <summary>
        ''' Gets the screen region margin.
        ''' </summary>
        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness
            Get
                Return _Margin
            End Get
        End Property

        ''' <summary>
        ''' Gets the optional diagnostic key.
        ''' </summary>
        Friend ReadOnly Property Key As String
            Get
                Return _Key
            End Get
        End Property

        ''' <summary>
        ''' Enforces the either-or rule so ToLayoutItem can choose between DockItem and DockNodeItem
        ''' by testing Control alone.
        ''' </summary>
        Private Sub New(
            ByVal regionRole As DRAVOLIOScreenRegionRole,
            ByVal regionControl As DRAVOLIOControlBase,
            ByVal regionNode As IMASLayoutNode,
            ByVal regionWidthPolicy As DRAVOLIOSizePolicy,
            ByVal regionHeightPolicy As DRAVOLIOSizePolicy,
            ByVal regionMargin As DRAVOLIOLayoutThickness,
            ByVal regionKey As String)

            If regionControl Is Nothing AndAlso regionNode Is Nothing Then
                Throw New ArgumentException(
                    "A screen region must contain either a control or a layout node.")
            End If

            If regionControl IsNot Nothing AndAlso regionNode IsNot Nothing Then
                Throw New ArgumentException(
                    "A screen region cannot contain both a control and a layout node.")
            End If

            ' The role is stored normalised, so Role never exposes an undefined enum value.
            _Role = NormalizeRole(regionRole)
            _Control = regionControl
            _Node = regionNode
            ' Nothing policies are stored as Nothing; the role-based defaults are applied only in
            ' ToLayoutItem.
            _WidthPolicy = regionWidthPolicy
            _HeightPolicy = regionHeightPolicy
            _Margin = regionMargin
            _Key = If(regionKey, String.Empty)
        End Sub

        ''' <summary>
        ''' Creates a semantic screen region from a control.
        ''' </summary>
        Friend Shared Function FromControl(
            ByVal role As DRAVOLIOScreenRegionRole,
            ByVal control As DRAVOLIOControlBase,
            Optional width As DRAVOLIOSizePolicy = Nothing,
            Optional height As DRAVOLIOSizePolicy = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "") As DRAVOLIOScreenRegion

            ' Checked here so the caller gets an ArgumentNullException naming the parameter,
            ' before the constructor's more general ArgumentException.
            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            Return New DRAVOLIOScreenRegion(
                role,
                control,
                Nothing,
                width,
                height,
                margin,
                key)
        End Function

        ''' <summary>
        ''' Creates a semantic screen region from a composition node.
        ''' </summary>
        Friend Shared Function FromNode(
            ByVal role As DRAVOLIOScreenRegionRole,
            ByVal node As IMASLayoutNode,
            Optional width As DRAVOLIOSizePolicy = Nothing,
            Optional height As DRAVOLIOSizePolicy = Nothing,
            Optional margin As DRAVOLIOLayoutThickness = Nothing,
            Optional key As String = "") As DRAVOLIOScreenRegion

            ' Same up-front null check as FromControl, naming the node parameter.
            If node Is Nothing Then
                Throw New ArgumentNullException(NameOf(node))
            End If

            Return New DRAVOLIOScreenRegion(
                role,
                Nothing,
                node,
                width,
                height,
                margin,
                key)
        End Function

        ''' <summary>
        ''' Converts the screen region into a dock layout item.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            ' Dock side and sizes are resolved on each call, not cached. For example, a Navigation
            ' region with no policies becomes a left item with Auto width and Auto height.
            Dim dock As DRAVOLIOLayoutDock = ResolveDock(Role)
            Dim resolvedWidth As DRAVOLIOSizePolicy = ResolveWidthPolicy(Role, WidthPolicy)
            Dim resolvedHeight As DRAVOLIOSizePolicy = ResolveHeightPolicy(Role, HeightPolicy)

            ' A set control takes this branch; otherwise the constructor guarantees Node is set.
            If Control IsNot Nothing Then
                Return DRAVOLIOComposition.DockItem(
                    Control,
                    dock,
                    resolvedWidth,
                    resolvedHeight,
                    Margin,
                    Key)
            End If

            Return DRAVOLIOComposition.DockNodeItem(
                Node,
                dock,
                resolvedWidth,
                resolvedHeight,
                Margin,
                Key)
        End Function

        ''' <summary>
        ''' Header and Command share the top side. Any other role, including Content and normalised
        ''' undefined values, goes to the centre.
        ''' </summary>
        Private Shared Function ResolveDock(ByVal regionRole As DRAVOLIOScreenRegionRole) As DRAVOLIOLayoutDock
            Select Case NormalizeRole(regionRole)
                Case DRAVOLIOScreenRegionRole.Header, DRAVOLIOScreenRegionRole.Command
                    Return DRAVOLIOLayoutDock.Top
                Case DRAVOLIOScreenRegionRole.Footer
                    Return DRAVOLIOLayoutDock.Bottom
                Case DRAVOLIOScreenRegionRole.Navigation
                    Return DRAVOLIOLayoutDock.Left
                Case DRAVOLIOScreenRegionRole.Inspector
                    Return DRAVOLIOLayoutDock.Right
                Case Else
                    Return DRAVOLIOLayoutDock.Center
            End Select
        End Function

        Private Shared Function ResolveWidthPolicy(
            ByVal regionRole As DRAVOLIOScreenRegionRole,
            ByVal policy As DRAVOLIOSizePolicy) As DRAVOLIOSizePolicy

            ' An explicit policy always wins, even for Content.
            If policy IsNot Nothing Then
                Return policy
            End If

            ' Only Content fills by default (weight 1), so the centre takes the leftover width;
            ' every other role sizes to its content.
            Select Case NormalizeRole(regionRole)
                Case DRAVOLIOScreenRegionRole.Content
                    Return DRAVOLIOSizePolicy.Fill(1.0F)
                Case Else
                    Return DRAVOLIOSizePolicy.Auto()
            End Select
        End Function

        Private Shared Function ResolveHeightPolicy(
            ByVal regionRole As DRAVOLIOScreenRegionRole,
            ByVal policy As DRAVOLIOSizePolicy) As DRAVOLIOSizePolicy

            If policy IsNot Nothing Then
                Return policy
            End If

            ' Same defaults as for width: Content fills, every other role is Auto.
            Select Case NormalizeRole(regionRole)
                Case DRAVOLIOScreenRegionRole.Content
                    Return DRAVOLIOSizePolicy.Fill(1.0F)
                Case Else
                    Return DRAVOLIOSizePolicy.Auto()
            End Select
        End Function

        ''' <summary>
        ''' Maps any value that is not a declared member, such as one made by casting an arbitrary
        ''' integer, to Content, so such regions end up centred and filling.
        ''' </summary>
        Private Shared Function NormalizeRole(ByVal regionRole As DRAVOLIOScreenRegionRole) As DRAVOLIOScreenRegionRole
            If [Enum].IsDefined(GetType(DRAVOLIOScreenRegionRole), regionRole) Then
                Return regionRole
            End If

            Return DRAVOLIOScreenRegionRole.Content
        End Function

    End Class

End Namespace
