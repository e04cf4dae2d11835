Imports System.Data.SqlClient
Imports System.Data.SqlTypes
''' <summary>
''' Base of the edokadb record classes. Without a connection provider an object works on a
''' connection of its own, which each call opens and closes, with the journal connection string
''' that Globals holds when the object is created.
''' </summary>
Public MustInherit Class clsDBInteractionBase
    Implements edokadb.ICommonDBAccess

    Protected m_scoMainConnection As New SqlConnection(Globals.sConnectionString_journale)
    Protected m_bMainConnectionIsCreatedLocal As Boolean = True
    Protected m_cpMainConnectionProvider As clsConnectionProvider
    Protected m_iErrorCode As SqlInt32 = New SqlInt32(edokadb.LLBLError.AllOk)

    ''' <summary>
    ''' The object then runs on the provider's connection, which the caller opens and closes.
    ''' </summary>
    Public WriteOnly Property cpMainConnectionProvider() As clsConnectionProvider
        Set(ByVal Value As clsConnectionProvider)
            m_cpMainConnectionProvider = Value
            m_scoMainConnection = Value.scoDBConnection
            m_bMainConnectionIsCreatedLocal = False
        End Set
    End Property

    ' Each subclass overrides only the operations its callers use.
    Public Overridable Function Insert() As Boolean Implements edokadb.ICommonDBAccess.Insert
        Throw New NotImplementedException()
    End Function
    Public Overridable Function Update() As Boolean Implements edokadb.ICommonDBAccess.Update
        Throw New NotImplementedException()
    End Function
    Public Overridable Function Delete() As Boolean Implements edokadb.ICommonDBAccess.Delete
        Throw New NotImplementedException()
    End Function
    Public Overridable Function SelectOne() As DataTable Implements edokadb.ICommonDBAccess.SelectOne
        Throw New NotImplementedException()
    End Function
    Public Overridable Function SelectAll() As DataTable Implements edokadb.ICommonDBAccess.SelectAll
        Throw New NotImplementedException()
    End Function
End Class
