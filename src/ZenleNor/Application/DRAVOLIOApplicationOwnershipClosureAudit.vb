' Checks by reflection that the Application controls facade and the shared control base keep a
' fixed set of members at the required visibility, and packages the outcome as a report. The audit
' class runs each rule against the two types. Every failed rule appends an Error finding whose key
' is a kind-specific prefix plus the member name. When no rule fails, a single Info finding
' marking the closure as closed is added instead. The report class takes that list, drops null
' entries, and derives counts, the closed flag and display lines from it.
Imports System.Reflection

Namespace ZenleNor.Application

    ''' <summary>
    ''' Immutable audit result with a key, a severity and summary text. The constructor is private,
    ''' so instances come only from the Info, Warning and Error factories.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOwnershipClosureFinding
        ''' <summary>
        ''' A null key or summary becomes an empty string and surrounding whitespace is removed, so
        ''' Key and Summary are never null and never carry leading or trailing spaces.
        ''' </summary>
        Private Sub New(key As String,
                        severity As DRAVOLIOApplicationOwnershipClosureFindingSeverity,
                        summary As String)
            Me.Key = NormalizeText(key)
            Me.Severity = severity
            Me.Summary = NormalizeText(summary)
        End Sub

        Friend ReadOnly Property Key As String
        Friend ReadOnly Property Severity As DRAVOLIOApplicationOwnershipClosureFindingSeverity
        Friend ReadOnly Property Summary As String

        Friend Shared Function Info(key As String,
                                    summary As String) As DRAVOLIOApplicationOwnershipClosureFinding
            Return New DRAVOLIOApplicationOwnershipClosureFinding(
                key,
                DRAVOLIOApplicationOwnershipClosureFindingSeverity.Info,
                summary)
        End Function

        Friend Shared Function Warning(key As String,
                                       summary As String) As DRAVOLIOApplicationOwnershipClosureFinding
            Return New DRAVOLIOApplicationOwnershipClosureFinding(
                key,
                DRAVOLIOApplicationOwnershipClosureFindingSeverity.Warning,
                summary)
        End Function

        ''' <summary>
        ''' Error is a Visual Basic keyword, so the factory name has to be bracketed to be declared
        ''' and called.
        ''' </summary>
        Friend Shared Function [Error](key As String,
                                       summary As String) As DRAVOLIOApplicationOwnershipClosureFinding
            Return New DRAVOLIOApplicationOwnershipClosureFinding(
                key,
                DRAVOLIOApplicationOwnershipClosureFindingSeverity.Error,
                summary)
        End Function

        ''' <summary>
        ''' The format is "Severity | Key | Summary", for example "Error |
        ''' DRAVOLIOApplicationOwnership.MissingPrivateField._layoutHostedControls | ...". Consumers that
        ''' split on " | " rely on this order.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Severity.ToString() & " | " & Key & " | " & Summary
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Read-only view over a set of findings. Every property recomputes from the stored list, so
    ''' counts, the closed flag and the summary line always agree without any caching.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOwnershipClosureReport
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOApplicationOwnershipClosureFinding)

        ''' <summary>
        ''' Builds a private list from the input, so later changes to the caller's sequence do not
        ''' affect the report. A null sequence gives an empty report, and null entries are dropped.
        ''' </summary>
        Friend Sub New(findings As IEnumerable(Of DRAVOLIOApplicationOwnershipClosureFinding))
            Dim normalized = New List(Of DRAVOLIOApplicationOwnershipClosureFinding)()

            If findings IsNot Nothing Then
                For Each finding In findings
                    If finding IsNot Nothing Then
                        normalized.Add(finding)
                    End If
                Next
            End If

            _findings = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOApplicationOwnershipClosureFinding)(normalized)
        End Sub

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOApplicationOwnershipClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return Findings.Count
            End Get
        End Property

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOApplicationOwnershipClosureFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOApplicationOwnershipClosureFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Only Error findings block closure. A report with warnings but no errors, or with just
        ''' the Info "closed" finding, counts as closed.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Counts are formatted with the invariant culture so the line reads the same under any
        ''' machine locale, for example "Application ownership closure: 1 error(s), 0 warning(s), 1
        ''' finding(s)."
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return "Application ownership closure: " &
                       ErrorCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                       " error(s), " &
                       WarningCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                       " warning(s), " &
                       FindingCount.ToString(Globalization.CultureInfo.InvariantCulture) &
                       " finding(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns up to maxCount lines in finding order, each in the ToString format. The limit is
        ''' clamped to at least 1, so a maxCount of 0 or -5 still yields the first finding, while an
        ''' empty report yields an empty list.
        ''' </summary>
        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim details = New List(Of String)()
            Dim limit = Math.Max(1, maxCount)

            For Each finding In Findings
                If finding Is Nothing Then
                    Continue For
                End If

                details.Add(finding.ToString())
                ' The check comes after the add, so exactly limit lines are taken: with a limit of
                ' 3 and 10 findings, the loop stops right after the third add.
                If details.Count >= limit Then
                    Exit For
                End If
            Next

            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Produces the summary line followed by three fixed lines naming the admission, layout
        ''' placement and geometry routes the audit checks. Only the first line depends on the
        ''' findings.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(
                New List(Of String) From {
                    Summary,
                    "Application control admission route: DRAVOLIOApplicationWindowControls.Add/AddControl.",
                    "Application layout placement route: DRAVOLIOApplicationWindowControls.TryApplySizeLayoutPlanInternal -> private ApplySizeLayoutPlanCore.",
                    "Control geometry route: DRAVOLIOControlBase.SetLayoutPlacementInternal / SetLocalLayoutBoundsInternal remain non-public."
                })
        End Function

        ''' <summary>
        ''' Linear scan over the findings. ErrorCount and WarningCount each call it, so every read
        ''' of Summary scans the list twice.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIOApplicationOwnershipClosureFindingSeverity) As Integer
            Dim count = 0

            For Each finding In Findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then
                    count += 1
                End If
            Next

            Return count
        End Function
    End Class

    ''' <summary>
    ''' Holder for the shared audit methods; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOwnershipClosureAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a fresh report on each call by running the rules in a fixed order: type presence,
        ''' then the facade's members, then the control base's members. The rules here only add
        ''' Error findings, and the Info finding is added only when the list is still empty. A
        ''' returned report therefore holds either that single Info entry or one or more Error
        ''' entries.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOApplicationOwnershipClosureReport
            Dim findings = New List(Of DRAVOLIOApplicationOwnershipClosureFinding)()
            Dim applicationType = GetType(DRAVOLIOApplicationWindowControls)
            Dim controlType = GetType(ZenleNor.Controls.DRAVOLIOControlBase)

            RequireType(findings, applicationType, "DRAVOLIOApplicationWindowControls",
                        "The Application controls facade type must be available for ownership closure.")
            RequireType(findings, controlType, "DRAVOLIOControlBase",
                        "The shared control base type must be available for geometry ownership closure.")

            ' Member rules run only for a present type, so a missing type produces its MissingType
            ' error rather than one error per member.
            If applicationType IsNot Nothing Then
                RequirePublicInstanceMethod(findings, applicationType, "Add",
                                            "Direct control admission remains a public Application facade route.")
                RequirePublicInstanceMethod(findings, applicationType, "AddControl",
                                            "Typed direct control admission remains a public Application facade route.")
                RequirePublicInstanceMethod(findings, applicationType, "Remove",
                                            "Direct removal must pass through the Application facade so retained layout can be released consistently.")
                RequirePublicInstanceMethod(findings, applicationType, "Clear",
                                            "Direct clear must pass through the Application facade so retained layout can be released consistently.")
                RequirePublicInstanceMethod(findings, applicationType, "PerformUpdate",
                                            "External direct mutation batching must stay centralized on the Application controls facade.")
                ' The non-public rules accept Friend, Protected or Private members. The
                ' private-only rule for ApplySizeLayoutPlanCore below is stricter.
                RequireNonPublicInstanceMethod(findings, applicationType, "AdoptConsumerOwnedControlInternal",
                                               "Direct Add must convert retained-layout ownership through one internal adoption gate.")
                RequireNonPublicInstanceMethod(findings, applicationType, "ReleaseRetainedLayoutForDirectMutationInternal",
                                               "Direct Remove/Clear/Place must release retained layout through one internal gate.")
                RequireNonPublicInstanceMethod(findings, applicationType, "ClearRetainedLayoutSessionsInternal",
                                               "Retained layout sessions must have one internal cleanup gate.")
                RequireNonPublicInstanceMethod(findings, applicationType, "ReconcileLayoutHostedControlsInternal",
                                               "Retained Application layout must reconcile hosted controls through one internal gate.")
                RequireNonPublicInstanceMethod(findings, applicationType, "TryApplySizeLayoutPlanInternal",
                                               "Application layout recipes must apply DRAVOLIOLayout plans through the diagnostic owner gate.")
                RequirePrivateInstanceMethod(findings, applicationType, "ApplySizeLayoutPlanCore",
                                             "The raw DRAVOLIOLayout plan applier must remain private so no alternate caller can bypass diagnostics.")
                ' This is an inverse check. It fails when any public instance overload named Place
                ' exists, and passes when there is none or only non-public ones.
                RequireNoPublicInstanceMethod(findings, applicationType, "Place",
                                              "Direct placement is an advanced internal Application facade route and must not become a public geometry bypass.")
                ' The field rules require each field to be private. A Friend or Protected field
                ' with the same name fails.
                RequirePrivateInstanceField(findings, applicationType, "_layoutPageSession",
                                            "LayoutPage retained session state must remain private to the Application controls facade.")
                RequirePrivateInstanceField(findings, applicationType, "_layoutRegionsSession",
                                            "LayoutRegions retained session state must remain private to the Application controls facade.")
                RequirePrivateInstanceField(findings, applicationType, "_layoutApplicationSurfaceSession",
                                            "LayoutApplicationSurface retained session state must remain private to the Application controls facade.")
                RequirePrivateInstanceField(findings, applicationType, "_layoutHostedControls",
                                            "Layout-hosted controls must be tracked in one private ownership set.")
                RequirePrivateInstanceField(findings, applicationType, "_retainedLayoutBuildAdmissionDepth",
                                            "Retained layout build admission must be scoped by one private depth counter.")
            End If

            If controlType IsNot Nothing Then
                RequireNonPublicSetter(findings, controlType, "BoundsLogical",
                                       "Control geometry must not expose a public raw BoundsLogical setter.")
                RequireNonPublicInstanceMethod(findings, controlType, "SetLayoutPlacementInternal",
                                               "Framework layout placement must remain an internal mutation route.")
                RequireNonPublicInstanceMethod(findings, controlType, "SetLocalLayoutBoundsInternal",
                                               "Local/composite child placement must remain framework-internal instead of public API.")
                RequireNonPublicInstanceMethod(findings, controlType, "CreateLayoutSlotForBoundsInternal",
                                               "Fallback/direct bounds must still produce a DRAVOLIOLayoutSlot through the shared Size/Layout integration context.")
                RequireNonPublicInstanceMethod(findings, controlType, "GetLayoutContentBoundsLogicalInternal",
                                               "Composite controls must have an internal slot-owned content-bounds gateway.")
            End If

            ' An empty list here means every rule above passed.
            If findings.Count = 0 Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Info(
                    "DRAVOLIOApplicationOwnership.Closed",
                    "Application ownership closure is structurally closed: public admission is centralized, raw layout application is private, retained sessions are private, and control geometry setters remain non-public."))
            End If

            Return New DRAVOLIOApplicationOwnershipClosureReport(findings)
        End Function

        ''' <summary>
        ''' Adds an Error keyed "DRAVOLIOApplicationOwnership.MissingType." plus the given key when
        ''' the type reference is null. A present type adds nothing.
        ''' </summary>
        Private Shared Sub RequireType(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding),
                                       candidateType As Type,
                                       key As String,
                                       summary As String)
            If candidateType Is Nothing Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.MissingType." & key, summary))
            End If
        End Sub

        ''' <summary>
        ''' Fails unless at least one public instance method with the exact name exists. Parameter
        ''' lists are not checked, so any overload satisfies the rule.
        ''' </summary>
        Private Shared Sub RequirePublicInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding),
                                                       ownerType As Type,
                                                       methodName As String,
                                                       summary As String)
            If Not HasMethod(ownerType, methodName, requirePublic:=True, requirePrivate:=False) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error(
                    "DRAVOLIOApplicationOwnership.MissingPublicMethod." & methodName,
                    summary))
            End If
        End Sub

        ''' <summary>
        ''' Passes when any non-public overload exists (Friend, Protected Friend, Protected or
        ''' Private). A method that exists only as Public still fails here.
        ''' </summary>
        Private Shared Sub RequireNonPublicInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding),
                                                          ownerType As Type,
                                                          methodName As String,
                                                          summary As String)
            If Not HasMethod(ownerType, methodName, requirePublic:=False, requirePrivate:=False) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error(
                    "DRAVOLIOApplicationOwnership.MissingInternalMethod." & methodName,
                    summary))
            End If
        End Sub

        ''' <summary>
        ''' Only a Private overload counts. Changing the method to Friend adds a
        ''' MissingPrivateMethod error.
        ''' </summary>
        Private Shared Sub RequirePrivateInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding),
                                                        ownerType As Type,
                                                        methodName As String,
                                                        summary As String)
            If Not HasMethod(ownerType, methodName, requirePublic:=False, requirePrivate:=True) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error(
                    "DRAVOLIOApplicationOwnership.MissingPrivateMethod." & methodName,
                    summary))
            End If
        End Sub

        ''' <summary>
        ''' Uses the same public lookup as RequirePublicInstanceMethod with the outcome inverted,
        ''' recording a PublicGeometryBypass error when a match is found.
        ''' </summary>
        Private Shared Sub RequireNoPublicInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding),
                                                         ownerType As Type,
                                                         methodName As String,
                                                         summary As String)
            If HasMethod(ownerType, methodName, requirePublic:=True, requirePrivate:=False) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error(
                    "DRAVOLIOApplicationOwnership.PublicGeometryBypass." & methodName,
                    summary))
            End If
        End Sub

        Private Shared Sub RequirePrivateInstanceField(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding),
                                                       ownerType As Type,
                                                       fieldName As String,
                                                       summary As String)
            ' The lookup covers only non-public instance fields. A public field with this name is
            ' not returned and is reported as missing.
            Dim field = ownerType.GetField(fieldName, BindingFlags.Instance Or BindingFlags.NonPublic)
            ' IsPrivate excludes Friend, Protected and Protected Friend fields, even though all of
            ' them pass the NonPublic lookup.
            If field Is Nothing OrElse Not field.IsPrivate Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error(
                    "DRAVOLIOApplicationOwnership.MissingPrivateField." & fieldName,
                    summary))
            End If
        End Sub

        Private Shared Sub RequireNonPublicSetter(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding),
                                                  ownerType As Type,
                                                  propertyName As String,
                                                  summary As String)
            ' Both visibilities are searched, so a property with only non-public accessors is
            ' still found and judged by its setter rather than reported as missing.
            Dim [property] = ownerType.GetProperty(propertyName,
                                                   BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If [property] Is Nothing Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error(
                    "DRAVOLIOApplicationOwnership.MissingProperty." & propertyName,
                    summary))
                Return
            End If

            ' GetSetMethod(True) returns the setter whatever its visibility. A Friend or Private
            ' setter therefore passes, while a public setter, or no setter at all, is recorded
            ' under the PublicSetter key.
            Dim setter = [property].GetSetMethod(True)
            If setter Is Nothing OrElse setter.IsPublic Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error(
                    "DRAVOLIOApplicationOwnership.PublicSetter." & propertyName,
                    summary))
            End If
        End Sub

        ''' <summary>
        ''' Reports whether the type has an instance method with the exact name at the requested
        ''' visibility; overloads are tried in turn and the first acceptable one ends the search.
        ''' With requirePublic True only public methods count. With it False only non-public ones
        ''' count, narrowed to private when requirePrivate is True. For example, a type with a
        ''' public Add(Object) and a Friend Add(Object, Int32) satisfies both the public and the
        ''' non-public query for Add.
        ''' </summary>
        Private Shared Function HasMethod(ownerType As Type,
                                          methodName As String,
                                          requirePublic As Boolean,
                                          requirePrivate As Boolean) As Boolean
            ' A null type or blank name reports no match. The Require rules turn that into an
            ' error, while RequireNoPublicInstanceMethod treats it as a pass.
            If ownerType Is Nothing OrElse String.IsNullOrWhiteSpace(methodName) Then
                Return False
            End If

            ' Without DeclaredOnly, the result also includes instance methods inherited from base
            ' types, other than private ones, so an inherited member can satisfy a rule.
            Dim methods = ownerType.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            For Each method In methods
                ' The ordinal comparison is case-sensitive even though Visual Basic member names
                ' are not, so "add" would not match Add.
                If method Is Nothing OrElse Not String.Equals(method.Name, methodName, StringComparison.Ordinal) Then
                    Continue For
                End If
                If requirePublic AndAlso Not method.IsPublic Then
                    Continue For
                End If
                If Not requirePublic AndAlso method.IsPublic Then
                    Continue For
                End If
                If requirePrivate AndAlso Not method.IsPrivate Then
                    Continue For
                End If
                Return True
            Next

            Return False
        End Function
    End Class

End Namespace
