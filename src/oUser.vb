' Manages user accounts against SQL Server: registering the user named in pStrUserName, recording
' a review result for any user, editing an account, listing the users of the current user's unit,
' and reading the current user's password and unit ID. Each method opens its own connection into
' pCdb, runs one stored procedure or query, and closes it, so no connection carries over from one
' call to the next. pStrUserName must be set before registering, editing, listing or reading.
' Errors are shown in message boxes and are never rethrown.
Imports System.Data
Imports System.Data.SqlClient

Public Class oUser
    Public pCdb As New SqlConnection
    ''' <summary>
    ''' Name of the account being acted on; register, edit, list and read use it as their key.
    ''' oSubShenHe does not use it and takes the user ID as an argument instead.
    ''' </summary>
    Public pStrUserName As String

    ''' <summary>
    ''' Registers pStrUserName with a password of up to 13 characters and a unit ID of up to 15. A
    ''' longer password is sent cut to its first 13 characters.
    ''' </summary>
    Public Sub oSubZhuCe(ByVal sStrUserPass As String, ByVal sStrDanWeiID As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "gjoZhuCe"

            pCmd.Parameters.Add(New SqlParameter("@strUserID", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserID").Value = pStrUserName
            pCmd.Parameters.Add(New SqlParameter("@strUserPass", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserPass").Value = sStrUserPass
            pCmd.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.NVarChar, 15))
            pCmd.Parameters("@strDanWeiID").Value = sStrDanWeiID

            pCmd.ExecuteNonQuery()
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
            MsgBox("新用户注册成功！", MsgBoxStyle.OKOnly, "操作成功")
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
            MsgBox("新用户注册不成功！", MsgBoxStyle.OKOnly, "操作失败")
        End Try
    End Sub
    ''' <summary>
    ''' Stores a review result, sent as at most 6 characters, for the user ID passed in rather than
    ''' for pStrUserName.
    ''' </summary>
    Public Sub oSubShenHe(ByVal sStrUserID As String, ByVal sStrShenHeJieGuo As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "gjoZhuCeShenHe"

            pCmd.Parameters.Add(New SqlParameter("@strUserID", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserID").Value = sStrUserID
            pCmd.Parameters.Add(New SqlParameter("@strShenHeJieGuo", SqlDbType.NVarChar, 6))
            pCmd.Parameters("@strShenHeJieGuo").Value = sStrShenHeJieGuo

            pCmd.ExecuteNonQuery()
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
            MsgBox("用户审核成功！", MsgBoxStyle.OKOnly, "操作成功")
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
            MsgBox("用户审核不成功！", MsgBoxStyle.OKOnly, "操作失败")
        End Try
    End Sub
    Public Sub oSubEdit(ByVal sStrUserID As String, ByVal sStrUserPass As String, ByVal sStrDanWeiID As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "gjoZhuCeEdit"

            pCmd.Parameters.Add(New SqlParameter("@strYUserID", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strYUserID").Value = pStrUserName
            pCmd.Parameters.Add(New SqlParameter("@strUserID", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserID").Value = sStrUserID
            pCmd.Parameters.Add(New SqlParameter("@strUserPass", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserPass").Value = sStrUserPass
            pCmd.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.NVarChar, 15))
            pCmd.Parameters("@strDanWeiID").Value = sStrDanWeiID

            pCmd.ExecuteNonQuery()
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
            MsgBox("用户信息修改完成！", MsgBoxStyle.OKOnly, "操作成功")
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
            MsgBox("用户修改不成功！", MsgBoxStyle.OKOnly, "操作失败")
        End Try
    End Sub
    ''' <summary>
    ''' Lists every user whose unit equals that of pStrUserName, with review state and unit name.
    ''' Returns Nothing if any step throws.
    ''' </summary>
    Public Function oFunGetUserLst() As DataView
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim daUser As SqlDataAdapter
            Dim dsUser As DataSet
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            ' If pStrUserName matches no row, the subquery yields NULL and the list is empty. If
            ' it matches more than one, SQL Server raises an error and the method returns Nothing.
            Dim pStrSql As String = "select a.用户名,a.审核 as 状况,b.名称 as 单位 from dtGjUser a,dtGjDanWei b where a.单位编号=(select 单位编号 from dtGjUser where 用户名=@strUserName) and b.编号=a.单位编号"

            daUser = New SqlDataAdapter(pStrSql, pCdb)
            daUser.SelectCommand.Parameters.Add("@strUserName", If(pStrUserName Is Nothing, "", pStrUserName))
            ' Fill reopens the closed connection itself and closes it again afterwards.
            pCdb.Close()
            dsUser = New DataSet
            daUser.Fill(dsUser, "dtGjUser")

            Return New DataView(dsUser.Tables("dtGjUser"))
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fills the ByRef password and unit ID for pStrUserName from the output parameters of
    ''' gjoZhuCeGet. On failure they keep the caller's values, and the edit-failure message is
    ''' shown.
    ''' </summary>
    Public Sub oSubGetUser(ByRef sStrUserPass As String, ByRef sStrDanWeiID As String)
        Try
            Dim pStrCnn As String = "UID=sa;pwd=;DataBase=ZeroDb;Server=dbhost.example"
            Dim pCmd As SqlCommand
            pCdb = New SqlConnection(pStrCnn)
            pCdb.Open()

            pCmd = New SqlCommand
            pCmd.Connection = pCdb
            pCmd.CommandType = CommandType.StoredProcedure
            pCmd.CommandText = "gjoZhuCeGet"

            pCmd.Parameters.Add(New SqlParameter("@strUserID", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserID").Value = pStrUserName
            pCmd.Parameters.Add(New SqlParameter("@strUserPass", SqlDbType.NVarChar, 13))
            pCmd.Parameters("@strUserPass").Direction = ParameterDirection.Output
            pCmd.Parameters.Add(New SqlParameter("@strDanWeiID", SqlDbType.NVarChar, 15))
            pCmd.Parameters("@strDanWeiID").Direction = ParameterDirection.Output

            pCmd.ExecuteNonQuery()
            sStrUserPass = pCmd.Parameters("@strUserPass").Value
            sStrDanWeiID = pCmd.Parameters("@strDanWeiID").Value
            pCmd.Parameters.Clear()
            pCmd.Dispose()
            pCdb.Close()
        Catch objE As Exception
            MsgBox(objE.ToString)
            If pCdb.State <> ConnectionState.Closed Then pCdb.Close()
            MsgBox("用户修改不成功！", MsgBoxStyle.OKOnly, "操作失败")
        End Try
    End Sub
End Class
