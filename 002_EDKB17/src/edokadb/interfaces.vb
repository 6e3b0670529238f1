' Declares a common contract for insert, update, delete and select operations, plus an error enum.
Namespace edokadb
    Public Interface ICommonDBAccess
        Function Insert() As Boolean
        Function Update() As Boolean
        Function Delete() As Boolean

        Function SelectOne() As DataTable
        Function SelectAll() As DataTable

    End Interface


    Public Enum LLBLError As Integer
        AllOk
    End Enum
End Namespace
