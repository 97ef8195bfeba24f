' Maps component keys to builder delegates that draw a component's capture scene into a context.
' Keys are trimmed and compared case-insensitively, so " Button " and "button" name the same
' entry. A key must be registered before Build can use it, and Build throws rather than skipping a
' key it does not know.
Option Explicit On
Option Strict On

Namespace ZenleNor.Verification
''' <summary>
''' Stores component-specific capture builders by stable componentKey.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationCaptureSceneRegistry

    Private ReadOnly _scenes As New Dictionary(Of String, Action(Of DRAVOLIORenderVerificationCaptureContext, DRAVOLIORenderVerificationScenario))(
        StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Throws for a null, empty or whitespace key, for a null builder, and for a key already
    ''' present in any casing, so each key is registered at most once.
    ''' </summary>
    Friend Sub Register(componentKey As String,
                        builder As Action(Of DRAVOLIORenderVerificationCaptureContext, DRAVOLIORenderVerificationScenario))
        Dim normalizedKey = (If(componentKey, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(normalizedKey) Then
            Throw New ArgumentException("A render-verification component key is required.", NameOf(componentKey))
        End If

        If builder Is Nothing Then Throw New ArgumentNullException(NameOf(builder))

        If _scenes.ContainsKey(normalizedKey) Then
            Throw New InvalidOperationException(
                "Render-verification capture scene is already registered for component key '" &
                normalizedKey & "'.")
        End If

        _scenes.Add(normalizedKey, builder)
    End Sub

    Friend ReadOnly Property Count As Integer
        Get
            Return _scenes.Count
        End Get
    End Property

    ''' <summary>
    ''' Copies the keys into a new list on every call, so later registrations do not change a list
    ''' that was already returned.
    ''' </summary>
    Friend ReadOnly Property Keys As IReadOnlyList(Of String)
        Get
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(
                New List(Of String)(_scenes.Keys))
        End Get
    End Property

    Friend Function Contains(componentKey As String) As Boolean
        Dim normalizedKey = (If(componentKey, String.Empty)).Trim()
        ' A null or blank key gives False without consulting the dictionary.
        Return normalizedKey.Length > 0 AndAlso _scenes.ContainsKey(normalizedKey)
    End Function

    Friend Sub Build(componentKey As String,
                     context As DRAVOLIORenderVerificationCaptureContext,
                     scenario As DRAVOLIORenderVerificationScenario)
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        If scenario Is Nothing Then Throw New ArgumentNullException(NameOf(scenario))

        ' A null key becomes empty, and no empty key can ever be registered, so it fails the
        ' lookup below and gets the not-registered error.
        Dim normalizedKey = (If(componentKey, String.Empty)).Trim()
        Dim builder As Action(Of DRAVOLIORenderVerificationCaptureContext, DRAVOLIORenderVerificationScenario) = Nothing
        If Not _scenes.TryGetValue(normalizedKey, builder) Then
            Throw New InvalidOperationException(
                "No render-verification capture scene is registered for component key '" &
                normalizedKey & "'.")
        End If

        builder.Invoke(context, scenario)
    End Sub

End Class
End Namespace
