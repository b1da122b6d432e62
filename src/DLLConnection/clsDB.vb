Public Class clsDB

    ''' <summary>
    ''' The result of the query given to New, and a view over it.
    ''' </summary>
    Public DataTable As DataTable
    Public DataView As DataView

    Private EL As New DLL_Error_Log.clsErrorLog

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs the query at once, given as SQL text or as a command with parameters, on the
    ''' database of the connection string named tcma.
    ''' </summary>
    Public Sub New(ByVal pSQL As Object)
        ' Named as a data adapter names a data set's first table: a DataView can only be set to a
        ' named table (clsAcupoint.UpdateAcupList does so with copies of these tables).
        DataTable = New DataTable("Table")
        Using conn As MySqlConnection = Connect("tcma"), da As New MySqlDataAdapter(GetCommand(pSQL, conn))
            da.Fill(DataTable)
        End Using
        DataView = New DataView(DataTable)
    End Sub

    ''' <summary>
    ''' Runs one statement on the database of the connection string named psConnName and says
    ''' whether it succeeded. A failure is written to the error log with psLogText when
    ''' pbLogError is set.
    ''' </summary>
    Public Function bExNonQuery(ByVal pSQL As Object, ByVal pbLogError As Boolean, ByVal psLogText As String, ByVal psConnName As String) As Boolean
        Try
            Using conn As MySqlConnection = Connect(psConnName)
                conn.Open()
                GetCommand(pSQL, conn).ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            If pbLogError Then EL.errLog(ex, psLogText)
            Return False
        End Try
    End Function

    Private Function Connect(ByVal psConnName As String) As MySqlConnection
        Return New MySqlConnection(ConfigurationManager.ConnectionStrings(psConnName).ConnectionString)
    End Function

    Private Function GetCommand(ByVal pSQL As Object, ByVal conn As MySqlConnection) As MySqlCommand
        Dim cmd As MySqlCommand = TryCast(pSQL, MySqlCommand)
        If cmd Is Nothing Then cmd = New MySqlCommand(CStr(pSQL))
        cmd.Connection = conn
        Return cmd
    End Function

End Class
