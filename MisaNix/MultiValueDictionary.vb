''' <summary>A dictionary holding a list of values for each key.</summary>
Public Class MultiValueDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, List(Of TValue))

    Public Overloads Sub Add(key As TKey, value As TValue)
        Dim values As List(Of TValue) = Nothing
        If Not TryGetValue(key, values) Then
            values = New List(Of TValue)
            MyBase.Add(key, values)
        End If
        values.Add(value)
    End Sub
End Class
