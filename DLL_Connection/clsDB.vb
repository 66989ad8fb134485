''' <summary>
''' Runs MySQL commands on the "tcma" connection string and returns a filled table, one column value
''' or a success flag. Every query goes through runCommand, which opens and closes a connection for
''' each call. The exception is a transaction: beginTransaction stores a connection and transaction
''' in moConn and moTrans, and later calls share them until bCommitTransaction or Dispose clears
''' both. The key-counter methods build parameterised commands and run them through the same
''' helpers, and the last key given is kept in mlLastKey.
''' </summary>
Public Class clsDB
    Implements IDisposable
    'Runs a query of clsSQL (a MySqlCommand) or plain SQL text on the "tcma" connection string of the calling program's config file
    Private moConn As MySqlConnection
    Private moTrans As MySqlTransaction
    ''' <summary>
    ''' Filled only by the constructor that takes a query; otherwise it stays empty, and DataView
    ''' returns its default view, so a filter or sort set there stays with this instance.
    ''' </summary>
    Private mdtData As New DataTable
    ''' <summary>
    ''' Starts at -1 so the first sGetPrimaryKey on an instance returns the stored value itself
    ''' whenever that value is 0 or more.
    ''' </summary>
    Private mlLastKey As Long = -1
    Public Sub New()
    End Sub
    Public Sub New(ByVal poQuery As Object)
        ' Fill's row count is thrown away, and an exception from the query is not caught here, so
        ' it leaves the constructor.
        runCommand(poQuery, Function(oCmd) New MySqlDataAdapter(oCmd).Fill(mdtData))
    End Sub
    Public ReadOnly Property DataTable() As DataTable
        Get
            Return mdtData
        End Get
    End Property
    Public ReadOnly Property DataView() As DataView
        Get
            Return mdtData.DefaultView
        End Get
    End Property
    Private Function openConnection() As MySqlConnection
        openConnection = New MySqlConnection(ConfigurationManager.ConnectionStrings("tcma").ConnectionString)
        openConnection.Open()
    End Function
    'Runs the query on this instance's transaction when one is open, else on a connection of its own
    Private Function runCommand(ByVal poQuery As Object, ByVal poWork As Func(Of MySqlCommand, Object)) As Object
        ' While a transaction is open, its connection must carry the command, or the work would
        ' fall outside the transaction and could not see its uncommitted rows.
        Dim oConn As MySqlConnection = If(moTrans Is Nothing, openConnection(), moConn)
        Try
            Dim oCmd As MySqlCommand = TryCast(poQuery, MySqlCommand)
            ' Anything that is not a MySqlCommand is handed to the MySqlCommand constructor as its
            ' command text, so callers can pass plain SQL strings.
            If oCmd Is Nothing Then oCmd = New MySqlCommand(poQuery)
            oCmd.Connection = oConn
            ' Outside a transaction moTrans is Nothing, so the command carries no transaction.
            oCmd.Transaction = moTrans
            Return poWork(oCmd)
        Finally
            ' Only a connection opened by this call is disposed; the transaction's connection must
            ' stay open for the later calls and the commit.
            If moTrans Is Nothing Then oConn.Dispose()
        End Try
    End Function
    Public Function bExNonQuery(ByVal poQuery As Object, Optional ByVal pbLogError As Boolean = True, Optional ByVal psErrorMsg As String = "", Optional ByVal psDatabase As String = "tcma") As Boolean
        Try
            runCommand(poQuery, Function(oCmd)
                                    ' Every non-query first switches to psDatabase ("tcma" by
                                    ' default). Inside a transaction this switches the shared
                                    ' connection, so later commands on it also run in that
                                    ' database.
                                    oCmd.Connection.ChangeDatabase(psDatabase)
                                    Return oCmd.ExecuteNonQuery
                                End Function)
            Return True
        Catch ex As Exception
            If pbLogError Then clsErrorLog.errLog(ex)
            If psErrorMsg <> "" Then MsgBox(psErrorMsg)
            Return False
        End Try
    End Function
    'The column of the first row, "" when there is none
    Public Function sExReader(ByVal poQuery As Object, ByVal psColumn As String) As String
        Return runCommand(poQuery, Function(oCmd)
                                       Using oReader As MySqlDataReader = oCmd.ExecuteReader
                                           ' The reader is closed inside the work, before
                                           ' runCommand's Finally disposes the connection. When no
                                           ' row comes back the result is "", which CLng or CInt
                                           ' in the key methods below would reject.
                                           Return If(oReader.Read, oReader(psColumn).ToString, "")
                                       End Using
                                   End Function)
    End Function
    Public Sub beginTransaction()
        ' Drops any earlier connection and transaction before opening new ones, so one instance
        ' holds at most one transaction.
        Dispose()
        moConn = openConnection()
        moTrans = moConn.BeginTransaction
    End Sub
    Public Function bCommitTransaction() As Boolean
        Try
            ' If beginTransaction was never called, moTrans is Nothing; the exception is logged
            ' and False is returned.
            moTrans.Commit()
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        Finally
            ' Runs after a commit and after a failure alike, so the next calls on this instance go
            ' back to opening their own connections.
            Dispose()
        End Try
    End Function
    'Closing the connection rolls back a transaction that was not committed
    Public Sub Dispose() Implements IDisposable.Dispose
        If moConn IsNot Nothing Then moConn.Dispose()
        moConn = Nothing
        moTrans = Nothing
    End Sub
#Region "Key counter"
    'The counter's value; called again on the same instance, at least the one after the value it gave last
    Public Function sGetPrimaryKey(ByVal psName As String) As String
        Dim oCmd As New MySqlCommand("SELECT pk_value FROM primary_key WHERE pk_name = @name")
        oCmd.Parameters.AddWithValue("@name", psName)
        ' Takes the larger of the stored value and one past the last value given. For example,
        ' with a stored 100 the first call gives max(100, 0) = 100; a second call before
        ' bIncreasePrimaryKey gives max(100, 101) = 101.
        mlLastKey = Math.Max(CLng(sExReader(oCmd, "pk_value")), mlLastKey + 1)
        Return mlLastKey.ToString
    End Function
    Public Function bIncreasePrimaryKey(ByVal psName As String) As Boolean
        Dim oCmd As New MySqlCommand("UPDATE primary_key SET pk_value = pk_value + 1 WHERE pk_name = @name")
        oCmd.Parameters.AddWithValue("@name", psName)
        ' Errors are logged by bExNonQuery, and the result is False; no message box is shown.
        Return bExNonQuery(oCmd)
    End Function
    Public Function bHasPrimaryKey(ByVal psTable As String, ByVal psColumn As String, ByVal psValue As String) As Boolean
        ' The table and column names are joined into the text inside backquotes, and only the
        ' value is a parameter.
        Dim oCmd As New MySqlCommand("SELECT COUNT(*) AS iCount FROM `" & psTable & "` WHERE `" & psColumn & "` = @value")
        oCmd.Parameters.AddWithValue("@value", psValue)
        ' COUNT(*) always returns one row, so the column is never the empty "" case.
        Return CInt(sExReader(oCmd, "iCount")) > 0
    End Function
#End Region
End Class
