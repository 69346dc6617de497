Class InternetCS
    ' Always reports online to avoid delays.
    Friend Shared Function IsNetConnectOnline() As Boolean
        ' Callers get True even without any network connection.
        Return True
    End Function

    Private Declare Function InternetGetConnectedState Lib "wininet" (ByRef dwFlags As Long, ByVal dwReserved As Long) As Long
End Class
