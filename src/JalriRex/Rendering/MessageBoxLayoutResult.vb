Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Resultado final del layout de MessageBox.
    ''' Contiene los rectángulos, líneas envueltas y elementos activos ya posicionados.
    ''' </summary>
    Friend NotInheritable Class MessageBoxLayoutResult

        ''' <summary>
        ''' Panel principal.
        ''' </summary>
        Public Property PanelRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Espacio reservado para el ícono de la empresa.
        ''' </summary>
        Public Property CompanyIconRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Encabezado del componente.
        ''' </summary>
        Public Property HeaderRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Rectángulo del ícono semántico dentro del encabezado.
        ''' </summary>
        Public Property IconRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Rectángulo del botón cerrar.
        ''' </summary>
        Public Property CloseRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Rectángulo del título.
        ''' </summary>
        Public Property TitleRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Bloque central natural del contenido.
        ''' </summary>
        Public Property ContentRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Viewport visible del contenido desplazable.
        ''' </summary>
        Public Property ContentViewportRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Carril reservado para la barra de scroll visual.
        ''' </summary>
        Public Property ContentScrollRailRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Rectángulo del mensaje principal.
        ''' </summary>
        Public Property MessageRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Rectángulo del texto secundario/detalle.
        ''' </summary>
        Public Property DetailRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Bloque contenedor de botones.
        ''' </summary>
        Public Property ButtonsBlockRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Fila principal de botones.
        ''' </summary>
        Public Property ButtonsRowRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Rectángulos reales de cada botón.
        ''' </summary>
        Public Property ButtonRects As New List(Of SKRect)

        ''' <summary>
        ''' Líneas envueltas del título.
        ''' </summary>
        Public Property TitleLines As New List(Of String)

        ''' <summary>
        ''' Líneas envueltas del mensaje.
        ''' </summary>
        Public Property MessageLines As New List(Of String)

        ''' <summary>
        ''' Líneas envueltas del detalle.
        ''' </summary>
        Public Property DetailLines As New List(Of String)

        ''' <summary>
        ''' Borde izquierdo del área de texto central.
        ''' </summary>
        Public Property TextLeft As Single = 0.0F

        ''' <summary>
        ''' Borde derecho del área de texto central.
        ''' </summary>
        Public Property TextRight As Single = 0.0F

        ''' <summary>
        ''' Altura final del encabezado.
        ''' </summary>
        Public Property HeaderHeight As Single = 0.0F

        ''' <summary>
        ''' Tamaño final del ícono semántico.
        ''' </summary>
        Public Property MessageIconSize As Single = 0.0F

        ''' <summary>
        ''' Tamaño final del ícono de empresa.
        ''' </summary>
        Public Property CompanyIconSize As Single = 0.0F

        ''' <summary>
        ''' Tamaño final del botón cerrar.
        ''' </summary>
        Public Property CloseButtonSize As Single = 0.0F

        ''' <summary>
        ''' Número de filas visibles de botones.
        ''' </summary>
        Public Property ButtonsRowCount As Integer = 0
        ''' <summary>
        ''' Indica si el contenido supera el viewport visible y requiere scroll.
        ''' </summary>
        Public Property HasScrollableContent As Boolean
        ''' <summary>
        ''' Desplazamiento máximo permitido del contenido.
        ''' </summary>
        Public Property MaxContentScrollOffsetY As Single

        ' Paso 23
        Public Property CheckBoxRowRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Box and label of the checkbox row. Like every rect here they stay SKRect.Empty until
        ''' assigned, so an empty rect means the checkbox row was not laid out.
        ''' </summary>
        Public Property CheckBoxBoxRect As SKRect = SKRect.Empty
        Public Property CheckBoxTextRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Content area reported by the panel shell. The measure pass sizes message, detail,
        ''' company icon, checkbox and buttons inside the shell's content rect rather than the whole
        ''' panel, so this can be smaller than PanelRect.
        ''' </summary>
        Public Property ShellContentRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Defaults to Nothing, and the measure pass gives up when the shell returns Nothing, so
        ''' readers must check it before use.
        ''' </summary>
        Public Property ShellResult As DRAVOLIOPanelShellResult = Nothing
    End Class

End Namespace
