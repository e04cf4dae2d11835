' Declares the insert, update, delete and select contract and an error enum whose only member is
' AllOk.
Namespace edokadb
    Public Interface ICommonDBAccess
        Function Insert() As Boolean
        Function Update() As Boolean
        Function Delete() As Boolean
        Function SelectOne() As DataTable
        Function SelectAll() As DataTable
    End Interface
    Public Enum LLBLError
        AllOk = 0
    End Enum


End Namespace
