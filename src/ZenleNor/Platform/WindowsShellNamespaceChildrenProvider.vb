' Lists the items of a Windows shell namespace location through late-bound calls on the
' Shell.Application COM object. The enumeration runs on a dedicated STA thread, and the caller
' blocks until it finishes. Each item with a non-blank name becomes a FileSystemEntry holding its
' name, path and folder-or-file type. Any failure is passed to the exception silencer, and the
' caller gets an empty or partial list instead of an exception.
Imports System.Threading
Imports ZenleNor.Diagnostics
Imports ZenleNor.FileSystem

Namespace ZenleNor.Platform

Friend NotInheritable Class WindowsShellNamespaceChildrenProvider
    ''' <summary>
    ''' A blank path returns an empty list without starting a thread.
    ''' </summary>
    Friend Function GetChildren(ByVal shellPath As String) As List(Of FileSystemEntry)
        If String.IsNullOrWhiteSpace(shellPath) Then
            Return New List(Of FileSystemEntry)()
        End If

        Return RunOnSta(Function() GetChildrenCore(shellPath))
    End Function

    Private Shared Function GetChildrenCore(ByVal shellPath As String) As List(Of FileSystemEntry)
        Dim results As New List(Of FileSystemEntry)()

        Try
            ' If the ProgID is not registered, or activation yields Nothing, the result is an
            ' empty list.
            Dim shellAppType As Type = Type.GetTypeFromProgID("Shell.Application")
            If shellAppType Is Nothing Then
                Return results
            End If

            Dim shellApp As Object = Activator.CreateInstance(shellAppType)
            If shellApp Is Nothing Then
                Return results
            End If

            ' Invokes Namespace with the raw path string; a Nothing folder object ends enumeration
            ' with no entries.
            Dim folderObj As Object = shellAppType.InvokeMember("Namespace", System.Reflection.BindingFlags.InvokeMethod, Nothing, shellApp, New Object() {shellPath})
            If folderObj Is Nothing Then
                Return results
            End If

            Dim itemsObj As Object = folderObj.[GetType]().InvokeMember("Items", System.Reflection.BindingFlags.InvokeMethod, Nothing, folderObj, Nothing)
            If itemsObj Is Nothing Then
                Return results
            End If

            Dim itemsType As Type = itemsObj.[GetType]()
            ' A Nothing Count is treated as zero, so the loop below does not run.
            Dim countObj As Object = itemsType.InvokeMember("Count", System.Reflection.BindingFlags.GetProperty, Nothing, itemsObj, Nothing)
            Dim count As Integer = 0

            If countObj IsNot Nothing Then
                count = Convert.ToInt32(countObj)
            End If

            ' Items are fetched by zero-based index; a Nothing item is skipped without stopping
            ' the loop.
            For i As Integer = 0 To count - 1
                Dim itemObj As Object = itemsType.InvokeMember("Item", System.Reflection.BindingFlags.InvokeMethod, Nothing, itemsObj, New Object() {i})
                If itemObj Is Nothing Then
                    Continue For
                End If

                Dim itemType As Type = itemObj.[GetType]()
                Dim name As String = GetComStringProperty(itemType, itemObj, "Name")
                Dim path As String = GetComStringProperty(itemType, itemObj, "Path")
                Dim isFolder As Boolean = GetComBooleanProperty(itemType, itemObj, "IsFolder")

                ' Items whose Name reads as blank are dropped. Path is not checked, so an entry
                ' can carry an empty FullPath.
                If Not String.IsNullOrWhiteSpace(name) Then
                    results.Add(New FileSystemEntry() With {
                    .Name = name,
                    .FullPath = path,
                    .EntryType = If(isFolder, FileSystemEntryType.Folder, FileSystemEntryType.File)
                })
                End If
            Next
        Catch ex As Exception
            ' The list is returned after the catch, so entries added before a failure are kept and
            ' the result can be partial.
            DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
        End Try

        Return results
    End Function
    ''' <summary>
    ''' Returns String.Empty for Nothing inputs, a blank property name, a Nothing value, or any
    ''' exception during the read.
    ''' </summary>
    Private Shared Function GetComStringProperty(ByVal instanceType As Type, ByVal instance As Object, ByVal propertyName As String) As String
        If instanceType Is Nothing OrElse instance Is Nothing Then
            Return String.Empty
        End If

        If String.IsNullOrWhiteSpace(propertyName) Then
            Return String.Empty
        End If

        Try
            Dim resultObj As Object = instanceType.InvokeMember(propertyName, System.Reflection.BindingFlags.GetProperty, Nothing, instance, Nothing)

            If resultObj Is Nothing Then
                Return String.Empty
            End If

            Return Convert.ToString(resultObj)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Falls back to False in the same cases as the string reader, so an item whose IsFolder cannot
    ''' be read is recorded as a File.
    ''' </summary>
    Private Shared Function GetComBooleanProperty(ByVal instanceType As Type, ByVal instance As Object, ByVal propertyName As String) As Boolean
        If instanceType Is Nothing OrElse instance Is Nothing Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(propertyName) Then
            Return False
        End If

        Try
            Dim resultObj As Object = instanceType.InvokeMember(propertyName, System.Reflection.BindingFlags.GetProperty, Nothing, instance, Nothing)

            If resultObj Is Nothing Then
                Return False
            End If

            Return Convert.ToBoolean(resultObj)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs work on a new STA thread and blocks until it ends. An exception inside work yields an
    ''' empty list.
    ''' </summary>
    Private Shared Function RunOnSta(ByVal work As Func(Of List(Of FileSystemEntry))) As List(Of FileSystemEntry)
        If work Is Nothing Then
            Return New List(Of FileSystemEntry)()
        End If

        Dim staResults As List(Of FileSystemEntry) = Nothing

        Dim staThread As New Thread(
            Sub()
                Try
                    staResults = work.Invoke()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                    staResults = New List(Of FileSystemEntry)()
                End Try
            End Sub)

        staThread.IsBackground = True
        ' Apartment state has to be set before Start; setting it on a started thread is not
        ' allowed.
        staThread.SetApartmentState(ApartmentState.STA)
        staThread.Start()
        ' Join blocks the caller and guarantees the worker's write to staResults is visible here.
        ' IsBackground keeps the thread from holding the process open.
        staThread.Join()

        Return If(staResults, New List(Of FileSystemEntry)())
    End Function
End Class

End Namespace
