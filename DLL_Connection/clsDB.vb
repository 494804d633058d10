''' <summary>
''' Database access on MariaDB. The connection string is the setting TCMA_DB. Each instance runs
''' its own statements and its own transaction; a query is a SQL string or a command from clsSQL.
''' </summary>
Public Class clsDB
    Implements IDisposable

    Private EL As New DLL_Error_Log.clsErrorLog
    Private mQuery As Object = Nothing
    Private mDataTable As New DataTable
    Private mDataView As New DataView(mDataTable)
    Private mConnection As MySqlConnection = Nothing
    Private mTransaction As MySqlTransaction = Nothing
    Private Shared mRandom As New Random

    Public Sub New()
    End Sub

    Public Sub New(ByVal pQuery As Object)
        mQuery = pQuery
        updateDataSet()
    End Sub

    ''' <summary>
    ''' Setting the table also sets DataView to a view of it.
    ''' </summary>
    Public Property DataTable() As DataTable
        Get
            Return mDataTable
        End Get
        Set(value As DataTable)
            mDataTable = value
            mDataView = New DataView(value)
        End Set
    End Property

    Public Property DataView() As DataView
        Get
            Return mDataView
        End Get
        Set(value As DataView)
            mDataView = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the query again into the same DataTable, so views bound to it show the current rows.
    ''' </summary>
    Public Sub updateDataSet()
        If mQuery Is Nothing Then Return
        Run(mQuery, Sub(cmd)
                        mDataTable.Clear()
                        Using da As New MySqlDataAdapter(cmd)
                            da.Fill(mDataTable)
                        End Using
                    End Sub)
    End Sub

    ''' <summary>
    ''' Runs one statement, inside this instance's transaction when one is open. A failure is
    ''' logged (tagged with the extra arguments), rolls the open transaction back and gives False.
    ''' </summary>
    Public Function bExNonQuery(ByVal pQuery As Object, Optional ByVal pbLog As Boolean = True, Optional ByVal psTag As String = "", Optional ByVal psDatabase As String = "") As Boolean
        Try
            Run(pQuery, Sub(cmd) cmd.ExecuteNonQuery())
            Return True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, Trim(psTag & " " & psDatabase))
            EndTransaction(False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the column of the first row as a string, or "" when there is no row or it is null.
    ''' </summary>
    Public Function sExReader(ByVal pQuery As Object, ByVal psColumn As String) As String
        Dim sValue As String = ""
        Run(pQuery, Sub(cmd)
                        Using rd As MySqlDataReader = cmd.ExecuteReader()
                            If rd.Read() AndAlso Not rd.IsDBNull(rd.GetOrdinal(psColumn)) Then sValue = rd(psColumn).ToString
                        End Using
                    End Sub)
        Return sValue
    End Function

    ''' <summary>
    ''' Opens a transaction; one left open by an earlier save that returned early is rolled back.
    ''' </summary>
    Public Sub beginTransaction(Optional ByVal pbLog As Boolean = True, Optional ByVal psTag As String = "")
        EndTransaction(False)
        mConnection = New MySqlConnection(Environment.GetEnvironmentVariable("TCMA_DB"))
        mConnection.Open()
        mTransaction = mConnection.BeginTransaction()
    End Sub

    Public Function bCommitTransaction(Optional ByVal pbLog As Boolean = True) As Boolean
        If mTransaction Is Nothing Then Return False
        Try
            EndTransaction(True)
            Return True
        Catch ex As Exception
            If pbLog Then EL.errLog(ex, "")
            EndTransaction(False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A candidate record ID: the prefix, the date and time, and two random digits.
    ''' </summary>
    Public Function sGetPrimaryKey(ByVal psField As String, Optional ByVal psPrefix As String = "") As String
        SyncLock mRandom
            Return psPrefix & Now.ToString("yyyyMMddHHmmss") & mRandom.Next(0, 100).ToString("00")
        End SyncLock
    End Function

    Public Function bHasPrimaryKey(ByVal psTable As String, ByVal psField As String, ByVal psID As String) As Boolean
        Dim cmd As New MySqlCommand("SELECT COUNT(*) AS n FROM `" & psTable & "` WHERE `" & psField & "` = @id")
        cmd.Parameters.AddWithValue("@id", psID)
        Return CInt(sExReader(cmd, "n")) > 0
    End Function

    Private Sub Run(ByVal pQuery As Object, ByVal pAction As Action(Of MySqlCommand))
        Dim cmd As MySqlCommand = TryCast(pQuery, MySqlCommand)
        If cmd Is Nothing Then cmd = New MySqlCommand(CStr(pQuery))
        If mTransaction IsNot Nothing Then
            cmd.Connection = mConnection
            cmd.Transaction = mTransaction
            pAction(cmd)
        Else
            Using conn As New MySqlConnection(Environment.GetEnvironmentVariable("TCMA_DB"))
                conn.Open()
                cmd.Connection = conn
                cmd.Transaction = Nothing
                pAction(cmd)
            End Using
        End If
    End Sub

    Private Sub EndTransaction(ByVal pbCommit As Boolean)
        If mTransaction Is Nothing Then Return
        Try
            If pbCommit Then mTransaction.Commit() Else mTransaction.Rollback()
        Finally
            mTransaction.Dispose()
            mConnection.Dispose()
            mTransaction = Nothing
            mConnection = Nothing
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        EndTransaction(False)
    End Sub

End Class
