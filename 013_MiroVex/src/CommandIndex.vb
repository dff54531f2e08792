Namespace CommandIndex
    ''' <summary>
    ''' Made beside each new freezer's loop list; the loops carry their command numbers themselves.
    ''' </summary>
    Public Class CommandIndex
    End Class
End Namespace
