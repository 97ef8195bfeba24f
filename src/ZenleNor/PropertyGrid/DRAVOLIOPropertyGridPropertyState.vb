' Holds the state behind one property-grid row, either a manual value kept in its own fields or a
' live binding to a public property of an object through reflection. For bound rows, each read of
' Value or ValueText first pulls the current value from the object, so the cached fields are only
' a fallback. Edits enter through TrySetValue or TrySetValueText, which refuse read-only rows,
' convert the input to the declared type and then share CommitValue. CommitValue compares against
' the freshly read value, writes through to the object, and updates the cache only after a
' successful write.
Imports System.Reflection
Imports System.Globalization
Imports System.ComponentModel

Namespace ZenleNor.PropertyGrid
''' <summary>
''' Internal runtime state behind one DRAVOLIO PropertyGrid row.
''' This state can carry manually registered values for tests/tool
''' preparation and object-bound values from public properties.
''' It still must not create visible ListBox rows or editor controls.
''' </summary>
Friend NotInheritable Class DRAVOLIOPropertyGridPropertyState

    ''' <summary>
    ''' Nothing for manual rows; together with _propertyInfo it decides whether reads and writes go
    ''' to a live object.
    ''' </summary>
    Private ReadOnly _target As Object
    Private ReadOnly _propertyInfo As PropertyInfo
    ''' <summary>
    ''' Cached value and its formatted text; for manual rows these are the only storage, for bound
    ''' rows RefreshFromTarget overwrites them.
    ''' </summary>
    Private _value As Object
    Private _valueText As String

    ''' <summary>
    ''' Category, Name and DisplayName are normalized with fallbacks, and DisplayName falls back to
    ''' the already normalized Name.
    ''' </summary>
    Private Sub New(category As String,
                    name As String,
                    displayName As String,
                    value As Object,
                    valueType As Type,
                    kind As DRAVOLIOPropertyGridValueKind,
                    isEditable As Boolean,
                    target As Object,
                    propertyInfo As PropertyInfo)
        Me.Category = DRAVOLIOPropertyGridText.Normalize(category, "General")
        Me.Name = DRAVOLIOPropertyGridText.Normalize(name, "Property")
        Me.DisplayName = DRAVOLIOPropertyGridText.Normalize(displayName, Me.Name)
        _value = value
        ' Without a declared type, the runtime type of the value is used, or String when the value
        ' is also Nothing; CreateManual("Layout", "Width", 240.0, True) gives Double.
        Me.ValueType = If(valueType, If(value Is Nothing, GetType(String), value.GetType()))
        Me.Kind = kind
        Me.IsEditable = isEditable
        _target = target
        _propertyInfo = propertyInfo
        _valueText = DRAVOLIOPropertyGridText.FormatValue(value)
    End Sub

    ' Object-bound rows read like the public DRAVOLIO Item, so PublicPropertyGrid/debug wording
    ' can use these properties as they are.
    Friend ReadOnly Property Category As String
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property DisplayName As String
    Friend ReadOnly Property ValueType As Type
    Friend ReadOnly Property Kind As DRAVOLIOPropertyGridValueKind
    Friend ReadOnly Property IsEditable As Boolean

    Friend ReadOnly Property Value As Object
        Get
            ' Refreshing on every get keeps Value in step with changes made to the object outside
            ' the grid.
            RefreshFromTarget()
            Return _value
        End Get
    End Property

    Friend ReadOnly Property ValueText As String
        Get
            RefreshFromTarget()
            Return _valueText
        End Get
    End Property

    Friend ReadOnly Property KindName As String
        Get
            Return Kind.ToString()
        End Get
    End Property

    ' Reports whether this state can write through to a live LaunchWin object.
    Friend ReadOnly Property IsObjectBound As Boolean
        Get
            ' Only states from CreateBound satisfy this, since CreateManual passes Nothing for
            ' both.
            Return _target IsNot Nothing AndAlso _propertyInfo IsNot Nothing
        End Get
    End Property

    ' Tries to write a raw value. Returns changed-result evidence for engine
    ' history/invalidation; callers must not infer side effects from ValueText.
    Friend Function TrySetValue(value As Object) As DRAVOLIOPropertyGridEditResult
        ' The read-only check runs first, so no conversion or setter call is attempted on a
        ' read-only row.
        If Not IsEditable Then Return DRAVOLIOPropertyGridEditResult.Failed(Name, "Property is read-only.")

        Dim converted As Object = Nothing
        Dim message As String = String.Empty
        If Not TryConvertValue(value, converted, message) Then Return DRAVOLIOPropertyGridEditResult.Failed(Name, message)
        Return CommitValue(converted)
    End Function

    ' Tries to parse text using a small typed converter table. The table is
    ' intentionally narrow; custom classes can grow converters without leaking
    ' parsing code into rows/views/renderers.
    Friend Function TrySetValueText(text As String) As DRAVOLIOPropertyGridEditResult
        If Not IsEditable Then Return DRAVOLIOPropertyGridEditResult.Failed(Name, "Property is read-only.")

        Dim converted As Object = Nothing
        Dim message As String = String.Empty
        If Not TryConvertText(text, converted, message) Then Return DRAVOLIOPropertyGridEditResult.Failed(Name, message)
        Return CommitValue(converted)
    End Function

    ''' <summary>
    ''' The type comes from the runtime value, with String when the value is Nothing, and the name
    ''' doubles as the display name.
    ''' </summary>
    Friend Shared Function CreateManual(category As String, name As String, value As Object, isEditable As Boolean) As DRAVOLIOPropertyGridPropertyState
        Dim t As Type = If(value Is Nothing, GetType(String), value.GetType())
        Return New DRAVOLIOPropertyGridPropertyState(category, name, name, value, t, DRAVOLIOPropertyGridText.InferKind(t, value), isEditable, Nothing, Nothing)
    End Function

    Friend Shared Function CreateBound(target As Object,
                                      propertyInfo As PropertyInfo,
                                      fallbackCategory As String) As DRAVOLIOPropertyGridPropertyState
        ' Unlike CreateManual, a bound row needs both a target and a property, so it throws
        ' instead of defaulting.
        If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
        If propertyInfo Is Nothing Then Throw New ArgumentNullException(NameOf(propertyInfo))

        ' Match the DRAVOLIOPropertyGrid public metadata contract:
        ' CategoryAttribute -> Category, DisplayNameAttribute -> Name,
        ' ReadOnlyAttribute or no setter -> IsEditable is False.
        Dim category As String = fallbackCategory
        ' A CategoryAttribute overrides the fallback category that the caller passes in.
        Dim categoryAttr = TryCast(Attribute.GetCustomAttribute(propertyInfo, GetType(CategoryAttribute)), CategoryAttribute)
        If categoryAttr IsNot Nothing Then category = categoryAttr.Category

        Dim displayName As String = propertyInfo.Name
        Dim displayAttribute = TryCast(Attribute.GetCustomAttribute(propertyInfo, GetType(DisplayNameAttribute)), DisplayNameAttribute)
        If displayAttribute IsNot Nothing Then displayName = displayAttribute.DisplayName

        Dim readOnlyAttr = TryCast(Attribute.GetCustomAttribute(propertyInfo, GetType(ReadOnlyAttribute)), ReadOnlyAttribute)
        ' Editable only with a setter and no ReadOnlyAttribute saying read-only: a property with a
        ' setter marked ReadOnly(True) gives False, and a getter-only property gives False
        ' whatever its attributes.
        Dim isEditable As Boolean = propertyInfo.CanWrite AndAlso (readOnlyAttr Is Nothing OrElse Not readOnlyAttr.IsReadOnly)
        Dim value As Object = Nothing
        Try
            ' If the getter throws, the exception is passed to the diagnostic silencer and the
            ' state is still built with a Nothing value and the declared PropertyType.
            value = propertyInfo.GetValue(target, Nothing)
        Catch ex As Exception
            Call ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "CreateBound", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Data\PropertyGridSystem\Foundation\DRAVOLIOPropertyGridPropertyState.vb", 136)
        End Try

        Return New DRAVOLIOPropertyGridPropertyState(category,
                                                propertyInfo.Name,
                                                displayName,
                                                value,
                                                propertyInfo.PropertyType,
                                                DRAVOLIOPropertyGridText.InferKind(propertyInfo.PropertyType, value),
                                                isEditable,
                                                target,
                                                propertyInfo)
    End Function

    ' Pulls latest value from the real object before every value/text read.
    ' This keeps state/view/renderer reading the same live data source.
    Private Sub RefreshFromTarget()
        ' Manual rows exit here and keep their stored value.
        If _target Is Nothing OrElse _propertyInfo Is Nothing OrElse Not _propertyInfo.CanRead Then Exit Sub

        Try
            ' When the getter throws, _value and _valueText keep their previous contents, so a
            ' read returns the last good value.
            _value = _propertyInfo.GetValue(_target, Nothing)
            _valueText = DRAVOLIOPropertyGridText.FormatValue(_value)
        Catch ex As Exception
            Call ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing, "RefreshFromTarget", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Data\PropertyGridSystem\Foundation\DRAVOLIOPropertyGridPropertyState.vb", 158)
        End Try
    End Sub

    ' Shared commit path: set object first for object-bound rows, then refresh
    ' text/value. This keeps DRAVOLIO Item compatibility on the LaunchWin side.
    Private Function CommitValue(converted As Object) As DRAVOLIOPropertyGridEditResult
        ' The refresh makes oldValue the object's current value rather than a stale cache, so
        ' Unchanged and Changed reflect the live object.
        RefreshFromTarget()
        Dim oldValue As Object = _value
        ' Object.Equals compares boxed values by value: committing 240.0 to a Width that already
        ' holds 240.0 returns Unchanged without calling the setter.
        If Object.Equals(oldValue, converted) Then
            _valueText = DRAVOLIOPropertyGridText.FormatValue(converted)
            Return DRAVOLIOPropertyGridEditResult.Unchanged(Name, converted)
        End If

        ' The object is written before the cache, so when the setter throws, the cache keeps the
        ' old value and a Failed result carries the exception message.
        If _target IsNot Nothing AndAlso _propertyInfo IsNot Nothing Then
            Try
                _propertyInfo.SetValue(_target, converted, Nothing)
            Catch ex As Exception
                Return DRAVOLIOPropertyGridEditResult.Failed(Name, ex.Message)
            End Try
        End If

        _value = converted
        _valueText = DRAVOLIOPropertyGridText.FormatValue(converted)
        Return DRAVOLIOPropertyGridEditResult.Changed(Name, oldValue, converted)
    End Function

    ' Converts a value object into the property target type, while still
    ' preserving non-convertible target objects as strings only when exact.
    Private Function TryConvertValue(value As Object, ByRef converted As Object, ByRef message As String) As Boolean
        ' Nothing skips every type check and is passed on unchanged.
        If value Is Nothing Then
            converted = Nothing
            Return True
        End If

        ' Nullable types are unwrapped, so a property declared as Integer? accepts a boxed Integer
        ' directly.
        Dim target As Type = Nullable.GetUnderlyingType(ValueType)
        If target Is Nothing Then target = ValueType
        ' A value already of the target type goes through unchanged, for example a Boolean into a
        ' Boolean property.
        If target Is Nothing OrElse target.IsInstanceOfType(value) Then
            converted = value
            Return True
        End If

        ' Any other value is formatted to text and run through the same parser that
        ' TrySetValueText uses.
        Return TryConvertText(DRAVOLIOPropertyGridText.FormatValue(value), converted, message)
    End Function

    ' Text parser is type-explicit rather than InputBox-only so future editors
    ' can feed the same state setter without going through text first.
    Private Function TryConvertText(text As String, ByRef converted As Object, ByRef message As String) As Boolean
        ' Nothing becomes an empty string and the text is trimmed, so "  abc " stored into a
        ' String property becomes "abc".
        Dim raw As String = If(text, String.Empty).Trim()
        Dim target As Type = Nullable.GetUnderlyingType(ValueType)
        If target Is Nothing Then target = ValueType
        If target Is Nothing Then target = GetType(String)

        Try
            If target Is GetType(String) Then
                converted = raw
                Return True
            End If

            ' Boolean.TryParse handles "True" and "false" in any case; the alias list then maps
            ' forms such as "Yes" (lowercased to "yes") to True and "off" to False.
            If target Is GetType(Boolean) Then
                Dim b As Boolean
                If Boolean.TryParse(raw, b) Then
                    converted = b
                    Return True
                End If

                Select Case raw.ToLowerInvariant()
                    Case "1", "yes", "y", "on", "checked", "true"
                        converted = True
                        Return True
                    Case "0", "no", "n", "off", "unchecked", "false"
                        converted = False
                        Return True
                    Case Else
                        message = "Boolean value expected."
                        Return False
                End Select
            End If

            If target.IsEnum Then
                ' Enum.Parse ignores case and also accepts numeric text; an unknown name throws,
                ' and the Catch turns that into the exception message.
                converted = [Enum].Parse(target, raw, True)
                Return True
            End If

            If target Is GetType(DateTime) Then
                Dim d As DateTime
                ' Invariant culture makes date parsing independent of the machine's regional
                ' settings.
                If DateTime.TryParse(raw, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                    converted = d
                    Return True
                End If
                message = "Date/time value expected."
                Return False
            End If

            If DRAVOLIOPropertyGridText.IsNumericType(target) Then
                ' Invariant culture means "1.5" parses as 1.5 on any machine; out-of-range text
                ' such as "300" for a Byte throws an overflow that the Catch reports.
                converted = Convert.ChangeType(raw, target, CultureInfo.InvariantCulture)
                Return True
            End If

            ' Types with no specific branch fall back to a TypeConverter that can read from a
            ' string, using invariant parsing.
            Dim converter As TypeConverter = TypeDescriptor.GetConverter(target)
            If converter IsNot Nothing AndAlso converter.CanConvertFrom(GetType(String)) Then
                converted = converter.ConvertFromInvariantString(raw)
                Return True
            End If

            message = "Property type is not editable from text."
            Return False
        Catch ex As Exception
            ' Every parse or conversion exception ends here as a False result with the exception
            ' message, so callers get a failed result instead of an exception.
            message = ex.Message
            Return False
        End Try
    End Function

End Class
End Namespace
