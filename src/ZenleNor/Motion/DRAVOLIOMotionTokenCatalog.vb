' A static, read-only table of motion tokens keyed by id. It is built once when the type first
' initializes and is read through GetToken and GetTokens.
Namespace ZenleNor.Motion
Friend NotInheritable Class DRAVOLIOMotionTokenCatalog
    ''' <summary>
    ''' CreateTokens fills twelve entries. The None, press and float tokens are marked essential;
    ''' the hover, selection, focus, value and morph tokens are not.
    ''' </summary>
    Private Shared ReadOnly s_tokens As IReadOnlyDictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken) = CreateTokens()
    Private Sub New()
    End Sub
    Friend Shared Function GetToken(id As DRAVOLIOMotionTokenId) As DRAVOLIOMotionToken
        Dim token As DRAVOLIOMotionToken = Nothing
        If s_tokens.TryGetValue(id, token) Then Return token
        ' An id missing from the table falls back to the None token, which has 0 ms, Linear easing
        ' and the essential flag. Callers therefore never receive Nothing.
        Return s_tokens(DRAVOLIOMotionTokenId.None)
    End Function
    Friend Shared Function GetTokens() As IReadOnlyCollection(Of DRAVOLIOMotionToken)
        ' Returns a read-only wrapper around a fresh list copy. Its order follows the dictionary's
        ' enumeration order.
        Return New List(Of DRAVOLIOMotionToken)(s_tokens.Values).AsReadOnly()
    End Function
    Private Shared Function CreateTokens() As IReadOnlyDictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken)
        Dim map As New Dictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken)()
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.None, DRAVOLIOMotionPurpose.None, 0, DRAVOLIOMotionEasing.Linear, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.HoverEnter, DRAVOLIOMotionPurpose.HoverFeedback, 120, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.HoverExit, DRAVOLIOMotionPurpose.HoverFeedback, 100, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.PressDown, DRAVOLIOMotionPurpose.PressFeedback, 80, DRAVOLIOMotionEasing.Decelerate, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.PressRelease, DRAVOLIOMotionPurpose.PressFeedback, 120, DRAVOLIOMotionEasing.Standard, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionPurpose.FloatTransition, 180, DRAVOLIOMotionEasing.Emphasized, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FloatClose, DRAVOLIOMotionPurpose.FloatTransition, 140, DRAVOLIOMotionEasing.Accelerate, True))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.SelectionMove, DRAVOLIOMotionPurpose.SelectionMovement, 160, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FocusIn, DRAVOLIOMotionPurpose.FocusTransition, 120, DRAVOLIOMotionEasing.Decelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.FocusOut, DRAVOLIOMotionPurpose.FocusTransition, 100, DRAVOLIOMotionEasing.Accelerate, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.ValueChange, DRAVOLIOMotionPurpose.ValueFeedback, 160, DRAVOLIOMotionEasing.Standard, False))
        AddToken(map, New DRAVOLIOMotionToken(DRAVOLIOMotionTokenId.MenuButtonMorph, DRAVOLIOMotionPurpose.ValueFeedback, 556, DRAVOLIOMotionEasing.Linear, False))
        Return map
    End Function
    Private Shared Sub AddToken(map As Dictionary(Of DRAVOLIOMotionTokenId, DRAVOLIOMotionToken), token As DRAVOLIOMotionToken)
        ' Assigning through the indexer overwrites any earlier token with the same id, so a
        ' repeated id keeps the last token added instead of throwing.
        map(token.Id) = token
    End Sub
End Class
End Namespace
