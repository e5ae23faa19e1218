' Calls GongWenDLL as a program of the document system does: it adds two units, registers and
' reviews a user, adds a document as that user and prints what the library reads back. Each
' message box of the library waits for OK.
Module Program

    Sub Main()
        Dim danWei As New oDanWei
        ' SHI goes in before XIAN, whose third argument names SHI as the unit XIAN belongs to; the
        ' first argument of each call is the unit's ID.
        danWei.oSubAddDanWei("SHI", "市政府", "", "机关", "12345678", "张三", "10001", "人民路1号", "shi@example.cn", "全市公文")
        danWei.oSubAddDanWei("XIAN", "县政府", "SHI", "机关", "87654321", "李四", "10002", "中山路2号", "xian@example.cn", "全县公文")

        Dim user As New oUser
        ' oSubZhuCe takes only a password and a unit ID, so the user name has to be set on the
        ' object first.
        user.pStrUserName = "wangwu"
        user.oSubZhuCe("mima123", "XIAN")
        user.oSubShenHe("wangwu", "已审核")

        Dim gongWen As New oGongWen
        ' The document is filed under the unit of the user named here, which is XIAN for wangwu.
        gongWen.pStrUserName = "wangwu"
        gongWen.oSubGongWenAdd("关于开会的通知", "请于周一上午九点到会。", "是", "议程.doc")

        Dim name = "", shuYu = "", leiXing = "", dianHua = "", fuZeRen = "", qq = "", address = "", email = "", zhiZe = ""
        danWei.oSubGetDanWeiInfor("XIAN", name, shuYu, leiXing, dianHua, fuZeRen, qq, address, email, zhiZe)
        Console.WriteLine("单位 XIAN: {0}，属于 {1}，{2}，电话 {3}，负责人 {4}", name, shuYu, leiXing, dianHua, fuZeRen)
        Dim id = ""
        danWei.oSubGetDanWeiMy("wangwu", id, name, leiXing, dianHua, fuZeRen, qq, address, email, zhiZe)
        Console.WriteLine("wangwu 的单位: {0} {1}，地址 {2}，邮箱 {3}", id, name, address, email)

        Dim pass = "", danWeiID = ""
        user.oSubGetUser(pass, danWeiID)
        Console.WriteLine("wangwu: 密码 {0}，单位 {1}", pass, danWeiID)
        Print("用户列表", user.oFunGetUserLst())
        Print("全部单位", danWei.oFunGetDanWeiLst("wangwu", 0))
        ' Flag 1 lists the units that belong to wangwu's unit XIAN; none was added, so this list
        ' is empty.
        Print("属于 wangwu 所在单位的单位", danWei.oFunGetDanWeiLst("wangwu", 1))

        Dim all = gongWen.oFunGetGongWenLst(1)
        Print("全部公文", all)
        Print("本单位公文", gongWen.oFunGetGongWenLst(0))
        ' all(0) is the first row of the full list, which need not be the document just added; its
        ' 编号 column holds the ID.
        Dim gongWenID = CInt(all(0)("编号"))
        Dim biaoTi = "", neiRong = "", zhuanFa = "", fuJian = "", jieShou = ""
        gongWen.oSubGetGongWenXiang(gongWenID, biaoTi, neiRong, fuJian)
        Console.WriteLine("公文 {0}: {1} / {2} / 附件 {3}", gongWenID, biaoTi, neiRong, fuJian)
        gongWen.oSubGetGongWenInfo(gongWenID, biaoTi, neiRong, zhuanFa, fuJian, jieShou)
        Console.WriteLine("公文 {0}: 可转发 {1}，接收单位 {2}", gongWenID, zhuanFa, jieShou)

        Dim data As New sDoData
        ' Each of the five counts is read the same way: getSql picks one by flag, then sGetCount
        ' fills pIntCount.
        For flag = 1 To 5
            data.getSql(flag)
            data.sGetCount()
            Console.WriteLine("计数 {0}: {1}", flag, data.pIntCount)
        Next
    End Sub

    Sub Print(title As String, view As DataView)
        Console.WriteLine(title & ":")
        For Each row As DataRowView In view
            Console.WriteLine("  " & String.Join(" | ", row.Row.ItemArray))
        Next
    End Sub
End Module
