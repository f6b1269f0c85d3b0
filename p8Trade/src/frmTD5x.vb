' Exports general-ledger data from Oracle schemas into export files, one checked company at a
' time. OnP8Start limits the form to Oracle and the financial export choice. OnLoadTree fills the
' tree with schema and company rows, and selecting a node points the shared client at that schema
' and reloads the year and period lists. OnTranProc walks the checked nodes and sets sDBName,
' SCORPCODE and the connection string before each OnTranBatch call. OnMyTranProc writes the define
' file and then runs the period, project type, project, account, balance and voucher exports in
' that order. The year, period, account, balance and voucher queries read sDBName through
' fn_TBName, so those fields must hold the current node's values before any of these queries runs.
Imports p8Form.clsForm
Imports System
Imports SysProg
Imports CommLib
Imports CommLib.clsExportTran
Imports CommLib.clsComm

''' <summary>
''' Overrides hooks of frmP8Form; the fields below carry the selected schema, company and period
''' range between the tree handlers and the export steps.
''' </summary>
Public Class frmTD5x
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings object handed to the base in OnP8Start; its MyP8Client is the one connection that
    ''' most queries here repoint and run through.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""

    '选择的账套信息
    Private vAcct As DataRow

    ''' <summary>
    ''' Created in OnTranProc before any export; OnMyTranProc and every export step call it directly
    ''' and expect it to be set already.
    ''' </summary>
    Private pAvi As clsProgress

    '期间起止信息
    Private lPeriodCount As Integer
    '期间天数
    Private lDays As Integer

    ''' <summary>
    ''' Year and first and last period of the export, copied from the module values in New and again
    ''' in OnMyTranProc, then formatted into period codes by the balance and voucher queries.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As DBExpand.eDataBaseType
    Private iExportInfo As ArrayList

    '最大项目数
    Private iMaxProjectCount As Integer

    Private vPeriodTab, vProj As DataTable

    ''' <summary>
    ''' sDBName qualifies table names in fn_TBName and SCORPCODE is the company filter of the export
    ''' queries; both come from columns 0 and 1 of a node's row, and m_sConn keeps the last
    ''' connection string built.
    ''' </summary>
    Private m_sConn As String, sDBName, SCORPCODE As String
    Public Sub New()
        MyBase.New()

        '从ModPub获取数据
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing, and again after mFormInfo holds the
        ' database-collect mode, the Oracle-only type and the financial export choice.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        On Error GoTo fErr
        Dim vArr As New ArrayList
        Return vArr
fErr:
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo fErr

fErr:
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        ' The incoming dbname list is ignored; the base receives a one-item list holding m_sFile.
        Dim db As New ArrayList
        db.Add(m_sFile)
        MyBase.OnTranTableProc(db, v)
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        Dim i As Integer
        ' Nothing runs unless OnCheckInput returns True.
        If OnCheckInput() <> True Then Exit Function

        '进度
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim ProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(ProStep.OnGetSetp(), 0)
        ' Each checked node is exported in turn: its tag row supplies the schema (column 0) and
        ' company code (column 1), the client is repointed at that schema, and OnTranBatch runs
        ' with these fields set; OnTranBatchOK runs once after the loop.
        For i = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sDBName = xFormat(vAcct(0))
                SCORPCODE = xFormat(vAcct(1))
                ' bolConWithServer chooses between the server name in cobServer and the separate
                ' IP, instance and port boxes; every connection built in this class makes the same
                ' choice.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' Node text such as 'A | B' gives 'B' as the company name; text without a bar is
                ' used whole after trimming.
                If InStr(TVItems.Nodes(i).Text, "|") > 0 Then '包含两部分
                    sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(TVItems.Nodes(i).Text)
                End If
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo fErr


        Dim vTab As New DataTable

        TVItems.Nodes.Clear()

        m_DataBaseType = mFormInfo.eDataBaseType

        vTab = Nothing
        ' The eAcct style lists companies from bizsys.SM_CORP; any other style scans every schema
        ' that holds GL_DOC_M.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTab = OnLoadAcct()
        Else
            vTab = OnLoadAcctMore()
        End If
        MyBase.OnLoadTree(vTab)
        OnSelectFristAcct(TVItems)
        Exit Sub
fErr:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo fErr
        MyBase.OnLoadTreeItem(Nothing)
        ' Selecting a node repeats the schema and company setup of OnTranProc and then reloads
        ' years and periods, so both lists match the node last clicked.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        If InStr(e.Text, "|") > 0 Then '包含两部分
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        sDBName = xFormat(vAcct(0))
        SCORPCODE = xFormat(vAcct(1))
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The period query filters on mFormInfo.iBegYear, so it runs after the year list is
        ' rebuilt.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing) '加载期间
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
fErr:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    '加载帐套
    Private Function OnLoadAcct() As DataTable
        ' Connects to the bizsys schema and lists companies; SCORPCODE is selected twice, so
        ' columns 0 and 1 of each row (read later as schema and company code) both hold the
        ' company code, and column 2 holds its name.
        On Error GoTo fErr
        Dim dbk As New ArrayList
        Dim vTabRet, OutTab As New DataTable
        Dim vUserList As New ArrayList
        Dim sql As String

        ' OutTab is the empty table returned on an empty result or an error, so callers get a
        ' table rather than Nothing.
        OutTab = vTabRet
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "bizsys", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "bizsys", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        sql = " select distinct SCORPCODE, SCORPCODE "
        sql = sql + ",SCORPNAME"
        sql = sql + " from bizsys.SM_CORP "
        sql = sql + " order by 1"

        mFormInfo.MyP8Client.CommandText = sql

        vTabRet = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vTabRet) OrElse vTabRet.Rows.Count = 0 Then
            MsgBox("帐套不存在!", MsgBoxStyle.Critical, "")
            Return OutTab
        End If
        Return vTabRet
        Exit Function
fErr:
        MsgBox(Err.Description, vbCritical, "")
        Return OutTab
    End Function

    Public Function OnLoadAcctMore() As DataTable
        ' Connects with no database name, finds the schemas that hold GL_DOC_M, and unions one
        ' query per schema over its BD_ACC_SUBJECT_C, so each row is schema name, company code,
        ' company code.
        On Error GoTo fErr
        Dim db As New ArrayList
        Dim vDom, OutTab As New DataTable
        ' This local sDBName holds SQL text and shadows the field, so the field keeps its previous
        ' schema.
        Dim sDBName, SQL As String
        Dim i As Integer
        OutTab = vDom

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        db = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "GL_DOC_M")
        ' An empty schema list shows a message and returns the empty table.
        If db(0).Rows().Count = 0 Then
            MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Return OutTab
        End If

        sDBName = ""
        ' With schemas A and B the text becomes select distinct 'A', SCORPCODE,SCORPCODE from
        ' A.BD_ACC_SUBJECT_C, then Union All, the same for B, and a final order by 1.
        For i = 0 To db(0).Rows.Count - 1
            If i <> 0 Then
                sDBName = sDBName + vbCrLf + " Union All " + vbCrLf
            End If

            sDBName = sDBName + " select distinct '" & db(0).Rows(i)(0) & "', SCORPCODE "
            sDBName = sDBName + ",SCORPCODE"
            sDBName = sDBName + " from " & db(0).Rows(i)(0) & ".BD_ACC_SUBJECT_C "

        Next
        sDBName = sDBName + " order by 1"

        mFormInfo.MyP8Client.CommandText = sDBName
        vDom = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vDom) OrElse vDom.Rows.Count = 0 Then Return OutTab
        Return vDom
        Exit Function
fErr:
        MsgBox(Err.Description, vbCritical, "")
        Return OutTab
    End Function

    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo fErr
        Dim sql As String
        MyBase.OnLoadYear(0, 0)
        Dim vTab As New DataTable, iYearFrom, iYearTo As Integer

        ' Reads the smallest and largest IYEAR in the selected schema's BD_ACC_SUBJECT_C.
        sql = "select distinct min(IYEAR)"
        sql = sql + " ,max(IYEAR)"
        sql = sql + " from " + fn_TBName("BD_ACC_SUBJECT_C")
        sql = sql + " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        vTab = mFormInfo.MyP8Client.GetDataTable

        If Not (vTab Is Nothing OrElse vTab.Rows.Count = 0) Then
            iYearFrom = xFormat(mFormInfo.MyP8Client.GetDataTable().Rows(0)(0), iDataFormat.iInteger)
            iYearTo = xFormat(mFormInfo.MyP8Client.GetDataTable().Rows(0)(1), iDataFormat.iInteger)
        End If

        ' A missing or non-positive bound falls back to a window around today's year; with no rows
        ' and current year Y, the range is Y-20 to Y+5.
        If iYearFrom <= 0 Then iYearFrom = Year(Today()) - 20
        If iYearTo <= 0 Then iYearTo = Year(Today()) + 5

        MyBase.OnLoadYear(iYearFrom, iYearTo)

        Exit Function
fErr:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim sql As String
        On Error GoTo fErr
        MyBase.OnLoadPeriod(Nothing)
        Dim Arr2 As New ArrayList '编码,名称
        Dim tmpYear As Integer
        Dim vList As Object
        Dim i As Integer

        tmpYear = mFormInfo.iBegYear

        ' SPERIODCODE is read as 'YYYY-PP': characters 6 and 7 are the period, so 'YYYY-03' gives
        ' '03', and the strict lower bound 'YYYY-00' leaves out period 00.
        sql = "select distinct substr(SPERIODCODE,6,2)"
        sql = sql & " from " & fn_TBName("GL_BALANCE")
        sql = sql & " where IYEAR = " & tmpYear & " and SPERIODCODE> '" & tmpYear & "-00'"
        sql = sql + " order by 1"
        mFormInfo.MyP8Client.CommandText = sql
        vList = mFormInfo.MyP8Client.GetDataTable
        ' If the year has no periods, a message is shown and the base never receives a period
        ' list.
        If IsNothing(vList) OrElse vList.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        For i = 0 To vList.Rows.Count - 1
            Arr2.Add(vList.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(Arr2)
        Exit Function
fErr:
        MsgBox(Err.Description, vbCritical, "")
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sql As String = ""
        OnTranPeriod = False
        ' Writes a monthly period file of 12 periods for CurYear through mExportClass.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) <> True Then Exit Function
        ' In each step, a stop request on the progress bar returns False before the step is
        ' counted, and OnMyTranProc treats that like a failed export.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False
        sql = ""
        ' The SQL passed is empty, so the project type and project files come from xExport_ToFile
        ' without a query from this form.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, , 1) <> True Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False
        sql = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, , 1) <> True Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    '数据导出账户信息
    Private Function OnTranAccount() As Boolean
        Dim sql As String = ""
        OnTranAccount = False

        sql = " SELECT SACC_CODE_C"  '科目代码
        sql = sql & ",SACC_NAME_C"   '科目名称
        ' The extra columns are the code's first character (code '1001' gives '1'), direction 1
        ' when ICREDIT_DEBIT is 0 and -1 otherwise, a constant 0, parent code, level, and 0 for
        ' BISJOUR_SUBJECT 'N' or 1 for anything else.
        sql = sql & ",substr(SACC_CODE_C,1,1)"
        sql = sql & ",decode(ICREDIT_DEBIT,0,1,-1)"
        sql = sql & ",0 "
        sql = sql & ",SPARENTCODE "
        sql = sql & ",ILEVEL "
        sql = sql & ",decode(BISJOUR_SUBJECT,'N',0,1)"
        sql = sql & "  from " + fn_TBName("BD_ACC_SUBJECT_C")
        sql = sql & "  where IYEAR = " & CurYear & " and SCORPCODE='" + SCORPCODE + "'"
        sql = sql & "  order by SACC_CODE_C"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) <> True Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sql As String
        '期初余额
        OnTranGLBal = False
        sql = ""
        ' OnIsZZGLBal chooses between per-period rows (opening, debit and credit for each period
        ' from BegPeriod to EndPeriod) and a single opening balance per account taken from
        ' BegPeriod alone.
        If clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            sql = "select SACC_CODE_C"
            sql = sql + ",substr(SPERIODCODE,6,2)"
            sql = sql + ",NOPEN_BAL"
            sql = sql + ",0"
            sql = sql + ",NDEBIT"
            sql = sql + ",NCREDIT"

            sql = sql + ",0"
            sql = sql + ",0"

            sql = sql + " FROM " + fn_TBName("GL_BALANCE")
            sql = sql + " Where IYEAR=" & CurYear
            ' Period codes are a four-digit year, a dash and a two-digit period; periods 1 and 3
            ' become '-01' and '-03', and the fixed width keeps the text comparison in period
            ' order.
            sql = sql & " and SPERIODCODE between '" & Format(CurYear, "0000") & "-" & Format(BegPeriod, "00") & "' and "
            sql = sql & " '" & Format(CurYear, "0000") & "-" & Format(EndPeriod, "00") & "'"
            sql = sql + " and SCORPCODE= '" + SCORPCODE + "'"

            ' Rows are sorted by period first, then by account.
            sql = sql & " ORDER BY 2,1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi) <> True Then Exit Function
            pAvi.xAddStep()
        Else
            sql = "select SACC_CODE_C"
            sql = sql + ",NOPEN_BAL"
            sql = sql + ",0"

            sql = sql + " FROM " + fn_TBName("GL_BALANCE")
            sql = sql + " Where IYEAR=" & CurYear
            sql = sql & " and SPERIODCODE='" & Format(CurYear, "0000") & "-" & Format(BegPeriod, "00") & "'"
            sql = sql + " and SCORPCODE= '" + SCORPCODE + "'"
            sql = sql & " ORDER BY 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) <> True Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If


        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String
        '凭证
        OnTranGLVoucher = False

        sql = "SELECT ''"
        ' Column 2 joins the period code with characters 7-8 of DDOC_DATE, and column 3 takes
        ' characters 5-6, so DDOC_DATE is read as text laid out as year, month, day.
        sql = sql + ",m.SPERIODCODE || '-' || substr(m.DDOC_DATE,7,2)"
        sql = sql + ",substr(m.DDOC_DATE,5,2)"
        sql = sql + ",t.SDOC_TYPE_NAME "
        sql = sql + ",m.SDOC_NO"
        sql = sql + ",m.NAPPENDDIX"

        sql = sql + ",s.SACC_CODE_C"

        sql = sql + ",s.SEXCERPTA"

        sql = sql + ",s.NDEBIT "
        sql = sql + ",s.NCREDIT"

        sql = sql + ",0"
        sql = sql + ",0"

        sql = sql + ",m.SPOSTEDBY"

        ' The alias travels inside the table argument, so 'GL_DOC_M m' becomes the schema, a dot,
        ' then 'GL_DOC_M m'.
        sql = sql + " from " + fn_TBName("GL_DOC_M m")
        ' Left joins keep voucher headers that have no lines or no matching type; lines match on
        ' document id and company, and types match on type code and year.
        sql = sql + " left join " + fn_TBName("GL_DOC_S s")
        sql = sql + " on m.SDOC_ID=s.SDOC_ID and  m.SCORPCODE=s.SCORPCODE"
        sql = sql + " left join " + fn_TBName("BD_DOC_TYPE t")
        sql = sql + " on m.SDOC_TYPE=t.SDOC_TYPE_CODE and m.IYEAR=t.IYEAR"

        sql = sql + " Where m.IYEAR=" & CurYear
        sql = sql + " And m.SCORPCODE='" + SCORPCODE + "'"

        sql = sql & " And m.SPERIODCODE between '" & Format(CurYear, "0000") & "-" & Format(BegPeriod, "00") & "' and '" & Format(CurYear, "0000") & "-" & Format(EndPeriod, "00") & "'"

        ' Only one company passes the filter, so sorting by document id keeps each voucher's lines
        ' together.
        sql = sql & " order by m.SDOC_ID,m.SCORPCODE "

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) <> True Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo fErr
        OnMyTranProc = False

        ' Year, periods, export path and export choices are refreshed from the module values on
        ' every run.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath '当前帐套目录
        iExportInfo = mArrExportInfo

        iMaxProjectCount = 0 '项目计数器=0

        pAvi.xSetTipText("正在创建主文件...")

        ' The define file gets the period count EndPeriod - BegPeriod + 1 (periods 1 to 12 give
        ' 12) along with the year and the range.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) <> True Then Exit Function
        pAvi.xAddStep()

        ' A failed export step stops the steps after it, and False is returned.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        ' Reached only when every selected step has returned True.
        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
fErr:
        ' Any runtime error is logged under the export path and the function returns False.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" + Err.Description, True)
    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into its number, which is looked up in the list of file types chosen
        ' for export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        fn_TBName = ""

        ' For Oracle, table names are qualified with the current sDBName, so 'ABC' and
        ' 'GL_BALANCE' give 'ABC.GL_BALANCE'; otherwise the bare name is used, and a non-empty
        ' alias is added after a space.
        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = sDBName & "." & sTableName
        Else
            fn_TBName = sTableName
        End If

        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    '检查是否具备指定字段
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean
        ' Checks for a column by running select field from table on a separate client with the
        ' current connection; returns True only when Exec returns an empty string, and empty
        ' arguments or any runtime error give False.
        On Error GoTo fErr
        fn_Check = False

        Dim tmpConn As New CommLib.P8Client(m_DataBaseType)
        Dim sSql As String
        If sField = "" Or sTables = "" Then Exit Function

        sSql = "select " & sField & " from " & fn_TBName(sTables)

        tmpConn.ConnectionString = m_sConn
        tmpConn.CommandText = sSql

        If tmpConn.Exec <> "" Then Exit Function
        fn_Check = True

        Exit Function
fErr:
    End Function

End Class
