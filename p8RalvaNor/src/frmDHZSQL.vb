''' <summary>
''' Exports accounting data held in SQL Server company databases: it lists candidate databases on a
''' server as tree nodes, loads the years and months that have vouchers for the selected one, and
''' writes period, auxiliary-type, auxiliary-item, account, balance and voucher files through the
''' shared export class. OnLoadTree fills the tree from OnLoadAcct or OnLoadAcctMore, depending on
''' the load type. Selecting a node in OnLoadTreeItem builds m_sConn and then reloads years and
''' periods. OnTranProc walks the checked nodes through GetNode, and for each one iniTranPar
''' repoints the connection and calls the base OnTranBatch. OnMyTranProc runs the export steps in a
''' fixed order, and those steps share the fields CurYear, BegPeriod, EndPeriod, iMaxProjectCount,
''' pAvi and the single client in mFormInfo.MyP8Client, whose ConnectionString switches between
''' master and the company database.
''' </summary>
Public Class frmDHZSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client is the one SQL client used by
    ''' every query here, so each method sets ConnectionString before setting CommandText.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""

    ''' <summary>
    ''' A row of the AcctData table built by OnLoadAcct/OnLoadAcctMore; index 2 is its Database
    ''' column, read into mDBName.
    ''' </summary>
    Dim vAcct As DataRow                    '当前账套
    ''' <summary>
    ''' Created anew on each OnTranProc; every export step advances it with xAddStep and returns
    ''' False once xStoped reports a stop.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress         '进度
    Dim lPeriodCount As Integer             '期间数
    Dim lDays As Integer                    '天数
    ''' <summary>
    ''' These three start from the globals when the form is created and are refreshed in
    ''' OnMyTranProc; the balance and voucher queries read them, and OnLoadPeriod also overwrites
    ''' CurYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear             '提取年
    Dim BegPeriod As Integer = iBegPeriod         '起始期间
    Dim EndPeriod As Integer = iEndPeriod         '结束期间
    ''' <summary>
    ''' Replaced in OnLoadTree by mFormInfo.eDataBaseType; stored in each account row's DBType
    ''' column and used by N2Z.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo '导出的文件信息
    ''' <summary>
    ''' Passed as the project-count argument of the account, opening-balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer         '最大核算项目数
    Dim vItem As DataTable
    Dim sItemValue As String                '辅助核算项目信息


    ''' <summary>
    ''' Connection string for the selected company database, built in OnLoadTreeItem and iniTranPar;
    ''' OnLoadYear and OnLoadPeriod rely on it already being set.
    ''' </summary>
    Dim m_sConn As String                   '连接字符串
    Dim BegDate As String
    Dim EndDate As String
    Dim mDBName As String = ""
    ''' <summary>
    ''' Result of xSQL_FindDB; element 0 is a DataTable whose first column holds the database names
    ''' searched in OnLoadAcct.
    ''' </summary>
    Dim SvAcct As New ArrayList             '帐套

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing and again at the end with the configured
        ' mFormInfo, which offers only the financial export and only the SQL Server type.
        MyBase.OnP8Start(Nothing)

        '导出方式为包含数据或者不含数据     
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        '定义导出的方式
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        '定义数据库类型
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}


        '调用基类的OnStart过程
        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim AcctInfo As New Hashtable, AcctList As New ArrayList, sName As String = "", sPara As String = "", strPath As String = ""

        ' sName is a fixed non-empty caption, so the check below always passes and the result
        ' depends only on the registry.
        sName = "导航者工业专业版"
        If sName <> "" Then
            ' Two values are read from the same HKLM key: NetServer gives the server shown in
            ' cobServer and stored as sPara, while a non-empty CHIPath is what decides that an
            ' entry is added at all; otherwise an empty list is returned.
            strPath = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\CHI\SMB\", "NetServer", "")
            sPara = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\CHI\SMB\", "CHIPath", "")
            If sPara <> "" Then
                mFormInfo.mAcctFile = strPath
                Me.cobServer.Text = strPath
                AcctInfo.Add("sName", sName)
                AcctInfo.Add("sPara", strPath)
                AcctList.Add(AcctInfo)
            End If
        End If
        Return AcctList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' The result stays False on any error or on empty StartPara; it becomes True only after
        ' the server, the sa user and the empty password are all set.
        On Error GoTo Err
        OnAutoSearch = False
        If StartPara <> "" Then
            mFormInfo.AcctServer = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\CHI\SMB\", "NetServer", "")
            mFormInfo.AcctUid = "sa"
            mFormInfo.AcctPwd = ""
            OnAutoSearch = True
        End If
Err:
    End Function

    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim dtRet As DataTable = Nothing, dtAcct As DataTable = Nothing
        Dim iCount As Integer, Newrow As DataRow, sSql As String, sMaster As String
        ' The master connection uses either the server combo text or the IP, instance and port
        ' boxes, depending on bolConWithServer; the same choice recurs wherever a connection
        ' string is built.
        If bolConWithServer Then
            sMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sMaster

        ' Finds the databases that contain a CompanyMessage table; their names in the first table
        ' drive the UNION query below.
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "CompanyMessage", 0)
        iCount = CType(SvAcct(0), DataTable).Rows.Count


        dtAcct = New DataTable
        dtAcct.TableName = "AcctData"

        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtAcct.Columns.Add("DispName")

        If iCount > 0 Then

            sSql = ""
            Dim i As Integer
            ' One SELECT per database, joined by UNION ALL; with databases A and B the text reads
            ' "select ... FROM [A].dbo.CompanyMessage Union All select ... FROM
            ' [B].dbo.CompanyMessage order by 1".
            For i = 0 To iCount - 1
                If i <> 0 Then
                    sSql = sSql & vbCrLf & " Union All " & vbCrLf
                End If
                ' Column 0 is 'SMBComp' plus CompanyId; it becomes the Database value of the row,
                ' so a later connection uses that computed name, not the name found by
                ' xSQL_FindDB.
                sSql &= "  select distinct 'SMBComp'+ CompanyId"
                sSql &= ", CompanyId"
                sSql &= ", CompName"
                sSql &= ", CompShortName"
                ' Any ']' in a database name is doubled so that the name stays inside the
                ' bracketed identifier.
                sSql &= " FROM [" & Replace(Convert.ToString(CType(SvAcct(0), DataTable).Rows(i)(0)), "]", "]]") & "].dbo.CompanyMessage"
            Next i
            sSql &= " order by 1"

            mFormInfo.MyP8Client.ConnectionString = sMaster
            mFormInfo.MyP8Client.CommandText = sSql

            dtRet = mFormInfo.MyP8Client.GetDataTable
            ' With no rows the message is shown and the function returns Nothing, which makes
            ' OnLoadTree stop without adding nodes.
            If IsNothing(dtRet) OrElse dtRet.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("无导航者工业版财务软件帐套信息!", vbInformation, "")
                Exit Function
            End If

            Dim j As Integer
            For j = 0 To dtRet.Rows.Count - 1 Step 1
                ' Rows whose first column formats to an empty string are skipped.
                If CommLib.clsComm.xFormat(dtRet.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Newrow = dtAcct.NewRow()
                    Newrow("ZtBh") = CommLib.clsComm.xFormat(dtRet.Rows(j).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    Newrow("ZtName") = CommLib.clsComm.xFormat(dtRet.Rows(j).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    Newrow("Database") = CommLib.clsComm.xFormat(dtRet.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    Newrow("ServerName") = Me.cobServer.Text
                    Newrow("DBType") = m_DataBaseType
                    ' DispName is "CompanyId|CompName"; OnLoadTree uses it as node text and
                    ' iniTranPar takes the part after '|' as the company name.
                    Newrow("DispName") = CommLib.clsComm.xFormat(dtRet.Rows(j).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(dtRet.Rows(j).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    dtAcct.Rows.Add(Newrow)
                End If
            Next j

            Return dtAcct
        End If
        ' Reached only when xSQL_FindDB found no database; the function returns Nothing.
        CommLib.ModPub.MsgBox("无导航者工业版财务软件帐套信息!", vbCritical, "")
        Exit Function
Err:
        ' Errors anywhere above end here with the message box, and the function returns Nothing.
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")

    End Function

    '增加其它版本数据导出时,自动搜索帐套信息
    Public Function OnLoadAcctMore() As DataTable
        ' Works in two passes: it lists every database except the usual system and sample ones,
        ' then asks each one whether it owns a user table ACCVOUCHERMAIN, so only databases
        ' holding vouchers become account rows.
        On Error GoTo Err

        Dim dtAcct As DataTable = Nothing, dtRet As DataTable = Nothing
        Dim strTmp As String = "", sSql As String = "", sMaster As String

        If bolConWithServer Then
            sMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sMaster = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        strTmp = " Select name "
        strTmp &= " from sysdatabases "
        strTmp &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        strTmp &= " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sMaster
        mFormInfo.MyP8Client.CommandText = strTmp
        dtRet = mFormInfo.MyP8Client.GetDataTable
        strTmp = ""
        If IsNothing(dtRet) = True OrElse dtRet.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无导航者工业版财务软件帐套信息!", vbInformation, "")
            Exit Function
        End If

        Dim i As Integer
        For i = 0 To dtRet.Rows.Count - 1 Step 1
            ' Each SELECT yields the database name only when its sysobjects matches, so with
            ' databases X and Y where only Y has the table, the union returns the single row 'Y'.
            If strTmp <> "" Then strTmp &= vbCrLf & " union all "

            ' The name is used as a string literal here, so single quotes are doubled; in the FROM
            ' clause it is used as an identifier, so ']' is doubled instead.
            strTmp &= " select '" & Replace(CommLib.clsComm.xFormat(dtRet.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n1"
            strTmp &= ",'" & Replace(CommLib.clsComm.xFormat(dtRet.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n2"
            strTmp &= ",'" & Replace(CommLib.clsComm.xFormat(dtRet.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "'", "''") & "' n3"
            strTmp &= " from [" & Replace(CommLib.clsComm.xFormat(dtRet.Rows(i).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0), "]", "]]") & "].dbo.sysobjects "

            ' LIKE without wildcards compares the upper-cased name for an exact match; type 'U'
            ' limits it to user tables.
            strTmp &= " where upper(name) like 'ACCVOUCHERMAIN' and type ='U'"
        Next

        If strTmp <> "" Then strTmp = strTmp & " order by 1"

        If strTmp = "" Then
            CommLib.ModPub.MsgBox("无导航者工业版财务软件帐套信息！", vbInformation, "")
            Exit Function
        End If
        mFormInfo.MyP8Client.ConnectionString = sMaster
        mFormInfo.MyP8Client.CommandText = strTmp
        dtRet = mFormInfo.MyP8Client.GetDataTable

        dtAcct = New DataTable
        dtAcct.TableName = "AcctData"

        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("Database")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        dtAcct.Columns.Add("DispName")

        ' The empty table is built before this check, but Nothing is returned when no database
        ' qualified.
        If IsNothing(dtRet) = True OrElse dtRet.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无导航者工业版财务软件帐套信息!", vbInformation, "")
            Exit Function
        End If

        Dim NewRow As DataRow
        Dim j As Integer
        For j = 0 To dtRet.Rows.Count - 1 Step 1
            If CommLib.clsComm.xFormat(dtRet.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                NewRow = dtAcct.NewRow()
                ' The code is the 1-based row position padded to three digits, so the third row
                ' gets "003"; a skipped blank row still uses up its number.
                NewRow("ZtBh") = Format(j + 1, "000")
                NewRow("ZtName") = CommLib.clsComm.xFormat(dtRet.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                NewRow("Database") = CommLib.clsComm.xFormat(dtRet.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                NewRow("ServerName") = Me.cobServer.Text
                NewRow("DBType") = m_DataBaseType
                NewRow("DispName") = Format(j + 1, "000") & "|" & CommLib.clsComm.xFormat(dtRet.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                dtAcct.Rows.Add(NewRow)
            End If
        Next
        Return dtAcct

Err:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The arguments are ignored: the base is first reset with (0, 0), then given the first and
        ' last year found in the vouchers.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err
        Dim strTmp As String = "", Bg As Integer, Ed As Integer
        ' MakeDate is converted to text before year() is applied, so it is read as yyyymmdd text;
        ' the sorted distinct years give the range ends in the first and last rows.
        strTmp = "SELECT distinct year(convert(varchar(10),MakeDate))"
        strTmp &= " FROM accVoucherMain"
        strTmp &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strTmp

        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' When no year is found, Bg and Ed stay 0 and the base receives (0, 0) after the message.
        If IsNothing(dt) = True OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", vbCritical, "")
        Else
            Bg = dt.Rows(0).Item(0)
            Ed = dt.Rows(dt.Rows.Count - 1).Item(0)
        End If

        MyBase.OnLoadYear(Bg, Ed)
        Exit Function
Err:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Function

    '3载入期间==================================================================================
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' The months come from characters 5–6 of the yyyymmdd text of MakeDate for the year in
        ' mFormInfo.iBegYear; they are handed to the base as sorted two-character values such as
        ' "03".
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String = "", BegPeriod As Long = 0, EndPeriod As Long = 0
        Dim dt As DataTable = Nothing
        Dim arrRet As New ArrayList


        sSql = ""

        BegPeriod = 0
        EndPeriod = 0

        ' This assignment changes the form-level CurYear, not a local, so a later export reads it
        ' until OnMyTranProc refreshes it.
        CurYear = mFormInfo.iBegYear
        sSql = "SELECT distinct substring(convert(varchar(10),MakeDate),5,2)"
        ' The first four characters are compared with the year number, so SQL Server converts
        ' between text and number for the comparison.
        sSql &= " FROM accVoucherMain where substring(convert(varchar(10),MakeDate),1,4)=" & CurYear
        sSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        dt = mFormInfo.MyP8Client.GetDataTable

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", vbCritical, "")
        Else
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1 Step 1
                arrRet.Add(dt.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(arrRet)
    End Function


    '载入节点===================================================================================
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Errors while loading accounts or nodes end in the message box at Err.
        On Error GoTo Err

        MyBase.OnLoadTree(Nothing)

        ' The database type is taken from the form settings again each time the tree reloads,
        ' before the account rows are built.
        m_DataBaseType = mFormInfo.eDataBaseType


        TVItems.Nodes.Clear()
        Dim dtAcct As DataTable
        ' The load type picks the account source; for any other type dtAcct stays Nothing and the
        ' method exits.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            dtAcct = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            dtAcct = OnLoadAcctMore()
        End If
        If IsNothing(dtAcct) Then Exit Sub
        Dim nNode As TreeNode
        Dim i As Integer

        For i = 0 To dtAcct.Rows.Count - 1
            ' Column 5 is DispName; the whole DataRow goes in Tag, which OnLoadTreeItem and
            ' GetNode test to tell account nodes apart.
            nNode = TVItems.Nodes.Add(dtAcct.Rows(i)(5))
            nNode.Tag = dtAcct.Rows(i)

        Next
        TVItems.ExpandAll()
        '默认选定第一个账套===============================================
        Me.OnSelectFristAcct(TVItems)  '选中第一项
        Exit Sub
Err:
        CommLib.ModPub.MsgBox(Err.Description, vbCritical, "")
    End Sub

    '加载节点中的迭代内容  =================================================================================
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSql As String = ""

        ' Only account nodes, whose Tag is a DataRow, switch the connection; any other node is
        ' ignored.
        If e.Tag.GetType() Is GetType(DataRow) Then '账套的节点
            vAcct = e.Tag

            mDBName = vAcct(2)
            txtCustName.Text = e.Text


            If bolConWithServer Then

                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years load before periods, and both read from the database just selected through
            ' m_sConn.
            OnLoadYear(0, 0)                  '加载年度
            OnLoadPeriod(Nothing)                     '加载期间
        End If
    End Sub

    Private Function GetNode(ByVal e As Object) As Boolean
        Dim myNode As TreeNode
        ' e is late-bound, so it may be the TreeView or a TreeNode; both expose Nodes.
        For Each myNode In e.Nodes
            ' A checked leaf holding an account row starts one export through iniTranPar; every
            ' other node is searched recursively, so checked accounts at any depth are found.
            If myNode.Checked = True AndAlso myNode.Nodes.Count = 0 AndAlso myNode.Tag.GetType() Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(myNode)
            Else
                '递归
                GetNode(myNode)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Sets up the shared state for one account before the base batch runs: the row, its
        ' database name and the company name.
        vAcct = e.Tag  '正在操作的账套
        mDBName = vAcct(2) '数据库名
        ' For node text "001|Name" the company name is "Name"; text without '|' is used whole
        ' after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))   '公司名称
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then

            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Called once per checked account, after m_sConn and the client point at that account's
        ' database.
        MyBase.OnTranBatch()

    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' Nothing runs if the input check fails; otherwise one progress window serves every
        ' selected account.
        If OnCheckInput() = False Then Exit Function
        '显示进程进度
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim sStep As p8Form.clsProStep = New p8Form.clsProStep(Me)
        ' The number of progress steps comes from clsProStep and is set before any export starts.
        pAvi.xSetProgressStep(sStep.OnGetSetp(), 0)
        GetNode(TVItems)

        ' Called once, after all checked accounts have been exported.
        MyBase.OnTranBatchOK()
    End Function


    Public Overrides Function OnMyTranProc() As Boolean
        Dim bResult As Boolean = False

        '初始化参数
        CurYear = iCurYear             '提取年
        BegPeriod = iBegPeriod         '起始期间
        EndPeriod = iEndPeriod         '结束期间
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo  '导出的文件信息
        iMaxProjectCount = 1

        bResult = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The defining file gets the number of periods EndPeriod - BegPeriod + 1, e.g. 3 for
        ' periods 3 to 5; if it fails, the whole export returns False.
        If Not (mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "")) Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Project types run before accounts, balances and vouchers. Those steps read
        ' iMaxProjectCount, which is set to 1 above as well as there.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '导出期间信息
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            '导出项目类型信息
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            '导出项目档案
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            '导出科目数据
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            '导出余额数据
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            '导出凭证数据
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()

        bResult = True
        Return bResult
    End Function

    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False

        Dim sSql As String = ""

        ' Always writes 12 monthly periods for CurYear, whatever range was chosen.
        If Not (mExportClass.xExportPeriod(sExportPath, _
                                           CommLib.clsComm.ePeriodType.iPeriodMonth, _
                                           12, 0, CurYear, pAvi, mFormInfo.MyP8Client)) Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False

        Dim sSql As String = ""
        ' Only the single auxiliary type 'WL' is exported, so 1 is passed on to the account,
        ' balance and voucher exports. OnMyTranProc also sets it, so they get 1 when this step
        ' is not selected.
        iMaxProjectCount = 1

        ' DISTINCT over constant columns gives one row when comCustomer has any rows, and none
        ' when it is empty.
        sSql = " SELECT distinct 'WL', '往来核算' FROM comCustomer order by 1"


        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
                                      mFormInfo.MyP8Client, sSql, pAvi, False, 1, "")) Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        OnTranProject = False

        Dim sSql As String = ""

        ' Every customer becomes an item of type 'WL', keyed by ID and named by FullName, sorted
        ' by type then ID.
        sSql = " SELECT 'WL', ID, FullName,'',1,1 FROM comCustomer order by 1,2 "
        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
                                      mFormInfo.MyP8Client, sSql, pAvi, False, 1, "")) Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        OnTranAccount = False

        Dim sSql As String = ""

        sSql = "select SubjectID,SubjectName,SubGrpID,"
        ' Direction is -1 when SurplusDire is 0 and 1 otherwise; a positive CheckOption marks the
        ' account as tracked by 'WL', flag 1.
        sSql &= " case when SurplusDire=0 then -1 else 1 end,"
        sSql &= " case when CheckOption>0 then 1 else 0 end, case when CheckOption>0 then 'WL' else '' end "
        sSql &= " FROM ComSubject  "
        sSql &= " order by 1"


        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, _
                                      mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "")) Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
   

    Private Function OnTranGLBal() As Boolean
        Dim i As Integer

        OnTranGLBal = False
        Dim sSql As String = ""


        ' Two balance modes: if OnIsZZGLBal is true, one query per period gives the opening
        ' balance and that period's movements; otherwise a single opening balance as at BegPeriod
        ' is written.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                ' The inner union gives two rows per account, one with the opening balance and one
                ' with the period's debit and credit; grouping by account adds them into one line
                ' for period i.
                sSql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSql &= " FROM ( "
                sSql &= " SELECT A.SubjectID AS KMDM, "
                sSql &= i & " AS QJ "
                ' Opening balance = year-initial amount plus earlier movements, signed by
                ' YearinitDC: for YearinitDC 1 with 100 initial, 30 debit and 10 credit the result
                ' is 120; for 0 credit is added and debit subtracted.
                sSql &= " ,CASE WHEN A.YearinitDC=0 THEN (A.YearInitAmount+ISNUll(B.CreditAmount,0)-ISNULL(B.DebitAmount,0)) ELSE (A.YearInitAmount+ISNULL(B.DebitAmount,0)-ISNUll(B.CreditAmount,0)) END AS QCYE "
                sSql &= " ,A.Quantity AS QCSL "
                sSql &= " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sSql &= " from AccSurplus A LEFT OUTER JOIN "
                sSql &= " (Select SubjectID,Sum(DebitAmount) As DebitAmount,Sum(CreditAmount) As CreditAmount,1 As IsNowZero "
                ' The bound is CurYear followed by the two-digit period, a six-digit yyyyMM
                ' number, so period 3 takes only RMB rows with Flag 101 from months before 03.
                sSql &= " From AccYearFile Where CurrID='RMB' And HistYearMonth <" & CurYear & i.ToString("00")
                sSql &= " And (Flag=101) Group By SubjectID) B ON A.SubjectID = B.SubjectID"
                sSql &= " UNION ALL "
                sSql &= " SELECT A.SubjectID AS KMDM, "
                sSql &= i & " AS QJ "
                sSql &= " ,0 AS QCYE "
                sSql &= " ,0 AS QCSL"
                sSql &= " ,ISNULL(B.DebitAmount,0) AS JFLJJE ,ISNUll(B.CreditAmount,0) AS DFLJJE "
                sSql &= " ,0 AS JFLJSL ,0 AS DFLJSL "
                sSql &= " from AccSurplus A LEFT OUTER JOIN "
                sSql &= " (Select SubjectID,Sum(DebitAmount) As DebitAmount,Sum(CreditAmount) As CreditAmount,1 As IsNowZero "
                sSql &= " From AccYearFile Where CurrID='RMB' And HistYearMonth =" & CurYear & i.ToString("00")
                sSql &= " And (Flag=101) Group By SubjectID) B ON A.SubjectID = B.SubjectID"
                sSql &= " )V "
                sSql &= " GROUP BY V.KMDM"
                sSql &= " order by 1,2"
                ' The append argument (i > BegPeriod) is False only for the first period and True
                ' for every later one.
                If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                                    mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1, "")) Then
                    Exit Function
                End If

                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql &= "Select A.SubjectID"
            sSql &= " ,''"
            sSql &= " ,(CASE WHEN A.YearinitDC=0 "
            ' For YearinitDC 0 the initial amount is negated before movements are added; the
            ' result is then multiplied by -1 when SurplusDire is 0, e.g. initial 100, debit 20,
            ' credit 50 gives -130, flipped to 130.
            sSql &= " THEN (-A.YearInitAmount+ISNUll(B.DebitAmount,0)-ISNULL(B.CreditAmount,0)) "
            sSql &= " ELSE (A.YearInitAmount+ISNULL(B.DebitAmount,0)-ISNUll(B.CreditAmount,0)) END )"
            sSql &= "* (CASE WHEN A.SurplusDire=0 THEN -1 ELSE 1 END) "
            sSql &= " ,0 FROM "
            sSql &= " ("
            ' Rows with an empty PCFID are taken distinct, and rows with a PCFID are summed per
            ' account and direction; only accounts with IsUseSubject = 1 are kept.
            sSql &= " SELECT C.SubjectID,ISNUll(D.YearinitDC,0) AS YearinitDC ,SUM(ISNUll(D.YearInitAmount,0)) AS  YearInitAmount,C.SurplusDire FROM ComSubject C LEFT JOIN ("
            sSql &= " SELECT DISTINCT SubjectID,YearinitDC,YearInitAmount FROM AccSurplus   "
            sSql &= " WHERE  PCFID='' "
            sSql &= "        UNION ALL"
            sSql &= " SELECT DISTINCT SubjectID,YearinitDC,SUM(YearInitAmount) AS YearInitAmount FROM AccSurplus   "
            sSql &= " WHERE PCFID<>''  "
            sSql &= " GROUP BY SubjectID,YearinitDC"
            sSql &= " ) D  ON C.SubjectID=D.SubjectID where C.IsUseSubject =1 "
            sSql &= " GROUP BY C.SubjectID,D.YearinitDC,C.SurplusDire "
            sSql &= " ) A"
            sSql &= "  Left Join "
            sSql &= " ("
            sSql &= " Select SubjectID,Sum(DebitAmount) As DebitAmount,Sum(CreditAmount) As CreditAmount,1 As IsNowZero  "
            ' Unlike the per-period mode, this sums Flag 1 movements of every currency before
            ' BegPeriod.
            sSql &= " From AccYearFile Where  HistYearMonth <" & CurYear & BegPeriod.ToString("00")
            sSql &= " AND Flag=1 "
            sSql &= " Group By SubjectID"
            sSql &= "  ) B "
            sSql &= "ON A.SubjectID = B.SubjectID "
            sSql &= " ORDER BY 1"
            If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                                mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "")) Then
                Exit Function
            End If

            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function

    '处理凭证===================================================
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False

        Dim sSql As String = ""

        ' The date is rebuilt as yyyy-MM-dd from the yyyymmdd text of MakeDate, and the period
        ' column is its month.
        sSql = "SELECT null,SUBSTRING(CONVERT(VARCHAR(10),A.MakeDate),1,4)+'-'+SUBSTRING(CONVERT(VARCHAR(10),A.MakeDate),5,2)+'-'+SUBSTRING(CONVERT(VARCHAR(10),A.MakeDate),7,2),"
        sSql &= " MONTH(CONVERT(VARCHAR(10),A.MakeDate,23)),'',A.VoucherNo,A.BillCount,B.SubjectID,B.ObjectID,B.Summary,"
        ' When DebitCredit is 0 the amount and quantity go to the second column of each pair,
        ' otherwise to the first.
        sSql &= " case when B.DebitCredit=0 then 0 else B.Amount end ,"
        sSql &= " case when B.DebitCredit=0 then B.Amount else 0 end , "
        sSql &= " case when B.DebitCredit=0 then 0 else B.Quantity end , "
        sSql &= " case when B.DebitCredit=0 then B.Quantity else 0 end,A.Maker "
        sSql &= " FROM dbo.accVoucherMain A,dbo.accVoucherSub B "
        ' Lines join their voucher by VoucherNo; only the chosen year and months BegPeriod to
        ' EndPeriod are exported, sorted by period, the empty column and voucher number.
        sSql &= " WHERE A.VoucherNo=B.VoucherNo AND SUBSTRING(CONVERT(VARCHAR(10),A.MakeDate),1,4)=" & CurYear
        sSql &= " and  MONTH(CONVERT(VARCHAR(10),A.MakeDate,23)) between " & BegPeriod & " and " & EndPeriod
        sSql &= " order by 3,4,5"

        If Not (mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                                            mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "")) Then
            Exit Function
        End If

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in the list of selected export files.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    '判断是否为空
    Private Function N2Z(ByVal sField As String, _
                         Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps a field in the null test of the current database type, with "0" as the default
        ' replacement.
        N2Z = CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
