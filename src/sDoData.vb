' Asks the gjsGetCount procedure for a count, passing the SQL text held in pStrSql and storing the
' returned @intRow in pIntCount. sGetCount opens and closes its own connection in pCdb on each
' call.
Imports System.Data
Imports System.Data.SqlClient

Public Class sDoData
    Public pCdb As New SqlConnection
    Private pStrSql As String
    ''' <summary>
    ''' Holds the last count that sGetCount read; it keeps its previous value, 0 at first, when a
    ''' call fails.
    ''' </summary>
    Public pIntCount As Integer

    Public Sub getSql(ByVal intFlag As Integer)
        Select Case intFlag
            Case 1
                pStrSql = "select * from dtGjDanWei"
            Case 2
                pStrSql = "select * from dtGjUser"
            Case 3
                pStrSql = "select * from dtGjGongWen"
            Case 4
                pStrSql = "select * from dtGjUser where 审核='未审核'"
            Case 5
                pStrSql = "select * from dtGjGongWen where 是否可转发='是'"
        End Select
    End Sub
    Public Sub sGetCount()
        Try
            Dim strCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim cmd As SqlCommand
            pCdb = New SqlConnection(strCnn)
            pCdb.Open()

            cmd = New SqlCommand
            cmd.Connection = pCdb
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "gjsGetCount"

            cmd.Parameters.Add(New SqlParameter("@strSql", SqlDbType.NVarChar, 1000))
            ' The SQL text is limited to 1000 characters; longer text reaches the procedure cut to
            ' that length.
            cmd.Parameters("@strSql").Value = pStrSql
            cmd.Parameters.Add(New SqlParameter("@intRow", SqlDbType.Int))
            cmd.Parameters("@intRow").Direction = ParameterDirection.Output

            cmd.ExecuteNonQuery()
            ' A NULL @intRow makes CInt throw, which lands in the catch block and leaves pIntCount
            ' unchanged.
            pIntCount = CInt(cmd.Parameters("@intRow").Value)
            cmd.Parameters.Clear()
            cmd.Dispose()
            pCdb.Close()
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
        End Try
    End Sub

End Class
