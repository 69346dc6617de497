''' <summary>
''' Tool list whose lookup returns the first case-insensitive name match, or Nothing.
''' </summary>
Public Class Tools
    Inherits List(Of Tool)

    Friend Function GetToolByName(name As String) As Tool
        For Each item As Tool In Me
            If item.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                Return item
            End If
        Next
        Return Nothing
    End Function

End Class
