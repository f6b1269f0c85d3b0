' Reads account sets from an accounting database and exports their finance data into standard
' export files. Account sets come either from an ini file that lists several sets, located by a
' registry search or a start parameter, or from a single .db file. OnLoadTree turns them into tree
' nodes whose Tag holds a DataRow of file path and name. Selecting a node stores that row in
' vAcct, builds m_sConn, then loads years and periods from the set's option and period tables.
' OnTranProc loops over the checked nodes, resetting m_sConn before each batch, and OnMyTranProc
' writes the define file and then each selected export in a fixed order.
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports SysProg
Imports p8Form
Imports CommLib

''' <summary>
''' Form that plugs the account-set lookup and SQL exports into the frmP8Form workflow through its
''' overridable hooks.
''' </summary>
Public Class frmHTAny
    Inherits frmP8Form
    Private mFormInfo As New clsForm
    Private m_sFile As String
    ''' <summary>
    ''' Row of the account set being worked on: column 0 is the data file path and column 1 is the
    ''' display name.
    ''' </summary>
    Dim vAcct As DataRow
    Private pAvi As clsProgress
    ''' <summary>
    ''' Year and period range for the export, copied from the shared globals here and copied again
    ''' at the start of OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = eDataBaseType.eDB_AnyWhere
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Connection string of the current account set. OnLoadYear and OnTranProc build it, and
    ''' OnLoadPeriod and OnGetOption copy it onto the shared client before querying.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Matches the eight auxiliary columns (kmhs1..kmhs8, km1..km8) that the account, balance and
    ''' voucher queries emit.
    ''' </summary>
    Private iMaxProjectCount As Integer = 8

    Public Sub New()

        ' 此调用是设计器所必需的。
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started with Nothing first, and mFormInfo is passed only after it is filled
        ' in below.
        MyBase.OnP8Start(Nothing)
        ' Collection is from local files with the finance export only, against a single database
        ' type. The account list is an ini file and data files are *.db, both picked without a
        ' fixed path.
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_AnyWhere}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Tycw.ini"
        mFormInfo.AcctFileCaption = "浩天账套文件(Tycw.ini)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "浩天数据文件 (*.db)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns a list of Hashtables with sName as the registry subkey and sPara as the ini path.
    ''' The list is assigned as the result before any work, so no keys or an error still yields the
    ''' entries gathered so far.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo ErrHandle
        Dim sKey As String
        Dim lp As Integer
        Dim sPath As String
        Dim Array As New Hashtable
        Dim sArray As New ArrayList
        Dim Names() As String
        OnP8Search = sArray
        Names = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\天津神州浩天科技有限公司")
        If Names.Length = 0 Then Exit Function
        For lp = 0 To Names.Length - 1
            sKey = Names(lp)
            ' Keeps only subkeys whose names contain both required words, and then only when their
            ' inifile value points to an existing file.
            If sKey Like "*浩天*" And sKey Like "*财务*" Then
                sPath = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\天津神州浩天科技有限公司\" & sKey, "inifile")
                If IO.File.Exists(sPath) Then
                    Array = New Hashtable
                    Array.Add("sName", sKey)
                    Array.Add("sPara", sPath)
                    sArray.Add(Array)
                End If
            End If
        Next

        Exit Function
ErrHandle:
    End Function
    ''' <summary>
    ''' Accepts the start parameter as the account ini path only when that file exists. An empty or
    ''' missing path returns False and leaves mAcctFile unchanged.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Dim bReturn As Boolean = False
        If StartPara <> "" Then
            Dim CustKey As String = StartPara
            If IO.File.Exists(CustKey) Then
                mFormInfo.mAcctFile = CustKey
                bReturn = True
            End If
        End If
        Return bReturn
    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrHandle
        Dim vFile As String
        Dim vRow As DataRow
        Dim vTblAcctData As DataTable
        Dim vCount As Integer
        Dim lp As Integer
        ' The argument is replaced by mFormInfo.mAcctFile, so the file actually read is the one
        ' chosen on the form.
        sFile = mFormInfo.mAcctFile

        If IO.File.Exists(sFile) = False Then
            MsgBox("浩天财务软件帐套管理文件丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        vTblAcctData = New DataTable
        vTblAcctData.TableName = "AcctData"
        vTblAcctData.Columns.Add("sFile")
        vTblAcctData.Columns.Add("AcctName")

        ' The zt section's count key gives the number of entries zt1..ztN to read. A count of zero
        ' gives an empty table.
        vCount = CInt(xFormat(xReadProFile(sFile, "zt", "count"), clsComm.iDataFormat.iInteger))

        For lp = 0 To vCount - 1
            vFile = xReadProFile(sFile, "zt", "zt" & (lp + 1).ToString)
            If vFile <> "" Then
                vRow = vTblAcctData.NewRow
                ' Each entry is path;name. For example "D:\a.db;Main" becomes sFile "D:\a.db" and
                ' AcctName "Main". An entry without a semicolon makes Substring throw, which lands
                ' in ErrHandle and shows the message.
                vRow("sFile") = vFile.Substring(0, vFile.IndexOf(";"))
                vRow("AcctName") = vFile.Substring(vFile.IndexOf(";") + 1)
                vTblAcctData.Rows.Add(vRow)
            End If
        Next
        Return vTblAcctData
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Data-file mode yields a one-row table shaped like the ini-based one. The name is the file
    ''' name without extension. A missing file returns Nothing, which OnLoadTree checks.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrHandle
        OnLoadDataFile = Nothing
        Dim vRow As DataRow
        Dim vTblAcctData As DataTable

        If IO.File.Exists(sFile) = False Then
            Exit Function
        End If
        vTblAcctData = New DataTable
        vTblAcctData.TableName = "AcctData"
        vTblAcctData.Columns.Add("sFile")
        vTblAcctData.Columns.Add("AcctName")

        vRow = vTblAcctData.NewRow
        vRow("sFile") = sFile
        vRow("AcctName") = xGetFileNameWOExt(sFile)
        vTblAcctData.Rows.Add(vRow)
        Return vTblAcctData
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrHandle
        ' The base year list is reset first and filled again at the end with the range read from
        ' the database.
        MyBase.OnLoadYear(0, 0)
        Dim iCurYear As Integer
        Dim iStartYear0 As Integer
        Dim AcctPath As String
        Dim vTblAcctData As DataTable = Nothing
        AcctPath = vAcct(0)
        ' A path that does not exist as a file is retried with the htkj_ prefix. OnTranProc
        ' applies the same rule.
        If IO.File.Exists(AcctPath) Then
            m_sConn = xGetConntionString(ConfigData, eDataBaseType.eDB_AnyWhere, AcctPath) '得到连接字符串
        Else
            m_sConn = xGetConntionString(ConfigData, eDataBaseType.eDB_AnyWhere, "htkj_" & AcctPath) '得到连接字符串
        End If
        Dim nzqjz As String = OnGetOption("ZW_QYNDQJ")
        ' The first four characters of ZW_QYNDQJ give the start year. For example "200801" gives
        ' 2008. The current year comes from ZW_KJND.
        iStartYear0 = CInt(xFormat(nzqjz.Substring(0, 4), clsComm.iDataFormat.iInteger))
        iCurYear = CInt(xFormat(OnGetOption("ZW_KJND"), clsComm.iDataFormat.iInteger)) '读取浩天数据文件的当前年
        MyBase.OnLoadYear(iStartYear0, iCurYear)
        Return False
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists period numbers from zwkjqj in ascending order. For the first year in the list, it
    ''' keeps only periods at or after the one in the last two characters of ZW_QYNDQJ. For example
    ''' "200803" keeps qjbh &gt;= '03'.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrHandle
        MyBase.OnLoadPeriod(Nothing)
        Dim iQj As Integer
        Dim vPeriod As New ArrayList
        Dim iSQL As String = "select qjbh from zwkjqj"
        Dim vTblPeriod As DataTable
        '查询到上年末最大期间
        Dim v_nm_sql As String = OnGetOption("ZW_QYNDQJ")
        If MyBase.cobYear.SelectedIndex = 0 Then
            ' Single quotes are doubled so the value stays inside the SQL string literal.
            iSQL += " where qjbh >= '" & Replace(v_nm_sql.Substring(v_nm_sql.Length - 2, 2), "'", "''") & "'"
        End If
        iSQL += " order by 1"
        mFormInfo.MyP8Client.CommandText = iSQL
        ' m_sConn must already be set by OnLoadYear, which is why OnLoadTreeItem calls it before
        ' this method.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        vTblPeriod = mFormInfo.MyP8Client.GetDataTable
        If vTblPeriod.Rows.Count > 0 Then
            For iQj = 0 To vTblPeriod.Rows.Count - 1
                vPeriod.Add(vTblPeriod.Rows(iQj)(0))
            Next
        End If
        MyBase.OnLoadPeriod(vPeriod)
        Return False
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Chooses the account-ini loader or the single-data-file loader by collect style, adds one
    ''' node per row with the name as text and the row as Tag, then selects the first account.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo ErrHandle
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim vTblAcctData As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            vTblAcctData = OnLoadAcctFile(sFile)
        Else
            vTblAcctData = OnLoadDataFile(sFile)
        End If
        If IsNothing(vTblAcctData) Then Exit Sub
        Dim vNode As TreeNode
        For lp As Integer = 0 To vTblAcctData.Rows.Count - 1
            vNode = TVItems.Nodes.Add(vTblAcctData.Rows(lp).Item(1))
            vNode.Tag = vTblAcctData.Rows(lp)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub

ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Only nodes tagged with a DataRow load an account. Years come before periods because
    ''' OnLoadYear sets the connection that the period query uses.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            txtCustName.Text = vAcct(1)
        End If
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' Returns without exporting when the input check fails.
        If OnCheckInput() = False Then Exit Function
        '1 通过mFormInfo传的值有导出类型，有数据库连接
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vP8Step As New clsProStep(Me)
        pAvi.xSetProgressStep(vP8Step.OnGetSetp)
        Dim i As Integer

        '2 获得要导出的套帐
        For i = 0 To TVItems.Nodes.Count - 1

            If TVItems.Nodes(i).Checked Then
                '一个节点循环一次
                vAcct = CType(IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag), DataRow)
                sCompanyName = vAcct(1)
                Dim sDataFile As String = vAcct(0)
                If IO.File.Exists(sDataFile) = False Then sDataFile = "htkj_" & sDataFile
                ' m_sConn too, as OnLoadPeriod and OnGetOption set the connection from it.
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDataFile)
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()

    End Function
    ''' <summary>
    ''' Takes the year, period range, export path and export info again from the shared values, then
    ''' writes the define file. Each selected file type is then exported in order. AndAlso runs an
    ''' export only when its type is selected, and the first failing export stops the chain with
    ''' False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1. For example periods 1 to 12 give 12.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function  '会计期间文件
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function  '项目大类文件
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function  '项目代码文件
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function  '会计科目

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function  '科目余额表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function  '记账凭证
        End If
        mExportClass.OnExportOK()
        Return True

    End Function
    ''' <summary>
    ''' Tells whether the given file type is in the list of export file types chosen for this run.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String
        '	会计期间序号	:Num(3)，
        '	起始日期	:月初日期，
        '	截止日期	:月末日期

        sSQL = ""
        OnTranPeriod = False


        sSQL = "SELECT qjbh"
        ' Start and end dates are stored as MMDD and rebuilt with the export year. For example
        ' year 2008 with qsrq "0301" gives "2008-03-01".
        sSQL += ",'" & CurYear & "-' + substr(qsrq,1,2) + '-' + substr(qsrq,3,2)"
        sSQL += ",'" & CurYear & "-' + substr(jsrq,1,2) + '-' + substr(jsrq,3,2)"
        sSQL += " FROM zwkjqj"
        sSQL += " order by 1"

        '     '开始导入 --由于表结构不一样所所以要重新组织一下数据。
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi, False) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function
    Private Function OnTranProjectType() As Boolean
        '项目大类文件
        '	项目大类序号	:Num(7)，
        '	项目大类名称	:Char(50)

        OnTranProjectType = False
        ' Resets the auxiliary column count before the account, balance and voucher exports pass
        ' it on.
        iMaxProjectCount = 8

        Dim sSQL As String

        sSQL = "Select lbbh,lbmc from zw_xmlb "
        sSQL += " order by 1"

        '     '开始导入
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProject() As Boolean
        '项目代码文件
        '	项目大类序号	:Num(7)，
        '	项目代码	:Char(30)，
        '	项目名称	:Char(50)，
        '	项目上级代码	:Char(30)，
        '	项目类型	:Num(1, 0)，
        '	是否末级	:Char(1)
        OnTranProject = False
        Dim sSQL As String
        '按项目大类检出来排序
        sSQL = " select lbbh"
        sSQL += ",xmdm"
        sSQL += ",xmmc"
        ' The parent code is always empty and both type and leaf flag are always 1. Rows are
        ' ordered by category and then by code.
        sSQL += ",''"
        sSQL += ",1"
        sSQL += ",1"
        sSQL += " from zw_xmdm"
        sSQL += " order by 1,2"

        '     '开始导入
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function

    Private Function OnTranAccount() As Boolean
        ' (企业科目=>CM_KJKM)
        '会计科目代码	:Char(30)，
        '会计科目名称	:Char(50)，
        '会计科目类别	:Num(1, 0)，
        '余额方向	:Num(1, 0)，
        '项目核算大类(或数量)	:Num(1, 0)，
        '科目类型	:Num(1, 0)，
        '必须关联科目	:Char(30)
        OnTranAccount = False
        Dim sSQL As String
        sSQL = "SELECT kmbh"
        sSQL += ",kmmc"
        sSQL += ",kmsx"
        ' A balance direction of '1' maps to 1 and anything else maps to -1.
        sSQL += ",case when yefx = '1' then 1 else -1 end"
        ' Counts the non-empty auxiliary columns. For example kmhs1 and kmhs3 set with the rest
        ' empty gives 2. The eight columns after it turn empty values into Null.
        sSQL += ",case when kmhs1='' then 0 else 1 end " & _
          "+case when kmhs2='' then 0 else 1 end " & _
          "+case when kmhs3='' then 0 else 1 end " & _
          "+case when kmhs4='' then 0 else 1 end " & _
          "+case when kmhs5='' then 0 else 1 end " & _
          "+case when kmhs6='' then 0 else 1 end " & _
          "+case when kmhs7='' then 0 else 1 end " & _
          "+case when kmhs8='' then 0 else 1 end "
        sSQL += ",case when kmhs1='' then Null else kmhs1 end "
        sSQL += ",case when kmhs2='' then Null else kmhs2 end "
        sSQL += ",case when kmhs3='' then Null else kmhs3 end "
        sSQL += ",case when kmhs4='' then Null else kmhs4 end "
        sSQL += ",case when kmhs5='' then Null else kmhs5 end "
        sSQL += ",case when kmhs6='' then Null else kmhs6 end "
        sSQL += ",case when kmhs7='' then Null else kmhs7 end "
        sSQL += ",case when kmhs8='' then Null else kmhs8 end "
        sSQL += " FROM zwkmzd"
        sSQL += " Order By 1"
        '     '开始导入
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True

    End Function

    ''' <summary>
    ''' Builds opening balances for BegPeriod by backing that period's movement out of its closing
    ''' balance. For example dqye 500, jffs 200, dffs 50 and direction 1 give 500 - 150 = 350; any
    ''' other direction gives 650. Quantities are figured the same way, with a missing quantity row
    ''' counted as 0.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String
        Dim i As Integer
        Dim iQj As Integer
        OnTranGLBal = False

        ' When this check is true, no balance file is written here; the progress step is still
        ' advanced and True is returned.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = False Then
            ' First part: one row per auxiliary combination, only for accounts with at least one
            ' auxiliary column set. Unused auxiliary columns become Null, and blank values on used
            ' ones become a fixed placeholder.
            sSQL = "select a.kmbh"

            For i = 1 To 8
                sSQL &= _
                    ",case when k.kmhs" & i & "=''" & "then Null" & " else" & " case when a.km" & i & "=''" & " then '" & "无" & "' else a.km" & i & " end end"
            Next i

            sSQL &= " ,a.dqye-(a.jffs-a.dffs) * (case when k.yefx = '1' then 1 else -1 end)" & _
                " ,isnull(q.sldqye,0)-(isnull(q.sljffs,0)-isnull(q.sldffs,0)) * (case when k.yefx = '1' then 1 else -1 end)" & _
            " FROM zwkmzd k" & _
                " ,zwkmje a" & _
                " ,zwkmsl q" & _
            " where a.kjnd='" & CStr(CurYear) & "'" & _
                      " and a.kjqj='" & BegPeriod.ToString("00") & "'" & _
            " and a.kmbh=k.kmbh" & _
                " and a.kjnd*=q.kjnd" & _
                    " and a.kjqj*=q.kjqj" & _
                        " and a.kmbh*=q.kmbh" & _
                            " and a.km1*=q.km1" & _
                                " and a.km2*=q.km2" & _
                                    " and a.km3*=q.km3" & _
                                        " and a.km4*=q.km4" & _
                                            " and a.km5*=q.km5" & _
                                                " and a.km6*=q.km6" & _
                                                    " and a.km7*=q.km7" & _
                                                        " and a.km8*=q.km8" & _
                                                            " and (k.kmhs1<>''or k.kmhs2<>''or k.kmhs3<>''or k.kmhs4<>''or k.kmhs5<>''or k.kmhs6<>''or k.kmhs7<>''or k.kmhs8<>'')" & _
            " Union All " & _
            " select a.kmbh"

            For iQj = 1 To 8
                sSQL &= " ,''"
            Next iQj

            sSQL &= " ,sum(a.dqye-(a.jffs-a.dffs) * (case when k.yefx = '1' then 1 else -1 end))" & _
                " ,sum(isnull(q.sldqye,0)-(isnull(q.sljffs,0)-isnull(q.sldffs,0)) * (case when k.yefx = '1' then 1 else -1 end))" & _
                " FROM zwkmzd k" & _
                    " ,zwkmje a" & _
                        " ,zwkmsl q" & _
                " where a.kjnd='" & CStr(CurYear) & "'" & _
                " and a.kjqj='" & BegPeriod.ToString("00") & "'" & _
                " and a.kmbh=k.kmbh" & _
                    " and a.kjnd*=q.kjnd" & _
                        " and a.kjqj*=q.kjqj" & _
                            " and a.kmbh*=q.kmbh" & _
                                " and a.km1*=q.km1" & _
                                " and a.km2*=q.km2" & _
                                " and a.km3*=q.km3" & _
                                    " and a.km4*=q.km4" & _
                                        " and a.km5*=q.km5" & _
                                            " and a.km6*=q.km6" & _
                                                " and a.km7*=q.km7" & _
                                                    " and a.km8*=q.km8" & _
                " group by a.kmbh" & _
                " ORDER BY 1"

            '     '开始导入 --由于表结构不一样所所以要重新组织一下数据。
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            '用自制描述科目余额表
            pAvi.xAddStep()
        End If
        Return True
    End Function

    ''' <summary>
    ''' Exports every voucher line for the export year whose period lies between BegPeriod and
    ''' EndPeriod. Zero-padded text makes the string range work, for example '01' to '12'.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String
        Dim i As Integer

        OnTranGLVoucher = False
        '2. 会计凭证
        sSQL = "SELECT NULL"
        ' The voucher date is stored as YYYYMMDD. For example "20080315" becomes "2008-03-15".
        sSQL += ",substr(m.pzrq,1,4)+'-'+substr(m.pzrq,5,2)+'-'+substr(m.pzrq,7,2)"
        sSQL += ",m.kjqj"
        sSQL += ",t.lxmc"
        sSQL += ",m.pzbh"
        sSQL += ",m.fjzs"
        sSQL += ",b.kmbh"
        ' Auxiliary columns are mapped the same way as in the balance export: Null when unused on
        ' the account, a placeholder when used but blank.
        For i = 1 To 8
            sSQL &=
                ",case when k.kmhs" & i & "=''" & "then Null" & " else" & " case when b.km" & i & "=''" & " then '" & "无" & "' else b.km" & i & " end end"
        Next i
        sSQL += ",b.zy"
        sSQL += ",jje"
        sSQL += ",dje"
        sSQL += ",jsl"
        sSQL += ",dsl"
        sSQL += ",m.Zdr"
        sSQL += ",b.flbh"
        sSQL += " FROM zwpzb m"
        sSQL += " ,zwpzfl b"
        sSQL += " ,zwpzlx t"
        sSQL += " ,zwkmzd k"
        sSQL += " where m.pznm =b.pznm"
        sSQL += " and m.lxbh =t.lxbh"
        sSQL += " and b.kmbh =k.kmbh"
        sSQL += " and m.kjnd ='" & CurYear & "'"
        sSQL += " and m.kjqj between '" + BegPeriod.ToString("00") + "' and '" + EndPeriod.ToString("00") + "'"
        ' Sorts by period, voucher type name, voucher number and then line number, which is column
        ' 22 (b.flbh).
        sSQL += " order by 3,4,5,22"


        '     '开始导入 --由于表结构不一样所所以要重新组织一下数据。
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True

    End Function
    ''' <summary>
    ''' Reads one module setting from cm_xtcs on the current account set's connection. It returns ""
    ''' when no row matches.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        OnGetOption = ""
        Dim vTbl As DataTable
        Dim sSQL As String
        sSQL = "select val from cm_xtcs "
        sSQL &= " where mkdm='ZWGL'" & " and csmc ='" & Replace(sKey, "'", "''") & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTbl = mFormInfo.MyP8Client.GetDataTable
        If vTbl.Rows.Count > 0 Then
            OnGetOption = xFormat(vTbl.Rows(0)(0))
        End If
    End Function

End Class
