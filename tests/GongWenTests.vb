' One test for each job of the library, through its public calls against the stand-in and
' PostgreSQL, then the error paths that the library checks. The library's message boxes are the
' real ones; Shown closes each and records its caption and text. Each test makes its own data.
Imports System.Reflection
Imports System.Windows.Forms

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class GongWenTests

    ''' <summary>
    ''' xUnit makes a new instance of this class for each test, so these objects start fresh every
    ''' time, but the database behind them is shared; each test therefore uses its own IDs, J1 to
    ''' J18 and E1.
    ''' </summary>
    Private ReadOnly danWei As New oDanWei
    Private ReadOnly user As New oUser
    Private ReadOnly gongWen As New oGongWen

    ' Runs job on this thread; a Windows Forms timer on the same thread closes each box it shows.
    Private Shared Function Shown(job As Action) As List(Of String())
        Dim boxes As New List(Of String())
        ' The box's message text has no public property, so it is read from the private
        ' msgbox_text field of the private MessageBoxForm type that MessageBox shows.
        Dim textField = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        ' A Windows Forms timer ticks through the message loop that each modal box runs, so its
        ' handler can close a box while job is still waiting on it.
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick, Sub()
                                       ' ToList copies the matches first, because closing a form
                                       ' removes it from OpenForms while the loop is still going.
                                       For Each box In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType() Is textField.DeclaringType).ToList()
                                           ' Each entry holds the caption, then the message, in
                                           ' the order the boxes were closed.
                                           boxes.Add({box.Text, CStr(textField.GetValue(box))})
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            job()
        End Using
        Return boxes
    End Function

    Private Shared Function Captions(job As Action) As String()
        Return Shown(job).Select(Function(b) b(0)).ToArray()
    End Function

    Private Function AddUnit(id As String, Optional shuYu As String = "") As String()
        Return Captions(Sub() danWei.oSubAddDanWei(id, "名称" & id, shuYu, "机关", "1234", "张三", "10001", "人民路", "a@b.cn", "职责" & id))
    End Function

    Private Function ReadUnit(id As String) As String()
        Dim v(8) As String
        ' Reads show no box when they succeed, so an empty caption list means the read worked; v
        ' then holds the fields in the order of the call's arguments, the name first.
        Assert.Empty(Captions(Sub() danWei.oSubGetDanWeiInfor(id, v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8))))
        Return v
    End Function

    Private Function Register(name As String, unit As String) As String()
        user.pStrUserName = name
        ' The password is pw followed by the name, so j17u gets pwj17u, as
        ' ReadUserGivesPasswordAndUnit checks.
        Return Captions(Sub() user.oSubZhuCe("pw" & name, unit))
    End Function

    ' A unit under parent, a user in it, and a document that the user adds; returns its ID.
    Private Function AddDocument(unit As String, parent As String, title As String) As Integer
        ' The boxes of these two steps are not checked; the user is named after the unit, so unit
        ' J8 gets user J8u.
        AddUnit(unit, parent)
        Register(unit & "u", unit)
        gongWen.pStrUserName = unit & "u"
        Assert.Equal({"操作成功"}, Captions(Sub() gongWen.oSubGongWenAdd(title, "内容" & title, "是", "附件.doc")))
        ' The ID is found by title among all documents, so each test's title has to be unique, or
        ' Single throws.
        Return CInt(Documents(1).Single(Function(r) CStr(r("标题")) = title)("编号"))
    End Function

    Private Function Documents(flag As Integer) As DataRowView()
        Return gongWen.oFunGetGongWenLst(flag).Cast(Of DataRowView).ToArray()
    End Function

    Private Function Users(name As String) As DataRowView()
        user.pStrUserName = name
        Return user.oFunGetUserLst().Cast(Of DataRowView).ToArray()
    End Function

    Private Shared Function Count(flag As Integer) As Integer
        Dim data As New sDoData
        ' getSql picks the count by flag before sGetCount leaves it in pIntCount.
        data.getSql(flag)
        data.sGetCount()
        Return data.pIntCount
    End Function

    <Fact> Sub AddUnitStoresIt()
        Assert.Equal({"操作成功"}, AddUnit("J1"))
        Assert.Equal("名称J1", ReadUnit("J1")(0))
    End Sub

    <Fact> Sub EditUnitChangesIt()
        AddUnit("J2")
        Assert.Equal({"操作成功"}, Captions(Sub() danWei.oSubEditDanWei("J2", "新名称", "J1", "学校", "5678", "李四", "10002", "中山路", "c@d.cn", "新职责")))
        Assert.Equal({"新名称", "J1", "学校", "5678", "李四", "10002", "中山路", "c@d.cn", "新职责"}, ReadUnit("J2"))
    End Sub

    <Fact> Sub DeleteUnitRemovesIt()
        AddUnit("J3")
        Assert.Equal({"操作成功"}, Captions(Sub() danWei.oSubDelDanWei("J3")))
        ' Flag 0 lists every unit, so an empty user name is enough here.
        Assert.DoesNotContain(danWei.oFunGetDanWeiLst("", 0).Cast(Of DataRowView), Function(r) CStr(r("编号")) = "J3")
    End Sub

    <Fact> Sub ListUnitsGivesAllOrThoseUnderTheUsersUnit()
        AddUnit("J4")
        AddUnit("J4a", "J4")
        AddUnit("J4b", "J4")
        Register("j4u", "J4")
        ' Flag 1 gives only the units that name J4 as their parent, and the sequence is compared
        ' in order, J4a before J4b.
        Assert.Equal({"J4a", "J4b"}, danWei.oFunGetDanWeiLst("j4u", 1).Cast(Of DataRowView).Select(Function(r) CStr(r("编号"))))
        ' Flag 0 lists all units, so it holds J4 itself as well.
        Assert.Contains(danWei.oFunGetDanWeiLst("j4u", 0).Cast(Of DataRowView), Function(r) CStr(r("编号")) = "J4")
    End Sub

    <Fact> Sub ReadUnitGivesEveryField()
        AddUnit("J5", "J4")
        Assert.Equal({"名称J5", "J4", "机关", "1234", "张三", "10001", "人民路", "a@b.cn", "职责J5"}, ReadUnit("J5"))
    End Sub

    <Fact> Sub ReadUsersUnitGivesItsIDAndFields()
        AddUnit("J6")
        Register("j6u", "J6")
        Dim v(8) As String
        Assert.Empty(Captions(Sub() danWei.oSubGetDanWeiMy("j6u", v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8))))
        Assert.Equal({"J6", "名称J6", "机关", "1234", "张三", "10001", "人民路", "a@b.cn", "职责J6"}, v)
    End Sub

    <Fact> Sub AddDocumentStoresItForTheUsersUnit()
        AddUnit("J7")
        Dim id = AddDocument("J7a", "J7", "通知七")
        ' AddDocument left pStrUserName as J7au, so flag 0 lists only J7a's documents, and 发文单位
        ' holds the sending unit's name.
        Assert.Equal("名称J7a", Documents(0).Single(Function(r) CInt(r("编号")) = id)("发文单位"))
    End Sub

    <Fact> Sub EditDocumentChangesIt()
        Dim id = AddDocument("J8", "", "通知八")
        Assert.Equal({"操作成功"}, Captions(Sub() gongWen.oSubGongWenEdit(id, "改后", "新内容", "否", "新附件")))
        Dim biaoTi = "", neiRong = "", zhuanFa = "", fuJian = "", jieShou = ""
        gongWen.oSubGetGongWenInfo(id, biaoTi, neiRong, zhuanFa, fuJian, jieShou)
        Assert.Equal({"改后", "新内容", "否", "新附件"}, {biaoTi, neiRong, zhuanFa, fuJian})
    End Sub

    <Fact> Sub DeleteDocumentRemovesIt()
        Dim id = AddDocument("J9", "", "通知九")
        Assert.Equal({"操作成功"}, Captions(Sub() gongWen.oSubDelGongWen(id)))
        Assert.DoesNotContain(Documents(1), Function(r) CInt(r("编号")) = id)
    End Sub

    <Fact> Sub ListDocumentsGivesAllOrTheUnitsOwn()
        Dim other = AddDocument("J10a", "", "通知十甲")
        Dim own = AddDocument("J10b", "", "通知十乙")
        ' After the second AddDocument the user is J10bu, so flag 0 gives exactly J10b's one
        ' document, while flag 1 still shows J10a's.
        Assert.Equal({own}, Documents(0).Select(Function(r) CInt(r("编号"))))
        Assert.Contains(Documents(1), Function(r) CInt(r("编号")) = other)
    End Sub

    <Fact> Sub ReadDocumentGivesTitleContentAndAttachment()
        Dim id = AddDocument("J11", "", "通知十一")
        Dim biaoTi = "", neiRong = "", fuJian = ""
        Assert.Empty(Captions(Sub() gongWen.oSubGetGongWenXiang(id, biaoTi, neiRong, fuJian)))
        Assert.Equal({"通知十一", "内容通知十一", "附件.doc"}, {biaoTi, neiRong, fuJian})
    End Sub

    <Fact> Sub ReadDocumentInfoGivesTheReceivingUnit()
        AddUnit("J12")
        Dim id = AddDocument("J12a", "J12", "通知十二")
        Dim biaoTi = "", neiRong = "", zhuanFa = "", fuJian = "", jieShou = ""
        gongWen.oSubGetGongWenInfo(id, biaoTi, neiRong, zhuanFa, fuJian, jieShou)
        ' The receiving unit is J12, the parent given to the sender's unit J12a.
        Assert.Equal({"通知十二", "是", "J12"}, {biaoTi, zhuanFa, jieShou})
    End Sub

    <Fact> Sub RegisterUserAwaitsReview()
        AddUnit("J13")
        Assert.Equal({"操作成功"}, Register("j13u", "J13"))
        Assert.Equal("未审核", Users("j13u").Single()("状况"))
    End Sub

    <Fact> Sub ReviewUserSetsTheState()
        AddUnit("J14")
        Register("j14u", "J14")
        Assert.Equal({"操作成功"}, Captions(Sub() user.oSubShenHe("j14u", "已审核")))
        Assert.Equal("已审核", Users("j14u").Single()("状况"))
    End Sub

    <Fact> Sub EditUserRenamesIt()
        AddUnit("J15")
        Register("j15u", "J15")
        ' The user is renamed from j15u to j15v, so pStrUserName has to take the new name before
        ' the read.
        Assert.Equal({"操作成功"}, Captions(Sub() user.oSubEdit("j15v", "newpass", "J15")))
        Dim pass = "", unit = ""
        user.pStrUserName = "j15v"
        user.oSubGetUser(pass, unit)
        Assert.Equal({"newpass", "J15"}, {pass, unit})
    End Sub

    <Fact> Sub ListUsersGivesThoseOfTheUsersUnit()
        AddUnit("J16")
        AddUnit("J16x")
        Register("j16a", "J16")
        Register("j16b", "J16")
        Register("j16c", "J16x")
        Assert.Equal({"j16a", "j16b"}, Users("j16a").Select(Function(r) CStr(r("用户名"))).OrderBy(Function(n) n))
        ' The 单位 column holds the unit's name, not its ID.
        Assert.Equal("名称J16", Users("j16a")(0)("单位"))
    End Sub

    <Fact> Sub ReadUserGivesPasswordAndUnit()
        AddUnit("J17")
        Register("j17u", "J17")
        Dim pass = "", unit = ""
        ' Register left pStrUserName as j17u, and oSubGetUser reads that user.
        Assert.Empty(Captions(Sub() user.oSubGetUser(pass, unit)))
        Assert.Equal({"pwj17u", "J17"}, {pass, unit})
    End Sub

    <Fact> Sub CountsRiseByOneAfterAnAdd()
        ' Each of the five counts has to rise by exactly one, which holds only while no other test
        ' adds data at the same time, so tests must not run in parallel, as the assembly attribute
        ' above sets.
        Dim before = Enumerable.Range(1, 5).Select(AddressOf Count).ToArray()
        AddDocument("J18", "", "通知十八")
        Assert.Equal(before.Select(Function(n) n + 1), Enumerable.Range(1, 5).Select(AddressOf Count))
    End Sub

    <Fact> Sub AddingAUnitTwiceFails()
        AddUnit("E1")
        ' The duplicate ID reaches the library as a SqlException whose text fills the first box;
        ' the second box has the 操作失败 caption, and the first unit's row stays as it was.
        Dim boxes = Shown(Sub() danWei.oSubAddDanWei("E1", "另一个", "", "", "", "", "", "", "", ""))
        Assert.Contains("SqlException", boxes(0)(1))
        Assert.Equal("操作失败", boxes(1)(0))
        Assert.Equal("名称E1", ReadUnit("E1")(0))
    End Sub

    <Fact> Sub ReadingMissingRowsShowsTheExceptionAndKeepsTheValues()
        Dim v = Enumerable.Repeat("kept", 9).ToArray()
        ' A missing unit shows only the exception box, with no 操作失败 box, unlike the two reads that
        ' follow; in every case the output arguments keep their old values.
        Dim boxes = Shown(Sub() danWei.oSubGetDanWeiInfor("none", v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8)))
        Assert.Equal(1, boxes.Count)
        Assert.Contains("InvalidCastException", boxes(0)(1))
        Assert.Equal("kept", v(0))

        Assert.Equal("操作失败", Captions(Sub() danWei.oSubGetDanWeiMy("none", v(0), v(1), v(2), v(3), v(4), v(5), v(6), v(7), v(8))).Last())
        Assert.All(v, Sub(s) Assert.Equal("kept", s))

        user.pStrUserName = "none"
        Dim pass = "kept", unit = "kept"
        Assert.Equal("操作失败", Captions(Sub() user.oSubGetUser(pass, unit)).Last())
        Assert.Equal({"kept", "kept"}, {pass, unit})

        Dim biaoTi = "kept", neiRong = "kept", fuJian = "kept"
        ' No document has ID -1, so this read shows exactly one box.
        Assert.Single(Captions(Sub() gongWen.oSubGetGongWenXiang(-1, biaoTi, neiRong, fuJian)))
        Assert.Equal({"kept", "kept", "kept"}, {biaoTi, neiRong, fuJian})
    End Sub
End Class
