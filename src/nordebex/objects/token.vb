' Holds the credentials request and the token reply with its expiry.
Namespace nordebex.objects
Public Class Token
    Public Class Class1
        Public Property Request As New Request
    End Class

    Public Class Request
        Public Property UserName As String
        Public Property Password As String
    End Class

    Public Class replay
        Public Property Token As String
        ''' <summary>
        ''' Assigning Nothing gives Date's default, so the expiry starts at the minimum date.
        ''' </summary>
        Public Property Expexpires As Date = Nothing
    End Class
End Class
End Namespace
