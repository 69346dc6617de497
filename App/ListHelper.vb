''' <summary>
''' Reports whether a list has elements, throwing on Nothing rather than returning False.
''' </summary>
Friend Module ListHelper

    Friend Function HasItems(Of T)(list As List(Of T)) As Boolean
        If list Is Nothing Then Throw New ArgumentNullException()
        Return list.Count <> 0
    End Function

End Module
