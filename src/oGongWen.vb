' Wraps the official-document operations against SQL Server: adding, editing and deleting a
' document, listing documents, and reading one document's fields. Each method builds its own
' connection from the same connection string and stores it in pCdb. It then runs one stored
' procedure or query and closes the connection again, so no connection stays open between calls.
' The caller must set pStrUserName first wherever the user's identity is sent. Failures never
' reach the caller: each method shows the exception text in a message box, closes pCdb if needed,
' and the add, edit and delete methods also show a failure notice.
Imports System.Data
Imports System.Data.SqlClient

Public Class oGongWen
    ''' <summary>
    ''' Holds whichever connection the most recent method opened; the catch blocks read its State to
    ''' decide whether it still needs closing.
    ''' </summary>
    Public pCdb As New SqlConnection
    Public pStrUserName As String

    ''' <summary>
    ''' Inserts a document through ggoGongWenAdd, tagged with pStrUserName. SqlClient sends at most
    ''' Size characters of each string, so a 75-character title reaches the procedure as its first
    ''' 60 and a forward flag is cut to 2 characters.
    ''' </summary>
    Public Sub oSubGongWenAdd(ByVal sStrBiaoTi As String, ByVal sStrNeiRong As String, ByVal sStrZhuanFa As String, ByVal sStrFuJian As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "ggoGongWenAdd"

            pCmd.Parameters.Add(New SqlParameter("@strUserID", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserID").Value = pStrUserName
            pCmd.Parameters.Add(New SqlParameter("@strBiaoTi", SqlDbType.NVarChar, 60))
            pCmd.Parameters("@strBiaoTi").Value = sStrBiaoTi
            pCmd.Parameters.Add(New SqlParameter("@strNeiRong", SqlDbType.NVarChar, 2000))
            pCmd.Parameters("@strNeiRong").Value = sStrNeiRong
            pCmd.Parameters.Add(New SqlParameter("@strZhuanFa", SqlDbType.NVarChar, 2))
            pCmd.Parameters("@strZhuanFa").Value = sStrZhuanFa
            pCmd.Parameters.Add(New SqlParameter("@strFuJian", SqlDbType.NVarChar, 20))
            pCmd.Parameters("@strFuJian").Value = sStrFuJian

            ' The row count returned here is ignored, so the success box appears whenever the
            ' procedure raises no error.
            pCmd.ExecuteNonQuery()
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
            MsgBox("公文添加成功！", MsgBoxStyle.OKOnly, "操作成功")
        Catch objE As Exception
            MsgBox(objE.ToString)
            ' Covers failures after Open, such as an error raised inside the procedure, which
            ' would otherwise leave the connection open.
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
            MsgBox("公文添加不成功！", MsgBoxStyle.OKOnly, "操作失败")
        End Try
    End Sub
    ''' <summary>
    ''' Sends the document ID with the title, content, forward flag and attachment, plus
    ''' pStrUserName. The same 60/2000/2/20 character limits as the add apply, and success and
    ''' failure boxes of its own follow.
    ''' </summary>
    Public Sub oSubGongWenEdit(ByVal intID As Integer, ByVal sStrBiaoTi As String, ByVal sStrNeiRong As String, ByVal sStrZhuanFa As String, ByVal sStrFuJian As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "ggoGongWenEdit"

            pCmd.Parameters.Add(New SqlParameter("@strUserID", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserID").Value = pStrUserName
            pCmd.Parameters.Add(New SqlParameter("@intGongWenID", SqlDbType.Int))
            pCmd.Parameters("@intGongWenID").Value = intID
            pCmd.Parameters.Add(New SqlParameter("@strBiaoTi", SqlDbType.NVarChar, 60))
            pCmd.Parameters("@strBiaoTi").Value = sStrBiaoTi
            pCmd.Parameters.Add(New SqlParameter("@strNeiRong", SqlDbType.NVarChar, 2000))
            pCmd.Parameters("@strNeiRong").Value = sStrNeiRong
            pCmd.Parameters.Add(New SqlParameter("@strZhuanFa", SqlDbType.NVarChar, 2))
            pCmd.Parameters("@strZhuanFa").Value = sStrZhuanFa
            pCmd.Parameters.Add(New SqlParameter("@strFuJian", SqlDbType.NVarChar, 20))
            pCmd.Parameters("@strFuJian").Value = sStrFuJian

            pCmd.ExecuteNonQuery()
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
            MsgBox("公文修改成功！", MsgBoxStyle.OKOnly, "操作成功")
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
            MsgBox("公文修改不成功！", MsgBoxStyle.OKOnly, "操作失败")
        End Try
    End Sub
    ''' <summary>
    ''' Deletes by document ID alone; no user name is sent, and the ID is passed on unchecked, so
    ''' zero or an unknown ID reaches the procedure as is.
    ''' </summary>
    Public Sub oSubDelGongWen(ByVal sIntGongWenID As Integer)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "gjoGongWenDel"

            pCmd.Parameters.Add(New SqlParameter("@intGongWenID", SqlDbType.Int))
            pCmd.Parameters("@intGongWenID").Value = sIntGongWenID

            pCmd.ExecuteNonQuery()
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
            MsgBox("公文删除成功！", MsgBoxStyle.OKOnly, "操作成功")
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
            MsgBox("公文删除不成功！", MsgBoxStyle.OKOnly, "操作失败")
        End Try
    End Sub
    ''' <summary>
    ''' Returns Nothing when any step throws, because the function then ends without a Return;
    ''' callers must test for Nothing before binding the view.
    ''' </summary>
    Public Function oFunGetGongWenLst(ByVal intFlag As Integer) As DataView
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim daGongWen As SqlDataAdapter
            Dim dsGongWen As DataSet
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            Dim pStrSql As String
            ' intFlag 1 lists every row of dtGjGongWen. Any other value, including 0 or a negative
            ' number, lists only documents whose issuing unit is the current user's unit, with the
            ' unit name shown as 发文单位.
            If intFlag = 1 Then
                pStrSql = "select * from dtGjGongWen"
            Else
                ' The unit subquery must yield one value. An unknown user name gives NULL and an
                ' empty list, while several matching users make SQL Server raise an error that
                ' ends in the catch block.
                pStrSql = "select a.编号,a.标题,a.内容,a.是否可转发,b.名称 as 发文单位 from dtGjGongWen a,dtGjDanWei b where a.发文单位=b.编号 and b.编号=(select 单位编号 from dtGjUser where 用户名=@strUserName)"
            End If

            daGongWen = New SqlDataAdapter(pStrSql, pCdb)
            If intFlag <> 1 Then
                ' A missing user name is sent as an empty string, so the query still runs and
                ' simply returns no rows.
                daGongWen.SelectCommand.Parameters.Add("@strUserName", If(pStrUserName Is Nothing, "", pStrUserName))
            End If
            ' Closing before Fill is allowed, because Fill opens a closed connection itself and
            ' closes it again when done.
            pCdb.Close()
            dsGongWen = New DataSet
            ' Both query forms fill a table named dtGjGongWen, so the view below is built the same
            ' way whichever branch ran.
            daGongWen.Fill(dsGongWen, "dtGjGongWen")

            Return New DataView(dsGongWen.Tables("dtGjGongWen"))
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
        End Try
    End Function
    ''' <summary>
    ''' Reads one document's title, content and attachment into the ByRef arguments through output
    ''' parameters. The forward flag is not read here; oSubGetGongWenInfo returns it.
    ''' </summary>
    Public Sub oSubGetGongWenXiang(ByVal intID As Integer, ByRef sStrBiaoTi As String, ByRef sStrNeiRong As String, ByRef sStrFuJian As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "ggoGongWenGetXiang"

            pCmd.Parameters.Add(New SqlParameter("@intGongWenID", SqlDbType.Int))
            pCmd.Parameters("@intGongWenID").Value = intID
            pCmd.Parameters.Add(New SqlParameter("@strBiaoTi", SqlDbType.NVarChar, 60))
            ' Output string parameters need a Size so SqlClient can hold the returned text, which
            ' is why each one is declared with the same length as on the add.
            pCmd.Parameters("@strBiaoTi").Direction = ParameterDirection.Output
            pCmd.Parameters.Add(New SqlParameter("@strNeiRong", SqlDbType.NVarChar, 2000))
            pCmd.Parameters("@strNeiRong").Direction = ParameterDirection.Output
            pCmd.Parameters.Add(New SqlParameter("@strFuJian", SqlDbType.NVarChar, 20))
            pCmd.Parameters("@strFuJian").Direction = ParameterDirection.Output

            pCmd.ExecuteNonQuery()
            ' Outputs are read only after ExecuteNonQuery returns. If it throws, the ByRef
            ' arguments keep the values the caller passed in, and only the exception text is
            ' shown.
            sStrBiaoTi = pCmd.Parameters("@strBiaoTi").Value
            sStrNeiRong = pCmd.Parameters("@strNeiRong").Value
            sStrFuJian = pCmd.Parameters("@strFuJian").Value
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Works like oSubGetGongWenXiang but uses ggoGongWenGetInfo and also returns the forward flag
    ''' and the receiving unit, the latter as text of up to 20 characters.
    ''' </summary>
    Public Sub oSubGetGongWenInfo(ByVal intID As Integer, ByRef sStrBiaoTi As String, ByRef sStrNeiRong As String, ByRef sStrZhuanFa As String, ByRef sStrFuJian As String, ByRef sStrJieShou As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "ggoGongWenGetInfo"

            pCmd.Parameters.Add(New SqlParameter("@intGongWenID", SqlDbType.Int))
            pCmd.Parameters("@intGongWenID").Value = intID
            pCmd.Parameters.Add(New SqlParameter("@strBiaoTi", SqlDbType.NVarChar, 60))
            pCmd.Parameters("@strBiaoTi").Direction = ParameterDirection.Output
            pCmd.Parameters.Add(New SqlParameter("@strNeiRong", SqlDbType.NVarChar, 2000))
            pCmd.Parameters("@strNeiRong").Direction = ParameterDirection.Output
            pCmd.Parameters.Add(New SqlParameter("@strZhuanFa", SqlDbType.NVarChar, 2))
            pCmd.Parameters("@strZhuanFa").Direction = ParameterDirection.Output
            pCmd.Parameters.Add(New SqlParameter("@strFuJian", SqlDbType.NVarChar, 20))
            pCmd.Parameters("@strFuJian").Direction = ParameterDirection.Output
            pCmd.Parameters.Add(New SqlParameter("@strJieShouDanWei", SqlDbType.NVarChar, 20))
            pCmd.Parameters("@strJieShouDanWei").Direction = ParameterDirection.Output

            pCmd.ExecuteNonQuery()
            sStrBiaoTi = pCmd.Parameters("@strBiaoTi").Value
            sStrNeiRong = pCmd.Parameters("@strNeiRong").Value
            sStrZhuanFa = pCmd.Parameters("@strZhuanFa").Value
            sStrFuJian = pCmd.Parameters("@strFuJian").Value
            ' The receiving unit comes from @strJieShouDanWei, the one output that
            ' oSubGetGongWenXiang does not read.
            sStrJieShou = pCmd.Parameters("@strJieShouDanWei").Value
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
        End Try
    End Sub
End Class
