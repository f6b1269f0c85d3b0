' Reads an Access accounting data file, lists the account sets it holds, and exports the financial
' data of the checked sets through the shared export class. OnP8Start limits the form to local
' .mdb files and to financial export. OnP8Search or OnAutoSearch locate the file, and OnLoadTree
' fills the tree from OnLoadDataFile. Selecting a node builds the connection and loads years, then
' periods. OnTranProc walks checked nodes through GetNode and iniTranPar, and OnMyTranProc runs
' the export steps in a fixed order. The steps share ID, m_sConn, CurYear, BegPeriod, EndPeriod,
' iMaxProjectCount and pAvi.
Option Strict Off
Option Explicit On

Imports SysProg
Imports p8Form
Imports CommLib
Imports CommLib.DBExpand

Partial Public Class frmNKAcc
    Inherits frmP8Form
#Region "全局变量定义"
    ''***********变量定义开始
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Holds the path last passed to OnLoadTree.
    ''' </summary>
    Dim m_sFile As String = "" '选中帐套DataBase属性
    ''' <summary>
    ''' Row from the AcctData table attached to a tree node: column 0 is ZtBh (the set code) and
    ''' column 2 is Database (the file path).
    ''' </summary>
    Dim vAcct As DataRow '选中帐套对象
    ''' <summary>
    ''' Created in OnTranProc before any export step runs. Every OnTran* step advances it with
    ''' xAddStep and stops early when xStoped is set.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer '期间数
    Dim lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the global selection and are re-read at the
    ''' start of OnMyTranProc. OnLoadPeriod also overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and later passed to the account, balance and voucher
    ''' exports. It also sets how many NULL project columns the balance query pads in.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Dim vItem As DataTable
    Dim sItemValue As String
#End Region
    ''' <summary>
    ''' Built in OnLoadTreeItem or iniTranPar from the selected row; OnLoadYear and OnLoadPeriod
    ''' query through it.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate, EndDate As String '全年起始日期
    Dim mDBName As String = ""
    ''' <summary>
    ''' Account-set code from column 0. Every query doubles its single quotes before splicing it
    ''' into SQL text.
    ''' </summary>
    Dim ID As String
    Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is first called with Nothing, then again once mFormInfo has been set up for
        ' local Access files with financial export only.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "脑库数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Dim vAdd As New Hashtable
        Dim vList As New ArrayList, sPara As String = ""
        ' Reads the DBQ value of the user ODBC data source "grl"; for an Access ODBC source that
        ' value is the database file path.
        sPara = CType(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\grl", "DBQ", ""), String)
        ' An empty value adds nothing, so the caller gets an empty list.
        If sPara <> "" Then
            mFormInfo.mAcctFile = sPara
            sName = "脑库财务管理软件"
            vAdd.Add("sName", sName)
            vAdd.Add("sPara", sPara)
            vList.Add(vAdd)
        End If
        Return vList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False
        ' Returns True only when the start parameter names an existing file; any error jumps to L0
        ' with the result still False.
        If StartPara = "" Then Return False
        Dim sPara As String
        sPara = StartPara
        If IO.File.Exists(sPara) = True Then
            mFormInfo.mAcctFile = sPara
            cobServer.Text = sPara
            OnAutoSearch = True
        End If
L0:
    End Function

    ''' <summary>
    ''' Queries zt_gs and copies each row into an AcctData table whose column order the callers
    ''' depend on. OnLoadTree reads column 5 and the tree-item handlers read columns 0 and 2.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vTT As New DataTable
        With vTT
            Dim vTmp As New DataTable
            Dim connStr As String
            Dim sSql As String
            connStr = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            sSql = "select code,name1,gs_name "
            sSql = sSql & " from zt_gs"
            sSql = sSql & " order by code,gs_name,name1"

            mFormInfo.MyP8Client.ConnectionString = connStr
            mFormInfo.MyP8Client.CommandText = sSql
            vTmp = mFormInfo.MyP8Client.GetDataTable
            Dim vDta As New DataTable
            '构建结构
            vDta.TableName = "AcctData"
            vDta.Columns.Add("ZtBh")
            vDta.Columns.Add("ZtName")
            vDta.Columns.Add("Database")
            vDta.Columns.Add("ServerName")
            vDta.Columns.Add("DBType")
            ' Typed as the enum so the stored value keeps its database-type type.
            vDta.Columns("DBType").DataType = GetType(eDataBaseType)
            vDta.Columns.Add("DispName")
            ' On no data this returns vTT, a fresh table with no columns or rows, so OnLoadTree
            ' adds no nodes.
            If IsNothing(vTmp) = True OrElse vTmp.Rows.Count = 0 Then
                MsgBox("无脑酷财务软件帐套信息!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "")
                Return vTT
            End If

            For i As Integer = 0 To vTmp.Rows.Count - 1
                ' Rows whose code is empty are skipped.
                If clsComm.xFormat(vTmp.Rows(i)(0), clsComm.iDataFormat.iString) <> "" Then
                    Dim vr As DataRow = vDta.NewRow
                    vr("ZtBh") = clsComm.xFormat(vTmp.Rows(i)(0), clsComm.iDataFormat.iString)
                    vr("ZtName") = clsComm.xFormat(vTmp.Rows(i)(1), clsComm.iDataFormat.iString)
                    vr("Database") = sFile
                    vr("ServerName") = cobServer.Text
                    ' m_DataBaseType was copied from mFormInfo in OnLoadTree before this call.
                    vr("DBType") = m_DataBaseType
                    ' Code and company joined by "|", e.g. "001" and "Main" give "001|Main".
                    ' iniTranPar splits on that bar to get the company name.
                    vr("DispName") = clsComm.xFormat(vTmp.Rows(i)(0), clsComm.iDataFormat.iString) & "|" & clsComm.xFormat(vTmp.Rows(i)(2), clsComm.iDataFormat.iString)
                    vDta.Rows.Add(vr)
                End If
            Next
            vTT = vDta
        End With
        Return vTT
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Called with 0, 0 first to reset the base year list before the real range is known.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim tmpData As New DataTable
        Dim sSql As String = ""
        sSql = ""
        ' pz_code starts with a four-digit year followed by a two-digit period, so left(...,4)
        ' yields the years.
        sSql = "select distinct left(pz_code,4) from times "
        sSql = sSql & " where zt_code='" + Replace(ID, "'", "''") + "'"
        sSql = sSql & " order by 1"
        With mFormInfo
            .MyP8Client.ConnectionString = m_sConn
            .MyP8Client.CommandText = sSql
            tmpData = .MyP8Client.GetDataTable
        End With
        If IsNothing(tmpData) = True OrElse tmpData.Rows.Count = 0 Then MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "") : Exit Function
        ' The rows are sorted ascending, so the first and last rows give the start and end year.
        ' The text values convert to Integer because Option Strict is off.
        Dim iStartYear_1, iEndYear_1 As Integer : With tmpData : iStartYear_1 = .Rows(0)(0) : iEndYear_1 = .Rows(.Rows.Count - 1)(0) : End With
        MyBase.OnLoadYear(iStartYear_1, iEndYear_1)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0

        ' Resets the base period list before filling it.
        MyBase.OnLoadPeriod(Nothing)
        Dim sSql As String, tmpData As DataTable = Nothing
        Dim aStr As New ArrayList
        ' Periods are listed only for the starting year held in mFormInfo.iBegYear.
        CurYear = mFormInfo.iBegYear
        ' right(pz_code,2) is the period part, e.g. "03" for period 3.
        sSql = "select distinct right(pz_code,2) from times "
        sSql = sSql & " where zt_code='" + Replace(ID, "'", "''") + "'"

        sSql = sSql & " and left(pz_code,4)='" & CurYear & "'"
        sSql = sSql & " order by 1"
        With mFormInfo
            .MyP8Client.ConnectionString = m_sConn
            .MyP8Client.CommandText = sSql
            tmpData = .MyP8Client.GetDataTable
        End With
        ' With no periods the method shows a message and returns before the base receives a list.
        If IsNothing(tmpData) = True OrElse tmpData.Rows.Count = 0 Then MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "") : Exit Function
        For i As Integer = 0 To tmpData.Rows.Count - 1
            aStr.Add(tmpData.Rows(i)(0))
        Next
        MyBase.OnLoadPeriod(aStr)

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Clears the tree, adds one top-level node per account set with its data row as Tag, then
    ''' selects the first set.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim tmpData As DataTable = Nothing
        m_sFile = sFile


        tmpData = OnLoadDataFile(sFile)
        For i As Integer = 0 To tmpData.Rows.Count - 1
            ' Column 5 is DispName, so nodes show "code|company".
            Dim Node1 As TreeNode = Me.TVItems.Nodes.Add(tmpData.Rows(i)(5))
            Node1.Tag = tmpData.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only nodes carrying a data row are handled.
        If e.Tag.GetType = GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            ID = vAcct(0)
            txtCustName.Text = e.Text
            ' When connecting with the server, IP, instance and port are left out of the
            ' connection string.
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, , , , txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            ' Years load before periods; OnLoadPeriod takes its year from mFormInfo.iBegYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' 取所有的点
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Function GetNode(ByVal e) As Boolean
        ' Recurses through the tree. Each checked leaf with a data row is exported through
        ' iniTranPar; every other node is searched for checked children. It returns True only if
        ' some node at this level was exported, and OnTranProc ignores the result.
        Dim MNode As TreeNode
        For Each MNode In e.Nodes
            If MNode.Checked = True AndAlso _
            MNode.Nodes.Count = 0 AndAlso MNode.Tag.GetType = GetType(DataRow) Then
                GetNode = True
                iniTranPar(MNode)
            Else
                GetNode(MNode)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Sets the shared account state that the export steps read, so it must run before base
        ' OnTranBatch.
        vAcct = e.Tag
        mDBName = vAcct(2) : ID = vAcct(0)
        If InStr(e.Text, "|") > 0 Then
            ' The text after the bar becomes the company name, e.g. "001|Main" gives "Main"; text
            ' without a bar is used whole.
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, , , , txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' Failed input checks stop the run before any progress window is created.
        If OnCheckInput() = False Then Return False
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProStep As New clsProStep(Me)
        ' The step count comes from clsProStep; each export step advances it once.
        pAvi.xSetProgressStep(vProStep.OnGetSetp)

        ' Exports every checked set in turn, then the base finishes the batch.
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Re-reads the global selection so each account set exports the current year and period
        ' range.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The main file gets the period count EndPeriod - BegPeriod + 1, e.g. periods 1 to 12 give
        ' 12. A failure here ends the run with False.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function

        pAvi.xAddStep()

        ' Each step runs only when its file type was chosen. The first failing step ends the
        ' method with False and skips OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
#Region "枚举库转换"
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False
        ' Writes monthly periods, 12 per year, for CurYear.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False


        ' Reset here so the later account, balance and voucher exports use a project count of 0.
        iMaxProjectCount = 0


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False
        sSql = ""

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, 1) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        ' The unnamed columns are defined by their order: code, name, the first character of code,
        ' 1 when flag4 is '0' else -1, a constant 0, flag3 or blank when flag2 is '1', and flag2.
        sSql = "SELECT code"
        sSql &= ",max(name1)"
        sSql &= ",left(code,1)"
        sSql &= ",iif(max(flag4)='0',1,-1)"
        sSql &= ",0"
        sSql &= ",iif(max(flag2)='1','',max(flag3))"
        sSql &= ",max(flag2)"
        ''''--判断是否明细级
        sSql &= ",(select iif(count(*)>0,0,1) "
        sSql &= " from kj_km"
        sSql &= " where flag3=k.code"
        sSql &= " )"
        sSql &= " FROM kj_km k "
        ' Limited to the current set and to rows whose pz_code starts with CurYear; max() picks
        ' one value per grouped code.
        sSql &= " where zt_code='" & Replace(ID, "'", "''") & "' and left(pz_code,4)='" & CurYear & "'"
        sSql &= " group by code"

        sSql &= " Order By code"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False
        ' In this branch one export runs per period with empty SQL. The append flag is False for
        ' the first period and True for the rest, so later periods add to the same file.
        If OnIsZZGLBal(mFormInfo) = True Then
            For i As Integer = BegPeriod To EndPeriod
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                               mFormInfo.MyP8Client, sSql, pAvi, (i > BegPeriod), 1) = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
        Else

            '其它枚举库：将数据库中的月数据汇总到期初余额表中
            sSql = "select code"
            ' One NULL per project slot keeps the column positions the balance export expects;
            ' with a count of 0 none are added.
            For i As Integer = 1 To iMaxProjectCount
                sSql &= ",NULL"
            Next
            sSql &= ",qcye"
            sSql &= ",0 as fQty"
            sSql &= " FROM kj_km"
            sSql = sSql & " where zt_code='" & Replace(ID, "'", "''") & "'"
            ' Opening balances qcye come from the begin period's row, e.g. period 3 matches
            ' CurYear followed by "03".
            sSql = sSql & " and pz_code = '" & CurYear & Format(BegPeriod, "00") & "'"
            sSql &= " Order By code"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                           mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
        End If
        pAvi.xAddStep()

        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False
        sSql = ""

        ' The columns are mostly unnamed expressions, so their order defines them; adding or
        ' moving one shifts every later column.
        sSql = "SELECT null"
        sSql &= ",lr_time"
        sSql &= ",month(lr_time)"
        sSql &= ",'记账'"
        sSql &= ",code"
        sSql &= ",fj"
        sSql &= ",km_code"
        sSql &= ",summery"
        sSql &= ",jf"
        sSql &= ",df"
        sSql &= ",0"
        sSql &= ",0"
        sSql &= ",pe_code_sh"

        sSql &= " FROM pz"

        ' Vouchers are filtered by the year and month of lr_time, not by pz_code. The month range
        ' is inclusive, e.g. 1 to 3 covers three months.
        sSql = sSql & " Where year(lr_time) = " & CurYear
        sSql = sSql & " And zt_code='" & Replace(ID, "'", "''") & "'"
        sSql &= " And month(lr_time) between " & BegPeriod & " and " & EndPeriod
        sSql &= " order by jl_code"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                                       mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tests whether the given export file type is in the chosen list, after converting the
        ' enum with Val.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps a field in the null substitution for the current database type, defaulting to "0".
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function
#End Region
End Class
