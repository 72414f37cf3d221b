Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Namespace Global.Sydadex.Anag

    ''' <summary>
    ''' What every data class gets from its constructor: the database access on its DBParams, the
    ''' table and view it reads and writes, its ID column and its key columns.
    ''' </summary>
    Public MustInherit Class AnagBaseItem
        ''' <summary>
        ''' MSSqlServer has no instance fields, so this helper carries no state between calls. Each
        ''' call is passed everything it needs, _DBConn included.
        ''' </summary>
        Protected _MSSqlServer As New MSSqlServer
        ''' <summary>
        ''' This connection is created closed by the constructor. The first MSSqlServer call opens
        ''' it, and later calls find it open and reuse it. Nothing in these base classes closes it.
        ''' </summary>
        Protected _DBConn As SqlConnection
        Public ReadOnly TABLENAME As String
        Public ReadOnly VIEWTABLENAME As String
        Protected ReadOnly IDFIELDNAME As String
        ''' <summary>
        ''' This is the caller's array, not a copy: changing its elements later changes this
        ''' object's key columns.
        ''' </summary>
        Protected ReadOnly KEYFIELDNAMES() As String

        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String,
                          IDFieldName As String, KeyFieldNames() As String)
            ' SqlConnection parses the connection string here and throws on a malformed one. It
            ' does not connect until MSSqlServer opens it.
            Me._DBConn = New SqlConnection(DBParams.ConnectionString)
            Me.TABLENAME = TableName
            Me.VIEWTABLENAME = ViewName
            Me.IDFIELDNAME = IDFieldName
            Me.KEYFIELDNAMES = KeyFieldNames
        End Sub
    End Class

    ''' <summary>
    ''' This class adds nothing to AnagBaseItem, and neither does AnagBaseItemWithIntID. The two
    ''' differ only by type name, so nothing here stores or checks the type of an ID.
    ''' </summary>
    Public MustInherit Class AnagBaseItemWithInt64ID : Inherits AnagBaseItem
        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String,
                          IDFieldName As String, KeyFieldNames() As String)
            MyBase.New(DBParams, TableName, ViewName, IDFieldName, KeyFieldNames)
        End Sub
    End Class

    Public MustInherit Class AnagBaseItemWithIntID : Inherits AnagBaseItem
        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String,
                          IDFieldName As String, KeyFieldNames() As String)
            MyBase.New(DBParams, TableName, ViewName, IDFieldName, KeyFieldNames)
        End Sub
    End Class

    Public MustInherit Class AnagBaseItemWithIntIDAndStrCode : Inherits AnagBaseItem
        Protected ReadOnly CODEFIELDNAME As String

        ''' <summary>
        ''' CodeFieldName comes before KeyFieldNames here, unlike in the other constructors.
        ''' CODEFIELDNAME is still Nothing while the base constructor runs.
        ''' </summary>
        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String,
                          IDFieldName As String, CodeFieldName As String, KeyFieldNames() As String)
            MyBase.New(DBParams, TableName, ViewName, IDFieldName, KeyFieldNames)
            Me.CODEFIELDNAME = CodeFieldName
        End Sub
    End Class

End Namespace
