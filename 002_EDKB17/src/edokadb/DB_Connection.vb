Namespace edokadb
    ''' <summary>
    ''' Created by clsDBZugriffe and clsVerarbeitung; they use none of its members.
    ''' </summary>
    Public Class DB_Connection
    End Class
End Namespace
