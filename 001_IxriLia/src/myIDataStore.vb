' Keeps Google API credential data in one string instead of a file store, so the caller can seed
' it through the constructor and read it back from Campo to save it elsewhere. The key is only
' checked to be non-empty, so all keys share this one slot and each store overwrites the last.
Imports Google.Apis.Json

Public Class myIDataStore
    Implements Google.Apis.Util.Store.IDataStore

    Private int_Campo As String
    Public Property Campo As String
        Get
            Return int_Campo
        End Get
        Set(value As String)
            int_Campo = value
        End Set
    End Property

    Public Sub New(Campo As String)
        int_Campo = Campo
    End Sub

    Public Function StoreAsync(Of T)(key As String, value As T) As Threading.Tasks.Task Implements Google.Apis.Util.Store.IDataStore.StoreAsync
        If String.IsNullOrEmpty(key) Then
            Throw New ArgumentException("Key MUST have a value")
        End If

        ' The value is kept as JSON, and GetAsync later turns it back into whatever T the caller
        ' asks for.
        int_Campo = NewtonsoftJsonSerializer.Instance.Serialize(value)
        ' Delay(0) hands back an already-finished task, because the work here is synchronous.
        Return Threading.Tasks.TaskEx.Delay(0)

    End Function

    Public Function DeleteAsync(Of T)(key As String) As Threading.Tasks.Task Implements Google.Apis.Util.Store.IDataStore.DeleteAsync
        If String.IsNullOrEmpty(key) Then
            Throw New ArgumentException("Key MUST have a value")
        End If

        int_Campo = ""
        Return Threading.Tasks.TaskEx.Delay(0)

    End Function

    Public Function GetAsync(Of T)(key As String) As Threading.Tasks.Task(Of T) Implements Google.Apis.Util.Store.IDataStore.GetAsync
        If String.IsNullOrEmpty(key) Then
            Throw New ArgumentException("Key MUST have a value")
        End If

        Dim tcs = New TaskCompletionSource(Of T)()

        ' VB's <> treats Nothing as equal to "", so a null field and an empty field both give the
        ' default result. A JSON error comes back as a faulted task, not as a thrown exception.
        If int_Campo <> "" Then
            Try
                tcs.SetResult(NewtonsoftJsonSerializer.Instance.Deserialize(Of T)(int_Campo))
            Catch ex As Exception
                tcs.SetException(ex)
            End Try
        Else
            tcs.SetResult(Nothing)
        End If
        Return tcs.Task

    End Function

    Public Function ClearAsync() As Threading.Tasks.Task Implements Google.Apis.Util.Store.IDataStore.ClearAsync
        int_Campo = ""
        Return Threading.Tasks.TaskEx.Delay(0)
    End Function

End Class
