' Answers IButtonTheme lookups in two steps: first the DRAVOLIO or Tal personality theme, then the
' variant for the button intent. Surface, Text and Interaction all take this path through
' GetPersonalityTheme. That method throws for any other personality, while each intent switch
' falls back to the default variant. Both personality themes are fixed at construction and never
' reassigned, so every lookup on one instance returns the same values.
Option Strict On
Option Explicit On

Imports JalriRex.Components

Namespace JalriRex.Theming
    Public NotInheritable Class ButtonTheme
        Implements IButtonTheme

        ''' <summary>
        ''' Set once in the constructor and never Nothing after it, which lets the lookups skip null
        ''' checks.
        ''' </summary>
        Private ReadOnly _dravolio As ButtonPersonalityTheme
        Private ReadOnly _tal As ButtonPersonalityTheme

        Friend Sub New(dravolio As ButtonPersonalityTheme, tal As ButtonPersonalityTheme)
            If dravolio Is Nothing Then Throw New ArgumentNullException(NameOf(dravolio))
            If tal Is Nothing Then Throw New ArgumentNullException(NameOf(tal))

            _dravolio = dravolio
            _tal = tal
        End Sub

        ''' <summary>
        ''' Example: Tal with intent Danger returns _tal.DangerSurface; DRAVOLIO with any intent
        ''' other than Primary, Subtle or Danger returns _dravolio.DefaultSurface.
        ''' </summary>
        Public Function Surface(personality As ButtonPersonality, intent As ButtonIntent) As ButtonSurfaceTheme Implements IButtonTheme.Surface
            Dim p As ButtonPersonalityTheme = GetPersonalityTheme(personality)

            Select Case intent
                Case ButtonIntent.Primary
                    Return p.PrimarySurface
                Case ButtonIntent.Subtle
                    Return p.SubtleSurface
                Case ButtonIntent.Danger
                    Return p.DangerSurface
                ' Any other intent value, including one outside the enumeration, maps to the
                ' default variant instead of throwing.
                Case Else
                    Return p.DefaultSurface
            End Select
        End Function

        Public Function Text(personality As ButtonPersonality, intent As ButtonIntent) As ButtonTextTheme Implements IButtonTheme.Text
            Dim p As ButtonPersonalityTheme = GetPersonalityTheme(personality)

            Select Case intent
                Case ButtonIntent.Primary
                    Return p.PrimaryText
                Case ButtonIntent.Subtle
                    Return p.SubtleText
                Case ButtonIntent.Danger
                    Return p.DangerText
                Case Else
                    Return p.DefaultText
            End Select
        End Function

        ''' <summary>
        ''' Returns a reference shared with the personality theme, whereas Surface and Text return
        ''' copies of structures.
        ''' </summary>
        Public Function Interaction(personality As ButtonPersonality, intent As ButtonIntent) As ButtonInteractionTheme Implements IButtonTheme.Interaction
            Dim p As ButtonPersonalityTheme = GetPersonalityTheme(personality)

            Select Case intent
                Case ButtonIntent.Primary
                    Return p.PrimaryInteraction
                Case ButtonIntent.Subtle
                    Return p.SubtleInteraction
                Case ButtonIntent.Danger
                    Return p.DangerInteraction
                Case Else
                    Return p.DefaultInteraction
            End Select
        End Function

        ''' <summary>
        ''' Unlike intent, an unrecognized personality throws, because only DRAVOLIO and Tal themes are
        ''' held.
        ''' </summary>
        Private Function GetPersonalityTheme(personality As ButtonPersonality) As ButtonPersonalityTheme
            Select Case personality
                Case ButtonPersonality.DRAVOLIO
                    Return _dravolio
                Case ButtonPersonality.Tal
                    Return _tal
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(personality), personality, "Unsupported button personality.")
            End Select
        End Function
    End Class
End Namespace
