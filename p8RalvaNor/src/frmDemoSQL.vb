' Exports financial data from SQL Server databases that hold a ZTInfo account-set table, on top of
' the frmP8Form base form. OnAutoSearch can fill the server and login fields from a pipe-delimited
' start string. OnLoadTree lists account sets from OnLoadAcct or OnLoadAcctMore as tree nodes,
' each tagged with its AcctData row. Selecting a node, or exporting a checked node, stores that
' row in vAcct and a per-database connection in m_sConn, and later queries read both. OnMyTranProc
' writes the define file and then each selected table, filtering by ztbh, year and period range.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsReg
Imports p8Form
Imports SysProg

Public Class frmDemoSQL
    Inherits frmP8Form

    ''' <summary>
    ''' Holds the settings handed to the base form. Its MyP8Client is the one query client, so every
    ''' query sets ConnectionString before CommandText.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' A row from the AcctData table built by the loaders: column 0 is ZtBh (the ztbh filter in
    ''' every export query), column 1 the display name and column 2 the database name.
    ''' </summary>
    Private vAcct As DataRow                                    '帐户信息
    Private pAvi As clsProgress                                 '进度条
    Private lPeriodCount As Integer                             '期间数
    Private lDays As Integer                                    '天数
    Private CurYear As Integer = iCurYear                       '当前导出的年度
    Private BegPeriod As Integer = iBegPeriod                   '当前导出的开始期间
    Private EndPeriod As Integer = iEndPeriod                   '当前导出的结束期间
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer '当前账套的数据库类型
    Private iExportInfo As ArrayList = mArrExportInfo           '导出表的表名
    ''' <summary>
    ''' Passed as the project count to the account, balance and voucher exports; 6 matches the
    ''' PType1..PType6 and PCode1..PCode6 columns those queries select.
    ''' </summary>
    Private iMaxProjectCount As Integer                         '辅助核算个数
    Private vItem As DataTable                                  '访问访问项目
    Private sItemValue As String                                '访问访问项目
    ''' <summary>
    ''' Connection to the chosen account database, built in OnLoadTreeItem and iniTranPar;
    ''' OnLoadYear and OnLoadPeriod point the client back to it.
    ''' </summary>
    Private m_sConn As String                                   '帐户连接字符串
    Private BegDate As String                                   '开始日期
    Private EndDate As String                                   '结束日期
    Private mDBName As String = ""                              '数据库名称
    Private m_StartYear As Long                                 '开始年度
    Private m_StartPeriod As Long                               '开始期间
    Private SvAcct As ArrayList = New ArrayList '加密狗中帐套信息
    ''' <summary>
    ''' Set from the fourth field of the start string. OnLoadAcct filters ZTInfo on ZTType with it,
    ''' and a value of 2 adds a tip line to the export log.
    ''' </summary>
    Private m_Type As Integer '导出类型
    ''' <summary>
    ''' Fifth field of the start string, read only when m_Type is 2.
    ''' </summary>
    Private m_Msg As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = (New Integer() {1})
        mFormInfo.IntArrDataBaseType = (New Integer() {1})
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' 查询注册表得到软件的启动路径和参数信息
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function OnP8Search() As ArrayList
        ' Each subkey under HKLM\SOFTWARE\Demo becomes one Hashtable with keys sName (DisplayName)
        ' and sPara (StartPath); a missing value reads as the "" default. With no subkeys an empty
        ' list, not Nothing, is returned.
        Dim arr As New ArrayList
        Dim sPath, sName As String
        Dim vPara As Hashtable
        Dim sPara As String = ""
        sName = "" : sPath = ""
        Dim sValue() As String = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Demo", "")
        If sValue Is Nothing = False AndAlso sValue.Length > 0 Then
            For i As Integer = 0 To sValue.Length - 1
                vPara = New Hashtable
                sPara = clsComm.OnlyText(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Demo\" + sValue(i), "StartPath", "")))
                sName = clsComm.OnlyText(CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Demo\" + sValue(i), "DisplayName", "")))
                vPara.Add("sName", sName)
                vPara.Add("sPara", sPara)
                arr.Add(vPara)
            Next
        End If

        Return (arr)
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Expects server|uid|pwd|type and, for type 2, a fifth field; e.g. "srv|sa|pw|2|share"
        ' gives m_Type 2 and m_Msg "share". Too few fields or a non-numeric type raises an error,
        ' which jumps to errLine and returns the False set below. Fields set before the error keep
        ' their values.
        On Error GoTo errLine
        OnAutoSearch = False
        ' A string without a pipe returns False and touches no field.
        If StartPara.Contains("|") = True Then
            Dim vPara() As String = StartPara.Split("|"c)
            mFormInfo.AcctServer = vPara(0)
            cobServer.Text = vPara(0)
            mFormInfo.AcctUid = vPara(1)
            Me.txtUID.Text = vPara(1)
            mFormInfo.AcctPwd = vPara(2)
            Me.txtPWD.Text = vPara(2)
            m_Type = CInt(vPara(3))
            If m_Type = 2 Then
                m_Msg = vPara(4)
            End If
            Return True
        End If
        Return (OnAutoSearch)
errLine:
    End Function

    ''' <summary>
    ''' 加载帐套
    ''' </summary>
    ''' <remarks></remarks>
    Public Function OnLoadAcct() As DataTable
        ' Connects to master, asks xSQL_FindDB for the databases holding ZTInfo, then reads every
        ' one of them with one UNION ALL query. With databases A and B the query is select
        ' distinct 'A',ZTBH,ZTMC from [A].dbo.ZTInfo where ZTType='1' Union All the same for B,
        ' order by 1.
        On Error GoTo errLine
        Dim sConn, sSvDbName As String
        Dim iSvCount As Integer
        Dim dt, dsSvAcct As DataTable
        Dim vDrow As DataRow
        ' The result is preset to Nothing, so the message paths and the error path all return
        ' Nothing.
        dsSvAcct = Nothing : OnLoadAcct = (dsSvAcct) : sSvDbName = ""
        ' bolConWithServer chooses between the single server box and separate IP, instance and
        ' port fields; the same choice is repeated wherever a connection string is built.
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ZTInfo", 0)
        iSvCount = (CType(SvAcct(0), DataTable)).Rows.Count
        dt = New DataTable
        dt.TableName = "AcctData"
        ' Column order is relied on elsewhere: OnLoadTree reads index 5 (DispName) and vAcct is
        ' read at indexes 0, 1 and 2.
        dt.Columns.Add("ZtBh") : dt.Columns.Add("ZtName") : dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns!DBType.DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        If iSvCount > 0 Then
            sSvDbName = ""
            For i As Integer = 0 To iSvCount - 1 Step 1
                If i <> 0 Then sSvDbName += vbCrLf & " Union All " & vbCrLf
                ' SqlText and SqlName double quotes and closing brackets, so a database name fits
                ' both the string literal and the bracketed identifier.
                sSvDbName += "select distinct '" & SqlText((CType(SvAcct(0), DataTable)).Rows(i)(0)) & "'"
                sSvDbName += ",ZTBH "
                sSvDbName += ",ZTMC"
                sSvDbName += " from [" & SqlName((CType(SvAcct(0), DataTable)).Rows(i)(0)) & "].dbo.ZTInfo"
                sSvDbName += " where ZTType='" & m_Type & "'"
            Next
            ' ORDER BY applies to the whole union, sorting all rows by database name.
            sSvDbName += " order by 1"
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSvDbName
            dsSvAcct = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(dsSvAcct) OrElse dsSvAcct.Rows.Count = 0 Then
                MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "") : Return (dsSvAcct)
            End If
            For i As Integer = 0 To dsSvAcct.Rows.Count - 1
                ' Rows with an empty database name are dropped and give no tree node.
                If xFormat(dsSvAcct.Rows(i)(0)) <> "" Then
                    vDrow = dt.NewRow
                    vDrow("ZtBh") = xFormat(dsSvAcct.Rows(i)(1))
                    vDrow("ZtName") = xFormat(dsSvAcct.Rows(i)(2))
                    vDrow("Database") = xFormat(dsSvAcct.Rows(i)(0))
                    vDrow("ServerName") = cobServer.Text
                    ' m_DataBaseType is the value OnLoadTree copied from mFormInfo before calling
                    ' this loader.
                    vDrow("DBType") = m_DataBaseType
                    ' Display text is number|name, e.g. "001|Main"; iniTranPar later takes the
                    ' part after the pipe as the company name.
                    vDrow("DispName") = xFormat(dsSvAcct.Rows(i)(1)) & "|" & xFormat(dsSvAcct.Rows(i)(2))
                    dt.Rows.Add(vDrow)
                End If
            Next
            Return dt
        End If
        MsgBox("无财务软件帐套信息!", MsgBoxStyle.Critical, "")
        Return (dsSvAcct)
' On any runtime error the message is shown and the preset Nothing is returned.
errLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Lists every database in sysdatabases except the excluded system and sample ones, then probes
    ''' each one's sysobjects for a user table named ZTINFO. Each database that has one becomes an
    ''' account row, and a database name doubles as both the account name and the database.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo errLine
        Dim sSql, sConn As String
        Dim dtAcct, dt, dsSvAcct As DataTable
        Dim vDrow As DataRow
        dsSvAcct = Nothing : OnLoadAcctMore = (dsSvAcct) : dtAcct = Nothing
        If bolConWithServer = True Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        sSql = " Select name "
        sSql += " from sysdatabases "
        sSql += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSql += " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dtAcct = mFormInfo.MyP8Client.GetDataTable
        sSql = ""
        If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
            MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "") : Return (dsSvAcct)
        End If
        For i As Integer = 0 To dtAcct.Rows.Count - 1 Step 1
            ' The UNION ALL separator goes in only before the second and later selects.
            If sSql <> "" Then sSql += vbCrLf & " union all "
            sSql += " select '" & SqlText(xFormat(dtAcct.Rows(i)(0))) & "' n1"
            sSql += ",'" & SqlText(xFormat(dtAcct.Rows(i)(0))) & "' n2"
            sSql += ",'" & SqlText(xFormat(dtAcct.Rows(i)(0))) & "' n3"
            sSql += " from [" & SqlName(xFormat(dtAcct.Rows(i)(0))) & "].dbo.sysobjects "
            ' LIKE with no wildcard plus upper() makes this a case-insensitive exact name match.
            sSql += " where upper(name) like 'ZTINFO' and type ='U'"
        Next
        If sSql <> "" Then sSql += " order by 1"
        If sSql = "" Then
            MsgBox("无财务软件帐套信息！", MsgBoxStyle.Information, "") : Return (dsSvAcct)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dsSvAcct = mFormInfo.MyP8Client.GetDataTable

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh") : dt.Columns.Add("ZtName") : dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns!DBType.DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")

        If IsNothing(dsSvAcct) OrElse dsSvAcct.Rows.Count = 0 Then
            MsgBox("无财务软件帐套信息!", MsgBoxStyle.Information, "") : Return (dsSvAcct)
        End If

        '绑定AcctData
        For i As Integer = 0 To dsSvAcct.Rows.Count - 1
            If xFormat(dsSvAcct.Rows(i)(0)) <> "" Then
                vDrow = dt.NewRow
                ' The number is the row's position in the sorted result, e.g. the third row gets
                ' "003". vAcct(0) takes this value, so later ztbh filters use it.
                vDrow("ZtBh") = Format(i + 1, "000")
                vDrow("ZtName") = xFormat(dsSvAcct.Rows(i)(0))
                vDrow("Database") = xFormat(dsSvAcct.Rows(i)(0))
                vDrow("ServerName") = cobServer.Text
                vDrow("DBType") = m_DataBaseType
                vDrow("DispName") = Format(i + 1, "000") & "|" & xFormat(dsSvAcct.Rows(i)(0))
                dt.Rows.Add(vDrow)
            End If
        Next

        Return dt
errLine:

        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Both arguments are ignored. The base is reset with (0,0), then the distinct years (nd) in
    ''' Period for the account are read in ascending order, so the first and last rows give the
    ''' lowest and highest year passed to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim sSql As String
        Dim dsPeriod As DataTable
        Dim iStart, iEnd As Integer : MyBase.OnLoadYear(0, 0) : iStart = 0 : iEnd = 0
        On Error GoTo errLine
        sSql = ""
        sSql = "select distinct nd "
        sSql &= " from Period "
        sSql &= " where ztbh= '" & SqlText(vAcct(0)) & " '"
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dsPeriod = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dsPeriod) OrElse dsPeriod.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "") : Return Nothing
        Else
            iStart = CType(dsPeriod.Rows(0).Item(0), Integer) : iEnd = CType(dsPeriod.Rows(dsPeriod.Rows.Count - 1).Item(0), Integer)
        End If
        MyBase.OnLoadYear(iStart, iEnd)
        Exit Function
errLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Reads the year from mFormInfo.iBegYear into CurYear, lists that year's distinct periods for
    ''' the account and passes them to the base. When none are found the message is shown and an
    ''' empty list is passed.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String
        Dim dsPeriod As DataTable
        Dim arrShow As New ArrayList
        sSql = "" : CurYear = mFormInfo.iBegYear
        sSql = "select distinct period"
        sSql &= " from period"
        sSql &= " where nd=" & CurYear
        sSql &= " and ztbh= '" & SqlText(vAcct(0)) & "'"
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        dsPeriod = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dsPeriod) OrElse dsPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To dsPeriod.Rows.Count - 1
                arrShow.Add(dsPeriod.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrShow)
    End Function

    ''' <summary>
    ''' m_eLoadType selects OnLoadAcct or OnLoadAcctMore; both return an AcctData table with the
    ''' same column order.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo errLine
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vData1 As DataTable = Nothing
        Dim vNode As TreeNode
        ' With neither load type, or when the loader returns Nothing, the tree stays empty.
        If MyBase.m_eLoadType = frmP8Form.eLoadType.Acct Then
            vData1 = OnLoadAcct()
        ElseIf MyBase.m_eLoadType = frmP8Form.eLoadType.AcctMore Then
            vData1 = OnLoadAcctMore()
        End If
        If IsNothing(vData1) Then Exit Sub
        For i As Integer = 0 To vData1.Rows.Count - 1
            ' Index 5 is DispName. The whole DataRow goes into Tag so that selection and export
            ' can read ZtBh, name and database from the node.
            vNode = (TVItems.Nodes.Add(vData1.Rows(i).Item(5)))
            vNode.Tag = vData1.Rows(i)
        Next
        TVItems.ExpandAll()
        '选择帐套选择第一个账套
        OnSelectFristAcct(TVItems)
        Exit Sub
errLine:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. Sets vAcct, mDBName, the company name and m_sConn
    ''' for that database, then loads years and periods. Both loads query with m_sConn and vAcct(0),
    ''' so they must run after those are set.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sSql As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = CStr(vAcct(2))
            Me.sCompanyName = CType(vAcct(1), String)
            '如果帐套跟服务器的连接要单独处理的
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            Me.txtCustName.Text = sCompanyName
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf tagged with a DataRow runs a full export
    ''' through iniTranPar, in tree order and one account at a time, and every other node is
    ''' searched for checked children. Returns True only if such a leaf was found directly under
    ''' this node.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        GetNode = False
        For Each v As TreeNode In e.Nodes
            If v.Checked = True AndAlso v.Nodes.Count = 0 AndAlso v.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(v)
            Else
                GetNode(v)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the same shared state as OnLoadTreeItem for one checked node, then starts that
    ''' account's batch. The company name is the node text after the first pipe, e.g. "001|Main"
    ''' gives "Main"; text without a pipe is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = CStr(vAcct(2))
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '如果帐套跟服务器的连接要单独处理的
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops if the input check fails. Otherwise it creates the two-bar progress window, stores it
    ''' in mFormInfo.TranPgr and sets the step count before GetNode, because the per-account exports
    ''' use pAvi. It then exports every checked account and reports completion.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim pClsProStep As clsProStep
        '取得检查条件   
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBar, Me)
        mFormInfo.TranPgr = pAvi
        pClsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(pClsProStep.OnGetSetp)
        GetNode(TVItems)
        Call OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Export settings are reloaded from the shared values on every call, because this runs
        ' once per checked account.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 6
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count EndPeriod - BegPeriod + 1; e.g. periods 3 to 5
        ' give 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                                          mFormInfo.eDataBaseType, _
                                          iExportInfo, EndPeriod - BegPeriod + 1, CurYear, _
                                          BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()
        ' The table exports run only when financial info is selected, and each one only when
        ' CheckExportFile lists its type. The first failing or stopped step returns False before
        ' OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) = True Then
            ' Project types run before the account, balance and voucher exports because
            ' OnTranProjectType sets iMaxProjectCount, which those calls pass on. If project types
            ' are not selected, the count is the 6 set above.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        If m_Type = 2 Then
            clsFile.xWriteLogs(sExportPath, "友情提示: 请在(" & m_Msg & ")下载对应的凭证附件!", True)
        End If
        ' Reached only after every selected step succeeded.
        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Like each OnTran method here: builds a query filtered by year and account, exports it,
    ''' returns False if the export fails or the user stopped, and otherwise advances one progress
    ''' step and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        sSql = "Select Period,StartDate,EndDate from Period"
        sSql &= " Where ND=" & CurYear
        sSql &= " and ztbh='" & SqlText(vAcct(0)) & "'"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return (True)
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' The count is fixed at 6 here; the ProjectType rows read below do not change it.
        iMaxProjectCount = 6
        sSql = "Select Code,Name from ProjectType"
        sSql &= " Where ztbh='" & SqlText(vAcct(0)) & "'"
        sSql &= " Order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return (True)
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        sSql = "Select Type, Code ,Name,Parent,JC,IsDetail from Project"
        sSql &= " where ztbh='" & SqlText(vAcct(0)) & "'"
        sSql &= " Order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return (True)
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False
        '按字段代码顺序排列的输出
        sSql = "select KMDM"
        sSql &= ",KMMC"
        sSql &= ",KMXZ"
        sSql &= ",KMFX"
        sSql &= ",PNUM"
        sSql &= ",PType1"
        sSql &= ",PType2"
        sSql &= ",PType3"
        sSql &= ",PType4"
        sSql &= ",PType5"
        sSql &= ",PType6"
        sSql &= " from Account "
        sSql &= " Where ND=" & CurYear
        sSql &= " and ztbh='" & SqlText(vAcct(0)) & "'"
        sSql &= " order by 1"
        ' False leaves append off for this export, and the project count tells the exporter how
        ' many PType columns to use.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim i As Integer
        OnTranGLBal = False
        ' When OnIsZZGLBal holds, the exporter is called once per period with an empty query and
        ' append on from the second period, so periods 1 to 3 give flags False, True, True. The
        ' progress step is added once, after the loop. Otherwise one Balance query for the year
        ' covers it.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                sSql = ""
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod)) = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = "Select KMDM"
            sSql &= ",PCode1"
            sSql &= ",PCode2"
            sSql &= ",PCode3"
            sSql &= ",PCode4"
            sSql &= ",PCode5"
            sSql &= ",PCode6"
            sSql &= ",YE"
            sSql &= ",Qty"
            sSql &= " from Balance "
            sSql &= " Where ND=" & CurYear
            sSql &= " and ztbh='" & SqlText(vAcct(0)) & "'"
            sSql &= " Order by 1 "
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, iProjectCount:=iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If
        Return (True)
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        ' The leading empty column puts SDate at position 2, so "order by 3,4,5,7,2" sorts by
        ' Period, vType, VNUM, KMDM and then SDate.
        sSql = "select ''"
        sSql &= ",SDate"
        sSql &= ",Period"
        sSql &= ",vType"
        sSql &= ",VNUM"
        sSql &= ",FJ"
        sSql &= ",KMDM"
        sSql &= ",PCode1"
        sSql &= ",PCode2"
        sSql &= ",PCode3"
        sSql &= ",PCode4"
        sSql &= ",PCode5"
        sSql &= ",PCode6"
        sSql &= ",ZY"
        sSql &= ",JFJE"
        sSql &= ",DFJE"
        sSql &= ",JFSL"
        sSql &= ",DFSL"
        sSql &= ",ZDY"
        sSql &= " from Voucher "
        sSql &= " Where ND=" & CurYear
        ' BETWEEN includes both ends, so BegPeriod 3 and EndPeriod 3 export one period.
        sSql &= " and Period between " & BegPeriod & " and " & EndPeriod
        sSql &= " and ztbh='" & SqlText(vAcct(0)) & "'"
        sSql &= " order by 3,4,5,7,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, iProjectCount:=iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' True when the given file type is in the selected export list; the enum is passed through Val
    ''' before the lookup.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Wraps a field in the null replacement for m_DataBaseType, with "0" as the default
    ''' replacement.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return (DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue))
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside a quoted SQL literal, e.g. a'b becomes a''b;
    ''' Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Function SqlText(ByVal vValue As Object) As String
        Return Convert.ToString(vValue).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Doubles closing brackets for use inside [ ] identifiers, e.g. x]y becomes x]]y.
    ''' </summary>
    Private Function SqlName(ByVal vValue As Object) As String
        Return Convert.ToString(vValue).Replace("]", "]]")
    End Function
End Class
