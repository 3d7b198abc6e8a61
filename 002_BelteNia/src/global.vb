Option Explicit On


Public Module [global]
    Public Event Status(ByVal message As String)
    ''' <summary>
    ''' Raises Status so subscribed handlers receive each progress message.
    ''' </summary>
    Sub statusMessage(ByVal message As String)
        RaiseEvent Status(message)
    End Sub
End Module
