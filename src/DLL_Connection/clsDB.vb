''' <summary>
''' PostgreSQL connector: runs a command and holds its rows
''' </summary>
Public Class clsDB
    Dim EL As New DLL_Error_Log.clsErrorLog
    Dim mdtData As DataTable

    ''' <summary>
    ''' Init; run the query in database tcma and hold its rows. A failed query throws
    ''' </summary>
    ''' <param name="pCmd">Query; Nothing holds no rows (a connector for bExNonQuery)</param>
    Sub New(Optional ByVal pCmd As NpgsqlCommand = Nothing)
        If pCmd Is Nothing Then Exit Sub
        pCmd.Connection = New NpgsqlConnection(sConnString("tcma"))
        mdtData = New DataTable
        Dim da As New NpgsqlDataAdapter(pCmd)
        da.Fill(mdtData)
    End Sub

    ''' <summary>
    ''' Rows of the query
    ''' </summary>
    Public Property DataTable() As DataTable
        Get
            Return mdtData
        End Get
        Set(ByVal Value As DataTable)
            mdtData = Value
        End Set
    End Property

    ''' <summary>
    ''' View of the rows
    ''' </summary>
    Public ReadOnly Property DataView() As DataView
        Get
            Return mdtData.DefaultView
        End Get
    End Property

    ''' <summary>
    ''' Run a statement
    ''' </summary>
    ''' <param name="pCmd">Statement</param>
    ''' <param name="pbTrans">Run inside a transaction</param>
    ''' <param name="psMsg">Message to log on error</param>
    ''' <param name="psDB">Database</param>
    ''' <returns>Return 1 if no error occurs</returns>
    Public Function bExNonQuery(ByVal pCmd As NpgsqlCommand, ByVal pbTrans As Boolean, ByVal psMsg As String, ByVal psDB As String) As Boolean
        Try
            Using conn As New NpgsqlConnection(sConnString(psDB))
                conn.Open()
                pCmd.Connection = conn
                If pbTrans Then pCmd.Transaction = conn.BeginTransaction()
                pCmd.ExecuteNonQuery()
                If pbTrans Then pCmd.Transaction.Commit()
            End Using
            Return True
        Catch ex As Exception
            EL.errLog(ex, psMsg)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connection string of the setting TCMA_DB (default: this machine), for database psDB
    ''' </summary>
    Private Function sConnString(ByVal psDB As String) As String
        Dim csb As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("TCMA_DB"), "Host=localhost;Username=tcma;Password=tcma"))
        csb.Database = psDB
        Return csb.ConnectionString
    End Function
End Class
