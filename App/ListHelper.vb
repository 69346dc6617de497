Friend Module ListHelper

    Friend Function HasItems(Of T)(arr As List(Of T)) As Boolean
        ' A null list throws rather than counting as empty.
        If arr Is Nothing Then Throw New ArgumentNullException()
        Return arr.Count <> 0
    End Function

End Module
