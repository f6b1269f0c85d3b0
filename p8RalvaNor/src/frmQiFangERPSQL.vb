' Reads a SQL Server accounting database and exports its periods, projects, accounts, balances and
' vouchers through the shared export class. OnLoadTree lists candidate databases with one company
' node under each, and selecting a company node loads that company's years and periods. On
' transfer, OnTranProc walks the tree and, for each checked company node, sets the connection and
' calls the base batch routine; the export steps then run in OnMyTranProc. sDBName, m_sConn, mAcct
' and sCompanyName are shared state: whichever node was handled last decides which database the
' later queries read.
Imports p8Form
Imports p8Form.frmP8Form
Imports p8Form.clsForm
Imports System.Windows.Forms
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsExportTran
Imports SysProg.clsSys
Imports CommLib.clsFormExpand
Imports CommLib.ModPub

Public Class frmQiFangERPSQL
    Inherits frmP8Form

    ''' <summary>
    ''' Form settings passed to the base form; its MyP8Client runs every query in this form.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' DataRow of the current company node; column 0 is the account key copied into mAcct.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' The only database name handed to the base table routine in OnTranTableProc.
    ''' </summary>
    Private m_sFile As String
    Private pAvi As CommLib.clsProgress
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Export categories selected by the user; the export steps run only when the financial
    ''' category is among them.
    ''' </summary>
    Private iExportInfo As ArrayList
    Private m_DataBaseType As eDataBaseType
    Private m_sConn As String

    Private iMaxProjectCount As Integer

    Dim sDBName As String
    Dim mAcct As String
    Dim colParent As String
    Dim strCATEGORY As String

    ''' <summary>
    ''' Connection string for the current company's database, rebuilt on every node change.
    ''' </summary>
    Dim dictData As Object

    ''' <summary>
    ''' Copies the selected year, period range and export categories from shared globals before the
    ''' designer builds the controls.
    ''' </summary>
    Public Sub New()

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The base start is called once with Nothing and again with the filled settings, which limit
    ''' this form to financial export from SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Searching is not supported, so nothing is returned.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo Err
        Return Nothing
Err:
    End Function

    ''' <summary>
    ''' Has no body, so it returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
    End Function

    ''' <summary>
    ''' The database list passed in is ignored and replaced by a list holding only m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim arrDBNames As New ArrayList
        arrDBNames.Add(m_sFile)
        MyBase.OnTranTableProc(arrDBNames, v)
    End Sub

    ''' <summary>
    ''' Leaves early with False when the input check fails. The progress bar must exist before the
    ''' tree walk, because each batch reports into pAvi.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim ProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(ProStep.OnGetSetp, 0)

        GetNode(TVItems)
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Recursive walk: a node that is checked, has no children and is tagged with a DataRow is a
    ''' company node and starts a batch. Any other node is descended into; database nodes carry a
    ''' string tag, so their companies are reached this way.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim pNode As TreeNode
        For Each pNode In e.Nodes
            If pNode.Checked AndAlso pNode.Nodes.Count = 0 AndAlso pNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(pNode)
            Else
                GetNode(pNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the shared connection and company fields at this node's database, then runs the base
    ''' batch for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        ' The parent node is the database node, whose tag is the database name.
        sDBName = e.Parent.Tag
        mAcct = vAcct.Item(0)

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Text after a bar is used as the company name; for example "A | B" gives "B", and text
        ' without a bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        OnTranBatch()

    End Function

    ''' <summary>
    ''' Builds one node per database and one child node per company row. Any error just ends
    ''' loading, leaving a partial tree.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err
        TVItems.Nodes.Clear()

        Dim pDt As DataTable
        Dim pDb = OnLoadDB()
        If pDb.Count = 0 Then Exit Sub
        Dim pDtDB As DataTable = pDb.Item(0)
        If pDtDB.Rows.Count = 0 Then Exit Sub

        Dim i, j As Integer

        For i = 0 To pDtDB.Rows.Count - 1
            Dim DbNode As TreeNode = TVItems.Nodes.Add(pDtDB.Rows(i).Item(0))
            ' The database node's tag holds the database name, which is later read back from a
            ' company node's parent.
            DbNode.Tag = pDtDB.Rows(i).Item(0)
            sDBName = pDtDB.Rows(i).Item(0)
            ' The connection is built per database before OnLoadAcct, which reads both sDBName and
            ' m_sConn.
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            pDt = OnLoadAcct()
            ' A database without a company name row gets no children.
            If IsNothing(pDt) OrElse pDt.Rows.Count = 0 Then Continue For

            ' Marks the rows so OnLoadTreeItem can tell company nodes from others.
            pDt.TableName = "AcctData"
            '导入公司帐太选择信息

            For j = 0 To pDt.Rows.Count - 1
                Dim CompanyNode As TreeNode = DbNode.Nodes.Add(pDt.Rows(j).Item(1))
                CompanyNode.Tag = pDt.Rows(j)
            Next

            '导入公司帐太选择信息(end)

            DbNode.Expand()
        Next
        ' Company nodes are one level below the database nodes.
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
Err:
    End Sub

    ''' <summary>
    ''' Runs only for company nodes, recognised by a DataRow tag from the table named in OnLoadTree.
    ''' The connection must be set before OnLoadYear, and OnLoadYear must run before OnLoadPeriod,
    ''' which reuses that connection. Errors are shown in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo Err

        MyBase.OnLoadTreeItem(Nothing)

        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

                ' Any child nodes are cleared, so a company node stays a leaf for GetNode.
                e.Nodes.Clear()

                sDBName = e.Parent.Tag
                mAcct = vAcct.Item(0)

                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If

                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

                mFormInfo.MyP8Client.ConnectionString = m_sConn

                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
Err:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    ''' <summary>
    ''' Connects to master through a local connection string, so the m_sConn field is not changed.
    ''' The return value is set to an empty list first, so an error still gives a list with Count 0.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err
        Dim pArr As New ArrayList
        OnLoadDB = pArr
        Dim m_sConn As String
        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Passes the ZZ_VoucherYear table name to the database search; the caller reads the first
        ' element as a table of database names.
        pArr = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ZZ_VoucherYear", 0)

        If pArr.Count = 0 Then MsgBox("数据库不存在!", vbCritical, "")
        Return pArr
Err:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Returns Nothing when no database is set or no company name row exists, because the return
    ''' value was set while pDt was still Nothing.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim SQL As String = ""
        Dim pDt As DataTable = Nothing

        OnLoadAcct = pDt
        If sDBName = "" Then Exit Function

        ' The same value fills three columns: column 0 becomes the account key and column 1 the
        ' node text.
        SQL = " select fvalue"
        SQL = SQL & ",fvalue"
        SQL = SQL & ",fvalue"
        SQL = SQL & " from t_System"
        SQL = SQL & " where fkey='CompanyName'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQL
        pDt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(pDt) OrElse pDt.Rows.Count = 0 Then Exit Function


        Return pDt
Err:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    ''' <summary>
    ''' Takes the year range from the earliest and latest voucher years; the arguments passed in are
    ''' overwritten. The base is first called with 0, 0, then called again with the range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        Dim SQL As String
        SQL = " select min(fyear),max(fyear)"
        SQL = SQL & " from ZZ_VoucherYear"

        mFormInfo.MyP8Client.CommandText = SQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim pDt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(pDt) OrElse pDt.Rows.Count = 0 Then MsgBox("该帐套无年度信息!", vbCritical, "") : Exit Function

        iStartYear = xFormat(pDt.Rows(0).Item(0), iDataFormat.iInteger, Nothing, 0)
        iEndYear = xFormat(pDt.Rows(0).Item(1), iDataFormat.iInteger, Nothing, 0)

        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    ''' <summary>
    ''' Uses the base form's begin year and lists its distinct voucher periods in ascending order.
    ''' It has no connection of its own and relies on OnLoadYear having set one.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        Dim SQL As String
        Dim i As Integer
        MyBase.OnLoadPeriod(Nothing)

        Dim AryInt As New ArrayList
        CurYear = mFormInfo.iBegYear

        SQL = " select distinct fperiod"
        SQL = SQL & " from ZZ_VoucherYear"
        SQL = SQL & " where fyear=" & CurYear
        SQL = SQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = SQL
        Dim pDt As Object = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(pDt) OrElse pDt.Rows.Count = 0 Then MsgBox("该年度期间信息已经丢失!", vbCritical, "") : Exit Function

        For i = 0 To pDt.Rows.Count - 1
            AryInt.Add(pDt.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(AryInt)
    End Function

    '--期间表
    Private Function OnTranPeriod() As Boolean
        Dim SQL As String = ""
        OnTranPeriod = False
        SQL = ""

        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function

    '--项目大类
    Private Function OnTranProjectType() As Boolean
        Dim SQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        SQL = ""

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SQL, _
                                           pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True

    End Function

    '--项目表
    Private Function OnTranProject() As Boolean
        Dim SQL As String = ""
        OnTranProject = False
        SQL = ""
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, SQL, _
                                           pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True


    End Function

    '--科目表
    Private Function OnTranAccount() As Boolean
        Dim SQL As String = ""
        OnTranAccount = False

        SQL = " select ta.fnumber"
        SQL = SQL & " ,ta.fname"
        SQL = SQL & " ,left(ta.fnumber,1)"
        SQL = SQL & " ,-ta.fdc"
        SQL = SQL & " ,0"
        SQL = SQL & " from t_Account ta"
        SQL = SQL & " where ta.fid<>0"
        SQL = SQL & " and ta.FID in "
        SQL = SQL & " (select distinct FAccountid from ZZ_VoucherYearEntry"
        SQL = SQL & " union"
        SQL = SQL & " select distinct FAccountid from ZZ_BalanceYear)"
        SQL = SQL & " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, SQL, _
                                           pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True

    End Function

    '--科目余额表
    Private Function OnTranGLBal() As Boolean
        Dim i As Integer
        Dim SQL As String = ""
        OnTranGLBal = False
        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                SQL = " select ta.FNumber"
                SQL = SQL & " ," & i
                SQL = SQL & " ,zby.FBeginBalance*(-ta.fdc)"
                SQL = SQL & " ,0"
                SQL = SQL & " ,FDebit"
                SQL = SQL & " ,FCredit"
                SQL = SQL & " ,0"
                SQL = SQL & " ,0"
                SQL = SQL & " from ZZ_BalanceYear zby"
                SQL = SQL & " left join t_Account ta on ta.FID=zby.FAccountID"
                SQL = SQL & " where zby.FCurrencyID=0"
                SQL = SQL & " and zby.FYear=" & CurYear
                SQL = SQL & " and zby.FPeriod=" & i & ""
                SQL = SQL & " order by 1"
                ' The flag is False only for the first period. For periods 3 to 5, period 3 passes
                ' False and periods 4 and 5 pass True.
                If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, _
                                                   pAvi, CBool(i <> BegPeriod), 1, "") Then Exit Function
            Next
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            SQL = " select ta.FNumber"
            SQL = SQL & " ,zby.FBeginBalance*(-ta.fdc)"
            SQL = SQL & " ,0"
            SQL = SQL & " from ZZ_BalanceYear zby"
            SQL = SQL & " left join t_Account ta on ta.FID=zby.FAccountID"
            SQL = SQL & " where zby.FCurrencyID=0"
            SQL = SQL & " and zby.FYear=" & CurYear
            SQL = SQL & " and zby.FPeriod=" & BegPeriod & ""
            SQL = SQL & " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQL, _
                       pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True

    End Function

    '--凭证表
    Private Function OnTranGLVoucher() As Boolean

        Dim SQL As String = ""
        OnTranGLVoucher = False

        SQL = " select ''"
        SQL = SQL & " ,zvy.FDate"
        SQL = SQL & " ,zvy.FPeriod"
        SQL = SQL & " ,zvc.FName"
        SQL = SQL & " ,zvy.FNumber"
        SQL = SQL & " ,zvy.FAttachments"
        SQL = SQL & " ,ta.FNumber"
        SQL = SQL & " ,case when rtrim(isnull(zvye.FExplanation,''))<>'' then zvye.FExplanation else zvy.FReference end"
        SQL = SQL & " ,case when zvye.FDC=1 then zvye.FAmount else 0 end"
        SQL = SQL & " ,case when zvye.FDC=0 then zvye.FAmount else 0 end"
        SQL = SQL & " ,case when zvye.FDC=1 then zvye.FQuantity else 0 end"
        SQL = SQL & " ,case when zvye.FDC=0 then zvye.FQuantity else 0 end"
        SQL = SQL & " ,tu.FName"
        SQL = SQL & " from ZZ_VoucherYearEntry zvye"
        SQL = SQL & " left join ZZ_VoucherYear zvy on zvy.FVoucherID=zvye.FVoucherID"
        SQL = SQL & " left join t_Account ta on ta.FID=zvye.FAccountID"
        SQL = SQL & " left join t_User tu on tu.FUserID=zvy.FCreaterID"
        SQL = SQL & " left join ZZ_VoucherClass zvc on zvc.FCID=zvy.FCID"
        SQL = SQL & " where zvy.FYear=" & CurYear
        SQL = SQL & " and zvy.FPeriod between " & BegPeriod & " and " & EndPeriod
        ' Sorted by period, voucher class name, voucher number, then date.
        SQL = SQL & " order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SQL, _
                                           pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    '执行导出事件
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        '创建定义文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                                              CurYear, BegPeriod, EndPeriod, ".", 0, 0, "", "") Then Exit Function
        '开始处理业务代码
        pAvi.xAddStep()
        ' The order matters because the project type step resets iMaxProjectCount. A failed step
        ' stops the later ones.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
Err:
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the list of selected export file types.
    ''' </summary>
    Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Appends the account key to the trimmed table name and adds the alias if one is given; for
    ''' example "T_A " with key "01" and alias "x" gives "T_A01 x".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName + mAcct

        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName

    End Function


End Class
