' Reads ledgers of a finance package stored as FoxPro tables and exports their periods, item
' types, items, accounts, opening balances and vouchers through the shared export class. Ledgers
' come either from the tfsystem.ini table beside a chosen account file or from one chosen data
' folder, and each becomes a tree node tagged with its AcctData row. Selecting a node sets the
' connection string, ledger folder and begin and latest year and period, then fills the year and
' period lists. Running the transfer walks the checked nodes, repeats that setup for each ledger
' and starts the batch. The latest period's tables sit in the ledger folder and other periods'
' tables sit in year\period subfolders, which TF_TableName resolves for the queries.
Imports p8Form
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.clsReg
Imports CommLib.clsProgress
Imports CommLib.clsExportTran
Imports CommLib.clsFile
Imports SysProg
Imports System.Data
Imports System.IO

Public Class frmTFFoxProv
    Inherits frmP8Form
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' The current ledger's AcctData row. Code reads it by position (0 ledger number, 2 database
    ''' folder, 9 begin period text), so the column order built in both loaders must stay the same.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As DBExpand.eDataBaseType = eDataBaseType.eDB_FoxProv
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string for the current ledger, set by OnLoadTreeItem or iniTranPar before any
    ''' year or export query runs on MyP8Client.
    ''' </summary>
    Private m_sConn As String

    Private BegDate As String
    Private EndDate As String
    ''' <summary>
    ''' Ledger folder; in account-file mode it is built from the account file's location and the
    ''' ledger number rather than taken from the row.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Begin year and period come from xSetBegin; the end pair is the ledger's latest period from
    ''' tfztinfo.ini row '03', which TF_TableName treats as the tables in the ledger folder itself.
    ''' </summary>
    Private m_BngYear As Long
    Private m_EndYear As Long
    Private m_BngPeriod As Long
    Private m_EndPeriod As Long
    ''' <summary>
    ''' Begin period text from the row's QYQJ column; empty for a data-folder ledger.
    ''' </summary>
    Private m_QYQJ As String
    ''' <summary>
    ''' Folder in which the .dbf files are checked for existence before optional tables are added to
    ''' a query.
    ''' </summary>
    Private wsPath As String
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_FoxProv}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "rock.ini"
        mFormInfo.AcctFileCaption = "天风帐套文件(tfsystem.ini)"
        mFormInfo.DataUsePath = True
        mFormInfo.DataFileCaption = "天风数据文件"
        MyBase.OnP8Start(mFormInfo)

    End Sub
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim bol As Boolean
        Dim i As Long
        Dim sName As String, sParaPath As String
        Dim vReturn As New ArrayList
        Dim ht As New Hashtable

        sParaPath = "" : sName = "" : bol = False
        Dim rv() As String
        ' Each value name under this key is split at "@"; the part before it is the product name,
        ' and the value holds a path inside the install folder.
        rv = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\MS Setup (ACME)\Table Files", "")
        If rv.Length > 0 Then
            For i = 0 To rv.Length - 1
                sName = Microsoft.VisualBasic.Left(rv(i), InStr(rv(i), "@") - 1)
                If sName Like "天风*" Then
                    sParaPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\MS Setup (ACME)\Table Files", rv(i), ""))
                    ' Two levels up from the stored path is taken as the install folder, and it is
                    ' kept only if tfwin.exe is there.
                    sParaPath = clsFile.GetParentPath(clsFile.GetParentPath(sParaPath))
                    If Directory.Exists(sParaPath) Then
                        If File.Exists(sParaPath + "\tfwin.exe") Then
                            ht = New Hashtable
                            ht.Add("sName", sName)
                            ht.Add("sPara", sParaPath)
                            vReturn.Add(ht)
                            bol = True
                        End If
                    End If
                End If
            Next
        End If
        ' The program-menu lookup runs only when no registry entry passed both checks.
        If Not bol Then
            sParaPath = xOnGet_ProgramMenuItemPath("天风管理软件", "天风财务软件")
            If Not sParaPath = "" Then
                sName = "天风财务软件"
                ' ht is still the empty table created at the start here, because it is replaced
                ' only when a registry match also sets bol.
                ht.Add("sName", sName)
                ht.Add("sPara", sParaPath)
                vReturn.Add(ht)
            End If
        End If
        Return vReturn
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ProvErr
        Dim bolSuccess As Boolean = False
        If Not StartPara = "" Then
            ' The account file is expected in a sys subfolder of the install folder; any error
            ' falls through to return False.
            If File.Exists(StartPara + "\sys\tfsystem.ini") Then
                mFormInfo.mAcctFile = StartPara + "\sys\tfsystem.ini"
                Me.cobServer.Text = StartPara + "\sys\tfsystem.ini"
                bolSuccess = True
            End If
        End If
ProvErr:
        Return bolSuccess
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ProvErr
        Dim dt As New DataTable
        Dim vReturn As DataTable = dt
        Dim strSQL As String
        Dim strConnection As String
        ' The connection points at the folder holding the account file, so its .ini files are
        ' queried as tables.
        strConnection = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, clsFile.GetParentPath(Trim(mFormInfo.mAcctFile)), "", "", "", txtUID.Text, txtPWD.Text, "", "", "")
        strSQL = "select ntf_set_1 "                '帐套编号
        strSQL += ",mtf_set_1 "
        strSQL += ",ltf_set_1 "
        strSQL += ",itf_set_2 "
        strSQL += ",left(ctf_set_2,7)"

        strSQL += " from tfsystem.ini"
        ' Only rows whose id is ZT describe ledgers; the five columns map in order to number,
        ' name, FengBi, database and QYQJ below.
        strSQL += " where upper(ctf_id) = 'ZT'"
        mFormInfo.MyP8Client.ConnectionString = strConnection
        mFormInfo.MyP8Client.CommandText = strSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        Dim dtAcct As New DataTable
        dtAcct.TableName = "AcctData"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("DBName")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dtAcct.Columns.Add("UID")
        dtAcct.Columns.Add("PWD")
        dtAcct.Columns.Add("DispName")
        dtAcct.Columns.Add("FengBi")
        dtAcct.Columns.Add("QYQJ")
        ' On no rows vReturn is returned, which is the first empty table without columns, not
        ' dtAcct.
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无天风财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return vReturn
        End If
        Dim i As Integer
        Dim dr As DataRow
        For i = 0 To dt.Rows.Count - 1
            ' Rows with an empty ledger number are skipped.
            If Not xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then Continue For
            dr = dtAcct.NewRow
            dr("ZtBh") = xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
            dr("ZtName") = xFormat(dt.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            dr("DBName") = xFormat(dt.Rows(i)(3), clsComm.iDataFormat.iString, Nothing, 0)
            dr("ServerName") = Me.cobServer.Text
            dr("DBType") = Me.m_DataBaseType
            dr("UID") = txtUID.Text
            dr("PWD") = txtPWD.Text
            ' DispName is "number|name"; the tree shows it and iniTranPar takes the part after "|"
            ' as the company name.
            dr("DispName") = xFormat(dt.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & xFormat(dt.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
            dr("FengBi") = xFormat(dt.Rows(i)(2), clsComm.iDataFormat.iString, Nothing, 0)
            dr("QYQJ") = xFormat(dt.Rows(i)(4), clsComm.iDataFormat.iString, Nothing, 0)
            dtAcct.Rows.Add(dr)
        Next
        Return dtAcct
' Errors show the message and return the empty table, so the tree gets no nodes.
ProvErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vReturn
    End Function
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtAcct As New DataTable
        dtAcct.TableName = "AcctData"
        dtAcct.Columns.Add("ZtBh")
        dtAcct.Columns.Add("ZtName")
        dtAcct.Columns.Add("DBName")
        dtAcct.Columns.Add("ServerName")
        dtAcct.Columns.Add("DBType")
        dtAcct.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dtAcct.Columns.Add("UID")
        dtAcct.Columns.Add("PWD")
        dtAcct.Columns.Add("DispName")
        dtAcct.Columns.Add("FengBi")
        dtAcct.Columns.Add("QYQJ")
        If Directory.Exists(sFile) Then
            Dim dr As DataRow
            dr = dtAcct.NewRow
            ' For a folder named tf001 the number is the last three characters, "001", and the
            ' display name becomes "001|tf001".
            dr("ZtBh") = Microsoft.VisualBasic.Right(clsComm.xGetFileNameWOExt(sFile), 3)
            dr("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            dr("DBName") = sFile
            dr("ServerName") = Me.cobServer.Text
            dr("DBType") = m_DataBaseType
            dr("UID") = txtUID.Text
            dr("PWD") = txtPWD.Text
            dr("DispName") = Microsoft.VisualBasic.Right(clsComm.xGetFileNameWOExt(sFile), 3) + "|" + clsComm.xGetFileNameWOExt(sFile)
            dr("FengBi") = clsComm.xGetFileNameWOExt(sFile)
            dr("QYQJ") = ""
            dtAcct.Rows.Add(dr)
        End If
        Return dtAcct
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ProvErr
        Dim strSQL As String = ""
        ' Row '03' holds the latest period: characters 1–4 are read as the year and 7–8 as the
        ' period, so "05" there gives period 5.
        strSQL = "select cTf_Set_1 from tfztinfo.ini "
        strSQL += " where cTf_id = '03' "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            m_EndYear = xFormat(Microsoft.VisualBasic.Left(dt.Rows(0)(0), 4), clsComm.iDataFormat.iInteger, Nothing, 0)
            m_EndPeriod = xFormat(Microsoft.VisualBasic.Mid(dt.Rows(0)(0), 7, 2), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        '现在已经确定年了,可以确定名字了
        If m_EndYear = 0 Or m_EndPeriod = 0 Then
            ' If the query found nothing, the year and period kept from the previous ledger are
            ' checked here instead, since this method does not reset them.
            ModPub.MsgBox("无可用年度!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' xSetBegin must run after the end values are known, because a ledger without QYQJ copies
        ' them as its begin.
        xSetBegin()
        MyBase.OnLoadYear(m_BngYear, m_EndYear)

        Exit Function
ProvErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' The begin year and period of this ledger. QYQJ comes from left(ctf_set_2,7): its first four
    ''' characters give the begin year and its last two the begin period. A data-folder ledger has
    ''' no QYQJ, so begin falls back to the latest period.
    ''' </summary>
    Private Sub xSetBegin()
        If mFormInfo.mAcctFile <> "" And m_QYQJ <> "" Then
            m_BngYear = xFormat(Microsoft.VisualBasic.Left(m_QYQJ, 4), clsComm.iDataFormat.iInteger, Nothing, 0)
            m_BngPeriod = xFormat(Microsoft.VisualBasic.Right(m_QYQJ, 2), clsComm.iDataFormat.iInteger, Nothing, 0)
        Else
            ' With begin equal to latest, OnLoadPeriod lists only the latest period.
            m_BngYear = m_EndYear
            m_BngPeriod = m_EndPeriod
        End If
    End Sub

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ProvErr
        MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer
        Dim j As Long
        Dim k As Long
        Dim vDataProject As New ArrayList
        ' Example: begin period 3 in one year and latest period 5 in the next. Choosing the first
        ' year lists 3 to 12, choosing the next lists 1 to 5. Within one year with begin above
        ' latest, the list is empty.
        i = mFormInfo.iBegYear
        j = m_BngPeriod
        k = m_EndPeriod
        If m_BngYear < m_EndYear Then
            If i > m_BngYear Then j = 1
            If i < m_EndYear Then k = 12
        End If
        ' Lists periods from begin to latest. When the ledger spans years, a year after the begin
        ' year starts at period 1 and a year before the latest year runs to period 12.
        For v As Integer = j To k
            vDataProject.Add(v)
        Next
        MyBase.OnLoadPeriod(vDataProject)
        Exit Function
ProvErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function


    ''' <summary>
    ''' Walks the tree recursively; e is the TreeView or a TreeNode, read late-bound through Nodes.
    ''' Each checked leaf tagged with a DataRow is transferred in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node As TreeNode
        For Each node In e.Nodes
            ' Unchecked nodes and nodes with children are searched again, so checked ledgers at
            ' any depth are found.
            If node.Checked = True AndAlso node.Nodes.Count = 0 AndAlso node.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(node)
            Else
                GetNode(node)
            End If
        Next

    End Function

    ''' <summary>
    ''' Repeats OnLoadTreeItem's setup for one checked ledger without touching the lists, then
    ''' starts the batch for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean '循环控制函数
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        m_QYQJ = vAcct.Item(9)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If mFormInfo.mAcctFile <> "" Then
            ' The ledger folder is two levels above the account file plus "tf" and the number
            ' formatted with "000", the same path OnLoadTreeItem builds.
            mDBName = clsFile.GetParentPath(clsFile.GetParentPath(Trim(mFormInfo.mAcctFile))) + "\tf" + Format(vAcct(0), "000")
        Else
            mDBName = vAcct.Item(2)
        End If
        ' Server mode passes the combo text as server; otherwise the IP, instance and port boxes
        ' are used.
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, _
            mFormInfo.eDataBaseType, _
            mDBName, _
            Me.cobServer.Text, _
            "", "", _
           txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = "select cTf_Set_1 from tfztinfo.ini  where cTf_id = '03' "
        Dim dtYear As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtYear) OrElse dtYear.Rows.Count = 0 Then
            ' Unlike OnLoadYear, a missing row resets the end values to 0 here, so TF_TableName
            ' does not reuse the previous ledger's latest period.
            m_EndYear = 0 : m_EndPeriod = 0
        Else
            m_EndYear = xFormat(Microsoft.VisualBasic.Left(dtYear.Rows(0)(0), 4), clsComm.iDataFormat.iInteger, Nothing, 0)
            m_EndPeriod = xFormat(Microsoft.VisualBasic.Mid(dtYear.Rows(0)(0), 7, 2), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If
        xSetBegin()
        If Not mFormInfo.mAcctFile = "" Then
            wsPath = clsFile.GetParentPath(clsFile.GetParentPath(Trim(mFormInfo.mAcctFile))) + "\tf" + Format(vAcct(0), "000")
        Else
            wsPath = xFormat(vAcct(2), clsComm.iDataFormat.iString, Nothing, 0)
        End If

        ' All per-ledger fields (m_sConn, the end and begin values, wsPath) must be set before
        ' this call.
        OnTranBatch()
    End Function
    ''' <summary>
    ''' Sets up a one-bar progress sized by clsProStep, transfers every checked ledger, then calls
    ''' OnTranBatchOK once for the whole run.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        Dim objProStep As clsProStep

        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        objProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(objProStep.OnGetSetp, 0)
        GetNode(TVItems)
        OnTranBatchOK()
    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ProvErr
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        ' Account mode reads ledgers from the account file set on the form (the argument is not
        ' used there); data mode treats vData as a ledger folder.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(mFormInfo.AcctFile)
        Else
            dt = OnLoadDataFile(vData)
        End If
        Dim tv0 As TreeNode
        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            ' One top-level node per row, labelled with DispName (column 7) and tagged with the
            ' row itself.
            tv0 = TVItems.Nodes.Add(dt.Rows(i).Item(7))
            tv0.Tag = dt.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ProvErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub


    ''' <summary>
    ''' Runs when a ledger node is chosen. The order matters: the connection and QYQJ must be set
    ''' before OnLoadYear, and OnLoadPeriod needs the begin and end periods that OnLoadYear sets.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            m_QYQJ = vAcct.Item(9)
            txtCustName.Text = e.Text
            If mFormInfo.mAcctFile <> "" Then
                mDBName = clsFile.GetParentPath(clsFile.GetParentPath(Trim(mFormInfo.mAcctFile))) + "\tf" + Format(vAcct(0), "000")
            Else
                mDBName = vAcct.Item(2)
            End If
            If bolConWithServer Then
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, _
                mFormInfo.eDataBaseType, _
                mDBName, _
                Me.cobServer.Text, _
               "", "", _
               txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            If mFormInfo.mAcctFile <> "" Then
                wsPath = clsFile.GetParentPath(clsFile.GetParentPath(Trim(mFormInfo.mAcctFile))) + "\tf" + Format(vAcct(0), "000")
            Else
                wsPath = xFormat(vAcct(2), clsComm.iDataFormat.iString, Nothing, 0)
            End If
        End If

    End Sub

    Public Overrides Function OnMyTranProc() As Boolean
        Dim vReturn As Boolean = False

        ' The selected year and period range are copied from the shared globals at the start of
        ' each ledger's export.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '一、初始化导出辅助对象
        vReturn = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, _
            sExportPath, _
           mFormInfo.eDataBaseType, _
            iExportInfo, _
            EndPeriod - BegPeriod + 1, _
           CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        '---------------------------------------------------------------------------------
        ' The account, balance and voucher queries carry one item column, so the count is set
        ' here too, for runs that do not export the project types.
        iMaxProjectCount = 1
        ' Each step runs only if its file type is selected, and the first failure ends the method
        ' with False before OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '二、基础信息ok
            '期间表
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            '核算项目类别
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then '09
                If Not OnTranProjectType() Then Exit Function
            End If
            '核算项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then '08
                If Not OnTranProject() Then Exit Function
            End If
            '科目表
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then '04
                If Not OnTranAccount() Then Exit Function
            End If
            '科目期初数据
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then '05
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then '06
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        vReturn = True

        Return vReturn
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        Dim vReturn As Boolean = False
        ' Each of the rows 01 to 06 holds two periods in cTf_Set_2. Row n yields period 2n-1 from
        ' characters 1–4 (start) and 6–9 (end), and period 2n from characters 11–14 and 16–19, as
        ' CurYear-MM-DD text; row 03 gives periods 5 and 6.
        strSQL = "select val(cTf_id) * 2 - 1"
        strSQL = strSQL + ",'" & CurYear & "' + '-' + substr(cTf_Set_2,1,2) + '-' + substr(cTf_Set_2,3,2)"
        strSQL = strSQL + ",'" & CurYear & "' + '-' + substr(cTf_Set_2,6,2) + '-' + substr(cTf_Set_2,8,2)"
        strSQL = strSQL + " from  " & TF_TableName(CurYear, EndPeriod, "tfztinfo.ini")
        ' Both halves read the same six rows, and order by 1 interleaves them into periods 1 to
        ' 12.
        strSQL += " Where cTf_id in ('01','02','03','04','05','06')"
        strSQL += " union all"
        strSQL += " select val(cTf_id) * 2 "
        strSQL = strSQL + ",'" & CurYear & "' + '-' + substr(cTf_Set_2,11,2) + '-' + substr(cTf_Set_2,13,2)"
        strSQL = strSQL + ",'" & CurYear & "' + '-' + substr(cTf_Set_2,16,2) + '-' + substr(cTf_Set_2,18,2)"
        strSQL = strSQL + " from " & TF_TableName(CurYear, EndPeriod, "tfztinfo.ini")
        strSQL += " Where cTf_id in ('01','02','03','04','05','06')"
        strSQL += " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, _
            CommLib.clsExportTran.eExportFileType.iExportPeriod, _
            mFormInfo.MyP8Client, _
            strSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vReturn = True
        Return vReturn
    End Function

    ''' <summary>
    ''' Emits four fixed item types, BM, GR, SL and KH, the codes OnTranAccount maps from cfzhs.
    ''' Each select uses distinct over tf_kmbm, so it yields one row only when that table has rows.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        Dim vReturn As Boolean = False
        ' Later exports pass iMaxProjectCount. OnMyTranProc sets the same value before the steps,
        ' for runs where this export is not selected.
        iMaxProjectCount = 1
        '----------------------------
        strSQL = "SELECT distinct 'BM'"
        strSQL += ",'部门核算' from tf_kmbm "
        strSQL += " Union All SELECT distinct 'GR'"
        strSQL += ",'个人核算' from tf_kmbm "
        strSQL += " Union All SELECT distinct 'SL'"
        strSQL += ",'数量金额' from tf_kmbm "
        strSQL += " Union All SELECT distinct 'KH'"
        strSQL += ",'往来业务' from tf_kmbm "
        strSQL += " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, _
           CommLib.clsExportTran.eExportFileType.iExportProjectType, _
         mFormInfo.MyP8Client, _
            strSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vReturn = True
        Return vReturn
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        Dim vReturn As Boolean = False
        Dim bol As Boolean
        '----------------------------
        bol = File.Exists(wsPath + "\tf_bmbm.dbf")
        ' Each item source is added only if its .dbf exists in wsPath, and each added part except
        ' the last ends in "Union All".
        strSQL = ""
        If bol Then
            strSQL = " SELECT 'BM',nvl(ccode,'') ,nvl(cname,''),'',1,1 from tf_bmbm where cclas='BM' Union All "
            strSQL += " SELECT 'GR',nvl(ccode,'') ,nvl(cname,''),'',1,1 from tf_bmbm where cclas='GR' Union All "
        End If
        bol = File.Exists(wsPath + "\tf_khbm.dbf")
        If bol Then
            strSQL += " SELECT 'KH',nvl(ccode,'') ,nvl(cname,''),'',1,1 from tf_khbm  Union All "
        End If
        bol = File.Exists(wsPath + "\tf_slhs.dbf")
        If bol Then
            ' Quantity items use account code plus item code, the same key OnTranGLBal and
            ' OnTranGLVoucher use for SL.
            strSQL += " SELECT 'SL',nvl(trim(ckema)+trim(ccode),'') ,nvl(trim(cname)+trim(cggxh),''),'',1,1 from tf_slhs "
        End If
        ' Drops a trailing "Union All" (9 characters); with only tf_khbm present the query reduces
        ' to that single select.
        If Microsoft.VisualBasic.Right(Trim(strSQL), 9) = "Union All" Then
            strSQL = Trim(strSQL)
            strSQL = Microsoft.VisualBasic.Left(strSQL, Len(strSQL) - 9)
        End If
        If Not strSQL = "" Then strSQL += " order by 1,2"
        ' With no source tables an empty project file is still written.
        If strSQL = "" Then
            If Not mExportClass.xExportZeroFile(sExportPath, _
                CommLib.clsExportTran.eExportFileType.iExportProject, pAvi) Then
                Exit Function
            End If
        Else
            If Not mExportClass.xExport_ToFile(sExportPath, _
                 CommLib.clsExportTran.eExportFileType.iExportProject, _
                mFormInfo.MyP8Client, _
                 strSQL, pAvi, False, 1, "") Then Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vReturn = True
        Return vReturn
    End Function
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        Dim vReturn As Boolean = False
        '----------------------------
        strSQL = "SELECT ckema"
        strSQL += ",ckemg"
        strSQL += ",left(ckmlx,1)"
        ' The direction becomes 1 for debit and -1 for credit: "自动" is debit when the type starts
        ' with 1 or 4, otherwise only "借方" is debit. Type 4 under "自动" gives 2 - 1 = 1.
        strSQL += ",iif(cyefx='自动',iif(left(ckmlx,1)='1' or  left(ckmlx,1)='4',2,0), iif(cyefx='借方',2,0)) - 1"
        strSQL += ",iif(cfzhs<>'',1,0)"
        ' Empty cfzhs gives two spaces; any unlisted non-empty value falls to KH.
        strSQL += ",iif(cfzhs='','  ',iif(cfzhs='部门核算','BM',iif(cfzhs='个人核算','GR',iif(cfzhs='数量金额','SL','KH'))))"

        strSQL = strSQL + " FROM " + TF_TableName(CurYear, EndPeriod, "tf_kmbm")
        strSQL += " where ckema <> ''"

        strSQL += " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, _
           CommLib.clsExportTran.eExportFileType.iExportAccount, _
         mFormInfo.MyP8Client, _
            strSQL, pAvi, False, CLng(iMaxProjectCount), "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        vReturn = True
        Return vReturn
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""
        Dim i As Integer
        Dim bolZZGLBal As Boolean = False       '判断是否转总账期汇总表
        bolZZGLBal = clsFormExpand.OnIsZZGLBal(mFormInfo)
        Dim vReturn As Boolean = False
        Dim bol As Boolean

        ' Period-summary mode writes one block per period, joining that period's tf_kmbm to the
        ' latest one to get each account's direction.
        If bolZZGLBal Then
            For i = BegPeriod To EndPeriod
                strSQL = " SELECT c.ckema"
                strSQL += "," & i
                ' The amount is (yljjf - yjfje) - (yljdf - ydfje) + yqcye, kept as is when cqcfx
                ' equals the account's direction and negated otherwise.
                strSQL += ",iif(c.cqcfx=iif(a.cyefx='自动',iif(left(a.ckmlx,1)='1' or  left(a.ckmlx,1)='4','借','贷'), left(a.cyefx,2)),(c.yljjf-c.yjfje)-(c.yljdf-c.ydfje)+c.yqcye,((c.yljjf-c.yjfje)-(c.yljdf-c.ydfje)+c.yqcye)* -1)"
                strSQL += ",0"
                strSQL += ",c.yjfje "
                strSQL += ",c.ydfje "
                strSQL += ",0,0 "
                strSQL = strSQL + " FROM " + TF_TableName(CurYear, i, "tf_kmbm") + " as c"
                strSQL = strSQL + " inner join " + TF_TableName(CurYear, EndPeriod, "tf_kmbm") + " as a on a.ckema=c.ckema"
                strSQL += " where c.ckema<>'' "
                strSQL += " order by 1,2"
                If Not mExportClass.xExport_ToFile(sExportPath, _
                          CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                        mFormInfo.MyP8Client, _
                           strSQL, pAvi, (i > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Opening balances come from the begin period's tables: optional customer, department
            ' and quantity detail rows when their .dbf exists, then account rows with an empty
            ' item code.
            bol = File.Exists(wsPath + "\" & TF_TableName(CurYear, BegPeriod, "tf_khhs") + ".dbf")
            If bol Then
                strSQL = " SELECT c.ckema "
                strSQL += ",c.ccode"
                strSQL += ",iif(c.cqcfx=iif(a.cyefx='自动',iif(left(a.ckmlx,1)='1' or  left(a.ckmlx,1)='4','借','贷'), left(a.cyefx,2)),c.yqcye,c.yqcye* -1)"
                strSQL += ",0"
                strSQL = strSQL + " from " + TF_TableName(CurYear, BegPeriod, "tf_khhs") + " as c"
                strSQL = strSQL + " inner join " + TF_TableName(CurYear, EndPeriod, "tf_kmbm") + " as a on a.ckema=c.ckema"
                strSQL += " where c.ckema<>'' "
                strSQL += " Union All"
            End If
            bol = File.Exists(wsPath + "\" & TF_TableName(CurYear, BegPeriod, "tf_bmhs") + ".dbf")
            If bol Then
                strSQL += " SELECT c.ckema "
                strSQL += ",c.ccode"
                strSQL += ",iif(c.cqcfx=iif(a.cyefx='自动',iif(left(a.ckmlx,1)='1' or  left(a.ckmlx,1)='4','借','贷'), left(a.cyefx,2)),c.yqcye,c.yqcye* -1)"
                strSQL += ",0"
                strSQL = strSQL + " from " + TF_TableName(CurYear, BegPeriod, "tf_bmhs") + " as c"
                strSQL = strSQL + " inner join " + TF_TableName(CurYear, EndPeriod, "tf_kmbm") + " as a on a.ckema=c.ckema"
                strSQL += " where c.ckema<>'' "
                strSQL += " Union All"
            End If
            bol = File.Exists(wsPath + "\" & TF_TableName(CurYear, BegPeriod, "tf_slhs") + ".dbf")
            If bol Then
                strSQL += " SELECT c.ckema "
                strSQL += ",trim(c.ckema)+trim(c.ccode)"
                strSQL += ",iif(c.cqcfx=iif(a.cyefx='自动',iif(left(a.ckmlx,1)='1' or  left(a.ckmlx,1)='4','借','贷'), left(a.cyefx,2)),c.yqcye,c.yqcye* -1)"
                strSQL += ",0"
                strSQL = strSQL + " from " + TF_TableName(CurYear, BegPeriod, "tf_slhs") + " as c"
                strSQL = strSQL + " inner join " + TF_TableName(CurYear, EndPeriod, "tf_kmbm") + " as a on a.ckema=c.ckema"
                strSQL += " where c.ckema<>'' "
                strSQL += " Union All"
            End If

            ' This account-level select always closes the query, so every "Union All" added above
            ' is followed by a select.
            strSQL += " SELECT c.ckema"
            strSQL += ",''"
            strSQL += ",iif(c.cqcfx=iif(a.cyefx='自动',iif(left(a.ckmlx,1)='1' or  left(a.ckmlx,1)='4','借','贷'), left(a.cyefx,2)),c.yqcye,c.yqcye* -1)"
            strSQL += ",0"
            strSQL = strSQL + " FROM " + TF_TableName(CurYear, BegPeriod, "tf_kmbm") + " as c"
            strSQL = strSQL + " inner join " + TF_TableName(CurYear, EndPeriod, "tf_kmbm") + " as a on a.ckema=c.ckema"
            strSQL += " where c.ckema<>'' "

            strSQL += " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, _
                CommLib.clsExportTran.eExportFileType.iExportGLBal, _
               mFormInfo.MyP8Client, _
               strSQL, pAvi, False, CLng(iMaxProjectCount), "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        vReturn = True
        Return vReturn
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        Dim vReturn As Boolean = False

        For i As Integer = BegPeriod To EndPeriod
            '-------------------头部,表体一各记录生成一个头部import信息记录!-------------------------------------
            strSQL = ""
            ' Voucher ID is the period, corde and the last four characters of the trimmed cpgha;
            ' the type is cpgha without those four, so "AB0012" gives type "AB" and number "0012".
            strSQL = strSQL + "SELECT '" & i & "' + corde + right(trim(m.cpgha),4) "                         '1-凭证ID
            strSQL += ",m.driqi"                                        '2-制单日期
            strSQL = strSQL + "," & i & ""   '3-会计期间
            strSQL += ",left(m.cpgha , len(trim(m.cpgha))-4)"           '4-凭证类型
            strSQL += ",right(trim(m.cpgha),4)"                         '5-凭证号
            strSQL += ",m.nfdzs"                                        '6-附件张数
            strSQL += ",b.ckema"                                        '7-科目编码
            strSQL += ",iif(trim(b.cclas)='SL',trim(b.ckema)+trim(b.ccode),b.ccode)"                        '8-项目编码
            strSQL += ",b.czaya"                                        '9-摘要
            strSQL += ",b.yjfje"                                        '10-借方发生额
            strSQL += ",b.ydfje"                                        '11-贷方发生额
            strSQL += ",0"                                              '12-借方数量
            strSQL += ",0"                                              '13-贷方数量
            strSQL += ",m.czdxm"                                        '14-制单人
            strSQL += ",b.nrecn"                                        '15-分录号

            strSQL = strSQL + " FROM " + TF_TableName(CurYear, i, "tf_pzk") + " as m "
            '分录表
            strSQL = strSQL + " inner Join " + TF_TableName(CurYear, i, "tf_pzkq") + " as b on m.cpgha = b.cpgha"
            strSQL += " where b.ckema<> ''"
            ' Sorted by date, type, number and line number (columns 2, 4, 5, 15).
            strSQL += vbCrLf + " order by 2,4,5,15"

            If Not mExportClass.xExport_ToFile(sExportPath, _
                CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                 mFormInfo.MyP8Client, _
                strSQL, pAvi, False, CLng(iMaxProjectCount), "") Then Exit Function
            If pAvi.xStoped Then Exit Function
        Next
        pAvi.xAddStep()
        vReturn = True
        Return vReturn
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' The selected file types are stored as numbers, so the enum's numeric value is looked up.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function TF_TableName(ByVal iYear As Long, ByVal iPeriod As Long, ByVal sTableName As String) As String
        ' The ledger's latest period uses the bare table name in the ledger folder; any other
        ' gives "year\PP\table", so period 3 of year Y is "Y\03\tf_kmbm".
        If iYear = m_EndYear And iPeriod = m_EndPeriod Then
            Return sTableName
        Else
            Return iYear & "\" & Format(iPeriod, "00") & "\" & sTableName
        End If
    End Function
End Class
