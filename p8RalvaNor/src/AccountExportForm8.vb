' Exports one account set's financial data from an ODBC data source into export files, on a form
' built on frmP8Form. OnLoadTree lists the account sets read from table bc2 as tree nodes.
' Selecting a node stores its row in vAcct, builds m_sConn and reloads the years and periods.
' OnTranProc walks the checked leaf nodes through GetNode and iniTranPar; each one points the
' shared client at that set and calls the base batch routine. OnMyTranProc writes the define file
' and runs the selected exports in a fixed order, and all of these steps share the form fields
' vAcct, m_sConn, CurYear, BegPeriod, EndPeriod and pAvi.
Imports System.Runtime.InteropServices
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.clsF8Help
Imports p8Form
Imports CommLib
Imports CommLib.DBExpand

Public Class AccountExportForm8
    Inherits p8Form.frmP8Form

    '********************定义模块内变量*********************************************
    '模块名称
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the account set being shown or exported: column 0 is the set number used in every
    ''' WHERE clause, column 1 the name, and column 2 the database name taken from the server box.
    ''' OnLoadTreeItem and iniTranPar set it.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc. Every export step checks xStoped and advances it with
    ''' xAddStep, so OnTranProc must run before those steps.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These start from the shared year and period values. OnLoadPeriod overwrites BegPeriod and
    ''' EndPeriod with 1 and 12, and OnMyTranProc reloads all three from the shared values before
    ''' exporting.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Replaced with mFormInfo.eDataBaseType each time OnLoadTree runs.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_ODBC_Dns
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Only ever assigned 0 in this class, in OnTranProjectType. It is passed as the last argument
    ''' of the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    '********************定义模块内常量*********************************************

    '********************定义自定义变量*********************************************
    Private m_sConn As String
    ''' <summary>
    ''' mDBName and m_AcctID copy columns 2 and 0 of vAcct whenever a set is selected or exported,
    ''' and mDBName goes into the connection string.
    ''' </summary>
    Private mDBName As String = ""
    Private m_AcctID As String = ""

    '********************定义自定义常量*********************************************

    '*******************定义公用函数***********************************************

    '--------------------------------------------------------------------------------\
    'Routine Name： OnP8Start
    '
    'Function 参数说明
    '   iCurYear     -- 当前年度
    '   iBegPeriod   -- 起始期间
    '   iEndPeriod   -- 截止期间
    '
    'Purpose      : 初始化窗体控件,代码置于show()方法前
    '
    '-> 基本事项：1、包括窗体调用的可选参数：iCurYear，iBegPeriod，iEndPeriod等
    '             2、信息集中于mForm中，可以演变
    '
    '\--------------------------------------------------------------------------------
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called once with Nothing, then again with the filled mFormInfo after
        ' the export type and database type lists are set.
        MyBase.OnP8Start(Nothing)

        '导出格式为哈哈格式
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        ' Only the financial export type is offered, and it is the one OnMyTranProc checks for
        ' before it runs its per-file steps.
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        ''对应数据库类型
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_ODBC_Dns}


        '调用UI基类中初始化方法

        MyBase.OnP8Start(mFormInfo)


    End Sub
    '-------------------------------------------------------------------------------\
    'Routine  : OnP8Search
    '
    'Outputs  : None
    '
    'Create Date  : 2006-5-26
    '
    '-------------------------------------------------------------------------------/
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' No search rows are supplied; account sets reach the tree through OnLoadTree instead.
        Return New System.Collections.ArrayList

    End Function
    '--------------------------------------------------------------------------------\
    'Routine Name： OnAutoSearch
    '
    'Returns        True    -
    '               False   -
    'Function Param
    '       ByVal StartPara As String   -
    '
    '\--------------------------------------------------------------------------------
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrHand

        ' Automatic search is not supported here, so callers get False.
        Return False

        Exit Function
ErrHand:


    End Function

    '*******************定义自定义函数*********************************************
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrHand
        Dim mAcctData As DataTable
        Dim mAcct As New DataTable
        ' mAcctData keeps the first empty table, which has no columns, even after mAcct is
        ' replaced by the query result. The failure paths return it.
        mAcctData = mAcct

        ' The server box text is passed as both the database and the server argument, and the same
        ' text becomes each row's DBName below.
        Dim sConn As String = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, cobServer.Text, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Dim sSql As String = "select fc2hh,fc2bhhm from bc2 order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mAcct = mFormInfo.MyP8Client.GetDataTable

        Dim mAcctData2 As New DataTable
        mAcctData2.TableName = "AcctData"

        mAcctData2.Columns.Add("ZtBh")
        mAcctData2.Columns.Add("ZtName")
        mAcctData2.Columns.Add("DBName")

        If IsNothing(mAcct) OrElse mAcct.Rows.Count = 0 Then
            MsgBox("帐套信息丢失!", MsgBoxStyle.Information)
            Return mAcctData
        End If

        For I As Integer = 0 To mAcct.Rows.Count - 1
            ' Rows whose set number formats to an empty string are skipped, so the tree lists only
            ' numbered sets.
            If xFormat(mAcct.Rows(I)(0)) <> "" Then
                Dim vDr As DataRow
                vDr = mAcctData2.NewRow
                vDr("ZtBh") = xFormat(mAcct.Rows(I)(0))
                vDr("ZtName") = xFormat(mAcct.Rows(I)(1))
                vDr("DBName") = cobServer.Text
                mAcctData2.Rows.Add(vDr)
            End If
        Next
        Return mAcctData2
        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        Return mAcctData
    End Function

    ''' <summary>
    ''' Delegates to OnLoadAcct. If an error reaches this handler, a message is shown and the
    ''' function returns Nothing.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrHand
        Return OnLoadAcct()

        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)

    End Function

    '-------------------------------------------------------------------------------\
    'Routine  : OnLoadYear
    '
    'Inputs   : 
    '    iStartYear -- 起始年度
    '    iEndYear   -- 截止年度
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Create Date  : 2006-4-26
    '
    '-------------------------------------------------------------------------------/
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim mResult As Boolean
        Dim mEndYear As Integer
        Dim mStartYear As Integer
        ' Clears the base year list first. If the query below returns no rows, both years stay 0
        ' and the base is filled with 0 to 0.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo ErrHand

        mResult = False

        Dim sSql As String
        Dim mData As DataTable

        ' Distinct posting years of the selected set's vouchers, in ascending order, so the first
        ' row is the earliest year and the last row the latest. For example, rows 2008, 2009 and
        ' 2010 give the range 2008 to 2010.
        sSql = "select distinct year(fbb011jzr) "
        sSql = sSql & " from sbb011 "
        sSql = sSql & " where fbb011hh=" & vAcct(0)
        sSql = sSql & ""

        sSql = sSql & " order by 1"

        ' m_sConn must already point at the selected set; OnLoadTreeItem sets it before calling
        ' this.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        mData = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(mData) OrElse mData.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        Else
            mStartYear = mData.Rows(0)(0)
            mEndYear = mData.Rows(mData.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(mStartYear, mEndYear)  '为控件cobCurYear加载年度信息

        ' mResult is never set to True, so the caller gets False even when the years load.
        Return mResult

        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        Return mResult
    End Function


    '-------------------------------------------------------------------------------\
    'Routine  : OnLoadPeriod
    '
    'Inputs   : 
    '   arrPeriod -- 期间
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Create Date  : 2006-4-26
    '
    '-------------------------------------------------------------------------------/
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim mResult As Boolean

        On Error GoTo ErrHand

        MyBase.OnLoadPeriod(Nothing)

        mResult = False


        Dim vCurYear As Integer
        Dim vPeriod As New ArrayList

        vCurYear = mFormInfo.iBegYear
        ' Periods are always the twelve months, whatever the year. This also overwrites the form's
        ' BegPeriod and EndPeriod fields.
        BegPeriod = 1
        EndPeriod = 12
        For X As Integer = BegPeriod To EndPeriod
            vPeriod.Add(X)
        Next

        MyBase.OnLoadPeriod(vPeriod)
        Return mResult

        Exit Function
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        Return mResult
    End Function


    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrHand

        MyBase.OnLoadTree(Nothing)
        ' m_DataBaseType is refreshed from mFormInfo on every tree load.
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim dt As DataTable = Nothing
        ' m_eLoadType chooses between the single-set and multiple-set loaders, which both return
        ' the OnLoadAcct table here.
        If m_eLoadType = eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If

        ' If m_eLoadType is neither Acct nor AcctMore, dt stays Nothing. The loop then
        ' raises an error, which ErrHand reports. Each node shows the set name, and its Tag
        ' holds the whole row.
        For I As Integer = 0 To dt.Rows.Count - 1
            With Me.TVItems.Nodes.Add(dt.Rows(I)(1))
                .Tag = dt.Rows(I)
            End With
        Next
        TVItems.ExpandAll()


        ' After the tree is filled and expanded, the tree is passed to OnSelectFristAcct.
        Call OnSelectFristAcct(TVItems)

        Exit Sub
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)

    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim mPath As String = ""
        ' A Nothing node is ignored. Only nodes tagged with a DataRow, as OnLoadTree creates them,
        ' change the current set.
        If e Is Nothing Then Exit Sub

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            m_AcctID = vAcct(0)
            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            ' bolConWithServer chooses the connection form: either the server box alone, or the
            ' IP, instance and port fields. Both forms use the set's DBName and the same user and
            ' password.
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years and periods are reloaded only after m_sConn and vAcct are set, because
            ' OnLoadYear queries with both.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        End If
    End Sub

    '-------------------------------------------------------------------------------\
    'Routine Name  : GetNode()
    '
    'Function Param
    '       ByVal e As Object
    '
    'Return        :
    '       Boolean
    '
    '-------------------------------------------------------------------------------/

    Private Function GetNode(ByVal e As Object) As Boolean

        ' e is late bound, so the same routine takes the TreeView at the top and each TreeNode
        ' below it. A checked leaf tagged with a DataRow is exported; any other node is searched
        ' through its children. A checked parent therefore does not export itself, and an
        ' unchecked leaf ends its branch.
        For Each ele As TreeNode In e.Nodes
            If ele.Checked AndAlso ele.Nodes.Count = 0 AndAlso ele.Tag.GetType Is GetType(DataRow) Then
                ' Only a match at this level sets the result. The results of the recursive calls
                ' are discarded, so the return value does not show whether deeper sets were found.
                GetNode = True

                iniTranPar(ele)
            Else
                GetNode(ele)
            End If
        Next
    End Function

    '-------------------------------------------------------------------------------\
    'Routine Name  : iniTranPar()
    '
    '-------------------------------------------------------------------------------/
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' Makes the node's set current for the export queries, which read vAcct(0), before the
        ' base batch runs.
        vAcct = e.Tag

        m_AcctID = vAcct(0)
        mDBName = vAcct(2)

        ' The company name is the trimmed text after the first '|' when there is one, so 'A | B'
        ' gives 'B'. Text without '|' is used whole.
        If InStr(e.Text, "|") > 0 Then sCompanyName = Trim(CStr(Split(e.Text, "|")(1))) Else sCompanyName = Trim(e.Text)
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The batch call comes last so that it sees the connection and fields set for this node.
        MyBase.OnTranBatch()

    End Function

    '--------------------------------------------------------------------------------\
    'Routine Name： OnTranProc
    '
    'Returns        True    -
    '               False   -
    '
    '\--------------------------------------------------------------------------------
    Public Overrides Function OnTranProc() As Boolean
        ' Input checks must pass before anything is created; otherwise the function returns False
        ' and no progress bar is made.
        If OnCheckInput() = False Then Exit Function

        ' The progress object is shared through both mFormInfo.TranPgr and pAvi, and its step
        ' count comes from clsProStep.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mStep.OnGetSetp)

        ' GetNode exports each checked set in the tree in turn, and then OnTranBatchOK is called
        ' once for the whole run.
        GetNode(Me.TVItems)

        OnTranBatchOK()


    End Function


    '-------------------------------------------------------------------------------\
    'Routine  : OnMyTranProc
    '
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Create Date  : 2006-5-26
    '
    '-------------------------------------------------------------------------------/
    Public Overrides Function OnMyTranProc() As Boolean

        Dim mResult As Boolean
        mResult = False

        '--2007-09-24 从客户端获取开始年、月、截止年、月
        '以年度为单位进行导出
        CurYear = iCurYear
        ' Values are read again from the shared fields here, which undoes the 1 and 12 set by
        ' OnLoadPeriod. sExportPath and iExportInfo are also refreshed for this run.
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        mResult = False

        pAvi.xSetTipText("正在创建主文件...")

        '创建主文件
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, (EndPeriod - BegPeriod + 1), CurYear, BegPeriod, EndPeriod, "", 0, 0, "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' The export order matters. OnTranProjectType resets iMaxProjectCount to 0, and the
        ' account, balance and voucher exports pass that value on. A failed or stopped step
        ' skips the later ones and OnExportOK, and the function returns False.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then

            ' Each step runs only if CheckExportFile reports its file type as selected. An
            ' unselected type is skipped without stopping the chain.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function      'OK
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function    'OK
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function    'OK
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function     'OK
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function    'OK
        End If

        ' OnExportOK is reached only when every selected step has succeeded.
        mExportClass.OnExportOK()
        mResult = True

        Return mResult

    End Function


    '-------------------------------------------------------------------------------\
    'Routine     : OnTranPeriod
    '
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Purpose  : 获取期间数据
    '
    '-------------------------------------------------------------------------------/
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        ' Always writes twelve monthly periods for CurYear, whatever BegPeriod and EndPeriod hold.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If

        ' The stop request is checked after the write succeeds, so a stopped run returns False
        ' without advancing the progress bar.
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function


    '-------------------------------------------------------------------------------\
    'Routine     : OnTranProjectType
    '
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Purpose  : 获取核算项目类别
    '
    '-------------------------------------------------------------------------------/
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False

        ' Resets the value that the later account, balance and voucher exports receive.
        iMaxProjectCount = 0

        ' An empty SQL string and 1 are passed, so xExport_ToFile decides what is written for this
        ' file type.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False, 1) = False Then
            Return False
        End If

        If pAvi.xStoped Then Return False
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    '-------------------------------------------------------------------------------\
    'Routine     : OnTranProject
    '
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Purpose  : 获取核算项目
    '
    'Create Date  : 2006-11-28
    '
    '-------------------------------------------------------------------------------/
    Private Function OnTranProject() As Boolean

        Dim sSql As String = ""

        OnTranProject = False

        ' Same call pattern as the project type export: an empty SQL string and 1.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, 1) = False Then
            Return False
        End If


        If pAvi.xStoped Then Return False
        pAvi.xAddStep()
        OnTranProject = True

    End Function
    '-------------------------------------------------------------------------------\
    'Routine     : OnTranAccount
    '
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Purpose  : 获取科目信息
    '
    '-------------------------------------------------------------------------------/
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""

        OnTranAccount = False


        ' Columns are the account code, the name, the first character of the code, the balance
        ' direction and 0 for no segments. The direction is 1 when fa2yef is 1 and -1 otherwise,
        ' and a code such as 1001 gives the class 1.
        sSql = "select fa2kmh"
        sSql += ",fa2kmmc"
        sSql += ",substr(fa2kmh,1,1)"
        sSql += ",case when fa2yef=1 then 1 else -1 end "
        sSql += ",0" '--是否有片段 没有为0，有为1
        sSql += " from ba2 "
        sSql += " where fa2hh= " & vAcct(0)


        sSql += " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
            Return False
        End If

        If pAvi.xStoped Then Return False
        pAvi.xAddStep()
        OnTranAccount = True

    End Function
    '-------------------------------------------------------------------------------\
    'Routine     : OnTranGLBal
    '
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Purpose  : 获取科目余额
    '
    '-------------------------------------------------------------------------------/
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""

        OnTranGLBal = False

        '--- 2009-07-04
        If OnIsZZGLBal(mFormInfo) Then
            sSql = ""
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, 1) = False Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function
        Else
            sSql = "select distinct sa.fa4kmh"
            ' The balance depends on fa4yef: 1 takes fa4jrjye, 0 adds fa4jrjye and fa4jrdye, and
            ' any other value takes fa4jrdye. For example, fa4yef 1 with 500 and 0 gives 500.
            sSql += ",(case when sa.fa4yef=1 then sa.fa4jrjye when sa.fa4yef=0 then fa4jrjye+fa4jrdye  else sa.fa4jrdye end)"

            sSql += ",0"

            sSql += " from sa4 sa"
            sSql += " where sa.fa4hh=" & vAcct(0)
            ' Only accounts with a nonzero debit or a nonzero credit balance are kept.
            sSql += " and (sa.fa4jrdye<>0 or fa4jrjye<>0)"

            '年初
            sSql += " and year(fa4qcrq)='" & CurYear & "'"
            sSql += " and month(fa4qcrq)='01'"
            sSql += " and day(fa4qcrq)='01'"
            sSql += " and   fa4by3='*'" '辅助项目处理标识

            sSql += " order by 1"


            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            End If

            If pAvi.xStoped Then Exit Function
        End If

        ' Both branches reach this only after success with no stop, so the step is counted once.
        pAvi.xAddStep()
        OnTranGLBal = True
    End Function
    '-------------------------------------------------------------------------------\
    'Routine     : OnTranGLVoucher
    '
    'Outputs  : None
    '
    'Returns  : True or False
    '
    'Purpose  : 获取记账凭证
    '
    '-------------------------------------------------------------------------------/
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False


        ' Column 7 cuts fbb011zh from character 14, dropping the first 13 and the last 8
        ' characters, so a 30-character value gives 9 characters. The debit and credit columns
        ' take fbb011fse when fbb011jdf is '1' or '2', and 0 otherwise.
        sSql = "select '' "
        sSql += ",fbb011jzr"
        sSql += ",month(fbb011jzr)"
        sSql += ",''"
        sSql += ",fbb011pzh"
        sSql += ",0" '制证标志（0 未制证，1 已制证）
        sSql += ",substr(sbb.fbb011zh,14,length(sbb.fbb011zh)-21)"
        sSql += ",fbb011jybz"
        sSql += ",(case when fbb011jdf='1' then fbb011fse else 0 end)"
        sSql += ",(case when fbb011jdf='2' then fbb011fse else 0 end)"
        sSql += ",0" '附件张数
        sSql += ",0" '合计附件张数
        sSql += ",fbb011jzy"

        sSql += " from sbb011 sbb"

        ' Rows are limited to the selected set and to months BegPeriod through EndPeriod of
        ' CurYear, so periods 3 to 5 take March to May.
        sSql += " where year(fbb011jzr)=" & CurYear

        sSql += " and fbb011hh=" & vAcct(0)

        sSql += " and month(fbb011jzr) between " & BegPeriod & " and " & EndPeriod

        ' Ordered by posting date, month, the blank column and voucher number, so the lines of one
        ' voucher stay together within a date.
        sSql += " order by 2,3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
            Exit Function
        End If


        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in the shared list of selected file
        ' types. OnMyTranProc uses it to skip unselected exports.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


End Class
