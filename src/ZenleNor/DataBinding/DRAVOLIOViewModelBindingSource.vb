' Wraps one object and reaches its members by reflection: it reads and writes dotted property
' paths, runs command execute members and evaluates can-execute members. Property and method
' lookups ignore case, include non-public instance members, and are cached per instance, with
' counters for cache hits and misses. TryGetValue walks a path one segment at a time. TrySetValue
' resolves the owner of the last segment through TryResolveOwnerAndProperty and then converts the
' value. Execute tries a method first and then a property path, while can-execute tries the
' property path first. Failures come back as a ByRef message, except from InvokeCommandAction,
' which throws.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection

Namespace ZenleNor.DataBinding
Friend NotInheritable Class DRAVOLIOViewModelBindingSource
    ''' <summary>
    ''' NonPublic lets private view-model members bind. Static is not included, so shared members
    ''' are never found.
    ''' </summary>
    Private Shared ReadOnly MemberFlags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private ReadOnly _source As Object
    ''' <summary>
    ''' Keys combine the type's FullName, "|P|" or "|M|", and the trimmed member name. This keeps a
    ''' property and a method with the same name, or the same name on different types, in separate
    ''' entries.
    ''' </summary>
    Private ReadOnly _propertyCache As New Dictionary(Of String, PropertyInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _methodCache As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Each FindProperty or FindMethod call that gets past its blank-name check adds one to exactly
    ''' one of these counters.
    ''' </summary>
    Private _reflectionCacheHitCount As Integer
    Private _reflectionCacheMissCount As Integer
    Private _SourceName As String

    ''' <summary>
    ''' A blank sourceName falls back to the runtime type's simple name. For example, "" for an
    ''' instance of a class named MainViewModel gives "MainViewModel".
    ''' </summary>
    Friend Sub New(source As Object, Optional sourceName As String = "")
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If

        _source = source
        _SourceName = If(String.IsNullOrWhiteSpace(sourceName), source.GetType().Name, sourceName.Trim())
    End Sub

    Friend ReadOnly Property SourceName As String
        Get
            Return _SourceName
        End Get
    End Property

    Friend ReadOnly Property Source As Object
        Get
            Return _source
        End Get
    End Property

    Friend ReadOnly Property Notifier As INotifyPropertyChanged
        Get
            Return TryCast(_source, INotifyPropertyChanged)
        End Get
    End Property

    ''' <summary>
    ''' Only successful lookups are stored. A name that never resolves is searched again on each
    ''' request and counts one more miss each time.
    ''' </summary>
    Friend ReadOnly Property ReflectionCacheEntryCount As Integer
        Get
            Return _propertyCache.Count + _methodCache.Count
        End Get
    End Property

    Friend ReadOnly Property ReflectionCacheHitCount As Integer
        Get
            Return _reflectionCacheHitCount
        End Get
    End Property

    Friend ReadOnly Property ReflectionCacheMissCount As Integer
        Get
            Return _reflectionCacheMissCount
        End Get
    End Property

    ''' <summary>
    ''' Each segment is looked up on the runtime type of the current object. For example,
    ''' "Customer.Name" reads Customer from the source and then Name from that result. A Nothing in
    ''' the middle of the path fails and names the next segment, but a final value of Nothing still
    ''' returns True. Exceptions thrown by getters become the failure message.
    ''' </summary>
    Friend Function TryGetValue(sourcePath As String, ByRef value As Object, ByRef failureMessage As String) As Boolean
        Dim current As Object = Nothing
        Dim parts As String() = NormalizePath(sourcePath)

        If parts.Length = 0 Then
            value = Nothing
            failureMessage = "A source property path is required."
            Return False
        End If

        current = _source
        For Each part As String In parts
            If current Is Nothing Then
                value = Nothing
                failureMessage = "Source path resolved to Nothing before " & part & "."
                Return False
            End If

            Dim prop As PropertyInfo = FindProperty(current.GetType(), part)
            If prop Is Nothing OrElse Not prop.CanRead Then
                value = Nothing
                failureMessage = "Source property was not found or is not readable: " & part
                Return False
            End If

            Try
                current = prop.GetValue(current, Nothing)
            Catch ex As Exception
                value = Nothing
                failureMessage = ex.Message
                Return False
            End Try
        Next

        value = current
        failureMessage = String.Empty
        Return True
    End Function

    ''' <summary>
    ''' Conversion errors are caught along with setter errors. For example, setting "abc" on an
    ''' Integer property fails with the message from Convert.ChangeType.
    ''' </summary>
    Friend Function TrySetValue(sourcePath As String, value As Object, ByRef failureMessage As String) As Boolean
        Dim owner As Object = Nothing
        Dim prop As PropertyInfo = Nothing

        If Not TryResolveOwnerAndProperty(sourcePath, owner, prop, failureMessage) Then
            Return False
        End If

        If prop Is Nothing OrElse Not prop.CanWrite Then
            failureMessage = "Source property is not writable: " & If(sourcePath, String.Empty)
            Return False
        End If

        Try
            prop.SetValue(owner, ConvertForProperty(value, prop.PropertyType), Nothing)
            failureMessage = String.Empty
            Return True
        Catch ex As Exception
            failureMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Throwing form of TryInvokeCommandAction: any failure message becomes an
    ''' InvalidOperationException.
    ''' </summary>
    Friend Sub InvokeCommandAction(memberName As String, context As ZenleNor.CommandActions.DRAVOLIOCommandExecutionContext)
        Dim failureMessage As String = String.Empty
        If Not TryInvokeCommandAction(memberName, context, failureMessage) Then
            Throw New InvalidOperationException(failureMessage)
        End If
    End Sub

    Friend Function TryInvokeCommandAction(memberName As String, context As ZenleNor.CommandActions.DRAVOLIOCommandExecutionContext, ByRef failureMessage As String) As Boolean
        Return TryInvokeCommandActionCore(memberName, context, failureMessage)
    End Function

    ''' <summary>
    ''' A method on the source type wins over a property path with the same name. Only a method with
    ''' zero or one parameter can run, and the one parameter receives the converted context.
    ''' Method.Invoke wraps exceptions thrown by the target, so the inner message is reported. If no
    ''' method is found, the name is read as a property path, such as "Commands.Save", whose value
    ''' must be one of three Action delegate types. The not-found message replaces the detail from
    ''' TryGetValue.
    ''' </summary>
    Private Function TryInvokeCommandActionCore(memberName As String, context As ZenleNor.CommandActions.DRAVOLIOCommandExecutionContext, ByRef failureMessage As String) As Boolean
        If String.IsNullOrWhiteSpace(memberName) Then
            failureMessage = "An execute member name is required."
            Return False
        End If

        Dim key As String = memberName.Trim()
        Dim method As MethodInfo = FindMethod(key)
        If method IsNot Nothing Then
            Try
                Dim parameters As ParameterInfo() = method.GetParameters()
                If parameters.Length = 0 Then
                    method.Invoke(_source, Nothing)
                ElseIf parameters.Length = 1 Then
                    method.Invoke(_source, New Object() {ConvertForParameter(context, parameters(0).ParameterType)})
                Else
                    failureMessage = "Command execute method has too many parameters: " & key
                    Return False
                End If

                failureMessage = String.Empty
                Return True
            Catch ex As Exception
                failureMessage = If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)
                Return False
            End Try
        End If

        Dim value As Object = Nothing
        Dim getMessage As String = String.Empty
        If Not TryGetValue(key, value, getMessage) Then
            failureMessage = "Command execute member was not found: " & key
            Return False
        End If

        Try
            If TypeOf value Is Action Then
                DirectCast(value, Action).Invoke()
            ElseIf TypeOf value Is Action(Of ZenleNor.CommandActions.DRAVOLIOCommandExecutionContext) Then
                DirectCast(value, Action(Of ZenleNor.CommandActions.DRAVOLIOCommandExecutionContext)).Invoke(context)
            ElseIf TypeOf value Is Action(Of Object) Then
                ' Action(Of Object) receives the context without any conversion.
                DirectCast(value, Action(Of Object)).Invoke(context)
            Else
                failureMessage = "Command execute member is not an Action delegate: " & key
                Return False
            End If

            failureMessage = String.Empty
            Return True
        Catch ex As Exception
            failureMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A blank member name means there is no condition, so the command stays executable. A property
    ''' path is tried before a method. If the property read succeeds, its value decides the result
    ''' and no method is tried, so a Nothing value gives False. Every other failure also gives
    ''' False.
    ''' </summary>
    Friend Function EvaluateCanExecute(memberName As String, context As ZenleNor.CommandActions.DRAVOLIOCommandExecutionContext) As Boolean
        If String.IsNullOrWhiteSpace(memberName) Then
            Return True
        End If

        Dim value As Object = Nothing
        Dim failureMessage As String = String.Empty

        If TryGetValue(memberName, value, failureMessage) Then
            Return ToBooleanValue(value)
        End If

        If TryInvokeCanExecuteMethod(memberName, context, value, failureMessage) Then
            Return ToBooleanValue(value)
        End If

        Return False
    End Function

    Private Function TryInvokeCanExecuteMethod(memberName As String, context As ZenleNor.CommandActions.DRAVOLIOCommandExecutionContext, ByRef value As Object, ByRef failureMessage As String) As Boolean
        Dim method As MethodInfo = FindMethod(memberName)

        If method Is Nothing Then
            failureMessage = "CanExecute member was not found: " & memberName
            value = Nothing
            Return False
        End If

        Try
            Dim parameters As ParameterInfo() = method.GetParameters()
            If parameters.Length = 0 Then
                value = method.Invoke(_source, Nothing)
            ElseIf parameters.Length = 1 Then
                value = method.Invoke(_source, New Object() {ConvertForParameter(context, parameters(0).ParameterType)})
            Else
                value = Nothing
                failureMessage = "CanExecute method has too many parameters: " & memberName
                Return False
            End If

            failureMessage = String.Empty
            Return True
        Catch ex As Exception
            value = Nothing
            failureMessage = If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A blank changed name is treated as "everything changed", so it matches every path. Otherwise
    ''' only the first segment is compared, ignoring case: a change to "Customer" matches
    ''' "Customer.Name", but a change to "Name" does not.
    ''' </summary>
    Friend Shared Function SourcePathMatches(changedPropertyName As String, sourcePath As String) As Boolean
        If String.IsNullOrWhiteSpace(changedPropertyName) Then
            Return True
        End If

        Dim parts As String() = NormalizePath(sourcePath)
        If parts.Length = 0 Then
            Return False
        End If

        Return String.Equals(parts(0), changedPropertyName.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The loop reads every segment except the last, so for a single-segment path it does not run
    ''' and the owner is the source itself. The final property only has to exist here; TrySetValue
    ''' checks whether it can be written.
    ''' </summary>
    Private Function TryResolveOwnerAndProperty(sourcePath As String, ByRef owner As Object, ByRef prop As PropertyInfo, ByRef failureMessage As String) As Boolean
        Dim parts As String() = NormalizePath(sourcePath)

        If parts.Length = 0 Then
            owner = Nothing
            prop = Nothing
            failureMessage = "A source property path is required."
            Return False
        End If

        owner = _source
        For i As Integer = 0 To parts.Length - 2
            If owner Is Nothing Then
                prop = Nothing
                failureMessage = "Source path resolved to Nothing before " & parts(i) & "."
                Return False
            End If

            Dim stepProperty As PropertyInfo = FindProperty(owner.GetType(), parts(i))
            If stepProperty Is Nothing OrElse Not stepProperty.CanRead Then
                prop = Nothing
                failureMessage = "Source property was not found or is not readable: " & parts(i)
                Return False
            End If

            Try
                owner = stepProperty.GetValue(owner, Nothing)
            Catch ex As Exception
                prop = Nothing
                failureMessage = ex.Message
                Return False
            End Try
        Next

        If owner Is Nothing Then
            prop = Nothing
            failureMessage = "Source owner resolved to Nothing."
            Return False
        End If

        prop = FindProperty(owner.GetType(), parts(parts.Length - 1))
        If prop Is Nothing Then
            failureMessage = "Source property was not found: " & parts(parts.Length - 1)
            Return False
        End If

        failureMessage = String.Empty
        Return True
    End Function

    ''' <summary>
    ''' The search always runs on the wrapped source's type. Overloads are not told apart: the first
    ''' name match in GetMethods order is cached and used.
    ''' </summary>
    Private Function FindMethod(memberName As String) As MethodInfo
        If String.IsNullOrWhiteSpace(memberName) Then
            Return Nothing
        End If

        Dim key As String = _source.GetType().FullName & "|M|" & memberName.Trim()
        Dim cachedMethod As MethodInfo = Nothing
        If _methodCache.TryGetValue(key, cachedMethod) Then
            _reflectionCacheHitCount += 1
            Return cachedMethod
        End If

        _reflectionCacheMissCount += 1
        Dim method As MethodInfo = _source.GetType() _
            .GetMethods(MemberFlags) _
            .FirstOrDefault(Function(candidate) String.Equals(candidate.Name, memberName.Trim(), StringComparison.OrdinalIgnoreCase))

        If method IsNot Nothing Then
            _methodCache(key) = method
        End If

        Return method
    End Function

    Private Function FindProperty(type As Type, propertyName As String) As PropertyInfo
        If type Is Nothing OrElse String.IsNullOrWhiteSpace(propertyName) Then
            Return Nothing
        End If

        Dim key As String = type.FullName & "|P|" & propertyName.Trim()
        Dim cachedProperty As PropertyInfo = Nothing
        If _propertyCache.TryGetValue(key, cachedProperty) Then
            _reflectionCacheHitCount += 1
            Return cachedProperty
        End If

        _reflectionCacheMissCount += 1
        Dim prop As PropertyInfo = type.GetProperties(MemberFlags) _
            .FirstOrDefault(Function(candidate) String.Equals(candidate.Name, propertyName.Trim(), StringComparison.OrdinalIgnoreCase))

        If prop IsNot Nothing Then
            _propertyCache(key) = prop
        End If

        Return prop
    End Function

    ''' <summary>
    ''' A null path gives an empty array. Empty and whitespace-only segments are removed. For
    ''' example, " Customer..Name " splits into " Customer" and "Name ", which are trimmed to
    ''' {"Customer", "Name"}.
    ''' </summary>
    Private Shared Function NormalizePath(sourcePath As String) As String()
        Return (If(sourcePath, String.Empty)) _
            .Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries) _
            .Select(Function(part) part.Trim()) _
            .Where(Function(part) part.Length > 0) _
            .ToArray()
    End Function

    ''' <summary>
    ''' A context that is already an instance of the parameter type, or an Object parameter, is
    ''' passed through unchanged. Anything else goes through ConvertForProperty, so a Nothing
    ''' context becomes the default value of a value-type parameter.
    ''' </summary>
    Private Shared Function ConvertForParameter(value As Object, targetType As Type) As Object
        If targetType Is Nothing OrElse targetType Is GetType(Object) Then
            Return value
        End If

        If value IsNot Nothing AndAlso targetType.IsInstanceOfType(value) Then
            Return value
        End If

        Return ConvertForProperty(value, targetType)
    End Function

    ''' <summary>
    ''' Nullable targets convert to their underlying type. For example, "5" for an Integer? property
    ''' yields 5. Enum values are parsed from their string form, ignoring case, so "red" and numeric
    ''' values such as 2 both work. Everything else goes through Convert.ChangeType with the
    ''' invariant culture, which throws for types it cannot convert, and the callers catch that.
    ''' </summary>
    Private Shared Function ConvertForProperty(value As Object, targetType As Type) As Object
        If targetType Is Nothing OrElse targetType Is GetType(Object) Then
            Return value
        End If

        Dim effectiveType As Type = Nullable.GetUnderlyingType(targetType)
        If effectiveType Is Nothing Then
            effectiveType = targetType
        End If

        If value Is Nothing Then
            ' Nothing becomes the default of a non-nullable value type, such as 0 for Integer,
            ' rather than Nothing. A Nullable(Of T) target keeps Nothing.
            Return If(effectiveType.IsValueType AndAlso effectiveType Is targetType, Activator.CreateInstance(effectiveType), Nothing)
        End If

        If effectiveType.IsInstanceOfType(value) Then
            Return value
        End If

        If effectiveType.IsEnum Then
            Return [Enum].Parse(effectiveType, Convert.ToString(value, CultureInfo.InvariantCulture), True)
        End If

        Return Convert.ChangeType(value, effectiveType, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Nothing is False and a Boolean passes through unchanged. Other values go through
    ''' Convert.ToBoolean, where a nonzero number gives True, a string must read True or False
    ''' ignoring case, and other inputs throw.
    ''' </summary>
    Private Shared Function ToBooleanValue(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If

        If TypeOf value Is Boolean Then
            Return DirectCast(value, Boolean)
        End If

        Return Convert.ToBoolean(value, CultureInfo.InvariantCulture)
    End Function
End Class
End Namespace
