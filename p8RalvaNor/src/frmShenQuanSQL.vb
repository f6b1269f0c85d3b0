Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.DBExpand
Imports p8Form.frmP8Form
Public Class frmShenQuanSQL
    Inherits p8Form.frmP8Form
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow
    Private pAvi As CommLib.clsProgress

    Dim lPeriodCount As Integer
    Dim lDays As Integer 'memicro的日期是指从起始期间到截止期间的总的天数
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo '导出哪些文件
    Dim iMaxProjectCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    Dim m_sConn As String
    Dim BegDate As String
    Dim EndDate As String
    Dim mDBName As String = ""
    Dim BZ As String = ""
    Dim wsFile As String = ""
    Dim mSystemPath As String
    Dim sID As String = ""
    Dim BeginUseDate As String = ""
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        '开始
        MyBase.OnP8Start(Nothing)
        ' These settings are filled in before the second base call so that call receives them.
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList '设置导出的系统文件
        Dim sPara As String
        Dim arry As New System.Collections.ArrayList
        Dim table As Hashtable = New Hashtable()
        sPara = ""
        Dim arr(-1) As String
        Dim arr2(-1) As String
        '^key true   没有子键  false有子键
        arr = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\吉联商软", "")
        If arr.Length > 0 Then
            For i As Integer = 0 To arr.Length - 1
                '神犬ERP3.*
                Dim sName As String = arr(i)
                If sName Like "神犬ERP3.*" Then
                    '安装目录
                    arr2 = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\吉联商软\" & sName, "")
                    If arr2.Length > 0 Then
                        For j As Integer = 0 To arr2.Length - 1
                            ' Every install subkey with a FilePath value adds an entry.
                            ' cobServer.Text and mAcctFile end up holding the last one found.
                            sPara = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\吉联商软\" & sName & "\" & arr2(j), "FilePath", "")
                            If sPara <> "" Then
                                mFormInfo.mAcctFile = sPara
                                cobServer.Text = sPara
                                table = New Hashtable()
                                table.Add("sName", sName)
                                table.Add("sPara", sPara)
                                arry.Add(table)
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return arry
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim strService, strUser, strPwd, sPassword As String
        strService = ""
        strUser = ""
        strPwd = ""
        sPassword = ""
        Dim sr As IO.StreamReader
        OnAutoSearch = False
        Dim s1 As String = StartPara
        If s1 <> "" Then
            ' A trailing backslash is dropped so the joined path has a single separator.
            If Microsoft.VisualBasic.Right(s1, 1) = "\" Then s1 = Microsoft.VisualBasic.Left(s1, Len(s1) - 1)
            s1 = s1 & "\Jlpara\sdinfo.dat"
            If IO.File.Exists(s1) Then
                sr = New IO.StreamReader(s1, System.Text.Encoding.Default)
                Do While sr.Peek > -1
                    sPassword = sr.ReadLine
                    If Trim(sPassword) <> "" Then
                        ' Lines are "key<TAB>value". One pair of tabs is collapsed to a single
                        ' tab, so a value is still found after a double tab.
                        Dim ss = Split(Replace(sPassword, vbTab & vbTab, vbTab), vbTab)
                        ' Keys are matched case-insensitively. A key line with no tab makes ss(1)
                        ' fail and the function returns False.
                        Select Case LCase(ss(0))
                            Case "#service"
                                strService = Trim(ss(1))
                            Case "#user"
                                strUser = Trim(ss(1))
                            Case "#password"
                                strPwd = Trim(ss(1))
                        End Select
                    End If
                Loop
                sr.Close()
            End If
        End If
        ' If the folder or file is missing, the three settings are still set to empty strings and
        ' True is returned.
        mFormInfo.AcctServer = strService
        mFormInfo.AcctUid = strUser
        mFormInfo.AcctPwd = strPwd
        Return True
L0:
        Return False
    End Function

    Public Function OnLoadAcct() As DataTable
        '导入帐套信息,放入账套信息对照表
        On Error GoTo L0
        Dim SourceTable As DataTable
        Dim vData As DataTable = New DataTable
        Dim vRows As DataRow
        Dim sSql As String
        OnLoadAcct = vData
        Dim sConn As String
        If bolConWithServer = True Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "Jlsystem", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "Jlsystem", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        sSql = "select l_ZtNumber"
        ' This column is the display name "number|name". Rows with an empty number are skipped
        ' below.
        sSql = sSql & ",l_ZtNumber + '|' + l_ZtName"
        sSql = sSql & ",l_ZtName"
        sSql = sSql & ",l_DatabaseName"
        sSql = sSql & ",l_Bwb"
        sSql = sSql & ",l_Service"
        sSql = sSql & ",l_ServiceUser"
        sSql = sSql & ",l_ServicePassword"
        sSql = sSql & ",l_UintName"
        sSql = sSql & ",l_BwbSymbol"
        sSql = sSql & ",l_YhYear"
        sSql = sSql & " from TZ_ZtInfo order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        SourceTable = mFormInfo.MyP8Client.GetDataTable()

        OnLoadAcct.TableName = "AcctData"
        OnLoadAcct.Columns.Add("ZtBh") '账套编号
        OnLoadAcct.Columns.Add("ZtName") '账套名称
        OnLoadAcct.Columns.Add("Database") '数据库名
        OnLoadAcct.Columns.Add("ServerName") '数据库所在服务器
        OnLoadAcct.Columns.Add("DBType")
        OnLoadAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        OnLoadAcct.Columns.Add("DispName") '显示名称
        OnLoadAcct.Columns.Add("Bwb") '本位币
        OnLoadAcct.Columns.Add("ServiceUser") 'DB服务用户名
        OnLoadAcct.Columns.Add("ServicePassword") 'DB服务用户密码
        OnLoadAcct.Columns.Add("UintName") '接口单位
        OnLoadAcct.Columns.Add("BwbSymbol") '本位币符号
        OnLoadAcct.Columns.Add("YhYear") '用户年度

        If IsNothing(SourceTable) OrElse SourceTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("神犬ERP财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If
        For z As Integer = 0 To SourceTable.Rows.Count - 1
            If xFormat(SourceTable.Rows(z).Item(0)) <> "" Then
                vRows = OnLoadAcct.NewRow
                vRows.Item("ZtBh") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("ZtName") = xFormat(SourceTable.Rows(z).Item(2))
                vRows.Item("Database") = xFormat(SourceTable.Rows(z).Item(3))
                vRows.Item("ServerName") = xFormat(SourceTable.Rows(z).Item(5))
                vRows.Item("DBType") = m_DataBaseType
                vRows.Item("DispName") = xFormat(SourceTable.Rows(z).Item(1))
                vRows.Item("Bwb") = xFormat(SourceTable.Rows(z).Item(4))
                vRows.Item("ServiceUser") = xFormat(SourceTable.Rows(z).Item(6))
                vRows.Item("ServicePassword") = xFormat(SourceTable.Rows(z).Item(7))
                vRows.Item("UintName") = xFormat(SourceTable.Rows(z).Item(8))
                vRows.Item("BwbSymbol") = xFormat(SourceTable.Rows(z).Item(9))
                vRows.Item("YhYear") = xFormat(SourceTable.Rows(z).Item(10))
                OnLoadAcct.Rows.Add(vRows)
            End If
        Next
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Public Function OnLoadAcctMore() As DataTable
        '导入多库帐套信息,放入账套信息对照表
        On Error GoTo L0
        Dim vData As DataTable = New DataTable
        Dim vRows As DataRow
        Dim sSql As String
        Dim SourceTable As DataTable = Nothing
        Dim TempTable As DataTable = Nothing
        OnLoadAcctMore = vData
        Dim sConn As String
        If bolConWithServer = True Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        sSql = ""
        sSql = " Select name "
        sSql = sSql & " from sysdatabases "
        ' System databases and one other name are skipped before probing.
        sSql = sSql & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSql = sSql & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        TempTable = mFormInfo.MyP8Client.GetDataTable()
        sSql = ""
        If IsNothing(TempTable) OrElse TempTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无神犬财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        For z As Integer = 0 To TempTable.Rows.Count - 1
            Dim sDbName As String = xFormat(TempTable.Rows(z).Item(0))
            ' Single quotes are doubled for the string literal, and "]" is doubled for the
            ' bracketed database name.
            Dim sDbLiteral As String = Replace(sDbName, "'", "''")

            If sSql <> "" Then
                sSql = sSql & " Union All "
            End If
            sSql = sSql & " select '" & sDbLiteral & "' n1"
            sSql = sSql & ",'" & sDbLiteral & "' n2"
            sSql = sSql & ",'" & sDbLiteral & "' n3"
            sSql = sSql & ",'" & sDbLiteral & "' n4"
            ' Each database is probed for a user table TA_VOUCHER. Only databases that have one
            ' return a row, and each row repeats the database name four times.
            sSql = sSql & " from [" & Replace(sDbName, "]", "]]") & "].dbo.sysobjects "
            sSql = sSql & " where upper(name) ='TA_VOUCHER' and type ='U'"
        Next
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        SourceTable = mFormInfo.MyP8Client.GetDataTable()
        OnLoadAcctMore.TableName = "AcctData"
        OnLoadAcctMore.Columns.Add("ZtBh") '账套编号
        OnLoadAcctMore.Columns.Add("ZtName") '账套名称
        OnLoadAcctMore.Columns.Add("Database") '数据库名
        OnLoadAcctMore.Columns.Add("ServerName") '数据库所在服务器
        OnLoadAcctMore.Columns.Add("DBType")
        OnLoadAcctMore.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        OnLoadAcctMore.Columns.Add("DispName") '显示名称
        OnLoadAcctMore.Columns.Add("Bwb") '本位币
        OnLoadAcctMore.Columns.Add("ServiceUser") 'DB服务用户名
        OnLoadAcctMore.Columns.Add("ServicePassword") 'DB服务用户密码
        OnLoadAcctMore.Columns.Add("UintName") '接口单位
        OnLoadAcctMore.Columns.Add("BwbSymbol") '本位币符号
        OnLoadAcctMore.Columns.Add("YhYear") '用户年度
        If IsNothing(SourceTable) OrElse SourceTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无神犬财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        For z As Integer = 0 To SourceTable.Rows.Count - 1
            If xFormat(SourceTable.Rows(z).Item(0)) <> "" Then
                vRows = OnLoadAcctMore.NewRow
                ' Account numbers come from the row position, e.g. the first row becomes "001".
                vRows.Item("ZtBh") = Format(z + 1, "000")
                vRows.Item("ZtName") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("Database") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("ServerName") = cobServer.Text
                vRows.Item("DBType") = m_DataBaseType
                vRows.Item("DispName") = Format(z + 1, "000") & "|" & xFormat(SourceTable.Rows(z).Item(0))
                ' Only the database name is known in this mode, so it fills all the remaining
                ' columns.
                vRows.Item("Bwb") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("ServiceUser") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("ServicePassword") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("UintName") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("BwbSymbol") = xFormat(SourceTable.Rows(z).Item(0))
                vRows.Item("YhYear") = xFormat(SourceTable.Rows(z).Item(0))
                OnLoadAcctMore.Rows.Add(vRows)
            End If
        Next

        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '年度(默认不按多次导入提取)
        Dim strTitle As String
        ' The base is first given 0 and 0. If no voucher years are found, it is given 0 and 0
        ' again.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        strTitle = ""
        strTitle = "Select distinct l_year "
        strTitle = strTitle & " from TA_Voucher"
        strTitle = strTitle & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strTitle
        Dim table1 As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(table1) OrElse table1.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' The years are distinct and sorted, so the first and last rows are the earliest and
            ' latest years.
            iStartYear = table1.Rows(0).Item(0)
            iEndYear = table1.Rows(table1.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        ' This local hides the CurYear field, so the field is not changed here.
        Dim CurYear As Integer
        Dim DefPeriodArr As New ArrayList
        CurYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        ' Periods offered are always 1 to 12, and arrPeriod is not read.
        For z As Integer = BegPeriod To EndPeriod
            DefPeriodArr.Add(z)
        Next
        MyBase.OnLoadPeriod(DefPeriodArr)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        '装入导航子节点，当认为必要的时候可以有选择的继承
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim vItemData As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            vItemData = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vItemData = OnLoadAcctMore()
        End If
        ' If m_eLoadType is neither mode, vItemData is Nothing and the error handler shows the
        ' message.
        For z As Integer = 0 To vItemData.Rows.Count - 1
            ' Item(5) is DispName and vAcct(2) is Database in both OnLoadAcct and OnLoadAcctMore.
            ' Reordering the columns of either table breaks the tree text and the database lookup.
            Dim vNode As TreeNode = TVItems.Nodes.Add(vItemData.Rows(z).Item(5))
            vNode.Tag = vItemData.Rows(z)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '选中树节点
        Dim sTitle As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            ' bolConWithServer chooses between the server name in cobServer and the IP, instance
            ' and port fields.
            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' 年度信息
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If

    End Sub
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim bFlag As Boolean

        ' Only checked leaf nodes tagged with a DataRow are exported. Any other node is searched
        ' for such children.
        For Each aNode As TreeNode In e.Nodes
            '这个地方实际上应该用callbyname实现，但我不知道NAME，只能强制相等
            If aNode.Checked = True AndAlso aNode.Nodes.Count = 0 AndAlso aNode.Tag.GetType Is GetType(DataRow) Then
                '这个地方,相应的核算体系要统一
                bFlag = True

                iniTranPar(aNode)
            Else
                GetNode(aNode)
            End If
        Next
        Return bFlag
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        Dim bFlag As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        ' DispName is "number|name" and the part after the first "|" becomes the company name.
        ' Example: "001|Demo" gives "Demo".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' The connection for this account set is placed on the shared client before OnTranBatch
        ' starts.
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
        Return bFlag
    End Function

    Public Overrides Function OnTranProc() As Boolean
        Dim pStep As p8Form.clsProStep
        If MyBase.OnCheckInput() = False Then Exit Function
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi
        pStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp(), 0)

        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bRet As Boolean = False

        ' OnLoadPeriod overwrites BegPeriod and EndPeriod with 1 and 12, so the user's year and
        ' periods are reloaded here before each account set.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        '输出路径
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bRet = False
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, _
                            sExportPath _
                            , mFormInfo.eDataBaseType _
                            , iExportInfo _
                            , EndPeriod - BegPeriod + 1 _
                            , CurYear _
                            , BegPeriod _
                            , EndPeriod _
                            , "" _
                            , 0 _
                            , 0 _
                            , "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' All table exports run only when eCurInfo is chosen. Each one is then gated by its own
        ' file type and they run in this order.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) = True Then
            '期间表
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            '核算类型信息
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            '核算信息
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            '科目字典
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            '科目余额表
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            '凭证 
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        bRet = True
        Return bRet
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        OnTranPeriod = False
        ' The period table is written as 12 periods for CurYear.
        If mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False

        ' iMaxProjectCount is set only here, to 0. The account, balance and voucher exports pass
        ' this value.
        iMaxProjectCount = 0

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1) = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1) = False Then
        Else
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        sSql = "SELECT l_SubjectCode"
        sSql = sSql & ",l_SubjectDescription"
        sSql = sSql & ",l_SubjectType"
        sSql = sSql & ",l_LoanTag"
        sSql = sSql & ",0"
        ' Finds the parent code by cutting the last level off the code. l_SubjectStruct holds one
        ' digit per level giving that level's length, and the digit at position l_SubjectGrade is
        ' dropped from the end. Example: struct "4222", grade 3, code "10020101" gives digit 2, so
        ' the parent is "100201". At grade 1 the whole code is cut, so the parent is empty.
        sSql = sSql & ",left(l_SubjectCode,len(l_SubjectCode)-convert(int,substring(l_SubjectStruct,l_SubjectGrade,1)))"
        sSql = sSql & ",l_SubjectDescription"
        sSql = sSql & ",l_SubjectGrade"
        sSql = sSql & ",l_IsDetail"
        sSql = sSql & " FROM TA_Subject "
        sSql = sSql & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        ' Either one row per account per period from BegPeriod to EndPeriod, or a single opening
        ' balance as at BegPeriod with no period movements.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i As Integer = BegPeriod To EndPeriod
                ' Both branches carry the same r_month, so max() only picks that value out of the
                ' group.
                sSql = " select convert(varchar(100),v.code),max(v.r_month),sum(v.qcye)"
                sSql = sSql & " ,sum(v.qcsl),sum(v.jfljje),sum(v.dfljje),sum(v.jfljsl),sum(v.dfljsl) "
                sSql = sSql & " from ("
                sSql = sSql & " SELECT convert(varchar(100),a.l_SubjectCode) as code ,"
                sSql = sSql & i & " as r_month "
                ' Opening balance is the stored debit minus credit plus the signed sum of all
                ' earlier voucher lines, multiplied by the account's l_LoanTag. Example: 100
                ' debit, 30 credit, vouchers net -20, l_LoanTag -1 gives (100-30-20)*-1 = -50.
                sSql = sSql & " ,(a.l_DebitCurrency - l_LoanCurrency + isnull(w.fBal,0)) * a.l_LoanTag as qcye"
                sSql = sSql & " ,(a.l_DebitAmount - l_LoanAmount + isnull(w.fQty,0)) * a.l_LoanTag  as qcsl"
                sSql = sSql & " ,0 as jfljje,0 as dfljje ,0 as jfljsl,0 as dfljsl"
                sSql = sSql & " from TA_Subject a "
                sSql = sSql & " left join ( "
                sSql = sSql & " select b.l_subjectID "
                sSql = sSql & " ,sum(b.l_LoanTag * b.l_Currency) fBal"
                sSql = sSql & " ,sum(b.l_LoanTag * b.l_Amount)   fQty"
                sSql = sSql & " from TA_Voucher m inner join TA_DetachRecord b on m.l_VoucherID = b.l_VoucherID "
                ' "Earlier" means earlier periods of CurYear and every line of any prior year.
                sSql = sSql & " where (m.l_Year = " & CurYear & " and m.l_Period < " & i & " ) or m.l_Year < " & CurYear
                sSql = sSql & " group by l_subjectID ) w"
                sSql = sSql & " on w.l_subjectID = a.l_SubjectID "
                ' The first branch gives only opening figures and the second only the period's
                ' debit and credit totals. Both left join from TA_Subject, so each code appears
                ' once per branch, and the outer group by folds them into one row per code.
                sSql = sSql & " union all "
                sSql = sSql & " select convert(varchar(100),a.l_SubjectCode) as code ,"
                sSql = sSql & i & " as r_month , "
                sSql = sSql & " 0 as qcye,0 as qcsl, "
                sSql = sSql & " x.jfljje,"
                sSql = sSql & " x.dfljje,"
                sSql = sSql & " x.jfljsl,"
                sSql = sSql & " x.dfljsl"
                sSql = sSql & " from TA_Subject a "
                sSql = sSql & " left join ( "
                sSql = sSql & " select b.l_subjectID  as l_subjectID "
                sSql = sSql & " ,sum(case when b.l_LoanTag=1  then b.l_Currency else 0 end) as jfljje "
                sSql = sSql & " ,sum(case when b.l_LoanTag=-1 then b.l_Currency else 0 end) as dfljje "
                sSql = sSql & " ,sum(case when b.l_LoanTag=1  then b.l_Amount else 0 end) as jfljsl "
                sSql = sSql & " ,sum(case when b.l_LoanTag=-1 then b.l_Amount else 0 end) as dfljsl  "
                sSql = sSql & " from TA_Voucher m inner join TA_DetachRecord b on m.l_VoucherID = b.l_VoucherID "
                sSql = sSql & " where m.l_Year = " & CurYear & " and m.l_Period = " & i
                sSql = sSql & " group by l_subjectID   ) x "
                sSql = sSql & " on x.l_subjectID = a.l_SubjectID )v "
                sSql = sSql & " group by convert(varchar(100),v.code) "
                sSql = sSql & " Order by 1"
                ' The fifth argument is False only for the first period of the range and True for
                ' each later one.
                If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1) = False Then
                    Exit Function
                Else
                    If pAvi.xStoped Then Exit Function
                End If
            Next
            pAvi.xAddStep()

        Else
            sSql = "SELECT a.l_SubjectCode "
            sSql = sSql & ",(a.l_DebitCurrency - l_LoanCurrency + isnull(b.fBal,0)) * a.l_LoanTag"
            sSql = sSql & ",(a.l_DebitAmount - l_LoanAmount + isnull(b.fQty,0)) * a.l_LoanTag"
            sSql = sSql & " from TA_Subject a "
            sSql = sSql & " left join ("
            sSql = sSql & " select b.l_subjectID"
            sSql = sSql & ",sum(b.l_LoanTag * b.l_Currency) fBal"
            sSql = sSql & ",sum(b.l_LoanTag * b.l_Amount)   fQty"
            sSql = sSql & " from TA_Voucher m"
            sSql = sSql & " inner join TA_DetachRecord b on m.l_VoucherID = b.l_VoucherID"
            ' Only lines before BegPeriod count here, so this is the opening balance of the first
            ' selected period.
            sSql = sSql & " where (m.l_Year = " & CurYear & " and m.l_Period < " & BegPeriod & " ) or m.l_Year < " & CurYear
            sSql = sSql & " group by l_subjectID"
            sSql = sSql & " ) b on b.l_subjectID = a.l_SubjectID"
            sSql = sSql & " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
                pAvi.xAddStep()
            End If
        End If

        OnTranGLBal = True

    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = "SELECT m.l_VoucherID"
        sSql = sSql & ",m.l_MakeDate"
        sSql = sSql & ",m.l_Period"
        sSql = sSql & ",t.l_VtName"
        sSql = sSql & ",m.l_VoucherNumber"
        sSql = sSql & ",m.l_AttachAmount"
        sSql = sSql & ",a.l_SubjectCode"
        sSql = sSql & ",b.l_DetachBrief"
        ' l_LoanTag 1 fills the debit columns and -1 the credit columns. Any other value leaves
        ' both at zero.
        sSql = sSql & ",case when b.l_LoanTag = 1  then b.l_Currency else 0 end"
        sSql = sSql & ",case when b.l_LoanTag = -1 then b.l_Currency else 0 end"
        sSql = sSql & ",case when b.l_LoanTag = 1  then b.l_Amount else 0 end"
        sSql = sSql & ",case when b.l_LoanTag = -1 then b.l_Amount else 0 end"
        sSql = sSql & ",e.l_Name"
        sSql = sSql & ",1"
        sSql = sSql & ",l_DetachID"
        sSql = sSql & " FROM TA_Voucher m"
        sSql = sSql & " inner join TA_DetachRecord b on m.l_VoucherID = b.l_VoucherID"
        sSql = sSql & " inner join TA_Subject a on b.l_subjectID = a.l_SubjectID"
        sSql = sSql & " inner join TA_VoucherType t on m.l_VoucherTypeID=t.l_VtID"
        ' These are inner joins, so a line is exported only if its subject, voucher type and maker
        ' all have matching rows.
        sSql = sSql & " inner join TA_Employee e on m.l_MakeBiller=e.l_Number"
        sSql = sSql & " where m.l_Year = " & CurYear
        sSql = sSql & " and m.l_Period between " & BegPeriod & " and " & EndPeriod
        ' Columns 1 and 15 are the voucher ID and l_DetachID, so the lines of each voucher stay
        ' together in detail ID order.
        sSql = sSql & " order by 1,15"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
        Else
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If

    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Wraps sField in the null-default expression for m_DataBaseType. The default value is "0".
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        '空值转为0
        N2Z = CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
End Class
