''' <summary>
''' Lists the account sets held in an Oracle financial database and exports the checked ones to
''' files through the export object the base form provides. OnP8Search looks up an install path in
''' the registry and an ini file before offering one source entry. OnLoadTree fills the tree with
''' one node per account-set row, and OnLoadTreeItem loads the year and period choices for the
''' clicked node. OnTranProc goes through the checked nodes, setting the connection string and the
''' schema name sDBName for each, then calls OnTranBatch. OnMyTranProc runs the export steps in a
''' fixed order; fn_TBName prefixes every table with sDBName, and each step advances the shared
''' progress object pAvi.
''' </summary>
Public Class frmYZOra
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client is the database client that every query
    ''' here runs through.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm()

    Private m_sFile As String = ""
    ''' <summary>
    ''' Row taken from a tree node's Tag; column 3 is ZT_YHM from OnLoadAcct's query and becomes
    ''' sDBName.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the shared values when the form is built, and OnMyTranProc reloads
    ''' them so that each export uses the values current at that moment.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnMyTranProc and passed to the account, balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vPeriodTab As DataTable
    Private vProj As DataTable
    ''' <summary>
    ''' Built by OnLoadAcct, OnLoadAcctMore and OnTranProc; OnLoadYear hands it to the client and
    ''' fn_Check connects with it.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Schema prefix that fn_TBName puts before each table name on Oracle.
    ''' </summary>
    Private sDBName As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' The base start runs once with no settings, then again after mFormInfo limits collection
        ' to the database, Oracle only and financial export.
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        ' PError is empty, so any failure makes the function return Nothing instead of a list.
        On Error GoTo PError
        Dim hash As New Hashtable
        Dim vReturn As New ArrayList, RegistrationCode As String
        RegistrationCode = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\better.sjz\cwwin", "path", "")
        ' No install path in the registry means nothing can be offered, so an empty list is
        ' returned.
        If RegistrationCode = "" Then Return vReturn

        RegistrationCode = CommLib.clsComm.xFormat(RegistrationCode, CommLib.clsComm.iDataFormat.iString)
        RegistrationCode = RegistrationCode & "\cw_new.ini"
        'C:\Progarm\cwwin\cw_new.ini
        If System.IO.File.Exists(RegistrationCode) Then
            Dim sServerString As String
            sServerString = CommLib.DBExpand.xReadProFile(RegistrationCode, "sysconfig", "service_string")
            ' A leading "@" is stripped, so "@ORCL" becomes "ORCL".
            If sServerString Like "@*" Then
                sServerString = Microsoft.VisualBasic.Strings.Right(sServerString, Microsoft.VisualBasic.Strings.Len(sServerString) - 1)
            End If
            ' The uninstall key found by display name gives the DisplayName used as sName; when
            ' nothing is found, sName keeps its earlier value.
            RegistrationCode = CommLib.clsComm.xGetUninstall("中国邮政财务软件")
            RegistrationCode = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" + RegistrationCode, "DisplayName", "")
            If RegistrationCode <> "" Then
                sName = RegistrationCode
            End If
            ' The list holds at most one entry: a table with sName and an empty sPara.
            hash.Add("sName", sName)
            hash.Add("sPara", "")
            vReturn.Add(hash)
        End If

        Return vReturn
PError:

    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo PError

        Return False
PError:

    End Function
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        Dim iArr As New ArrayList
        ' Only m_sFile is passed on; the dbname argument is not used.
        iArr.Add(m_sFile)
        MyBase.OnTranTableProc(iArr, v)

    End Sub
    Public Overrides Function OnTranProc() As Boolean
        ' When the base input check fails, nothing is exported and the function returns False.
        If Not MyBase.OnCheckInput Then Exit Function

        ' The same progress object is stored in mFormInfo.TranPgr and advanced by every OnTran
        ' step through pAvi.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi

        Dim vStep As p8Form.clsProStep

        vStep = New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp)

        With Me
            For i As Integer = 0 To .TVItems.Nodes.Count - 1
                If .TVItems.Nodes(i).Checked Then

                    ' The Tag is the DataRow that OnLoadTree attached, so vAcct(3) is the schema
                    ' name that fn_TBName needs before any export query.
                    vAcct = IIf(IsNothing(.TVItems.Nodes(i).Tag), "", .TVItems.Nodes(i).Tag)
                    sDBName = vAcct(3)

                    ' With a bar in the text, the part after the first bar is taken, so "A | B"
                    ' gives "B"; otherwise the whole trimmed text is used.
                    If InStr(.TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(.TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(.TVItems.Nodes(i).Text)
                    End If

                    If bolConWithServer Then
                        ' Connects to the "master" database, either by server name or by IP,
                        ' instance and port.
                        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", .cobServer.Text, , , .txtUID.Text, .txtPWD.Text)
                    Else
                        m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", .txtIP.Text, .txtInstance.Text, .txtPort.Text, .txtUID.Text, .txtPWD.Text)
                    End If
                    mFormInfo.MyP8Client.ConnectionString = m_sConn

                    ' Runs once per checked node, after its connection string and sDBName are set,
                    ' so the export queries read that node's schema.
                    .OnTranBatch() '导出批量账套
                End If
            Next
        End With
        MyBase.OnTranBatchOK() '批处理完成 
    End Function

    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        On Error GoTo PError

        Dim vData2 As New DataTable
        TVItems.Nodes.Clear()
        ' Copied here for OnLoadAcctMore and fn_Check, which read m_DataBaseType rather than
        ' mFormInfo.
        m_DataBaseType = mFormInfo.eDataBaseType

        ' Account-style collection always uses OnLoadAcct; otherwise m_eLoadType decides, and any
        ' other value leaves vData2 empty and the tree with no nodes.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vData2 = OnLoadAcct()
        Else
            If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
                vData2 = OnLoadAcct()
            ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
                vData2 = OnLoadAcctMore()
            End If
        End If


        ' The first column of each row becomes the node text; the row itself is its Tag, of the
        ' table OnSelectFristAcct and the export take.
        vData2.TableName = "AcctData"
        For i As Integer = 0 To vData2.Rows.Count - 1
            With TVItems.Nodes.Add(vData2.Rows(i)(0))
                .Tag = vData2.Rows(i)
            End With
        Next

        OnSelectFristAcct(TVItems)
        Exit Sub
PError:
        ' Any failure while loading is shown in a message box, and the tree keeps the nodes added
        ' so far.
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '选择树节点后，加载
        On Error GoTo PError

        vAcct = e.Tag
        sDBName = vAcct(3)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        ' The year range is loaded before the periods; OnLoadYear queries through fn_TBName, so
        ' sDBName must already be set, as the line above ensures.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        Exit Sub
PError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    Private Function OnLoadAcct() As DataTable
        On Error GoTo PError
        Dim a As New ArrayList, vData As New DataTable, sSql As String
        Dim vTable As DataTable

        Dim vOrg As New ArrayList
        vTable = vData
        If bolConWithServer Then
            ' The database name is empty here, unlike the "master" used by OnTranProc.
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)

        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Column order matters: column 0 (DWDM) becomes the node text, column 1 is the "code|name"
        ' text, and column 3 (ZT_YHM) is read later as the schema name.
        sSql = " select distinct DWDM"
        sSql = sSql & ",DWDM || '|' || DWMC "
        sSql = sSql & ",DWMC"
        sSql = sSql & ",ZT_YHM"
        sSql = sSql & " from SYSCW.ST_YHZT"
        sSql = sSql & " ORDER BY ZT_YHM"
        mFormInfo.MyP8Client.CommandText = sSql
        vData = mFormInfo.MyP8Client.GetDataTable

        ' An empty result only shows a message; the table, or Nothing, is still returned.
        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("帐套不存在!", MsgBoxStyle.Critical)
        End If
        Return vData

PError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
        ' vTable still holds the empty table created at the start, because vData was replaced by
        ' the query result.
        Return vTable
    End Function
    Private Function OnLoadAcctMore() As DataTable
        Dim a As New ArrayList, vData As New DataTable
        Dim r As DataRow
        ' Uses the same four column names as OnLoadAcct so that OnLoadTree and vAcct(3) work the
        ' same way.
        vData.TableName = "AcctData"
        vData.Columns.Add("DWDM")
        vData.Columns.Add("DispName")
        vData.Columns.Add("DWMC")
        vData.Columns.Add("ZT_YHM")

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, m_DataBaseType, "", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        ' The first item of the returned list is a DataTable; the first column of each of its rows
        ' fills all four columns, so one name serves as code, display text, company name and
        ' schema.
        a = CommLib.DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "ST_DWXXK", 0)

        '取出所有账套
        If DirectCast(a(0), DataTable).Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical)
        Else
            For i As Integer = 0 To DirectCast(a(0), DataTable).Rows.Count - 1
                r = vData.NewRow
                r("DWDM") = DirectCast(a(0), DataTable).Rows(i)(0)
                r("DispName") = DirectCast(a(0), DataTable).Rows(i)(0)
                r("DWMC") = DirectCast(a(0), DataTable).Rows(i)(0)
                r("ZT_YHM") = DirectCast(a(0), DataTable).Rows(i)(0)
                vData.Rows.Add(r)
            Next
        End If
        Return vData

    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo PError
        Dim sSql As String
        Dim lBegYear, lEndYear As Integer

        ' The base year list is cleared first and refilled at the end with the computed range.
        MyBase.OnLoadYear(0, 0)

        ' Smallest and largest year of JL_DATE among HS_ZKBJ rows with ZKNAME 'CWZK' and ZKBJ '1'.
        sSql = "select min(to_char(JL_DATE,'yyyy'))"
        sSql = sSql & " ,max(to_char(JL_DATE,'yyyy'))"
        sSql = sSql & " from " & fn_TBName("HS_ZKBJ")
        sSql = sSql & " WHERE ZKNAME ='CWZK' "
        sSql = sSql & " AND ZKBJ ='1' "
        mFormInfo.MyP8Client.CommandText = sSql
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The query runs twice, once for each value.
        lBegYear = CommLib.clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(0), CommLib.clsComm.iDataFormat.iInteger)
        lEndYear = CommLib.clsComm.xFormat(mFormInfo.MyP8Client.GetDataTable.Rows(0)(1), CommLib.clsComm.iDataFormat.iInteger)

        ' When no year is found, the value formats to 0 or less and a fallback is used: with
        ' current year Y, the range runs from Y-20 to Y+5.
        If lBegYear <= 0 Then
            lBegYear = Year(Today) - 20
        End If
        If lEndYear <= 0 Then
            lEndYear = Year(Today) + 5
        End If

        MyBase.OnLoadYear(lBegYear, lEndYear)

        Exit Function
PError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo PError
        ' The base period list is cleared first and then filled with months 1 to 12, whatever year
        ' is chosen.
        MyBase.OnLoadPeriod(Nothing)

        Dim Count, a As Integer
        Dim arr1 As New ArrayList, arrTmp As ArrayList
        Count = mFormInfo.iBegYear
        For a = 1 To 12
            arr1.Add(a)
        Next

        MyBase.OnLoadPeriod(arr1)

        Exit Function
PError:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String, bolTmp As Boolean = False

        sSql = ""
        bolTmp = False

        ' Writes 12 monthly periods for CurYear; a failed write or a stopped progress returns
        ' False, which ends OnMyTranProc.
        If Not mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            '期间文件
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep() '2
        bolTmp = True

        Return bolTmp

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String, bolTmp As Boolean = False

        bolTmp = False

        '项目类型
        sSql = ""
        ' The query is empty, so what is written is left to xExport_ToFile for this file type.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep() '3
        bolTmp = True

        Return bolTmp

    End Function
    Private Function OnTranProject() As Boolean
        Dim sSql As String, bolTmp As Boolean = False
        Dim sBz As String
        bolTmp = False

        '项目
        sSql = ""
        ' Same pattern as OnTranProjectType: empty query, False on failure or stop, one progress
        ' step on success.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep() '3
        bolTmp = True

        Return bolTmp

    End Function
    Private Function OnTranAccount() As Boolean
        Dim sSql As String, bolTmp As Boolean = False

        bolTmp = False

        '科目
        sSql = "SELECT KMDM"
        sSql = sSql & ",KMMC"
        sSql = sSql & ",substr(KMDM,1,1)"
        sSql = sSql & ",case when JDGJZ='J' then 1 else -1 end"
        sSql = sSql & ",0"
        sSql = sSql + " from " + fn_TBName("HS_YKMK")

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount, "") Then
            Exit Function
        End If

        '5.科目
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep() '7
        bolTmp = True

        Return bolTmp

    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String, bolTmp As Boolean = False
        Dim iBegBal, iMaxProject, iPeriod As Integer
        Dim iTmp, iAY As Integer
        Dim bolHaveData As Boolean

        sSql = ""
        bolTmp = False

        ' OnIsZZGLBal chooses between the per-period export in the loop and a direct balance
        ' query.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' Runs one eVoucherTemp export per period. Only the first period omits the trailing
            ' True argument. One progress step is added after the loop.
            For iPeriod = BegPeriod To EndPeriod
                sSql = ""
                If iPeriod = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi) Then
                        Exit Function
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, True) Then
                        Exit Function
                    End If
                End If
            Next
            pAvi.xAddStep()
        Else

            ' Account code and balance YE for month BegPeriod only, sorted by code; with BegPeriod
            ' 3, only MON = 3 rows are read.
            sSql = " select KMDM"
            sSql = sSql & ",YE"
            sSql = sSql & ",0"
            sSql = sSql & " from " & fn_TBName("HS_KMYEK")
            sSql = sSql & " where MON = " & BegPeriod
            sSql = sSql & " order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep() '8
        End If


        bolTmp = True

        Return bolTmp

    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim vData As DataTable, sSql As String, bolTmp As Boolean = False
        Dim iPehm, iChargeCount As Integer, iProgressCount As Integer, iMaxProject As Integer

        bolTmp = False
        sSql = ""
        '凭证数据
        sSql = "SELECT m.PZID"
        sSql = sSql & ",m.NYR"
        sSql = sSql & ",to_char(m.NYR,'mm')"
        sSql = sSql & ",case when m.AL='1' then '收' when m.AL='2' then '付' else '转' end "
        sSql = sSql & ",m.I_LSH"
        sSql = sSql & ",m.I_APP"
        sSql = sSql & ",v.ZJKM"
        sSql = sSql & ",v.AY"
        ' YE goes to the debit column when JDGJZ is 'J' and to the credit column otherwise; the
        ' other column gets 0.
        sSql = sSql & ",case when v.JDGJZ='J' then v.ZJYE else 0 end"
        sSql = sSql & ",case when v.JDGJZ<>'J' then v.ZJYE else 0 end"
        sSql = sSql & ",0"
        sSql = sSql & ",0"
        sSql = sSql & ",m.RY_ZHZ"
        ' The alias is part of the table name passed in, so on Oracle this gives "schema.HS_YSFZ
        ' m".
        sSql = sSql & " from " & fn_TBName("HS_YSFZ m")
        sSql = sSql & " ," & fn_TBName("HS_PZJLK v")
        sSql = sSql & " where m.PZID = v.PZID"
        sSql = sSql & " and m.NYR between to_date('" & CommLib.clsComm.xFormat(DateSerial(CurYear, BegPeriod, 1), CommLib.clsComm.iDataFormat.iDate) & "','yyyy-mm-dd') "
        ' The end date is the first day of EndPeriod plus one month, minus one day; periods 2 to 4
        ' of year Y cover Y-02-01 to Y-04-30.
        sSql = sSql & " and to_date('" & CommLib.clsComm.xFormat(DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, DateSerial(CurYear, EndPeriod, 1))), CommLib.clsComm.iDataFormat.iDate) & "','yyyy-mm-dd')"
        ' Lines come out by date, then voucher, then line number I_REC.
        sSql = sSql & " order by m.NYR,m.PZID,v.I_REC"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        bolTmp = True

        Return bolTmp


    End Function
    Public Overrides Function OnMyTranProc() As Boolean

        On Error GoTo PError
        Dim sSql As String, bolTmp As Boolean = False
        Dim iPehm, iChargeCount As Integer, iProgressCount As Integer, iMaxProject As Integer
        Dim iTmp As Integer

        bolTmp = False

        ' The year, period range, export path and file selection are refreshed from the shared
        ' values at the start of each export.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 0

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file gets the period count EndPeriod - BegPeriod + 1, so periods 3 to 5 give
        ' 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            '定义文件
            Exit Function
        End If
        pAvi.xAddStep()

        ' Each step runs only when its file type was selected. A step that returns False stops the
        ' later ones, and the function returns False.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then   '期间
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then    '项目类型
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then   '项目
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then     '科目
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then   '凭证
                If Not OnTranGLVoucher() Then Exit Function

            End If
        End If
        ' Reached only when every selected step succeeded.
        mExportClass.OnExportOK()

        Return True
PError:
        ' On an error the failure is written to the log under sExportPath, and the function
        ' returns False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' True when the file type's numeric value is in the selected list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' On Oracle the schema is put in front, so "HS_YKMK" with sDBName "ABC" gives "ABC.HS_YKMK";
    ''' an alias is added after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sTmp As String

        If mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sTmp = sDBName & "." & sTableName
        Else
            sTmp = sTableName
        End If
        If sAliasName <> "" Then sTmp = sTmp & " " & sAliasName
        Return sTmp
    End Function
    ''' <summary>
    ''' Returns True when selecting sField from the table runs and Exec returns an empty string.
    ''' Empty arguments return False, and an error falls through PError, which also returns False.
    ''' </summary>
    Private Function fn_Check(ByVal sTables As String, ByVal sField As String) As Boolean
        On Error GoTo PError
        Dim bolTm As Boolean = False
        ' Uses its own client with m_sConn rather than mFormInfo.MyP8Client.
        Dim vP8 As New CommLib.P8Client(m_DataBaseType)
        Dim sSql As String
        If sField = "" Or sTables = "" Then Return bolTm

        sSql = "select " & sField & " from " & fn_TBName(sTables)
        vP8.ConnectionString = m_sConn
        vP8.CommandText = sSql
        If vP8.Exec = "" Then bolTm = True

        Return bolTm

PError:


    End Function


End Class
