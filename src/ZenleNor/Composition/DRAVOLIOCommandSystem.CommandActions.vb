#Region "Imports"

Imports ZenleNor.Theming
Imports ZenleNor.Controls

#End Region

Namespace ZenleNor.Composition

#Region "DRAVOLIOCommandActionsOverflowPresenterRegistry"

    ''' <summary>
    ''' Registro interno del rendering globale di overflow dentro il layer Composition.
    ''' Associa ad ogni host il presenter che apre le azioni straripanti
    ''' in una popup vicina alla toolbar.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandActionsOverflowPresenterRegistry

#Region "Fields"

        ''' <summary>
        ''' Tabella dei presenter attivi, indicizzata per ThemeHost.
        ''' In questo modo la visualizzazione viene aperta nel top-level corretto.
        ''' </summary>
        Private Shared ReadOnly _presenters As New Dictionary(Of ThemeHost, OverflowPresenter)()

        ''' <summary>
        ''' Oggetto di sincronizzazione per rendere thread-safe la tabella.
        ''' </summary>
        Private Shared ReadOnly _syncRoot As New Object()

#End Region

#Region "Delegate"

        ''' <summary>
        ''' Firma del presenter globale. L'ancora serve a misurare la posizione
        ''' della toolbar.
        ''' </summary>
        Friend Delegate Sub OverflowPresenter(
            anchorControl As DRAVOLIOControlBase,
            overflowActions As IReadOnlyList(Of DRAVOLIOControlBase))

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Costruttore privato: la classe contiene solo membri statici.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Registration"

        ''' <summary>
        ''' Registra il presenter globale associato ad un host.
        ''' </summary>
        Friend Shared Sub Register(host As ThemeHost,
                                   presenter As OverflowPresenter)

            ' Nothing for either argument is ignored silently rather than throwing.
            If host Is Nothing OrElse
               presenter Is Nothing Then

                Return

            End If

            SyncLock _syncRoot

                ' Registering again for the same host replaces the previous presenter, so the last
                ' registration wins.
                _presenters(host) = presenter

            End SyncLock

        End Sub

        ''' <summary>
        ''' Rimuove il presenter associato ad un host.
        ''' Previene riferimenti obsoleti quando una toolbar viene dismessa.
        ''' </summary>
        Friend Shared Sub Unregister(host As ThemeHost)

            If host Is Nothing Then

                Return

            End If

            SyncLock _syncRoot

                If _presenters.ContainsKey(host) Then

                    _presenters.Remove(host)

                End If

            End SyncLock

        End Sub

        ''' <summary>
        ''' Prova ad aprire la finestra globale di overflow per l'ancora indicata.
        ''' Restituisce False se manca il contesto host o non esiste un presenter
        ''' registrato.
        ''' </summary>
        Friend Shared Function TryPresent(anchorControl As DRAVOLIOControlBase,
                                          overflowActions As IReadOnlyList(Of DRAVOLIOControlBase)) As Boolean

            If anchorControl Is Nothing Then

                Return False

            End If

            ' An empty action list counts as nothing to present, so no popup opens for zero
            ' actions.
            If overflowActions Is Nothing OrElse
               overflowActions.Count = 0 Then

                Return False

            End If

            Dim presenter As OverflowPresenter = Nothing
            ' The presenter is chosen by the anchor's host, so each top-level window opens
            ' overflow through its own presenter.
            Dim host As ThemeHost = anchorControl.Host

            If host Is Nothing Then

                Return False

            End If

            ' The lock covers only the lookup. Leaving the SyncLock through Return still releases
            ' it.
            SyncLock _syncRoot

                If Not _presenters.TryGetValue(host,
                                               presenter) Then

                    Return False

                End If

            End SyncLock

            If presenter Is Nothing Then

                Return False

            End If

            ' The presenter runs outside the lock, so other threads can register or unregister
            ' while the popup opens. Any exception it throws reaches the caller.
            presenter.Invoke(anchorControl,
                             overflowActions)

            Return True

        End Function

#End Region

    End Class

#End Region

End Namespace
