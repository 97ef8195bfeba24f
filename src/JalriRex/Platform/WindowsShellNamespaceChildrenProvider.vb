' Lists the items of a Windows Shell namespace folder by making late-bound calls on the
' Shell.Application COM object and returns them as FileSystemEntry values. GetChildren passes the
' work to RunOnSta, which runs GetChildrenCore on a new single-threaded-apartment background
' thread and blocks until that thread finishes. GetChildrenCore walks Namespace, then Items, then
' Count and Item(i), and reads Name, Path and IsFolder through two property helpers that turn any
' failure into an empty string or False. An exception partway through ends the walk but keeps the
' entries already collected.
Imports JalriRex.Diagnostics
Imports JalriRex.FileSystem
Imports System.Threading

Namespace JalriRex.Platform
    Friend NotInheritable Class WindowsShellNamespaceChildrenProvider
        Public Function GetChildren(shellPath As String) As List(Of FileSystemEntry)
            ' Blank input returns an empty list without starting a worker thread.
            If String.IsNullOrWhiteSpace(shellPath) Then
                Return New List(Of FileSystemEntry)()
            End If

            ' The caller's thread waits here until the worker thread has finished.
            Return RunOnSta(Function() GetChildrenCore(shellPath))
        End Function

        Private Shared Function GetChildrenCore(shellPath As String) As List(Of FileSystemEntry)
            Dim children As New List(Of FileSystemEntry)()

            Try
                Dim shellType As Type = Type.GetTypeFromProgID("Shell.Application")
                ' When the ProgID is not registered, an empty list is returned.
                If shellType Is Nothing Then Return children

                Dim shellApplication As Object = Activator.CreateInstance(shellType)
                If shellApplication Is Nothing Then Return children

                ' Namespace takes the shell path as its single argument; a Nothing result ends the
                ' walk with an empty list.
                Dim folder As Object = shellType.InvokeMember(
                    "Namespace",
                    Reflection.BindingFlags.InvokeMethod,
                    Nothing,
                    shellApplication,
                    New Object() {shellPath}
                )
                If folder Is Nothing Then Return children

                Dim items As Object = folder.GetType().InvokeMember(
                    "Items",
                    Reflection.BindingFlags.InvokeMethod,
                    Nothing,
                    folder,
                    Nothing
                )
                If items Is Nothing Then Return children

                Dim itemsType As Type = items.GetType()
                Dim countValue As Object = itemsType.InvokeMember(
                    "Count",
                    Reflection.BindingFlags.GetProperty,
                    Nothing,
                    items,
                    Nothing
                )
                ' If Count yields no value, the loop runs zero times.
                Dim itemCount As Integer = 0
                If countValue IsNot Nothing Then
                    itemCount = Convert.ToInt32(countValue)
                End If

                For index As Integer = 0 To itemCount - 1
                    Dim item As Object = itemsType.InvokeMember(
                        "Item",
                        Reflection.BindingFlags.InvokeMethod,
                        Nothing,
                        items,
                        New Object() {index}
                    )
                    If item Is Nothing Then Continue For

                    Dim itemType As Type = item.GetType()
                    Dim itemName As String = GetComStringProperty(itemType, item, "Name")
                    Dim itemPath As String = GetComStringProperty(itemType, item, "Path")
                    Dim isFolder As Boolean = GetComBooleanProperty(itemType, item, "IsFolder")

                    ' Items without a name are dropped. The path may still be empty, because a
                    ' failed Path read returns String.Empty.
                    If Not String.IsNullOrWhiteSpace(itemName) Then
                        children.Add(New FileSystemEntry() With {
                            .Name = itemName,
                            .FullPath = itemPath,
                            .EntryType = If(isFolder, FileSystemEntryType.Folder, FileSystemEntryType.File)
                        })
                    End If
                Next
            Catch ex As Exception
                ' The exception is swallowed, so the method still returns whatever children were
                ' added before the failure.
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(GetChildrenCore), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Visuals\Icons\Platform\WindowsShell\WindowsShellNamespaceChildrenProvider.vb", 100)
            End Try

            Return children
        End Function

        ''' <summary>
        ''' Reads a COM property by name and never throws: missing input, a null value or any failed
        ''' call gives String.Empty.
        ''' </summary>
        Private Shared Function GetComStringProperty(
            instanceType As Type,
            instance As Object,
            propertyName As String
        ) As String
            If instanceType Is Nothing OrElse instance Is Nothing Then
                Return String.Empty
            End If

            If String.IsNullOrWhiteSpace(propertyName) Then
                Return String.Empty
            End If

            Try
                Dim value As Object = instanceType.InvokeMember(
                    propertyName,
                    Reflection.BindingFlags.GetProperty,
                    Nothing,
                    instance,
                    Nothing
                )

                If value Is Nothing Then
                    Return String.Empty
                End If

                Return Convert.ToString(value)
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Failure or a null value gives False, so an item whose IsFolder cannot be read is listed
        ''' as a File.
        ''' </summary>
        Private Shared Function GetComBooleanProperty(
            instanceType As Type,
            instance As Object,
            propertyName As String
        ) As Boolean
            If instanceType Is Nothing OrElse instance Is Nothing Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(propertyName) Then
                Return False
            End If

            Try
                Dim value As Object = instanceType.InvokeMember(
                    propertyName,
                    Reflection.BindingFlags.GetProperty,
                    Nothing,
                    instance,
                    Nothing
                )

                If value Is Nothing Then
                    Return False
                End If

                Return Convert.ToBoolean(value)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs the work on a dedicated STA thread and returns its list. An exception inside the
        ''' work becomes an empty list instead of an unhandled thread exception.
        ''' </summary>
        Private Shared Function RunOnSta(
            work As Func(Of List(Of FileSystemEntry))
        ) As List(Of FileSystemEntry)
            If work Is Nothing Then
                Return New List(Of FileSystemEntry)()
            End If

            Dim children As List(Of FileSystemEntry) = Nothing
            Dim workerThread As New Thread(
                Sub()
                    Try
                        children = work()
                    Catch
                        children = New List(Of FileSystemEntry)()
                    End Try
                End Sub
            )

            workerThread.IsBackground = True
            ' The apartment state must be set before Start; it cannot be changed once the thread
            ' is running.
            workerThread.SetApartmentState(ApartmentState.STA)
            workerThread.Start()
            ' Join makes sure the captured children variable has been written before it is read.
            ' IsBackground keeps the thread from holding the process open.
            workerThread.Join()

            Return If(children, New List(Of FileSystemEntry)())
        End Function
    End Class
End Namespace
