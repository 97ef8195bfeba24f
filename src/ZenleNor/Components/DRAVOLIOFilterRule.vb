Namespace ZenleNor.Components
''' <summary>
''' DataAccess-owned filter rule model.
''' </summary>
Public NotInheritable Class DRAVOLIOFilterRule

    ''' <summary>
    ''' Creates an empty enabled filter rule.
    ''' </summary>
    Public Sub New()
        ' This constructor assigns directly, with no normalization, and uses "Field" as the
        ' placeholder name.
        FieldName = "Field"
        FilterOperator = DRAVOLIOFilterOperator.Equals
        ValueText = String.Empty
        IsEnabled = True
    End Sub

    ''' <summary>
    ''' Creates a normalized filter rule.
    ''' </summary>
    ''' <param name="fieldName">The filter field name.</param>
    ''' <param name="filterOperator">The filter operator.</param>
    ''' <param name="valueText">The value text.</param>
    ''' <param name="isEnabled">Whether the rule participates in filtering.</param>
    Public Sub New(fieldName As String,
                   filterOperator As DRAVOLIOFilterOperator,
                   Optional valueText As String = Nothing,
                   Optional isEnabled As Boolean = True)
        ' Every input goes through the filter builder policy's normalization; an omitted value
        ' arrives as Nothing.
        Me.FieldName = DRAVOLIOFilterBuilderPolicy.NormalizeFieldName(fieldName)
        Me.FilterOperator = DRAVOLIOFilterBuilderPolicy.NormalizeOperator(filterOperator)
        Me.ValueText = DRAVOLIOFilterBuilderPolicy.NormalizeValueText(valueText)
        Me.IsEnabled = isEnabled
    End Sub
    ''' <summary>
    ''' Gets or sets the filter field name.
    ''' </summary>
    Public Property FieldName As String

    ''' <summary>
    ''' Gets or sets the filter operator.
    ''' </summary>
    Public Property FilterOperator As DRAVOLIOFilterOperator

    ''' <summary>
    ''' Gets or sets the typed filter value text.
    ''' </summary>
    Public Property ValueText As String

    ''' <summary>
    ''' Gets or sets whether this rule is active.
    ''' </summary>
    Public Property IsEnabled As Boolean

    ''' <summary>
    ''' Creates a filter rule.
    ''' </summary>
    ''' <param name="fieldName">The filter field name.</param>
    ''' <param name="filterOperator">The filter operator.</param>
    ''' <param name="valueText">The value text.</param>
    ''' <returns>A filter rule.</returns>
    Public Shared Function Create(fieldName As String,
                                  filterOperator As DRAVOLIOFilterOperator,
                                  Optional valueText As String = Nothing) As DRAVOLIOFilterRule

        ' Rules made here are always enabled.
        Return New DRAVOLIOFilterRule(fieldName, filterOperator, valueText, True)
    End Function

    ''' <summary>
    ''' Creates an independent clone.
    ''' </summary>
    ''' <returns>A cloned filter rule.</returns>
    Public Function Clone() As DRAVOLIOFilterRule
        ' The copy goes through the normalizing constructor, so values set directly on the
        ' properties may come out normalized and differ from this instance.
        Return New DRAVOLIOFilterRule(Me.FieldName, Me.FilterOperator, Me.ValueText, Me.IsEnabled)
    End Function

    ''' <summary>
    ''' Sets the enabled state on this rule.
    ''' </summary>
    ''' <param name="value">The enabled state.</param>
    ''' <returns>The current rule.</returns>
    Public Function WithEnabled(value As Boolean) As DRAVOLIOFilterRule
        ' The With methods change this instance and return it rather than a copy; call Clone first
        ' to keep the original.
        Me.IsEnabled = value
        Return Me
    End Function

    ''' <summary>
    ''' Sets the normalized value text on this rule.
    ''' </summary>
    ''' <param name="value">The value text.</param>
    ''' <returns>The current rule.</returns>
    Public Function WithValue(value As String) As DRAVOLIOFilterRule
        ' This normalizes the value, but setting ValueText directly does not.
        Me.ValueText = DRAVOLIOFilterBuilderPolicy.NormalizeValueText(value)
        Return Me
    End Function

    ''' <summary>
    ''' Sets the normalized operator on this rule.
    ''' </summary>
    ''' <param name="value">The operator.</param>
    ''' <returns>The current rule.</returns>
    Public Function WithOperator(value As DRAVOLIOFilterOperator) As DRAVOLIOFilterRule
        Me.FilterOperator = DRAVOLIOFilterBuilderPolicy.NormalizeOperator(value)
        Return Me
    End Function

    ''' <summary>
    ''' Returns a diagnostic summary.
    ''' </summary>
    ''' <returns>A filter rule summary string.</returns>
    Public Overrides Function ToString() As String
        Return DRAVOLIOFilterBuilderPolicy.BuildRuleSummary(Me)
    End Function

End Class
End Namespace
