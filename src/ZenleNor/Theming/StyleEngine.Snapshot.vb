' Resolves the colours a button uses from its personality and intent. ButtonPersonalityThemeRecipe
' groups four variant recipes (Default, Primary, Subtle, Danger). ButtonPersonalityTheme validates
' such a recipe and flattens it into per-intent fields. ButtonTheme keeps one
' ButtonPersonalityTheme per personality and answers Surface, Text and Interaction lookups by
' choosing the personality first and the intent second. The IMASButtonTheme implementations
' forward to the Friend methods, so both routes give the same result. An unknown personality
' throws, while an unknown intent falls back to the Default variant.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Answers button colour lookups for the two personalities, DRAVOLIO and Tal, and the four intents.
    ''' Each answer is one of twelve values fixed at construction, so repeated calls for the same
    ''' pair return the same data.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ButtonTheme
        Implements IMASButtonTheme

        ''' <summary>
        ''' Both fields are set once in the constructor, which rejects Nothing, so
        ''' GetPersonalityTheme never hands back Nothing.
        ''' </summary>
        Private ReadOnly _dravolio As ButtonPersonalityTheme
        Private ReadOnly _tal As ButtonPersonalityTheme

        ''' <summary>
        ''' Either argument being Nothing throws ArgumentNullException before any field is set.
        ''' </summary>
        Friend Sub New(
            ByVal dravolio As ButtonPersonalityTheme,
            ByVal tal As ButtonPersonalityTheme
        )

            If dravolio Is Nothing Then
                Throw New ArgumentNullException(NameOf(dravolio))
            End If
            If tal Is Nothing Then
                Throw New ArgumentNullException(NameOf(tal))
            End If

            _dravolio = dravolio
            _tal = tal
        End Sub

        ''' <summary>
        ''' Example: Tal with Danger returns _tal.DangerSurface. Because the result is a structure,
        ''' the caller gets its own copy, and a later change to that copy does not reach the theme.
        ''' </summary>
        Friend Function Surface(
            ByVal personality As Components.DRAVOLIOButtonPersonality,
            ByVal intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOButtonSurfaceTheme

            Dim set_ = GetPersonalityTheme(personality)

            ' Case Else covers Default and any other value the enum variable holds, including an
            ' integer cast to the enum. A new intent added without its own Case here will get
            ' Default colours rather than an error.
            Select Case intent
                Case DRAVOLIOButtonIntent.Primary : Return set_.PrimarySurface
                Case DRAVOLIOButtonIntent.Subtle : Return set_.SubtleSurface
                Case DRAVOLIOButtonIntent.Danger : Return set_.DangerSurface
                Case Else : Return set_.DefaultSurface
            End Select
        End Function

        ''' <summary>
        ''' The interface member is implemented privately and forwards to the Friend method, so
        ''' interface callers and direct callers cannot receive different answers.
        ''' </summary>
        Private Function SurfaceIMASButtonTheme_Surface(
            ByVal personality As Components.DRAVOLIOButtonPersonality,
            ByVal intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOButtonSurfaceTheme Implements IMASButtonTheme.Surface
            Return Surface(personality, intent)
        End Function

        ''' <summary>
        ''' Uses the same intent-to-variant mapping as Surface and Interaction, so a change to one
        ''' of these three Select blocks has to be made in all three.
        ''' </summary>
        Friend Function Text(
            ByVal personality As Components.DRAVOLIOButtonPersonality,
            ByVal intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOButtonTextTheme

            Dim set_ = GetPersonalityTheme(personality)

            Select Case intent
                Case DRAVOLIOButtonIntent.Primary : Return set_.PrimaryText
                Case DRAVOLIOButtonIntent.Subtle : Return set_.SubtleText
                Case DRAVOLIOButtonIntent.Danger : Return set_.DangerText
                Case Else : Return set_.DefaultText
            End Select
        End Function

        Private Function TextIMASButtonTheme_Text(
            ByVal personality As Components.DRAVOLIOButtonPersonality,
            ByVal intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOButtonTextTheme Implements IMASButtonTheme.Text
            Return Text(personality, intent)
        End Function

        ''' <summary>
        ''' Returns the stored class instance itself, so repeated calls for the same pair yield the
        ''' same reference, which is also the one held by the recipe.
        ''' </summary>
        Friend Function Interaction(
            ByVal personality As Components.DRAVOLIOButtonPersonality,
            ByVal intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOButtonInteractionTheme

            Dim set_ = GetPersonalityTheme(personality)

            Select Case intent
                Case DRAVOLIOButtonIntent.Primary : Return set_.PrimaryInteraction
                Case DRAVOLIOButtonIntent.Subtle : Return set_.SubtleInteraction
                Case DRAVOLIOButtonIntent.Danger : Return set_.DangerInteraction
                Case Else : Return set_.DefaultInteraction
            End Select
        End Function

        Private Function InteractionIMASButtonTheme_Interaction(
            ByVal personality As Components.DRAVOLIOButtonPersonality,
            ByVal intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOButtonInteractionTheme Implements IMASButtonTheme.Interaction
            Return Interaction(personality, intent)
        End Function

        ''' <summary>
        ''' Unlike intents there is no fallback: any value other than DRAVOLIO or Tal throws
        ''' ArgumentOutOfRangeException carrying the bad value. This happens before the intent is
        ''' examined, so an invalid personality fails even when the intent is valid.
        ''' </summary>
        Private Function GetPersonalityTheme(
            ByVal personality As Components.DRAVOLIOButtonPersonality
        ) As ButtonPersonalityTheme

            Select Case personality
                Case Components.DRAVOLIOButtonPersonality.DRAVOLIO : Return _dravolio
                Case Components.DRAVOLIOButtonPersonality.Tal : Return _tal
                Case Else
                    Throw New ArgumentOutOfRangeException(
                        NameOf(personality),
                        personality,
                        "Unsupported button personality."
                    )
            End Select
        End Function

    End Class

    ''' <summary>
    ''' Flattens one personality's recipe into twelve fields, four intents times surface, text and
    ''' interaction, so lookups never pass through the recipe. It also guarantees that none of the
    ''' interaction fields is Nothing.
    ''' </summary>
    Friend NotInheritable Class ButtonPersonalityTheme

        Private ReadOnly _DefaultSurface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _PrimarySurface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _SubtleSurface As DRAVOLIOButtonSurfaceTheme
        Private ReadOnly _DangerSurface As DRAVOLIOButtonSurfaceTheme

        Private ReadOnly _DefaultText As DRAVOLIOButtonTextTheme
        Private ReadOnly _PrimaryText As DRAVOLIOButtonTextTheme
        Private ReadOnly _SubtleText As DRAVOLIOButtonTextTheme
        Private ReadOnly _DangerText As DRAVOLIOButtonTextTheme

        Private ReadOnly _DefaultInteraction As DRAVOLIOButtonInteractionTheme
        Private ReadOnly _PrimaryInteraction As DRAVOLIOButtonInteractionTheme
        Private ReadOnly _SubtleInteraction As DRAVOLIOButtonInteractionTheme
        Private ReadOnly _DangerInteraction As DRAVOLIOButtonInteractionTheme

        ''' <summary>
        ''' Checks run in a fixed order: the recipe, then the four variants, then their four
        ''' interactions. The first failure throws, and all of them come before any field is
        ''' assigned. Surface and Text are structures and cannot be Nothing, so they need no check.
        ''' </summary>
        Friend Sub New(ByVal recipe As ButtonPersonalityThemeRecipe)

            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' A missing part of the argument is reported as InvalidOperationException with the
            ' path in the message, rather than ArgumentNullException, which is kept for a missing
            ' recipe itself.
            If recipe.Default Is Nothing Then
                Throw New InvalidOperationException("Recipe.Default is Nothing.")
            End If

            If recipe.Primary Is Nothing Then
                Throw New InvalidOperationException("Recipe.Primary is Nothing.")
            End If

            If recipe.Subtle Is Nothing Then
                Throw New InvalidOperationException("Recipe.Subtle is Nothing.")
            End If

            If recipe.Danger Is Nothing Then
                Throw New InvalidOperationException("Recipe.Danger is Nothing.")
            End If

            If recipe.Default.Interaction Is Nothing Then
                Throw New InvalidOperationException("Recipe.Default.Interaction is Nothing.")
            End If

            If recipe.Primary.Interaction Is Nothing Then
                Throw New InvalidOperationException("Recipe.Primary.Interaction is Nothing.")
            End If

            If recipe.Subtle.Interaction Is Nothing Then
                Throw New InvalidOperationException("Recipe.Subtle.Interaction is Nothing.")
            End If

            If recipe.Danger.Interaction Is Nothing Then
                Throw New InvalidOperationException("Recipe.Danger.Interaction is Nothing.")
            End If

            ' Surface and text are structures, so these assignments copy the colours into this
            ' object.
            _DefaultSurface = recipe.Default.Surface
            _PrimarySurface = recipe.Primary.Surface
            _SubtleSurface = recipe.Subtle.Surface
            _DangerSurface = recipe.Danger.Surface

            _DefaultText = recipe.Default.Text
            _PrimaryText = recipe.Primary.Text
            _SubtleText = recipe.Subtle.Text
            _DangerText = recipe.Danger.Text

            ' DRAVOLIOButtonInteractionTheme is a class, so the same instance stays shared with the
            ' recipe. Its members are read-only, so sharing it cannot change these colours later.
            _DefaultInteraction = recipe.Default.Interaction
            _PrimaryInteraction = recipe.Primary.Interaction
            _SubtleInteraction = recipe.Subtle.Interaction
            _DangerInteraction = recipe.Danger.Interaction
        End Sub

        ''' <summary>
        ''' These read-only properties are what ButtonTheme's Select blocks read, one per intent and
        ''' colour group.
        ''' </summary>
        Friend ReadOnly Property DefaultSurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _DefaultSurface
            End Get
        End Property

        Friend ReadOnly Property PrimarySurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _PrimarySurface
            End Get
        End Property

        Friend ReadOnly Property SubtleSurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _SubtleSurface
            End Get
        End Property

        Friend ReadOnly Property DangerSurface As DRAVOLIOButtonSurfaceTheme
            Get
                Return _DangerSurface
            End Get
        End Property

        Friend ReadOnly Property DefaultText As DRAVOLIOButtonTextTheme
            Get
                Return _DefaultText
            End Get
        End Property

        Friend ReadOnly Property PrimaryText As DRAVOLIOButtonTextTheme
            Get
                Return _PrimaryText
            End Get
        End Property

        Friend ReadOnly Property SubtleText As DRAVOLIOButtonTextTheme
            Get
                Return _SubtleText
            End Get
        End Property

        Friend ReadOnly Property DangerText As DRAVOLIOButtonTextTheme
            Get
                Return _DangerText
            End Get
        End Property

        Friend ReadOnly Property DefaultInteraction As DRAVOLIOButtonInteractionTheme
            Get
                Return _DefaultInteraction
            End Get
        End Property

        Friend ReadOnly Property PrimaryInteraction As DRAVOLIOButtonInteractionTheme
            Get
                Return _PrimaryInteraction
            End Get
        End Property

        Friend ReadOnly Property SubtleInteraction As DRAVOLIOButtonInteractionTheme
            Get
                Return _SubtleInteraction
            End Get
        End Property

        Friend ReadOnly Property DangerInteraction As DRAVOLIOButtonInteractionTheme
            Get
                Return _DangerInteraction
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Holds one personality's four variant recipes. The constructor accepts Nothing for any of
    ''' them, and ButtonPersonalityTheme is where a missing variant is rejected.
    ''' </summary>
    Friend NotInheritable Class ButtonPersonalityThemeRecipe

        Private ReadOnly _Default As ButtonVariantRecipe
        Private ReadOnly _Primary As ButtonVariantRecipe
        Private ReadOnly _Subtle As ButtonVariantRecipe
        Private ReadOnly _Danger As ButtonVariantRecipe

        ''' <summary>
        ''' All four parameters share one type, so the order default, primary, subtle, danger
        ''' decides which variant each intent receives. The brackets are needed because Default is a
        ''' Visual Basic keyword.
        ''' </summary>
        Friend Sub New(
            ByVal [default] As ButtonVariantRecipe,
            ByVal primary As ButtonVariantRecipe,
            ByVal subtle As ButtonVariantRecipe,
            ByVal danger As ButtonVariantRecipe
        )
            _Default = [default]
            _Primary = primary
            _Subtle = subtle
            _Danger = danger
        End Sub

        ''' <summary>
        ''' The brackets let the keyword Default serve as the property name, and callers can still
        ''' write recipe.Default without them.
        ''' </summary>
        Friend ReadOnly Property [Default] As ButtonVariantRecipe
            Get
                Return _Default
            End Get
        End Property

        Friend ReadOnly Property Primary As ButtonVariantRecipe
            Get
                Return _Primary
            End Get
        End Property

        Friend ReadOnly Property Subtle As ButtonVariantRecipe
            Get
                Return _Subtle
            End Get
        End Property

        Friend ReadOnly Property Danger As ButtonVariantRecipe
            Get
                Return _Danger
            End Get
        End Property

    End Class

End Namespace
