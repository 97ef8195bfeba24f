' Immutable value holders for a render-verification inventory. Facts and metrics each carry four
' trimmed strings, and the snapshot holds counts plus read-only copies of the metric and fact
' lists. IsRegistryAligned folds the counts into a single pass-or-fail check.
Option Explicit On
Option Strict On

Namespace ZenleNor.Verification
Friend NotInheritable Class DRAVOLIORenderVerificationInventoryFact

    ''' <summary>
    ''' Every text field is stored trimmed, with Nothing turned into an empty string, so readers
    ''' never get a null.
    ''' </summary>
    Friend Sub New(category As String,
                   name As String,
                   value As String,
                   state As String)
        Me.Category = Normalize(category)
        Me.Name = Normalize(name)
        Me.Value = Normalize(value)
        Me.State = Normalize(state)
    End Sub

    Friend ReadOnly Property Category As String
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Value As String
    Friend ReadOnly Property State As String

    Private Shared Function Normalize(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

End Class

Friend NotInheritable Class DRAVOLIORenderVerificationInventoryMetric

    ''' <summary>
    ''' Uses the same normalisation as the fact class: Nothing becomes empty and surrounding
    ''' whitespace is removed.
    ''' </summary>
    Friend Sub New(name As String,
                   value As String,
                   boundary As String,
                   state As String)
        Me.Name = Normalize(name)
        Me.Value = Normalize(value)
        Me.Boundary = Normalize(boundary)
        Me.State = Normalize(state)
    End Sub

    Friend ReadOnly Property Name As String
    Friend ReadOnly Property Value As String
    Friend ReadOnly Property Boundary As String
    Friend ReadOnly Property State As String

    Private Shared Function Normalize(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

End Class

Friend NotInheritable Class DRAVOLIORenderVerificationInventorySnapshot

    Friend Sub New(targetCount As Integer,
                   scenarioCount As Integer,
                   componentKeyCount As Integer,
                   registeredSceneCount As Integer,
                   metrics As IEnumerable(Of DRAVOLIORenderVerificationInventoryMetric),
                   facts As IEnumerable(Of DRAVOLIORenderVerificationInventoryFact))

        ' Negative counts are stored as zero.
        Me.TargetCount = Math.Max(0, targetCount)
        Me.ScenarioCount = Math.Max(0, scenarioCount)
        Me.ComponentKeyCount = Math.Max(0, componentKeyCount)
        Me.RegisteredSceneCount = Math.Max(0, registeredSceneCount)

        ' The sequences are copied once here, so later changes to the caller's collections do not
        ' show, and a null argument gives an empty list.
        Dim metricList As New List(Of DRAVOLIORenderVerificationInventoryMetric)()
        If metrics IsNot Nothing Then metricList.AddRange(metrics)
        Me.Metrics = metricList.AsReadOnly()

        Dim factList As New List(Of DRAVOLIORenderVerificationInventoryFact)()
        If facts IsNot Nothing Then factList.AddRange(facts)
        Me.Facts = factList.AsReadOnly()
    End Sub

    Friend ReadOnly Property TargetCount As Integer
    Friend ReadOnly Property ScenarioCount As Integer
    Friend ReadOnly Property ComponentKeyCount As Integer
    Friend ReadOnly Property RegisteredSceneCount As Integer
    Friend ReadOnly Property Metrics As IReadOnlyList(Of DRAVOLIORenderVerificationInventoryMetric)
    Friend ReadOnly Property Facts As IReadOnlyList(Of DRAVOLIORenderVerificationInventoryFact)

    ''' <summary>
    ''' True only when every count is positive and there are at least as many registered scenes as
    ''' component keys. For example, 3 targets, 40 scenarios, 12 keys and 12 scenes pass. With 11
    ''' scenes it fails, and zero keys fail whatever the scene count.
    ''' </summary>
    Friend ReadOnly Property IsRegistryAligned As Boolean
        Get
            Return RegisteredSceneCount >= ComponentKeyCount AndAlso
                   ComponentKeyCount > 0 AndAlso
                   ScenarioCount > 0 AndAlso
                   TargetCount > 0
        End Get
    End Property

End Class
End Namespace
