' Data-access contract: run SQL given as text or as a MelretixSqlHelper, fetch scalars, readers
' and DataSets, run stored procedures, and manage a local transaction and connection. The
' MelretixSqlHelper overloads parallel the text overloads. It inherits IDisposable, so whoever
' holds an instance should dispose it. ComVisible(False) keeps it out of COM type libraries.
Imports System.Data.SqlClient

<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IPSFNetDal
    Inherits IDisposable
    Sub CommitLocalTrans(ByVal commit As Boolean)
    Function ExecQuery(ByVal queryString As String) As Integer
    ''' <summary>
    ''' The query overloads take nonTransactional, while ExecSP takes useTransaction. Check the
    ''' sense each flag has before passing the same variable to both.
    ''' </summary>
    Function ExecQuery(ByVal queryString As String, ByVal nonTransactional As Boolean) As Integer
    ''' <summary>
    ''' MelretixSqlHelper overloads mirror each raw query-string overload.
    ''' </summary>
    Function ExecQuery(ByVal sql As MelretixSqlHelper) As Integer
    Function ExecQuery(ByVal sql As MelretixSqlHelper, ByVal nonTransactional As Boolean) As Integer
    Function ExecScalarQuery(ByVal queryString As String) As Object
    Function ExecScalarQuery(ByVal queryString As String, ByVal nonTransactional As Boolean) As Object
    Function ExecScalarQuery(ByVal sql As MelretixSqlHelper) As Object
    Function ExecScalarQuery(ByVal sql As MelretixSqlHelper, ByVal nonTransactional As Boolean) As Object
    Function ExecSP(ByVal procedureName As String) As Integer
    Function ExecSP(ByVal procedureName As String, ByVal useTransaction As Boolean) As Integer
    ''' <summary>
    ''' Only ExecSP accepts SqlParameter values; the other members carry their values inside the
    ''' query string or the MelretixSqlHelper.
    ''' </summary>
    Function ExecSP(ByVal procedureName As String, ByVal useTransaction As Boolean, ByVal parameters As SqlParameter()) As Integer
    ''' <summary>
    ''' The Obsolete attribute flags every call to GetDatareader; GetReader returns IDalDataReader
    ''' instead of the SqlClient reader type.
    ''' </summary>
    <Obsolete("Use GetReader() method instead.")> _
    Function GetDatareader(ByVal queryString As String) As SqlDataReader
    <Obsolete("Use GetReader() method instead.")> _
    Function GetDatareader(ByVal sql As MelretixSqlHelper) As SqlDataReader
    Function GetReader(ByVal queryString As String) As IDalDataReader
    Function GetReader(ByVal sql As MelretixSqlHelper) As IDalDataReader
    Function GetDataset(ByVal queryString As String, ByVal tableName As String) As DataSet
    Function GetDataset(ByVal sql As MelretixSqlHelper, ByVal tableName As String) As DataSet
    Property MaintainLocalConnection() As Boolean
    Property QueryTimeout() As Integer
    Sub SetConnection(ByVal connectionString As String)
    Sub SetSession(ByVal session As IPSFSession)
End Interface
