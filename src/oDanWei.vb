' Creates, updates, deletes, lists and reads organisational units in a SQL Server database. Each
' public method opens its own connection, runs one stored procedure or one query, and closes the
' connection again. The add and edit methods send values as input parameters. The two
' single-record read methods get values back as output parameters and copy them into the caller's
' ByRef arguments. Every method catches any exception, shows its text in a message box, closes the
' connection if it is still open and does not rethrow. The only shared state is the connection
' field, which each call replaces with a fresh connection.
Imports System.Data.SqlClient

''' <summary>
''' Methods are independent of one another. Results reach the caller as message boxes (add, edit,
''' delete), a DataView (list) or ByRef arguments (single-record reads).
''' </summary>
Public Class oDanWei

    ''' <summary>
    ''' Each method overwrites this field with a new SqlConnection before opening it, so it always
    ''' refers to the connection of the latest call. The catch blocks close the connection through
    ''' this field.
    ''' </summary>
    Public pCdb As New SqlClient.SqlConnection

    ''' <summary>
    ''' Inserts a unit by passing all ten arguments to gjoDanWeiAdd. Nothing is returned: the
    ''' outcome is reported only through a message box, so calling code cannot branch on success or
    ''' failure.
    ''' </summary>
    Public Sub oSubAddDanWei(ByVal sStrDanWeiID As String, ByVal sStrDanWeiName As String, ByVal sStrDanWeiShuYu As String, ByVal sStrDanWeiLeiXing As String, ByVal sStrDanWeiDianHua As String, ByVal sStrDanWeiFuZeRen As String, ByVal sStrQQ As String, ByVal sStrAddress As String, ByVal sStrEmail As String, ByVal sStrDanWeiZhiZe As String)


        Try
            Dim sCdbstring As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbserver.example"
            pCdb = New SqlClient.SqlConnection(sCdbstring)
            pCdb.Open()

            Dim mySqlCommand As New SqlCommand
            mySqlCommand.Connection = pCdb

            ' With CommandType.StoredProcedure, CommandText is a procedure name and SqlClient
            ' sends the parameters by name, so the order of the Add calls below does not decide
            ' which argument is which.
            mySqlCommand.CommandType = CommandType.StoredProcedure
            mySqlCommand.CommandText = "gjoDanWeiAdd"

            ' Each VarChar size caps what is sent, because SqlClient cuts a longer input string to
            ' that many characters. For example, a 10-character phone number in the 8-wide
            ' @strDanWeiDianHua parameter arrives as its first 8 characters.
            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiID").Value = sStrDanWeiID

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiName", SqlDbType.VarChar, 22))
            mySqlCommand.Parameters("@strDanWeiName").Value = sStrDanWeiName

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiShuYu", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiShuYu").Value = sStrDanWeiShuYu

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiLeiXing", SqlDbType.VarChar, 4))
            mySqlCommand.Parameters("@strDanWeiLeiXing").Value = sStrDanWeiLeiXing

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiDianHua", SqlDbType.VarChar, 8))
            mySqlCommand.Parameters("@strDanWeiDianHua").Value = sStrDanWeiDianHua

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiFuZeRen", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiFuZeRen").Value = sStrDanWeiFuZeRen

            mySqlCommand.Parameters.Add(New SqlParameter("@strQQ", SqlDbType.VarChar, 16))
            mySqlCommand.Parameters("@strQQ").Value = sStrQQ

            mySqlCommand.Parameters.Add(New SqlParameter("@strAddress", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strAddress").Value = sStrAddress

            mySqlCommand.Parameters.Add(New SqlParameter("@strEmail", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strEmail").Value = sStrEmail

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiZhiZe", SqlDbType.VarChar, 40))
            mySqlCommand.Parameters("@strDanWeiZhiZe").Value = sStrDanWeiZhiZe

            ' Only an error raised by SQL Server reaches the catch block. The affected-row count
            ' is discarded, so an insert that changes no rows still leads to the success box.
            mySqlCommand.ExecuteNonQuery()

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Dispose()
            pCdb.Close()

            ' The box is shown only after the command finished and the connection was closed.
            MsgBox("单位添加成功！", MsgBoxStyle.OKOnly, "操作成功")

        Catch myExcp As Exception

            ' On any exception two dialogs appear in turn: first the full exception text, then the
            ' failure box.
            MsgBox(myExcp.ToString)

            ' Close is called only when the connection is still open, for example when Open
            ' succeeded but the command failed.
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()

            MsgBox("单位添加不成功！", MsgBoxStyle.OKOnly, "操作失败")

        End Try
    End Sub

    ''' <summary>
    ''' Sends the unit ID and the other nine values to gjoDanWeiEdit, with the same parameter
    ''' widths, truncation and message-box reporting as the add method. Which row changes is decided
    ''' by the procedure.
    ''' </summary>
    Public Sub oSubEditDanWei(ByVal sStrDanWeiID As String, ByVal sStrDanWeiName As String, ByVal sStrDanWeiShuYu As String, ByVal sStrDanWeiLeiXing As String, ByVal sStrDanWeiDianHua As String, ByVal sStrDanWeiFuZeRen As String, ByVal sStrQQ As String, ByVal sStrAddress As String, ByVal sStrEmail As String, ByVal sStrDanWeiZhiZe As String)


        Try
            Dim sCdbstring As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbserver.example"
            pCdb = New SqlClient.SqlConnection(sCdbstring)
            pCdb.Open()

            Dim mySqlCommand As New SqlCommand
            mySqlCommand.Connection = pCdb

            mySqlCommand.CommandType = CommandType.StoredProcedure
            mySqlCommand.CommandText = "gjoDanWeiEdit"

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiID").Value = sStrDanWeiID

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiName", SqlDbType.VarChar, 22))
            mySqlCommand.Parameters("@strDanWeiName").Value = sStrDanWeiName

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiShuYu", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiShuYu").Value = sStrDanWeiShuYu

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiLeiXing", SqlDbType.VarChar, 4))
            mySqlCommand.Parameters("@strDanWeiLeiXing").Value = sStrDanWeiLeiXing

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiDianHua", SqlDbType.VarChar, 8))
            mySqlCommand.Parameters("@strDanWeiDianHua").Value = sStrDanWeiDianHua

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiFuZeRen", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiFuZeRen").Value = sStrDanWeiFuZeRen

            mySqlCommand.Parameters.Add(New SqlParameter("@strQQ", SqlDbType.VarChar, 16))
            mySqlCommand.Parameters("@strQQ").Value = sStrQQ

            mySqlCommand.Parameters.Add(New SqlParameter("@strAddress", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strAddress").Value = sStrAddress

            mySqlCommand.Parameters.Add(New SqlParameter("@strEmail", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strEmail").Value = sStrEmail

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiZhiZe", SqlDbType.VarChar, 40))
            mySqlCommand.Parameters("@strDanWeiZhiZe").Value = sStrDanWeiZhiZe

            mySqlCommand.ExecuteNonQuery()

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Dispose()
            pCdb.Close()

            MsgBox("单位修改成功！", MsgBoxStyle.OKOnly, "操作成功")

        Catch myExcp As Exception

            MsgBox(myExcp.ToString)

            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()

            MsgBox("单位修改不成功！", MsgBoxStyle.OKOnly, "操作失败")

        End Try
    End Sub
    ''' <summary>
    ''' Deletes by unit ID alone through gjoDanWeiDel. The ID is cut to 15 characters, as in the add
    ''' and edit methods.
    ''' </summary>
    Public Sub oSubDelDanWei(ByVal sStrDanWeiID As String)

        Try
            Dim sCdbstring As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbserver.example"
            pCdb = New SqlClient.SqlConnection(sCdbstring)
            pCdb.Open()

            Dim mySqlCommand As New SqlCommand
            mySqlCommand.Connection = pCdb

            mySqlCommand.CommandType = CommandType.StoredProcedure
            mySqlCommand.CommandText = "gjoDanWeiDel"

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiID").Value = sStrDanWeiID

            ' The affected-row count is ignored here too, so the success box appears whenever SQL
            ' Server raises no error, even if no row matched the ID.
            mySqlCommand.ExecuteNonQuery()

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Dispose()
            pCdb.Close()

            MsgBox("单位删除成功！", MsgBoxStyle.OKOnly, "操作成功")

        Catch myExcp As Exception

            MsgBox(myExcp.ToString)

            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()

            MsgBox("单位删除不成功！", MsgBoxStyle.OKOnly, "操作失败")

        End Try
    End Sub

    ''' <summary>
    ''' Returns a DataView over every unit row, or, when intFlag is 1, only the rows whose 所属单位
    ''' equals the 单位编号 of the named user. No message box is shown on success. On failure the
    ''' function ends without a Return, so the caller receives Nothing.
    ''' </summary>
    Public Function oFunGetDanWeiLst(ByVal sStrUserName As String, ByVal intFlag As Integer) As DataView


        Try
            Dim sCdbstring As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbserver.example"
            pCdb = New SqlClient.SqlConnection(sCdbstring)
            pCdb.Open()

            Dim sSql As String = "SELECT * from dtGjDanWei"

            ' For example, intFlag 0 or 2 leaves the plain SELECT with no ORDER BY, while intFlag
            ' 1 appends the subquery filter and sorts by 编号. If no user row matches, the subquery
            ' yields NULL and no unit rows come back. If several user rows match, SQL Server
            ' raises an error, which ends in the catch block.
            If intFlag = 1 Then
                sSql = sSql + " where 所属单位=(select 单位编号 from dtGjUser where 用户名=@UserName) order by 编号"
            End If
            Dim da As New SqlDataAdapter(sSql, pCdb)
            If intFlag = 1 Then
                ' The name is bound as a parameter rather than concatenated into the SQL. Nothing
                ' is replaced by an empty string, so AddWithValue always receives a string. For
                ' any other intFlag the SQL has no @UserName, so no parameter is added.
                da.SelectCommand.Parameters.AddWithValue("@UserName", If(sStrUserName, String.Empty))
            End If

            ' Closing here does not stop the query: SqlDataAdapter.Fill opens a closed connection
            ' itself and closes it again when done, so the connection is closed once Fill returns.
            pCdb.Close()

            '创建一个数据集
            Dim ds As DataSet = New DataSet()

            ' The name passed to Fill is the key used on the next line to fetch the table. A query
            ' that returns no rows still yields a table with the column schema, so the view is
            ' empty rather than Nothing.
            da.Fill(ds, "dtGjDanWei")

            ' The view keeps the SQL order. Callers can set Sort or RowFilter on it without
            ' querying the database again.
            Return New DataView(ds.Tables("dtGjDanWei"))  '创建一个DataView实例

        Catch myExcp As Exception

            MsgBox(myExcp.ToString)

            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()

        End Try

    End Function


    ''' <summary>
    ''' Reads one unit's details. The ID goes in as input, the other nine fields are declared as
    ''' output parameters, and after execution their values are copied into the caller's ByRef
    ''' arguments. Nothing is shown on success. On failure only the exception text appears, with no
    ''' failure box.
    ''' </summary>
    Public Sub oSubGetDanWeiInfor(ByVal sStrDanWeiID As String, ByRef sStrDanWeiName As String, ByRef sStrDanWeiShuYu As String, ByRef sStrDanWeiLeiXing As String, ByRef sStrDanWeiDianHua As String, ByRef sStrDanWeiFuZeRen As String, ByRef sStrQQ As String, ByRef sStrAddress As String, ByRef sStrEmail As String, ByRef sStrDanWeiZhiZe As String)


        Try
            Dim sCdbstring As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbserver.example"

            pCdb = New SqlClient.SqlConnection(sCdbstring)
            pCdb.Open()

            Dim mySqlCommand As New SqlCommand
            mySqlCommand.Connection = pCdb

            mySqlCommand.CommandType = CommandType.StoredProcedure
            mySqlCommand.CommandText = "gjoDanWeiGetInfor"

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiID").Value = sStrDanWeiID

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiName", SqlDbType.VarChar, 22))
            ' Output VarChar parameters need an explicit Size, and SqlClient returns at most that
            ' many characters. For example, a 30-character name comes back cut to 22.
            mySqlCommand.Parameters("@strDanWeiName").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiShuYu", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiShuYu").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiLeiXing", SqlDbType.VarChar, 4))
            mySqlCommand.Parameters("@strDanWeiLeiXing").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiDianHua", SqlDbType.VarChar, 8))
            mySqlCommand.Parameters("@strDanWeiDianHua").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiFuZeRen", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiFuZeRen").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strQQ", SqlDbType.VarChar, 16))
            mySqlCommand.Parameters("@strQQ").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strAddress", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strAddress").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strEmail", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strEmail").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiZhiZe", SqlDbType.VarChar, 40))
            mySqlCommand.Parameters("@strDanWeiZhiZe").Direction = ParameterDirection.Output


            ' Output parameter values are only filled in once ExecuteNonQuery has returned, so the
            ' copying must come after it.
            mySqlCommand.ExecuteNonQuery()
            ' The assignments run in order. If one throws, the arguments before it already hold
            ' the new values and the rest keep what the caller passed in.
            sStrDanWeiName = mySqlCommand.Parameters("@strDanWeiname").Value
            sStrDanWeiShuYu = mySqlCommand.Parameters("@strDanWeiShuYu").Value
            sStrDanWeiLeiXing = mySqlCommand.Parameters("@strDanWeiLeiXing").Value
            sStrDanWeiDianHua = mySqlCommand.Parameters("@strDanWeiDianHua").Value
            sStrDanWeiFuZeRen = mySqlCommand.Parameters("@strDanWeiFuZeRen").Value
            sStrQQ = mySqlCommand.Parameters("@strQQ").Value
            sStrAddress = mySqlCommand.Parameters("@strAddress").Value
            sStrEmail = mySqlCommand.Parameters("@strEmail").Value
            sStrDanWeiZhiZe = mySqlCommand.Parameters("@strDanWeiZhiZe").Value

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Dispose()
            pCdb.Close()

        Catch myExcp As Exception

            MsgBox(myExcp.ToString)

            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Looks up a user's unit: the user ID is the only input, and the unit's ID plus eight detail
    ''' fields come back as output parameters. Unlike the details method, it has no 属于 (parent unit)
    ''' argument, and on failure it shows a failure box after the exception text. Nothing is shown
    ''' on success.
    ''' </summary>
    Public Sub oSubGetDanWeiMy(ByVal sStrUserID As String, ByRef sStrDanWeiID As String, ByRef sStrDanWeiName As String, ByRef sStrDanWeiLeiXing As String, ByRef sStrDanWeiDianHua As String, ByRef sStrDanWeiFuZeRen As String, ByRef sStrQQ As String, ByRef sStrAddress As String, ByRef sStrEmail As String, ByRef sStrDanWeiZhiZe As String)


        Try
            Dim sCdbstring As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbserver.example"

            pCdb = New SqlClient.SqlConnection(sCdbstring)
            pCdb.Open()

            Dim mySqlCommand As New SqlCommand
            mySqlCommand.Connection = pCdb

            mySqlCommand.CommandType = CommandType.StoredProcedure
            mySqlCommand.CommandText = "gjoDanWeiGetMy"

            ' The user ID is cut to 15 characters, the same width used for unit IDs.
            mySqlCommand.Parameters.Add(New SqlParameter("@strUserID", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strUserID").Value = sStrUserID

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiID").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiName", SqlDbType.VarChar, 22))
            mySqlCommand.Parameters("@strDanWeiName").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiLeiXing", SqlDbType.VarChar, 4))
            mySqlCommand.Parameters("@strDanWeiLeiXing").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiDianHua", SqlDbType.VarChar, 8))
            mySqlCommand.Parameters("@strDanWeiDianHua").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiFuZeRen", SqlDbType.VarChar, 15))
            mySqlCommand.Parameters("@strDanWeiFuZeRen").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strQQ", SqlDbType.VarChar, 16))
            mySqlCommand.Parameters("@strQQ").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strAddress", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strAddress").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strEmail", SqlDbType.VarChar, 26))
            mySqlCommand.Parameters("@strEmail").Direction = ParameterDirection.Output

            mySqlCommand.Parameters.Add(New SqlParameter("@strDanWeiZhiZe", SqlDbType.VarChar, 40))
            mySqlCommand.Parameters("@strDanWeiZhiZe").Direction = ParameterDirection.Output

            mySqlCommand.ExecuteNonQuery()

            ' The unit ID is copied first. As in the details method, an exception part-way through
            ' leaves the earlier arguments updated and the later ones unchanged.
            sStrDanWeiID = mySqlCommand.Parameters("@strDanWeiID").Value
            sStrDanWeiName = mySqlCommand.Parameters("@strDanWeiname").Value
            sStrDanWeiLeiXing = mySqlCommand.Parameters("@strDanWeiLeiXing").Value
            sStrDanWeiDianHua = mySqlCommand.Parameters("@strDanWeiDianHua").Value
            sStrDanWeiFuZeRen = mySqlCommand.Parameters("@strDanWeiFuZeRen").Value
            sStrQQ = mySqlCommand.Parameters("@strQQ").Value
            sStrAddress = mySqlCommand.Parameters("@strAddress").Value
            sStrEmail = mySqlCommand.Parameters("@strEmail").Value
            sStrDanWeiZhiZe = mySqlCommand.Parameters("@strDanWeiZhiZe").Value

            mySqlCommand.Parameters.Clear()
            mySqlCommand.Dispose()
            pCdb.Close()

        Catch myExcp As Exception

            MsgBox(myExcp.ToString)

            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()

            ' This failure box appears after the exception text, matching the add, edit and delete
            ' methods.
            MsgBox("单位信息获取不成功！", MsgBoxStyle.OKOnly, "操作失败")

        End Try
    End Sub
End Class
