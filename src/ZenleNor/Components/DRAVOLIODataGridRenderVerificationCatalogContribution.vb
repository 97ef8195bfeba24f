' Defines the fixed set of data grid states that must each have a render verification scenario,
' and builds those scenarios. CreateShowcaseScenarios builds a new array on every call.
' HasCommercialLockdownCoverage checks that scenario list against the key array.
' IsCommercialLockdownStateKey tests a single key for membership in the same array. Nothing is
' cached or mutable, so the methods can be called in any order, and the result depends only on the
' two literal lists staying in step.
Imports ZenleNor.Verification

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataGridRenderVerificationCatalogContribution
        ''' <summary>
        ''' These 13 keys are the states HasCommercialLockdownCoverage requires. Each one needs a
        ''' matching "DRAVOLIODataGrid" scenario in CreateShowcaseScenarios, so adding a key here
        ''' without adding a scenario makes the coverage check return False.
        ''' </summary>
        Private Shared ReadOnly CommercialLockdownStateKeys As String() = {
            "default-selection",
            "filtered",
            "sorted",
            "column-ux",
            "visual-states",
            "large-virtualized",
            "inline-edit-validation",
            "wide-columns",
            "pinned-columns",
            "summary-footer",
            "premium-product-proof",
            "empty-no-matches",
            "commercial-matrix"
        }

        ''' <summary>
        ''' The private constructor blocks instantiation, because every member is Shared and the
        ''' class holds no per-instance state.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property CommercialLockdownStateCount As Integer
            Get
                ' The count comes from the array length, so it is 13 today and follows any edit to
                ' the key list without a separate constant to keep in sync.
                Return CommercialLockdownStateKeys.Length
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when every lockdown key has at least one matching scenario. It uses a
        ''' nested scan of at most 13 × 13 comparisons and stops at the first key with no match. If
        ''' the key array were emptied, the outer loop would never run and the result would be True.
        ''' </summary>
        Friend Shared Function HasCommercialLockdownCoverage() As Boolean
            ' The scenario list is rebuilt on each call, so this check always sees the current
            ' literal set rather than a stored copy.
            Dim scenarios = CreateShowcaseScenarios()
            For Each stateKey As String In CommercialLockdownStateKeys
                Dim hasState As Boolean = False
                For Each scenario As DRAVOLIORenderVerificationScenario In scenarios
                    ' Null entries are skipped, and scenarios for any other component are ignored.
                    ' Both comparisons are ordinal and case-insensitive, so "dravoliodatagrid" /
                    ' "Sorted" still counts. A duplicate scenario for one key is harmless, but it
                    ' cannot stand in for a different key.
                    If scenario IsNot Nothing AndAlso
                            String.Equals(scenario.ComponentKey, "DRAVOLIODataGrid", StringComparison.OrdinalIgnoreCase) AndAlso
                            String.Equals(scenario.StateKey, stateKey, StringComparison.OrdinalIgnoreCase) Then
                        hasState = True
                        Exit For
                    End If
                Next

                ' For example, if the "sorted" scenario were removed, the third outer pass would
                ' find no match and the method would return False without checking the remaining
                ' ten keys.
                If Not hasState Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' Membership test against the same key array the coverage check uses, with ordinal,
        ''' case-insensitive matching.
        ''' </summary>
        Friend Shared Function IsCommercialLockdownStateKey(stateKey As String) As Boolean
            ' Nothing is coalesced before Trim, so the call never throws on a null argument, and
            ' the result matches none of the listed keys. Trimming means " Sorted " is accepted
            ' here. The coverage check does not trim scenario state keys, so padded keys there
            ' would not match.
            Dim key As String = If(stateKey, String.Empty).Trim()
            For Each lockdownKey As String In CommercialLockdownStateKeys
                ' The method returns on the first hit. Because the keys are distinct, at most one
                ' entry can match.
                If String.Equals(lockdownKey, key, StringComparison.OrdinalIgnoreCase) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' This returns one scenario per lockdown key, in the same order as the key list. All but
        ''' the last pass "default" and 1.0F. The last passes "RenleVel" and 1.25F,
        ''' matching its "-signature-125dpi" id.
        ''' </summary>
        Friend Shared Function CreateShowcaseScenarios() As IReadOnlyList(Of DRAVOLIORenderVerificationScenario)
            ' Each entry passes "DRAVOLIODataGrid" as its second argument and its lockdown key as
            ' its fourth, position by position with the key list. Reordering is safe for the
            ' coverage check, which searches rather than indexes. Changing either string in an
            ' entry breaks coverage for that key. The two integers grow with the feature load:
            ' 920×420 for single-feature states, up to 1320×560 for premium-product-proof and
            ' 1325×575 for the final 1.25F entry. Every tag array starts with "Phase1", "Phase3",
            ' "DataGrid" and ends with "RealControl", with feature tags in between. The result is
            ' typed as IReadOnlyList, and because a fresh array is returned each time, no caller
            ' shares it with another.
            Return New DRAVOLIORenderVerificationScenario() {
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid selection",
                    "default-selection",
                    "default",
                    1.0F,
                    920,
                    420,
                    New String() {"Phase1", "Phase3", "DataGrid", "Selection", "VirtualRows", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-filtered-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid filtered",
                    "filtered",
                    "default",
                    1.0F,
                    920,
                    420,
                    New String() {"Phase1", "Phase3", "DataGrid", "Filtering", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-sorted-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid sorted",
                    "sorted",
                    "default",
                    1.0F,
                    920,
                    420,
                    New String() {"Phase1", "Phase3", "DataGrid", "Sorting", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-column-ux-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid column UX",
                    "column-ux",
                    "default",
                    1.0F,
                    1040,
                    420,
                    New String() {"Phase1", "Phase3", "DataGrid", "ColumnUX", "Filtering", "Sorting", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-visual-states-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid cell and row visual states",
                    "visual-states",
                    "default",
                    1.0F,
                    1040,
                    420,
                    New String() {"Phase1", "Phase3", "DataGrid", "VisualStates", "ModifiedCells", "BooleanCells", "EmptyCells", "ReadOnly", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-large-virtualized-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid large virtualized projection",
                    "large-virtualized",
                    "default",
                    1.0F,
                    1120,
                    460,
                    New String() {"Phase1", "Phase3", "DataGrid", "Virtualization", "LargeData", "Projection", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-inline-edit-validation-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid inline edit validation",
                    "inline-edit-validation",
                    "default",
                    1.0F,
                    1040,
                    440,
                    New String() {"Phase1", "Phase3", "DataGrid", "InlineEditing", "Validation", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-wide-columns-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid wide columns viewport",
                    "wide-columns",
                    "default",
                    1.0F,
                    1120,
                    440,
                    New String() {"Phase1", "Phase3", "DataGrid", "HorizontalViewport", "WideColumns", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-pinned-columns-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid pinned leading column viewport",
                    "pinned-columns",
                    "default",
                    1.0F,
                    1120,
                    440,
                    New String() {"Phase1", "Phase3", "DataGrid", "HorizontalViewport", "PinnedColumns", "WideColumns", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-summary-footer-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid summary footer",
                    "summary-footer",
                    "default",
                    1.0F,
                    1120,
                    440,
                    New String() {"Phase1", "Phase3", "DataGrid", "SummaryFooter", "TypedSummaries", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-premium-product-proof-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid premium product proof",
                    "premium-product-proof",
                    "default",
                    1.0F,
                    1320,
                    560,
                    New String() {"Phase1", "Phase3", "DataGrid", "PremiumProductProof", "ColumnMenu", "PinnedColumns", "SummaryFooter", "Filtering", "Sorting", "InlineEditing", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-empty-no-matches-light-1x",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid no matching rows",
                    "empty-no-matches",
                    "default",
                    1.0F,
                    920,
                    420,
                    New String() {"Phase1", "Phase3", "DataGrid", "Filtering", "EmptyState", "RealControl"}),
                New DRAVOLIORenderVerificationScenario(
                    "showcase-real-datagrid-commercial-matrix-signature-125dpi",
                    "DRAVOLIODataGrid",
                    "Real DRAVOLIODataGrid commercial matrix at DRAVOLIO Signature 125 DPI",
                    "commercial-matrix",
                    "RenleVel",
                    1.25F,
                    1325,
                    575,
                    New String() {"Phase1", "Phase3", "DataGrid", "CommercialLockdown", "ThemeMatrix", "DPI125", "RealControl"})
            }
        End Function
    End Class
End Namespace
