' Reads a list of accounts from a chosen Access file and exports each selected account's finance
' data through the shared export class. OnLoadTree reads the account list from the master file. It
' then opens each account's own database in the same folder to read that account's current year,
' month and flag, and adds one tree node per account whose Tag holds the resulting row. The row is
' kept in vAcct, and the export queries read its table prefix (column 0), file path (column 2) and
' start year and month (columns 3 and 4). OnTranProc points the shared client at each checked
' account's file and calls OnTranBatch. OnMyTranProc writes the define file and then runs the
' period, project-type, project, account, balance and voucher exports in that order, stopping at
' the first export that fails.
Imports CommLib

Public Class frmACNet3xAcc
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Every query in this form goes through mFormInfo.MyP8Client, so ConnectionString and
    ''' CommandText are set together right before each GetDataTable or export call.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm '系统界面提供的单位信息
    Private m_sFile As String


    ''' <summary>
    ''' Holds the columns AcctNum, AcctName, AcctFile, QYN, QYY and QYBZ built by OnLoadDataFile.
    ''' OnLoadTreeItem sets it for the node the user picks, and OnTranProc sets it for each checked
    ''' node.
    ''' </summary>
    Private vAcct As DataRow '自动化登录的账套信息
    Private pAvi As clsProgress
    ''' <summary>
    ''' These three start from the global values, and OnMyTranProc copies the globals again at the
    ''' start of each export, so later changes to the globals are picked up.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access

    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Set by OnLoadYear from the selected account's file path.
    ''' </summary>
    Dim m_sConn As String

    '找出某项目是几层工程类别
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Reset to 0 in OnMyTranProc before the project-type export, then passed unchanged to the
    ''' project, account, balance and voucher exports.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        ' The settings declare a local .mdb file, finance export only, and a single Access
        ' database type. The base is called once with Nothing before these fields are filled and
        ' again with them afterwards.
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "会稽山数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub


    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' Shows a message box for any error from OnLoadDataFile; in that case the function returns
    ''' Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0

        Return OnLoadDataFile(sFile)
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' A missing file returns Nothing, and the caller then leaves the tree empty.
        If Dir(sFile) = "" Then Exit Function

        OnLoadDataFile = New DataTable
        OnLoadDataFile.TableName = "ACCTDATA"
        OnLoadDataFile.Columns.Add("AcctNum")
        OnLoadDataFile.Columns.Add("AcctName")
        OnLoadDataFile.Columns.Add("AcctFile")
        OnLoadDataFile.Columns.Add("QYN")
        OnLoadDataFile.Columns.Add("QYY")
        OnLoadDataFile.Columns.Add("QYBZ")

        Dim sConn As String
        Dim sPwd, sSQL, sUid As String
        sUid = ""
        sPwd = ""
        Dim MyP8Client As P8Client = mFormInfo.MyP8Client
        ' Empty text boxes leave the user and password as empty strings for the connection string.
        If txtUID.Text <> "" Then sUid = txtUID.Text
        If txtPWD.Text <> "" Then sPwd = txtPWD.Text
        sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, sFile, "", "", "", sUid, sPwd, "", "", "")
        ' Column 0 is the account number and column 1 its name; this master table gives the list
        ' of accounts.
        sSQL = "SELECT ZTID,ZTMC FROM ZTXX ORDER BY 1"
        MyP8Client.CommandText = sSQL
        MyP8Client.ConnectionString = sConn
        Dim tmpTab As DataTable = MyP8Client.GetDataTable()

        Dim dr As DataRow

        Dim tmpSql As String
        Dim tmpTab2 As DataTable
        Dim tmpFile As String
        Dim i As Integer

        For i = 0 To tmpTab.Rows.Count - 1
            ' The account file sits beside the master file. For example, "C:\data\m.mdb" with
            ' AcctNum "0012" gives "C:\data\" plus "AC12.MDB".
            tmpFile = fn_ParentDir(sFile) & fn_AcctFileName(tmpTab.Rows(i).Item(0))
            sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, tmpFile, "", "", "", sUid, sPwd, "", "", "")
            ' Each account keeps its settings in a table named after its number with the suffix
            ' "_XTSZ". Its first row supplies the current year, current month and QYBZ.
            tmpSql = "SELECT DQKJN,DQKJY,QYBZ FROM " & clsComm.xFormat(tmpTab.Rows(i).Item(0), clsComm.iDataFormat.iString) & "_XTSZ"
            MyP8Client.CommandText = tmpSql
            MyP8Client.ConnectionString = sConn
            tmpTab2 = MyP8Client.GetDataTable
            ' This handler is only set after the query, so an error while building the row (for
            ' example, a settings table with no rows) jumps to L1. That account is then left out
            ' and the loop goes on.
            On Error GoTo L1
            dr = OnLoadDataFile.NewRow
            dr.Item("AcctNum") = tmpTab.Rows(i).Item(0)
            dr.Item("AcctName") = tmpTab.Rows(i).Item(1)
            dr.Item("AcctFile") = tmpFile
            dr.Item("QYN") = tmpTab2.Rows(0).Item(0)
            dr.Item("QYY") = tmpTab2.Rows(0).Item(1)
            dr.Item("QYBZ") = tmpTab2.Rows(0).Item("QYBZ")
            OnLoadDataFile.Rows.Add(dr)
L1:
            ' Clears the caught error so the handler can be set again for the next account.
            On Error GoTo -1
        Next

    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        ' The base is reset with 0, 0 before the real range is read.
        MyBase.OnLoadYear(0, 0)
        '最大最小年度
        Dim sUid, sPwd As String
        sUid = ""
        sPwd = ""
        Dim dt As DataTable = Nothing


        If txtUID.Text <> "" Then sUid = txtUID.Text
        If txtPWD.Text <> "" Then sPwd = txtPWD.Text
        m_sConn = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, vAcct(2), "", "", "", sUid, sPwd, "", "", "")
        ' The balance table "<AcctNum>_Ye" holds one row per year in KJN. Column 0 of the result
        ' is MAX and column 1 is MIN.
        Dim sSQL As String = "SELECT MAX(KJN),MIN(KJN) FROM " & vAcct(0) & "_Ye"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable


        ' The base receives the minimum year first, then the maximum.
        MyBase.OnLoadYear(dt.Rows(0).Item(1), dt.Rows(0).Item(0))

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim tmpArr As ArrayList = New ArrayList
        Dim i As Integer
        ' Every account gets months 1 to 12; nothing here reads the account's own periods.
        For i = 1 To 12
            tmpArr.Add(i)
        Next
        MyBase.OnLoadPeriod(tmpArr)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        ' OnLoadDataFile builds its connection strings from m_DataBaseType, so the type must be
        ' copied before loading.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dta As DataTable = Nothing
        m_sFile = sFile

        ' Both paths build the same table. Only the eAcct path shows its own error message and
        ' returns Nothing.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dta = OnLoadAcctFile(sFile)
        Else
            dta = OnLoadDataFile(sFile)
        End If
        If IsNothing(dta) Then Exit Sub


        Dim i As Integer
        Dim nod As TreeNode
        For i = 0 To dta.Rows.Count - 1
            ' The node text is AcctName, and the Tag is the whole row, which OnLoadTreeItem and
            ' OnTranProc read back.
            nod = TVItems.Nodes.Add(dta.Rows(i).Item(1))
            nod.Tag = dta.Rows(i)
        Next
        TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        ' Only nodes tagged with a DataRow load an account, so other tags are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            ' This must run after vAcct is set, because OnLoadYear reads the file path and table
            ' prefix from it.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            '-----------------------------------------------------------------------
            txtCustName.Text = vAcct.Item(1)
        End If
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is exported unless OnCheckInput accepts the form's input.
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi


        Dim pStep As p8Form.clsProStep = New p8Form.clsProStep(Me)

        Dim sUid, sPwd As String
        sUid = ""
        sPwd = ""
        ' The progress bar's step total comes from clsProStep before any account is processed.
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)
        Dim i As Integer
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                ' The account name becomes the company name for the export.
                sCompanyName = vAcct(1)
                If txtUID.Text <> "" Then sUid = txtUID.Text
                If txtPWD.Text <> "" Then sPwd = txtPWD.Text
                ' Pointing the shared client at this account's own file makes every later export
                ' query read from it.
                mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, vAcct(2), "", "", "", sUid, sPwd, "", "", "")
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' The define file is written first. Its period count is EndPeriod - BegPeriod + 1, so
        ' periods 3 to 5 give 3.
        pAvi.xSetTipText("正在创建主文件...")
        '首先生成文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0L, 0L, "", "") Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' Only the finance export type runs the data steps; otherwise only the define file is
        ' written and finished.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then

            ' Each step runs only when its file type is selected in mclsExportFileType, and any
            ' selected step that fails ends the whole export.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            '找出某项目是几层工程类别
            iMaxProjectCount = 0
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        Return True
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' The enum is turned into a number with Val before the list lookup.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim rmk As String = ""
        OnTranPeriod = False

        ' Writes 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        '先处理rmk
        Dim rmk As String = ""
        OnTranProjectType = False

        ' An empty string is passed in the SQL position for this export.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, rmk, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProject() As Boolean
        '先处理rmk
        Dim rmk As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, rmk, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        OnTranAccount = False
        '科目的各种属性
        Dim sSQL As String = "SELECT DISTINCT KMDM,"
        sSQL += "KMMC,"
        sSQL += "LEFT(KMDM,1),"
        sSQL += "IIF(JDFX='0',1,-1),"
        sSQL += "0 "
        sSQL &= "FROM " & vAcct.Item(0) & "_Ye "
        sSQL &= "WHERE KJN=" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0)

        ' The union adds accounts that appear only in other years' balance rows. This way accounts
        ' unused in CurYear are still exported, and the union drops duplicates.
        sSQL += " union"
        sSQL &= " SELECT DISTINCT KMDM,KMMC,LEFT(KMDM,1),IIF(JDFX='0',1,-1),0 "
        sSQL &= " FROM " & vAcct.Item(0) & "_Ye  WHERE  KMDM not in"
        sSQL &= " (SELECT KMDM FROM " & vAcct.Item(0) & "_Ye  WHERE KJN=" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & ")"

        sSQL &= " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        '科目余额
        Dim sSQL As String = ""
        ' In the first branch, only opening debit balances (YC_J) for CurYear are exported from
        ' one month.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = False Then
            sSQL = "SELECT KMDM,"
            sSQL += "YC_J,"
            sSQL += "0 "
            sSQL &= "FROM " & vAcct.Item(0) & "_Ye "
            sSQL &= "WHERE KJN=" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0)
            '直接取最小的期间,这样可以处理中期间内,可以处理物资账

            If (CurYear = clsComm.xFormat(vAcct.Item(3), clsComm.iDataFormat.iInteger, Nothing, 0)) Then
                If clsComm.xFormat(vAcct.Item(4), clsComm.iDataFormat.iInteger, Nothing, 0) <> 1 Then
                    sSQL &= " AND KJY=" & clsComm.xFormat(vAcct.Item(4), clsComm.iDataFormat.iString, Nothing, 0) & " "
                Else
                    sSQL &= " AND KJY=1 "
                End If
            Else
                sSQL &= " AND KJY=1 "
            End If

            sSQL &= " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else
            ' In the other branch, the balance export is called once per period with an empty SQL
            ' string, passing False only for the first period. The progress step is added once
            ' after the loop.
            For i As Integer = BegPeriod To EndPeriod
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1L, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        End If
        Return True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        '记账凭证
        Dim sSQL As String = "SELECT NULL,"
        sSQL += "a.PZRQ,"
        sSQL += "a.KJY,"
        sSQL += "'记账凭证',"
        sSQL += "a.PZH,"
        sSQL += "a.YSPZZS,"
        sSQL += "b.KMDM,"
        sSQL += "b.ZY,"
        ' A JDBZ of 0 puts the amount and quantity in the debit columns, and a JDBZ of 1 puts them
        ' in the credit columns.
        sSQL += "IIF(INT(b.JDBZ)=0,b.JE,0),"
        sSQL += "IIF(INT(b.JDBZ)=1,b.JE,0),"
        sSQL += "IIF(INT(b.JDBZ)=0,b.SL,0),"
        sSQL += "IIF(INT(b.JDBZ)=1,b.SL,0),"
        sSQL += "a.ZZR "
        sSQL &= "FROM " & clsComm.xFormat(vAcct.Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "_Pzgl_M a "
        sSQL &= "LEFT JOIN " & clsComm.xFormat(vAcct.Item(0), clsComm.iDataFormat.iString, Nothing, 0) & "_Pzgl_D b ON a.PZH=b.PZH and a.kjn=b.kjn and a.kjy=b.kjy "
        sSQL &= "WHERE a.KJN=" & clsComm.xFormat(CurYear, clsComm.iDataFormat.iString, Nothing, 0) & " AND (a.KJY BETWEEN "
        sSQL &= clsComm.xFormat(BegPeriod, clsComm.iDataFormat.iString, Nothing, 0) & " AND " & clsComm.xFormat(EndPeriod, clsComm.iDataFormat.iString, Nothing, 0) & ") "
        ' Sorts by month, then the fixed voucher type, then voucher number.
        sSQL &= "ORDER BY 3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    Private Function fn_AcctFileName(ByVal AcctNum As String) As String
        Dim fStr As String
        ' Drops the first two characters of the account number, so "0012" becomes "12".
        fStr = Mid(AcctNum, 3, Len(AcctNum) - 2)
        fStr = "AC" & fStr & ".MDB"
        Return fStr
    End Function
    Private Function fn_ParentDir(ByVal sFile As String) As String
        Dim lPos As Long
        Dim sDir As String
        ' Keeps the path up to and including the last backslash. With no backslash, InStrRev gives
        ' 0 and the result is empty, so the account file name is used alone.
        lPos = InStrRev(sFile, "\")
        sDir = Mid(sFile, 1, lPos)
        fn_ParentDir = sDir
    End Function
End Class
