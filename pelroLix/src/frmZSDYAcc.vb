' Collects accounting data from a local Access data file (*.acf) and writes it out as export files
' for three selectable categories: financial, wage and fixed assets. OnLoadTree turns the chosen
' file into tree nodes whose Tag is a DataRow of file name, file name and full path. Selecting a
' node loads that file's year range and periods 1 to 12. OnTranProc walks the checked nodes,
' points the shared MyP8Client at each node's path and runs a batch. OnMyTranProc then writes the
' define file and runs the OnTran steps in a fixed order; each step builds a query, exports it
' through mExportClass and advances the shared progress object.
Option Strict Off
Option Explicit On

Imports CommLib
Imports p8Form

Public Class frmZSDYAcc
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds the collection settings handed to the base form; its MyP8Client is the single database
    ''' client that the loading and export methods re-point and query.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String

    ''' <summary>
    ''' Row of the selected or currently exported node, read by position: 0 is AcctNum, 1 is
    ''' AcctName and 2 is DataBase, the full file path used for every connection string.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created anew in each OnTranProc run; every export step checks xStoped and then calls
    ''' xAddStep on it, so OnMyTranProc depends on OnTranProc having created it first.
    ''' </summary>
    Private pAvi As clsProgress
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are copied from the shared globals here and again at the
    ''' start of OnMyTranProc, so the queries use the values in force when the export starts.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Starts as Access and is replaced by mFormInfo.eDataBaseType each time OnLoadTree runs.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Export categories; OnMyTranProc runs a category's group of steps only when this list
    ''' contains it.
    ''' </summary>
    Private iExportInfo As ArrayList
    Private m_sConn As String
    ''' <summary>
    ''' Set to 3 only inside the financial branch of OnMyTranProc, then passed to the account,
    ''' balance, voucher and wage exports; a run without financial data passes the wage export its
    ''' prior value, which starts at 0.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Public Sub New()
        MyBase.New()

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access
        iExportInfo = mArrExportInfo

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with Nothing and again below, after mFormInfo has been filled
        ' in.
        Call MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        ' These three categories match the three branches of OnMyTranProc.
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_Wag, clsComm.eExportInfo.iExportInfo_FA}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.acf"
        mFormInfo.DataFileCaption = "中税答疑数据文件(*.acf)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        ' No search is offered, so the base receives Nothing.
        Return Nothing
    End Function


    ''' <summary>
    ''' The body is empty, so the function returns the Boolean default of False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Checks that the file's SysOption table yields at least one row and then builds the tree
    ''' table through OnLoadDataFile; the fetched columns are used only for that row count.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim dt As DataTable
        Dim Sql As String
        Dim UID As String
        Dim PWD As String

        dt = Nothing
        UID = Nothing
        PWD = Nothing

        ' An empty text box leaves UID or PWD as Nothing when passed to the connection-string
        ' builder.
        If txtUID.Text <> "" Then UID = txtUID.Text
        If txtPWD.Text <> "" Then PWD = txtPWD.Text

        Sql = "select SID,SCompany,SCurrentYear,SFileName  from SysOption"

        ' sFile is the file path, the same value later stored in the DataBase column.
        mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, sFile, , , UID, PWD)
        mFormInfo.MyP8Client.CommandText = Sql
        dt = mFormInfo.MyP8Client.GetDataTable

        ' A Nothing table or zero rows shows the message and returns Nothing, which makes
        ' OnLoadTree add no nodes.
        If Not IsNothing(dt) AndAlso dt.Rows.Count <> 0 Then
        Else
            Call ModPub.MsgBox("中税答疑财务通账务信息丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        Return OnLoadDataFile(sFile)
' Any runtime error lands here, shows its description and the function returns Nothing.
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Builds a one-row table from the path alone; for a path ending in "\data\abc.acf", AcctNum
    ''' and AcctName are both "abc" and DataBase holds the full path.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim UID As String
        Dim PWD As String

        ' A missing file returns Nothing, which OnLoadTree treats as nothing to show.
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If

        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("AcctNum")
        dt.Columns.Add("AcctName")
        dt.Columns.Add("DataBase")
        If System.IO.File.Exists(sFile) Then
            dr = dt.NewRow
            dr.Item("AcctNum") = clsComm.xGetFileNameWOExt(sFile)
            dr.Item("AcctName") = clsComm.xGetFileNameWOExt(sFile)
            dr.Item("DataBase") = sFile

            UID = Nothing
            PWD = Nothing

            If txtUID.Text <> "" Then UID = txtUID.Text
            If txtPWD.Text <> "" Then PWD = txtPWD.Text

            dt.Rows.Add(dr)
        End If

        Return dt
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        ' The base year list is cleared with 0, 0 before the real range is loaded.
        Call MyBase.OnLoadYear(0, 0)

        Dim Sql As String
        Dim UID As String
        Dim PWD As String
        Dim dt As DataTable
        Dim MinYear As Integer
        Dim MaxYear As Integer

        dt = Nothing
        UID = Nothing
        PWD = Nothing

        If txtUID.Text <> "" Then UID = txtUID.Text
        If txtPWD.Text <> "" Then PWD = txtPWD.Text

        ' Returns one row with MAX in column 0 and MIN in column 1, which is the order the lines
        ' below read them.
        Sql = "SELECT MAX(SPeriodYear),MIN(SPeriodYear) FROM ABal ORDER BY 1"

        ' Column 2 of vAcct is the file path, so this needs OnLoadTreeItem to have set vAcct
        ' first.
        mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, vAcct(2), , , UID, PWD)
        mFormInfo.MyP8Client.CommandText = Sql
        dt = mFormInfo.MyP8Client.GetDataTable

        ' If ABal has no rows, MAX and MIN are Null, converting them to Integer raises an error
        ' and control jumps to the handler below.
        MaxYear = dt.Rows(0).Item(0)
        MinYear = dt.Rows(0).Item(1)
        Call MyBase.OnLoadYear(MinYear, MaxYear)
        Exit Function
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        Call MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer
        Dim MyList As New ArrayList

        ' Periods are always 1 to 12 and are not read from the file.
        For i = 1 To 12
            MyList.Add(i)
        Next
        Call MyBase.OnLoadPeriod(MyList)
        Exit Function
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        Dim node As TreeNode
        Dim i As Integer
        Dim dt As DataTable

        ' Re-read on every tree load so the connection strings built from here on use the type
        ' currently chosen on the form.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        dt = Nothing

        m_sFile = sFile

        ' The account style first checks SysOption in the file; any other style builds the row
        ' from the path without opening the file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ACCT_STYLE Then
            dt = OnLoadAcctFile(sFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If
        If IsNothing(dt) Then Exit Sub

        For i = 0 To dt.Rows.Count - 1
            ' The node shows AcctName (column 1), and its Tag keeps the whole row for
            ' OnLoadTreeItem and OnTranProc.
            node = TVItems.Nodes.Add(dt.Rows(i).Item(1))
            node.Tag = dt.Rows(i)
        Next
        Call TVItems.ExpandAll()
        Call OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        ' Only nodes tagged with a DataRow load years and periods; other tags are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)

            txtCustName.Text = vAcct.Item(1)

        End If
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' When the input check fails, the function returns False before any progress object is
        ' created.
        If Not OnCheckInput() Then Exit Function

        Dim ProStep As clsProStep
        Dim i As Integer
        Dim UID As String
        Dim PWD As String

        ' The progress object is stored both here and in mFormInfo.TranPgr for the export run.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        ProStep = New clsProStep(Me)
        ' The total step count comes from clsProStep.
        pAvi.xSetProgressStep(ProStep.OnGetSetp, 0)

        UID = Nothing
        PWD = Nothing

        If txtUID.Text <> "" Then UID = txtUID.Text
        If txtPWD.Text <> "" Then PWD = txtPWD.Text

        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes.Item(i).Checked Then
                ' Each checked node's row becomes vAcct; sCompanyName and the customer box get its
                ' AcctNum (column 0), and its path (column 2) re-points MyP8Client so that batch
                ' reads that file.
                vAcct = IIf(IsNothing(TVItems.Nodes.Item(i).Tag), "", TVItems.Nodes.Item(i).Tag)
                sCompanyName = vAcct(0)
                txtCustName.Text = vAcct(0)
                mFormInfo.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, vAcct(2), , , UID, PWD)

                Call OnTranBatch()
            End If
        Next
        ' Called once after every checked node has been processed.
        Call OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        ' Stays False unless every selected step succeeds.
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
        iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Each step runs only when CheckExportFile selects its file type, and any selected step
        ' that returns False ends the run before OnExportOK; the financial steps run as period,
        ' project type, project, account, balance, then voucher.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            iMaxProjectCount = 3
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) AndAlso Not OnTranWage() Then Exit Function
        End If

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) AndAlso Not OnTranCate() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) AndAlso Not OnTranCard() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) AndAlso Not OnTranDepreciation() Then Exit Function
        End If

        ' Reached only when no selected step failed.
        Call mExportClass.OnExportOK()

        Return True

    End Function

    ''' <summary>
    ''' Exports FABal rows whose month falls in BegPeriod..EndPeriod; the rate column is
    ''' SDepr/SOrgVal, so 25 on 1000 gives 0.025 and a zero SOrgVal gives 0.
    ''' </summary>
    Private Function OnTranDepreciation() As Boolean
        Dim Sql As String = ""
        OnTranDepreciation = False

        Sql = "select SPeriodMonth "
        Sql += ",''"
        Sql += ",SAssetID"
        Sql += ",SOrgVal"
        Sql += ",iif(SOrgVal<>0, SDepr/SOrgVal,0)"
        Sql += ",SDepr"
        Sql += ",''"
        Sql += ",''"
        Sql += " from FABal  "
        Sql += " Where "
        Sql += " SPeriodMonth between " & BegPeriod & " and " & EndPeriod
        Sql += " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, _
        mFormInfo.MyP8Client, Sql, pAvi, False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranDepreciation = True
    End Function

    ''' <summary>
    ''' Exports each asset card with its period-0 FABal row; because the WHERE tests b, cards
    ''' without such a row are left out.
    ''' </summary>
    Private Function OnTranCard() As Boolean
        Dim Sql As String = ""
        OnTranCard = False

        Sql = "select b.SGroupID"
        Sql += ",c.SAssetID"
        Sql += ",c.SAssetID"
        Sql += ",c.SAssetName"
        Sql += ",c.SModel"
        Sql += ",''"
        Sql += ",1"
        Sql += ",c.SServiceDate"
        ' Choose maps SDeprMethod 1 to 5 onto the five method names; any other value yields Null.
        Sql += ",Choose(b.SDeprMethod,'不计提折旧','平均年限法','工作量法','双倍余额递减法','年数总和法')"
        Sql += ",b.SLife"
        Sql += ",b.SOrgVal"
        Sql += ",b.SAccumDepr"
        ' The salvage ratio is SSalvage/SOrgVal, with a zero SOrgVal giving 0.
        Sql += ",iif(b.SOrgVal=0, 0, b.SSalvage/b.SOrgVal)"
        Sql += " from FACard c"
        Sql += " left join FABal b on b.SAssetID=c.SAssetID"
        Sql += " Where b.SPeriodMonth =0"
        Sql += " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, _
        mFormInfo.MyP8Client, Sql, pAvi, False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranCard = True
    End Function


    ''' <summary>
    ''' Exports every FAGroup as a category with fixed filler columns.
    ''' </summary>
    Private Function OnTranCate() As Boolean
        Dim Sql As String = ""
        OnTranCate = False

        Sql = "select SGroupID"
        Sql += ",SGroupName"
        Sql += ",''"
        Sql += ",1"
        Sql += ",1"
        Sql += " from FAGroup"
        Sql += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, _
        mFormInfo.MyP8Client, Sql, pAvi, False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranCate = True
    End Function

    ''' <summary>
    ''' Exports payroll item values for the period range, leaving out group '00' and items whose
    ''' SIsPayrollData is 0; the inner joins drop any value that has no matching item, employee,
    ''' group or object.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim Sql As String = ""
        OnTranWage = False

        Sql = "select p.SPeriodMonth,p.SObjID,o.SObjName,g.SEmpGroupName,1,i.SItemName,p.SData"
        Sql += " from (((PAData p inner join PAItem i on i.SItemID=p.SItemID)"
        Sql += " inner join AEmp e on e.SObjID=p.SObjID)"
        Sql += " inner join AEmpGroup g on g.SEmpGroupID=e.SEmpGroupID)"
        Sql += " inner join AObj o on o.SObjID=e.SObjID"
        Sql += " where p.SPeriodMonth between " & BegPeriod & " and " & EndPeriod
        Sql += " and e.SEmpGroupID<>'00'"
        Sql += " and i.SIsPayrollData <> 0"
        Sql += " order by 1,2,3,4,5"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, _
        mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranWage = True
    End Function

    ''' <summary>
    ''' Every export step in OnMyTranProc is gated on this check of the shared list of selected file
    ''' types.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    Private Function OnTranPeriod() As Boolean
        Dim Sql As String = ""
        OnTranPeriod = False

        ' Writes 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Exports ACls entries, leaving out '00'.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        Dim Sql As String
        Sql = "SELECT SClsID"
        Sql += ",SClsName"
        Sql += " FROM ACls "
        Sql += " where rtrim(SClsID)<>'00'"
        Sql += " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
        mFormInfo.MyP8Client, Sql, pAvi, False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports AObj entries, leaving out '*' and any ID of two characters or fewer after trimming.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        Dim Sql As String
        Sql = "SELECT SClsID"
        Sql += ",SObjID"
        Sql += ",SObjName "
        Sql += ",''"
        Sql += ",1"
        Sql += ",1"
        Sql += " FROM AObj"
        Sql += " Where rtrim(SObjID) <> '*'"
        Sql += " and len(rtrim(SObjID))>2"
        Sql += " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
        mFormInfo.MyP8Client, Sql, pAvi, False) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the chart of accounts: direction is 1 for 'D' and -1 otherwise, and the flag sum
    ''' counts the auxiliary types, so customer plus department gives 2 when the flags are 0 or 1.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False

        Dim Sql As String = Nothing

        Sql = "select SAcctID,"
        Sql += "SAcctName,"
        Sql += "left(SAcctID, 1),"
        Sql += "iif(rtrim(SDC) = 'D', 1, -1),"
        Sql += "SCustomer + SDepartment + SEmployee,"
        ' Codes '01', '02' and '03' match the class IDs that the balance export tests.
        Sql += "iif(SCustomer = 1, '01', ''),"
        Sql += "iif(SDepartment = 1, '02', ''),"
        Sql += "iif(SEmployee=1, '03', ''),"

        ' A parent ID shorter than two characters after trimming is exported as blank.
        Sql += "iif(len(rtrim(SParentID)) < 2, '', SParentID),"
        ' The level is the count of accounts whose ID prefixes this row's parent and is below this
        ' ID, plus 1; with accounts 1001 and 100101 (parent 1001), 100101 counts one and gets 2,
        ' while 1001 with a blank parent counts none and gets 1.
        Sql += "(SELECT iif(count(*) = 0, 1, count(*) + 1) From AAcct WHERE b.SParentID LIKE SAcctID + '%' and b.SAcctID > SAcctID),"
        Sql += "SDetail "
        Sql += "from AAcct b "

        Sql += "order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
        mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranAccount = True
    End Function

    '导出科目余额表
    Private Function OnTranGLBal() As Boolean
        ' Exports ABal rows for CurYear in the '*' currency, for class '01' or '*', skipping rows
        ' where SObjID is '*' unless SClsID is also '*'; amounts are multiplied by -1 for accounts
        ' not marked 'D', so 500 becomes -500.
        OnTranGLBal = False

        Dim Sql As String = Nothing

        ' One form exports every month's opening balance, debit and credit; the other exports only
        ' BegPeriod's opening balance, with the object ID placed in the column for its class.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Sql = "select tb.SAcctID,"
            Sql += "tb.SPeriodMonth,"
            Sql += "tb.SBegBal * iif(rtrim(ta.SDC) = 'D', 1, -1), 0,"
            Sql += "tb.SDebit * iif(rtrim(ta.SDC) = 'D', 1, -1),"
            Sql += "tb.SCredit * iif(rtrim(ta.SDC) = 'D', 1, -1),"

            Sql += " 0,"
            Sql += " 0"
            Sql += " from ABal tb "
            Sql += " left join AAcct ta on ta.SAcctID = tb.SAcctID"
            Sql += " where rtrim(SCyID) = '*' "
            Sql += " and SPeriodYear =" & CurYear & " "
            Sql += " and (rtrim(tb.SObjID)<>'*' or rtrim(tb.SClsID)='*') "
            Sql += " and (tb.SClsID='01' or tb.SClsID='*') "
            Sql += " order by 1,2"
        Else
            Sql = "select tb.SAcctID,"
            ' Classes 01, 02 and 03 go to the first, second or third object column; since the
            ' filter only admits '01' or '*', the second and third stay blank.
            Sql += "iif(tb.SClsID='01',tb.SObjID,''),"
            Sql += "iif(tb.SClsID='02',tb.SObjID,''),"
            Sql += "iif(tb.SClsID='03',tb.SObjID,''),"
            Sql += "SBegBal * iif(rtrim(ta.SDC) = 'D', 1, -1), 0"
            Sql += " from ABal tb "
            Sql += " left join AAcct ta on ta.SAcctID = tb.SAcctID"
            Sql += " where rtrim(SCyID) = '*' "
            Sql += " and SPeriodYear =" & CurYear & " "
            Sql += " and SPeriodMonth = " & BegPeriod & " "
            Sql += " and (rtrim(tb.SObjID)<>'*' or rtrim(tb.SClsID)='*') "
            Sql += " and (tb.SClsID='01' or tb.SClsID='*') "
            Sql += " order by 1,2"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
        mFormInfo.MyP8Client, Sql, pAvi, False, Me.iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports voucher lines for CurYear in the period range, sorted by month, group, number and
    ''' then date; the first column is always null.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False

        Dim Sql As String = Nothing

        Sql = "select null,"
        Sql += " SDate,"
        Sql += " SPeriodMonth,"
        Sql += " SGroup,"
        Sql += " SNum,"
        Sql += " SAttachment,"
        Sql += " SAcctID,"
        Sql += " SCustID,"
        Sql += " SDeptID,"
        Sql += " SEmpID,"
        Sql += " SExp,"
        Sql += " SDebit,"
        Sql += " SCredit,"
        Sql += " SPreparer,"
        Sql += " 0,"
        Sql += " 0"
        Sql += " From AVch"
        Sql += " where SPeriodYear = " & CurYear & ""
        Sql += " and SPeriodMonth between " & BegPeriod & " and " & EndPeriod & ""
        Sql += " order by 3, 4, 5, 2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
        mFormInfo.MyP8Client, Sql, pAvi, False, Me.iMaxProjectCount) Then Exit Function
        If pAvi.xStoped() Then Exit Function
        Call pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

End Class
