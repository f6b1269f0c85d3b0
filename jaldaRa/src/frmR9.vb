' Exports general-ledger and fixed-asset data from a selected account database on SQL Server or
' Oracle into export files, as a form that fills in the hooks of a base transfer framework.
' Loading builds a tree of account databases, and selecting a node loads that database's year
' range and periods. A transfer runs on a background progress helper: WorkProc walks the checked
' nodes and calls the base batch routine, and OnMyTranProc picks one of two query families, 95 or
' 97, from a version value and a probe for a GL_Yeb table. The chosen family runs each selected
' export in a fixed order, and later steps read state that earlier steps leave in fields:
' m_PK_Corp, vProj and iMaxProjectCount. Every table name goes through fn_TbName, which adds the
' database name as an owner prefix on Oracle.
Option Strict Off
Option Explicit On

Imports System.Math
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsExportTran
Imports CommLib.clsReg
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports p8Form
Imports SysProg.SysProgress

''' <summary>
''' Keeps the per-run state in fields so the query builders share the current database, year and
''' period range without passing parameters.
''' </summary>
Public Class frmR9

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' Settings handed to the base in OnP8Start. Its MyP8Client is the one client shared by the
    ''' loading and export queries, so each method sets CommandText, and ConnectionString where
    ''' needed, before reading. GetSQLValues and fn_Check open their own clients instead.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' OnTranTableProc forwards this as the single entry of its list. Nothing in this class assigns
    ''' it after initialisation.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row taken from the tree node being loaded or exported. Column 3 holds the database name in
    ''' account mode and column 2 otherwise. Column 2 also serves as the Oracle owner in
    ''' OnMyTranProc's table probe.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress helper built for each transfer in OnTranProc. Every export step checks its Stoped
    ''' flag and calls AddStep after a successful write.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper
    ''' <summary>
    ''' Number of periods in the run, passed to the definition-file export.
    ''' </summary>
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Copies of the base year and period values taken at construction. OnMyTranProc copies them
    ''' again at the start of each transfer, which matters because the depreciation exports can
    ''' lower EndPeriod to 12.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of category code columns handed to the account, balance and voucher exports.
    ''' OnTranProjectType95 sets it to 4 and OnTranProjectType97 sets it to the number of codes in
    ''' vProj, so those exports rely on the category step having run earlier in the same transfer.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection string used while browsing the tree, years and periods. m_DataConn is rebuilt in
    ''' OnMyTranProc for the export itself and is the one fn_Check uses.
    ''' </summary>
    Private m_sConn As String
    Private m_DataConn As String
    Private BegDate As String
    Private EndDate As String
    Private m_Curdbname As String
    ''' <summary>
    ''' Filled in OnTranProc_R97 from GL_ZTCS before any 97 step runs, and every 97 query accepts
    ''' rows whose gsdm equals it. The 95 path leaves it empty.
    ''' </summary>
    Private m_PK_Corp As String = ""
    ''' <summary>
    ''' Category codes read in OnTranProjectType97 and indexed by OnTranAccount97. It stays Nothing
    ''' until that step runs.
    ''' </summary>
    Private vProj As Object

    '*****p8程序框事件＊＊＊＊＊＊＊＊＊＊

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is called once with Nothing before mFormInfo is configured and again afterwards
        ' with the filled settings. Those settings are database collection, SQL Server or Oracle
        ' sources, both the ledger and fixed-asset export kinds, and SQL Server as the default.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin, CommLib.clsComm.eExportInfo.iExportInfo_FA}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        ' Reports one candidate source when the current user's registry holds a non-empty
        ' ServerName under the product key. The source is a hashtable with the display name in
        ' sName and the server in sPara; without that value the returned list is empty.
        Dim v As ArrayList
        Dim vPara As Hashtable
        Dim sServerName, sTmpName As String

        vPara = New Hashtable
        v = New ArrayList

        sTmpName = ""

        sServerName = RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
        If sServerName <> "" Then
            sName = "安易2000ERP"
            vPara.Add("sName", sName)
            vPara.Add("sPara", sServerName)
            v.Add(vPara)
        End If
        Return v
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        '自动定位产品

        On Error GoTo Err_

        ' Fills the server box for automatic detection. An empty StartPara returns False at once.
        ' Otherwise a registry ServerName takes priority over StartPara and also sets the account
        ' server and user name. Any error lands on Err_ with the result still False.
        Dim sServerName As String

        OnAutoSearch = False

        If StartPara = "" Then
            Exit Function
        End If


        sServerName = RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
        If sServerName <> "" Then
            mFormInfo.AcctServer = RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")

            mFormInfo.AcctUid = RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "UserName", "")
        Else
            sServerName = StartPara
        End If

        cobServer.Text = sServerName

        Return True

Err_:

    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        ' Ignores the incoming dbname list and forwards to the base a one-item list holding
        ' m_sFile.
        Dim tmpv As New ArrayList

        tmpv.Add(m_sFile)
        MyBase.OnTranTableProc(tmpv, v)

    End Sub

    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        '获取给定帐套年份的期间数
        Dim x As ArrayList
        Dim tmpEndPeriod, tmpBegPeriod, tmpDays As Integer
        Dim tmpCount, tmpPeriods As Integer

        x = New ArrayList
        tmpCount = 0        '计算期间数
        tmpPeriods = 0
        tmpDays = mFormInfo.iBegYear
        If tmpEndPeriod <= 0 Then tmpEndPeriod = 12

        For i As Integer = 0 To tmpEndPeriod - tmpBegPeriod
            tmpCount += 1
        Next

        tmpPeriods = Ceiling((tmpEndPeriod - tmpBegPeriod) / 3)


        x.Add(tmpCount)
        x.Add(tmpPeriods)

        Return x

    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' When the input check fails, the method returns before anything is disabled, so the
        ' controls stay usable.
        If OnCheckInput() = False Then
            Exit Function
        End If

        ' From here the transfer controls stay disabled until CompleteProc re-enables them after
        ' the worker ends.
        MyBase.EnableTranStatus(False)

        TranPgr = New SysProg.AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iFind)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' The step total must be set before the worker starts, because each export method advances
        ' it with AddStep. mFormInfo gets the same helper so the base routines can report to it.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)

        mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()

    End Function

    Private Sub WorkProc(ByVal o As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        ' Runs on the helper's worker. For each checked top-level node it loads the node's row,
        ' company name and database name, then points MyP8Client at that database with a GL_ZTCS
        ' query and calls the base batch routine. An exception stops the loop, and its message
        ' goes into e.Result for CompleteProc. The Finally block releases the progress display on
        ' both paths.
        Dim i As Integer
        Dim sSQL As String

        Try

            For i = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked = True Then
                    ' The Tag holds the DataRow that OnLoadTree stored on the node.
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)

                    ' Node text is 'db|company' when a company name was found, so the part after
                    ' the first '|' is kept. For example 'A|B' gives 'B', and text without '|' is
                    ' used whole.
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)
                    End If

                    sSQL = "select ZTMC from " & fn_TbName("GL_ZTCS")
                    If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
                        m_Curdbname = vAcct(3).ToString.Trim
                    Else
                        m_Curdbname = vAcct(2).ToString.Trim
                    End If

                    ' bolConWithServer chooses between connecting through the server box and
                    ' through the separate IP, instance and port boxes. The same choice is
                    ' repeated wherever a connection string is built.
                    If bolConWithServer Then
                        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    Else
                        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                    End If

                    ' The command and connection are left on the shared client, and vAcct,
                    ' sCompanyName and m_Curdbname stay set, while the base batch routine runs.
                    ' OnMyTranProc reads vAcct again.
                    mFormInfo.MyP8Client.CommandText = sSQL
                    mFormInfo.MyP8Client.ConnectionString = m_sConn

                    MyBase.OnTranBatch()

                End If
            Next

            Exit Sub
        Catch ex As Exception
            e.Result = ex.Message
            Exit Sub
        Finally
            TranPgr.DisposeProgress()
        End Try

    End Sub

    Private Sub CompleteProc(ByVal o As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

        ' The controls are re-enabled first so they recover on both outcomes. If WorkProc stored a
        ' message it is shown and the run stops there; otherwise success is reported through the
        ' base.
        MyBase.EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If

        MyBase.OnTranBatchOK()
    End Sub

    Public Overrides Sub OnLoadTree(ByVal vData As Object)

        ' Rebuilds the account tree. Account mode lists accounts through OnLoadAcct, and the other
        ' mode asks xSQL_FindDB for databases holding GL_ZTCS. Each row becomes one node whose Tag
        ' is the row itself, and the first account is then selected. An error shows a message box
        ' and leaves the tree as far as it was built.
        On Error GoTo Err_

        MyBase.OnLoadTree(Nothing)

        Dim v As DataTable
        Dim tmpDbName As String

        tmpDbName = ""
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        If bolConWithServer Then
            ' The account listing is read from the anyisys database.
            m_sConn = xGetConntionString(ConfigData, m_DataBaseType, "anyisys", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, m_DataBaseType, "anyisys", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            v = OnLoadAcct()
            ' An empty or failed account listing switches to scanning: the connection moves to
            ' master and MyP8Client is pointed at it, so xSQL_FindDB can search the server.
            If IsNothing(v) = True OrElse v.Rows.Count = 0 Then
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = xGetConntionString(ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                v = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "GL_ZTCS", 1)(0)
                ' Its rows name the database in column 2 only; column 3, which the account mode reads, is
                ' the same name.
                v.Columns.Add("dbname", GetType(String), "DataBase")
            End If

        Else
            v = xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "GL_ZTCS", 0)(0)
        End If

        v.TableName = "AcctData"

        Dim i As Integer
        Dim DbName, tmpText As String
        Dim tmpNode As TreeNode
        For i = 0 To v.Rows.Count - 1
            ' Column 1 supplies the node text. For OnLoadAcct rows that is the trimmed zth|ztmc
            ' text.
            DbName = v.Rows(i).Item(1)
            tmpNode = New TreeNode
            ' xGetCompanyName opens a connection to DbName and reads ZTMC. When that gives text,
            ' the node shows 'DbName|company', the form that WorkProc and OnLoadTreeItem split on
            ' '|'.
            tmpNode.Text = IIf(xGetCompanyName(DbName) <> "", DbName & "|" & xGetCompanyName(DbName), DbName)
            tmpNode.Tag = v.Rows(i)
            TVItems.Nodes.Add(tmpNode)

        Next

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub
Err_:
        MsgBox(Err.Description, vbCritical, "")

    End Sub

    Private Function OnLoadAcct() As DataTable

        ' Returns the account list as the columns zth, zth|ztmc, ztmc and dbname, with trailing
        ' spaces trimmed and rows ordered by zth, read through m_sConn. It returns Nothing when
        ' the query yields no rows or fails, and a failure also shows a message box. The caller
        ' treats Nothing and an empty table alike and falls back to scanning databases.
        On Error GoTo Err_

        Dim tmpv As DataTable
        Dim sSQL As String

        tmpv = Nothing
        OnLoadAcct = tmpv

        sSQL = "SELECT zth"
        sSQL = sSQL & ",rtrim(zth+'|'+ztmc)"
        sSQL = sSQL & ",rtrim(ztmc) "
        sSQL = sSQL & ",rtrim(dbname)"

        sSQL = sSQL & " FROM  " & fn_TbName("AnyiGL")
        sSQL = sSQL & " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        tmpv = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tmpv) = True OrElse tmpv.Rows.Count = 0 Then
            Exit Function
        End If

        OnLoadAcct = tmpv

        Exit Function

Err_:
        MsgBox(Err.Description, vbCritical, "")

        Exit Function

    End Function

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        ' Makes the clicked node the current account: it takes the node's row, company name and
        ' database name, builds m_sConn for that database, and reloads years and then periods. The
        ' order matters because OnLoadYear sets MyP8Client.ConnectionString, and OnLoadPeriod runs
        ' its query without setting one.
        On Error GoTo Err_

        MyBase.OnLoadTreeItem(Nothing)

        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            m_Curdbname = vAcct(3).ToString.Trim
        Else
            m_Curdbname = vAcct(2).ToString.Trim
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub

Err_:
        MsgBox(Err.Description, vbCritical, "")
    End Sub

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        '帐套年度信息　

        Dim iStart, iEnd As Integer

        ' Reads the smallest and largest kjnd in PubKjqj of the current database and passes them
        ' to the base as the year range. With no rows or a start year that is not positive, both
        ' bounds stay 0 and a message box is shown. An error jumps to Err_ without the second base
        ' call.
        On Error GoTo Err_

        MyBase.OnLoadYear(0, 0)

        Dim sSQL As String = ""
        sSQL = "Select distinct min(kjnd),max(kjnd) "

        sSQL = sSQL & " from " & fn_TbName("PubKjqj")
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        Dim v As DataTable
        v = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(v) = True OrElse v.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", vbCritical, "")
        Else

            ' xFormat with a default of 0 turns a NULL minimum or maximum into 0, which the check
            ' below then reports.
            iStart = xFormat(v.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iEnd = xFormat(v.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)

        End If

        If iStart <= 0 Then
            MsgBox("该帐套无年度信息!", vbCritical, "")
        End If

        MyBase.OnLoadYear(iStart, iEnd)

        Exit Function

Err_:
        MsgBox(Err.Description, vbCritical, "")

    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean

        ' Lists the kjqjxh period numbers for mFormInfo.iBegYear from PubKjqj in ascending order
        ' and hands them to the base. When there are none, the base gets Nothing rather than an
        ' empty list. The query uses whatever connection MyP8Client already holds.
        On Error GoTo Err_

        MyBase.OnLoadPeriod(Nothing)

        Dim i, iYear As Integer
        Dim sSQL As String
        Dim v As Object
        Dim arrPeriod2 As New ArrayList

        iYear = mFormInfo.iBegYear

        sSQL = "select kjqjxh"
        sSQL = sSQL & " from " & fn_TbName("PubKjqj")
        ' The year is joined into the SQL as a bare number, while the export queries compare kjnd
        ' with a quoted value.
        sSQL = sSQL & " where kjnd=" & iYear
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        v = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(v) = True OrElse v.Rows.Count = 0 Then
            arrPeriod2 = Nothing
        Else
            For i = 0 To v.Rows.Count - 1
                arrPeriod2.Add(v.Rows(i).Item(0))
            Next

        End If


        MyBase.OnLoadPeriod(arrPeriod2)

        Exit Function

Err_:
        MsgBox(Err.Description, vbCritical, "")

    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""

        ' Writes the period file through the export class for CurYear, with the monthly period
        ' type and 12 periods. Like every export step here, it returns False when the export call
        ' fails or the user stopped the progress, and it advances the progress only on success.
        ' The callers end the whole chain on the first False.
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranPeriod = True

    End Function

    '*****核算类型

    Private Function OnTranProjectType95() As Boolean
        ' Exports the category list for the 95 structure. There is one row for each fixed code '0'
        ' to '3' with its label, and a row appears only when its table has at least one row for
        ' the accepted gsdm codes. The column count is fixed at 4 here for the later account,
        ' balance and voucher steps.
        Dim sSQL As String = ""

        OnTranProjectType95 = False
        iMaxProjectCount = 4

        ' SELECT distinct over constants collapses each table to a single row, and the union
        ' sorted on the code keeps the four codes in order.
        sSQL = "SELECT distinct '0'"
        sSQL = sSQL & ",'部门核算'"
        sSQL = sSQL & " FROM " & fn_TbName("PubBmxx")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT distinct '1'"
        sSQL = sSQL & ",'项目核算'"
        sSQL = sSQL & " FROM " & fn_TbName("gl_xmzl")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT distinct '2'"
        sSQL = sSQL & ",'个人核算'"
        sSQL = sSQL & " FROM " & fn_TbName("PubZYXX")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT distinct '3'"
        sSQL = sSQL & ",'往来单位'"
        sSQL = sSQL & " FROM " & fn_TbName("PubKszl")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        sSQL = sSQL & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranProjectType95 = True

    End Function

    '*****核算项目

    Private Function OnTranProject95() As Boolean
        Dim sSQL As String = ""

        ' Exports the members of the same four tables. Each row carries its category code '0' to
        ' '3', its code and name, an empty text column and two constant 1 columns. The union drops
        ' exact duplicates, and the result is sorted by category and then code.
        OnTranProject95 = False

        sSQL = ""
        sSQL = sSQL & " SELECT '0'"
        sSQL = sSQL & ",BMDM"
        sSQL = sSQL & ",BMMC"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("PubBmxx")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"


        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT '1'"
        sSQL = sSQL & ",xmdm"
        sSQL = sSQL & ",xmmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("GL_Xmzl")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT '2'"
        sSQL = sSQL & ",zydm"
        sSQL = sSQL & ",zyxm"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("PubZyxx")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT '3'"
        sSQL = sSQL & ",dwdm"
        sSQL = sSQL & ",dwmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("PubKszl")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"

        sSQL = sSQL & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranProject95 = True

    End Function

    '*****科目信息

    Private Function OnTranAccount95() As Boolean
        Dim sSQL As String = ""

        ' Exports GL_Kmxx accounts with a sign taken from yefx (1 for 'J', -1 otherwise) and the
        ' expression xSQL_Len builds for fzhs. Four columns follow that hold '0', '1', '2' or '3'
        ' when fzhs contains that digit and NULL otherwise; for example fzhs '02' gives '0', NULL,
        ' '2', NULL. iMaxProjectCount tells the export how many of these columns there are.
        OnTranAccount95 = False

        sSQL = "SELECT kmdm"
        sSQL = sSQL & ",kmmc"
        sSQL = sSQL & ",kmxz"
        sSQL = sSQL & ",case when yefx= 'J' then 1 else -1 end"
        sSQL = sSQL & "," & xSQL_Len(m_DataBaseType, "fzhs")
        sSQL = sSQL & ",case when fzhs like '%0%' then '0' else NULL end "
        sSQL = sSQL & ",case when fzhs like '%1%' then '1' else NULL end "
        sSQL = sSQL & ",case when fzhs like '%2%' then '2' else NULL end "
        sSQL = sSQL & ",case when fzhs like '%3%' then '3' else NULL end "

        sSQL = sSQL & " FROM " & fn_TbName("GL_Kmxx")
        sSQL = sSQL & " where (gsdm='' or gsdm='_' or gsdm='SY1')"
        sSQL = sSQL & " Order By kmdm"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranAccount95 = True

    End Function

    '*****科目余额信息

    Private Function OnTranGLBal95() As Boolean
        Dim sSQL As String = ""
        Dim i, j, k, m As Integer

        ' Builds balance queries over GL_Kmxx and GL_kmye for CurYear in one of two shapes chosen
        ' by OnIsZZGLBal. The per-period shape writes one query for each period from BegPeriod to
        ' EndPeriod. The other shape writes a single query that also takes auxiliary balances from
        ' GL_fzye. Amounts come from yeblx 'B' rows and quantities from 'S' rows, each multiplied
        ' by the yefx sign.
        OnTranGLBal95 = False

        If OnIsZZGLBal(mFormInfo) Then
            '余额按月份递增
            For m = BegPeriod To EndPeriod
                sSQL = "select kmdm"
                ' Each result row carries the period number m as a constant second column.
                sSQL = sSQL & "," & m
                sSQL = sSQL & ",sum(fAmt)"
                sSQL = sSQL & ",sum(fQty)"
                sSQL = sSQL & ",sum(jf)"
                sSQL = sSQL & ",sum(df)"
                sSQL = sSQL & ",sum(jfsl)"
                sSQL = sSQL & ",sum(dfsl)"
                sSQL = sSQL & " from ("

                sSQL = sSQL & vbCrLf
                sSQL = sSQL & " SELECT k.kmdm"
                ' The carried amount for period m is kmncj - kmncd plus kmjfi - kmdfi for every
                ' earlier period i. For m = 3 the loop appends the terms for periods 1 and 2, and
                ' for m = 1 it appends nothing.
                sSQL = sSQL & ",sum(y.kmncj - y.kmncd "
                For i = 1 To m - 1
                    sSQL = sSQL & " + y.kmjf" & i & " - y.kmdf" & i
                Next
                sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
                sSQL = sSQL & ",0 fQty"

                ' The movement columns of period m pass through unchanged. They must also appear
                ' in the group by below because they are not aggregated.
                sSQL = sSQL & ",y.kmjf" & m & " as jf"
                sSQL = sSQL & ",y.kmdf" & m & " as df"

                sSQL = sSQL & ",0 as jfsl"
                sSQL = sSQL & ",0 as dfsl"

                sSQL = sSQL & " FROM " & fn_TbName("GL_Kmxx k")
                sSQL = sSQL & "," & fn_TbName("GL_kmye y")
                sSQL = sSQL & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurYear & "'"
                sSQL = sSQL & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
                sSQL = sSQL & " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSQL = sSQL & " group by k.kmdm,k.yefx"

                sSQL = sSQL & " , y.kmjf" & m
                sSQL = sSQL & " , y.kmdf" & m

                sSQL = sSQL & vbCrLf & " Union All" & vbCrLf

                ' This branch repeats the same sums over yeblx 'S' rows but puts them in the
                ' quantity columns. The outer sums then merge amount and quantity for each kmdm
                ' into one row.
                sSQL = sSQL & " SELECT k.kmdm"
                sSQL = sSQL & ",0 fAmt"
                sSQL = sSQL & ",sum(y.kmncj - y.kmncd "
                For i = 1 To m - 1
                    sSQL = sSQL & " + y.kmjf" & i & " - y.kmdf" & i
                Next
                sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"

                sSQL = sSQL & ",0 as jf"
                sSQL = sSQL & ",0 as df"

                sSQL = sSQL & ",y.kmjf" & m & " as jfsl"
                sSQL = sSQL & ",y.kmdf" & m & " as dfsl"

                sSQL = sSQL & " FROM " & fn_TbName("GL_Kmxx k")
                sSQL = sSQL & "," & fn_TbName("GL_kmye y")
                sSQL = sSQL & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" & CurYear & "'"
                sSQL = sSQL & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"
                sSQL = sSQL & " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSQL = sSQL & " group by k.kmdm,k.yefx"

                sSQL = sSQL & " , y.kmjf" & m
                sSQL = sSQL & " , y.kmdf" & m

                sSQL = sSQL & ") a"

                sSQL = sSQL & " group by kmdm "
                sSQL = sSQL & " order by 1,2"

                ' Only the first period's export passes False as the flag argument; every later
                ' period passes True. The file is therefore written by one call per period, in
                ' period order.
                If m = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function
                Else
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1, "") = False Then Exit Function
                End If

                If TranPgr.Stoped = True Then Exit Function

                TranPgr.AddStep()

            Next
        Else

            ' The single-query shape outputs the account, two code columns, blank columns up to
            ' iMaxProjectCount, and then the summed amount and quantity. With iMaxProjectCount 4
            ' the loop adds two blank columns, giving four code columns in all.
            sSQL = "select fAcctCode"
            sSQL = sSQL & ",fzdm1"
            sSQL = sSQL & ",fzdm2"
            For i = 3 To iMaxProjectCount
                sSQL = sSQL & " ,''"
            Next

            sSQL = sSQL & ",sum(fAmt),sum(fQty)"

            sSQL = sSQL & " from ("
            sSQL = sSQL & vbCrLf
            sSQL = sSQL & " SELECT k.kmdm fAcctCode"
            sSQL = sSQL & " ,'' fzdm1"
            sSQL = sSQL & " ,'' fzdm2"

            ' Each branch computes the sum of the opening pair and the movements of periods 1 to
            ' BegPeriod - 1. With BegPeriod 1, only the opening pair remains.
            sSQL = sSQL & ",(y.kmncj - y.kmncd "

            For i = 1 To BegPeriod - 1
                sSQL = sSQL & " + y.kmjf" & i & " - y.kmdf" & i
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"

            sSQL = sSQL & ",0 fQty"

            sSQL = sSQL & " FROM " & fn_TbName("GL_Kmxx k")
            sSQL = sSQL & "," & fn_TbName("GL_kmye y")
            sSQL = sSQL & " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurYear & "'"
            sSQL = sSQL & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"

            sSQL = sSQL & vbCrLf & " Union All" & vbCrLf

            ' Second branch: the same sum over yeblx 'S' rows goes into the quantity column, with
            ' 0 in the amount column.
            sSQL = sSQL & " SELECT k.kmdm"

            sSQL = sSQL & " ,'' fzdm1"
            sSQL = sSQL & " ,'' fzdm2"

            sSQL = sSQL & ",0"

            sSQL = sSQL & ",(s.kmncj - s.kmncd "
            For j = 1 To BegPeriod - 1
                sSQL = sSQL & " + s.kmjf" & j & " - s.kmdf" & j
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end)"

            sSQL = sSQL & " FROM " & fn_TbName("GL_Kmxx k")
            sSQL = sSQL & "," & fn_TbName("GL_kmye s")
            sSQL = sSQL & " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" & CurYear & "'"
            sSQL = sSQL & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"

            sSQL = sSQL & vbCrLf & " Union All" & vbCrLf

            ' The auxiliary branches read GL_fzye and keep its fzdm1 and fzdm2. The outer group by
            ' therefore yields one row per account and code pair, alongside the account rows that
            ' have blank codes.
            sSQL = sSQL & " SELECT k.kmdm "
            sSQL = sSQL & " ,w.fzdm1"
            sSQL = sSQL & " ,w.fzdm2"

            sSQL = sSQL & ",(w.ncj - w.ncd "
            For k = 1 To BegPeriod - 1
                sSQL = sSQL & " + w.yj" & k & " - w.yd" & k
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end)"

            sSQL = sSQL & ",0"

            sSQL = sSQL & " FROM " & fn_TbName("GL_kmxx k")
            sSQL = sSQL & "," & fn_TbName("GL_fzye w")
            sSQL = sSQL & " where w.gsdm=k.gsdm"
            sSQL = sSQL & " and w.KMDM=k.KMDM and w.kjnd='" & CurYear & "'"
            ' The GL_fzye row type is the first two characters of the account's fzhs followed by
            ' 'B', or by 'S' in the last branch. For fzhs '02' the match is '02B'. Oracle builds
            ' this with substr and ||, SQL Server with left and +.
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & " and w.yeblx= substr(k.fzhs,1,2) ||'B'"
            Else
                sSQL = sSQL & " and w.yeblx= left(k.fzhs,2) +'B'"
            End If

            sSQL = sSQL & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"

            sSQL = sSQL & vbCrLf & " Union All" & vbCrLf


            sSQL = sSQL & " SELECT k.kmdm "
            sSQL = sSQL & " ,s.fzdm1"
            sSQL = sSQL & " ,s.fzdm2"

            sSQL = sSQL & ",0"

            sSQL = sSQL & ",(s.ncj - s.ncd "
            For m = 1 To BegPeriod - 1
                sSQL = sSQL & " + s.yj" & m & " - s.yd" & m
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end)"

            sSQL = sSQL & " FROM " & fn_TbName("GL_kmxx k")
            sSQL = sSQL & "," & fn_TbName("GL_fzye s")
            sSQL = sSQL & " where s.gsdm=k.gsdm"
            sSQL = sSQL & " and s.KMDM=k.KMDM and s.kjnd='" & CurYear & "'"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL = sSQL & " and s.yeblx=substr(k.fzhs,1,2) ||'S'"
            Else
                sSQL = sSQL & " and s.yeblx=left(k.fzhs,2) +'S'"
            End If
            sSQL = sSQL & " and (k.gsdm='' or k.gsdm='_' or k.gsdm='SY1')"

            ' The outer query adds up all four branches per account and code pair, sorted the same
            ' way.
            sSQL = sSQL & vbCrLf & " ) a"
            sSQL = sSQL & " group by fAcctCode,fzdm1,fzdm2"
            sSQL = sSQL & " order by 1,2,3"

            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function

            If TranPgr.Stoped = True Then Exit Function

            TranPgr.AddStep()
        End If

        OnTranGLBal95 = True

    End Function

    '*****凭证录入信息

    Private Function OnTranGLVoucher95() As Boolean
        Dim sSQL As String = ""

        ' Exports voucher lines for the selected periods by joining GL_Pzml headers, GL_Pznr lines
        ' and GL_Kmxx accounts. A leading NULL fills the first output column. Then come the date
        ' text, the last two characters of kjqj, and pzh split after its fourth character.
        OnTranGLVoucher95 = False

        sSQL = "SELECT NULL"
        sSQL = sSQL & "," & fn_ToDate("m.pzrq")

        ' Oracle and SQL Server need different string functions for the same split. A pzh of
        ' 'ABCD12' gives 'ABCD' and '12'.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL & ",substr(m.kjqj,5,2)"
            sSQL = sSQL & ",trim(substr(m.pzh,1,4))"
            sSQL = sSQL & ",trim(substr(m.pzh,5))"
        Else
            sSQL = sSQL & ",right(m.kjqj,2)"
            sSQL = sSQL & ",rtrim(left(m.pzh,4))"
            sSQL = sSQL & ",ltrim(right(m.pzh,Len(m.pzh)-4))"
        End If

        sSQL = sSQL & ",m.fjzs"
        sSQL = sSQL & ",b.kmdm"
        ' wldm goes into the column for category '3' when the account's fzhs contains 3, and into
        ' the column for category '2' when it contains 2. Otherwise those columns are empty. bmdm
        ' and xmdm pass through as stored.
        sSQL = sSQL & ",case when k.fzhs like '%3%' then b.wldm else '' end"
        sSQL = sSQL & ",b.bmdm"
        sSQL = sSQL & ",case when k.fzhs like '%2%' then b.wldm else '' end"
        sSQL = sSQL & ",b.xmdm"
        sSQL = sSQL & ",b.zy"
        ' jdbz routes each amount and quantity: '借' fills the first column of each pair and '贷'
        ' the second. Any other value leaves both at 0.
        sSQL = sSQL & ",case when b.jdbz='借' then b.je else 0 end"
        sSQL = sSQL & ",case when b.jdbz='贷' then b.je else 0 end"
        sSQL = sSQL & ",case when b.jdbz='借' then b.sl else 0 end"
        sSQL = sSQL & ",case when b.jdbz='贷' then b.sl else 0 end"
        sSQL = sSQL & ",m.sr"

        sSQL = sSQL & " From " & fn_TbName("GL_Pzml m")
        sSQL = sSQL & "," & fn_TbName("GL_Pznr b")
        sSQL = sSQL & "," & fn_TbName("GL_Kmxx k")


        sSQL = sSQL & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        sSQL = sSQL & " and k.gsdm=m.gsdm and k.kmdm=b.kmdm "
        sSQL = sSQL & " and (m.gsdm='' or m.gsdm='_' or m.gsdm='SY1') "
        ' kjqj is compared as text made of a four-digit year and a two-digit period. For periods 3
        ' to 5 the range runs from the year followed by '03' to the year followed by '05', so it
        ' works only when kjqj has that same six-character form.
        sSQL = sSQL & " and (m.kjqj between '" & Format(CurYear, "0000") & Format(BegPeriod, "00")
        sSQL = sSQL & "' and '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "') "

        ' Lines whose amount and quantity are both zero, and headers with zt 0, are left out. The
        ' rows are ordered by date, voucher number and line number flh.
        sSQL = sSQL & " and (b.je <> 0 or b.sl <> 0)"
        sSQL = sSQL & " and m.zt <> 0 "
        sSQL = sSQL & " order by m.pzrq,m.pzh,b.flh"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranGLVoucher95 = True

    End Function

    '*****固定资产类别

    Private Function OnTranFA_Cate95() As Boolean
        Dim sSQL As String = ""

        ' Exports fixed-asset categories from FA_Gdlb with an empty text column and two constant 1
        ' columns. Only rows with an empty gsdm are read, whereas the ledger queries also accept
        ' the other listed codes.
        OnTranFA_Cate95 = False

        sSQL = "select lbdm"
        sSQL = sSQL & ",lbmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"
        sSQL = sSQL & " from " & fn_TbName("FA_Gdlb")
        sSQL = sSQL & " where gsdm=''"
        sSQL = sSQL & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Cate95 = True

    End Function

    '*****固定资产卡片

    Private Function OnTranFA_Card95() As Boolean
        Dim sSQL As String = ""

        ' Exports asset cards joined to FA_Zjff for the method name. The output has a blank column
        ' after gdgg, ksrq as date text, and yjnx multiplied by 12. Only rows with an empty gsdm
        ' are read.
        OnTranFA_Card95 = False

        sSQL = "select c.lbdm"
        sSQL = sSQL & ",c.kpbh"
        sSQL = sSQL & ",c.gddm"
        sSQL = sSQL & ",c.gdmc"
        sSQL = sSQL & ",c.gdgg"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",c.gdsl"
        sSQL = sSQL & "," & fn_ToDate("c.ksrq")
        sSQL = sSQL & ",z.zjffmc "
        sSQL = sSQL & ",c.yjnx*12"
        sSQL = sSQL & ",c.yz"
        sSQL = sSQL & ",c.ljzj"
        sSQL = sSQL & ",c.jczl"
        sSQL = sSQL & " from " & fn_TbName("FA_kp c")
        sSQL = sSQL & "," & fn_TbName("FA_Zjff z")
        sSQL = sSQL & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        sSQL = sSQL & " and c.gsdm='' "
        sSQL = sSQL & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Card95 = True

    End Function

    '*****固定资产折旧

    Private Function OnTranFA_Depreciation95() As Boolean
        Dim sSQL As String = ""
        Dim m As Integer

        ' Builds one union branch per period and exports them together, ordered by period and then
        ' card number. Each branch reads the columns suffixed with the two-digit period, so m = 7
        ' reads ZJL07 and ZJ07. It also looks up jsrq for that kjqjxh in PubKjqj as date text, and
        ' keeps only cards whose zj column for that period is nonzero.
        OnTranFA_Depreciation95 = False
        sSQL = ""

        '避免下标越界******
        If EndPeriod > 12 Then EndPeriod = 12

        ' The clamp above changes the EndPeriod field itself, so every export that runs after it
        ' in the same transfer sees at most 12. OnMyTranProc restores the value at the start of
        ' the next transfer.
        For m = BegPeriod To EndPeriod
            ' The separator is added before every branch except the first, so the text never
            ' starts with union all.
            If sSQL <> "" Then sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & " select " & m

            sSQL = sSQL & ",(select " & fn_ToDate("jsrq")
            sSQL = sSQL & " from " & fn_TbName("PubKjqj")
            sSQL = sSQL & " where kjnd ='" & CurYear & "'"

            sSQL = sSQL & " and kjqjxh =" & m
            sSQL = sSQL & ")"

            sSQL = sSQL & ",k.kpbh"
            sSQL = sSQL & ",k.yz"
            sSQL = sSQL & ",z.ZJL" & Format(m, "00")
            sSQL = sSQL & ",z.ZJ" & Format(m, "00")
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & " from " & fn_TbName("FA_Zjfp z")
            sSQL = sSQL & "," & fn_TbName("FA_kp k")
            sSQL = sSQL & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            sSQL = sSQL & " and z.gsdm='' "

            sSQL = sSQL & " and z.zj" & Format(m, "00") & " <> 0 "

        Next

        sSQL = sSQL & vbCrLf & " order by 1,3"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Depreciation95 = True


    End Function


    '**************************************

    '*****核算类型

    Private Function OnTranProjectType97() As Boolean
        Dim sSQL As String = ""

        ' Runs two queries. The first collects every category code in use into vProj and stores
        ' the count in iMaxProjectCount, which OnTranAccount97 relies on. Those codes are '0' to
        ' '3' when their tables have rows for the accepted gsdm values, plus each enabled lbdm in
        ' GL_Fzxlb. The second query exports only the enabled GL_Fzxlb codes with their names.
        OnTranProjectType97 = False


        sSQL = "SELECT distinct '0'"
        sSQL = sSQL & " FROM " & fn_TbName("PubBmxx")
        ' The 97 queries accept a gsdm equal to the current year as text, to m_PK_Corp, or to one
        ' of the fixed codes. m_PK_Corp must therefore be loaded before this point.
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1'"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT distinct '1'"
        sSQL = sSQL & " FROM " & fn_TbName("gl_xmzl")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1'"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT distinct '2'"
        sSQL = sSQL & " FROM " & fn_TbName("PubZYXX")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1'"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT distinct '3'"
        sSQL = sSQL & " FROM " & fn_TbName("PubKszl")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1'"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT distinct lbdm"
        sSQL = sSQL & " FROM " & fn_TbName("GL_Fzxlb")
        sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1')"

        ' fn_Check adds the year filter only when GL_Fzxlb has a kjnd column in this database.
        If fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") Then sSQL = sSQL & " and kjnd ='" & CurYear & "'"

        sSQL = sSQL & " and SFQY =1"


        mFormInfo.MyP8Client.CommandText = sSQL
        vProj = mFormInfo.MyP8Client.GetValues
        ' If all four base tables have rows and two lbdm values are enabled, the union yields six
        ' distinct codes and the count is 6.
        iMaxProjectCount = vProj.count.tostring

        sSQL = " SELECT distinct lbdm"
        sSQL = sSQL & ",lbmc"
        sSQL = sSQL & " FROM " & fn_TbName("GL_Fzxlb")
        sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1')"
        If fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") Then sSQL = sSQL & " and kjnd ='" & CurYear & "'"
        sSQL = sSQL & " and SFQY =1"
        sSQL = sSQL & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranProjectType97 = True

    End Function

    '*****核算项目

    Private Function OnTranProject97() As Boolean
        Dim sSQL As String = ""

        ' Exports members of the four fixed categories as the 95 version does. It then adds the
        ' members of GL_Fzxzl, each with three computed hierarchy columns.
        OnTranProject97 = False

        sSQL = ""
        sSQL = sSQL & " SELECT '0'"
        sSQL = sSQL & ",BMDM"
        sSQL = sSQL & ",BMMC"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("PubBmxx")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_'"


        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT '1'"
        sSQL = sSQL & ",xmdm"
        sSQL = sSQL & ",xmmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("GL_Xmzl")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT '2'"
        sSQL = sSQL & ",zydm"
        sSQL = sSQL & ",zyxm"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("PubZyxx")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & " union "
        sSQL = sSQL & " SELECT '3'"
        sSQL = sSQL & ",dwdm"
        sSQL = sSQL & ",dwmc"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",1"
        sSQL = sSQL & ",1"

        sSQL = sSQL & " FROM " & fn_TbName("PubKszl")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & " union  "
        sSQL = sSQL & " SELECT lbdm"
        sSQL = sSQL & ",fzdm"
        sSQL = sSQL & ",fzmc"

        '**********固定资产没有以下字段**************
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            ' For each GL_Fzxzl row o within the same lbdm, three values are computed: the largest
            ' other fzdm that o.fzdm starts with, the number of fzdm values that o.fzdm starts
            ' with (itself included), and 1 when no other code starts with o.fzdm, else 0. For the
            ' codes '01', '0101' and '010101', the row '0101' gets '01', 2 and 0.
            sSQL = sSQL & ",(select max(fzdm) "
            sSQL = sSQL & " from " & fn_TbName("GL_Fzxzl")
            sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
            sSQL = sSQL & " and lbdm =o.lbdm"
            sSQL = sSQL & " and o.fzdm like trim(fzdm) || '%'"
            sSQL = sSQL & " and fzdm <>o.fzdm)"

            sSQL = sSQL & ",(select count(*) "
            sSQL = sSQL & " from " & fn_TbName("GL_Fzxzl")
            sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
            sSQL = sSQL & " and lbdm =o.lbdm"
            sSQL = sSQL & " and o.fzdm like trim(fzdm) || '%')"

            sSQL = sSQL & ",(select case when count(*) >1 then 0 else 1 end "
            sSQL = sSQL & " from " & fn_TbName("GL_Fzxzl")
            sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
            sSQL = sSQL & " and lbdm =o.lbdm"
            sSQL = sSQL & " and fzdm like trim(o.fzdm) || '%')"
        Else
            ' SQL Server form of the same three columns, using ltrim(rtrim()) and + where Oracle
            ' uses trim and ||.
            sSQL = sSQL & ",(select max(fzdm) "
            sSQL = sSQL & " from " & fn_TbName("GL_Fzxzl")
            sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
            sSQL = sSQL & " and lbdm =o.lbdm"
            sSQL = sSQL & " and o.fzdm like ltrim(rtrim(fzdm)) + '%'"
            sSQL = sSQL & " and fzdm <>o.fzdm)"

            sSQL = sSQL & ",(select count(*) "
            sSQL = sSQL & " from " & fn_TbName("GL_Fzxzl")
            sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
            sSQL = sSQL & " and lbdm =o.lbdm"
            sSQL = sSQL & " and o.fzdm like ltrim(rtrim(fzdm)) + '%')"

            sSQL = sSQL & ",(select case when count(*) >1 then 0 else 1 end "
            sSQL = sSQL & " from " & fn_TbName("GL_Fzxzl")
            sSQL = sSQL & " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_')"
            sSQL = sSQL & " and lbdm =o.lbdm"
            sSQL = sSQL & " and fzdm like ltrim(rtrim(o.fzdm)) + '%')"

        End If
        sSQL = sSQL & " FROM " & fn_TbName("GL_Fzxzl o")

        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_'"

        sSQL = sSQL & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranProject97 = True

    End Function

    '*****科目信息

    Private Function OnTranAccount97() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer

        ' Exports GL_Kmxx accounts with the yefx sign, a count of the vProj codes found in fzhs,
        ' and one column per vProj code holding that code or NULL. fzhs is matched as a list with
        ' a comma on each side of every code. For example, fzhs ',0,3,' with vProj '0', '1', '3'
        ' gives a count of 2 and the columns '0', NULL, '3'.
        OnTranAccount97 = False

        sSQL = "SELECT distinct kmdm"
        sSQL = sSQL & ",kmmc"
        sSQL = sSQL & ",kmxz"
        sSQL = sSQL & ",case when yefx= 'J' then 1 else -1 end"
        sSQL = sSQL & ",0"
        For i = 0 To iMaxProjectCount - 1
            ' The count starts from the literal 0 and adds 1 per matching code. When
            ' iMaxProjectCount is 0, neither loop adds anything.
            sSQL = sSQL & " + case when fzhs like '%," & vProj(i).ToString.Trim & ",%' then 1 else 0 end "
        Next

        For i = 0 To iMaxProjectCount - 1
            sSQL = sSQL & ",case when fzhs like '%," & vProj(i).ToString.Trim & ",%' then '" & vProj(i).ToString.Trim & "' else NULL end "
        Next

        sSQL = sSQL & " FROM " & fn_TbName("GL_Kmxx")
        sSQL = sSQL & " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='SY1' or gsdm='_'"
        sSQL = sSQL & " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranAccount97 = True

    End Function

    '*****科目余额信息

    Private Function OnTranGLBal97() As Boolean
        Dim sSQL As String = ""
        Dim i, m As Integer

        ' Follows the same two shapes as OnTranGLBal95 but reads GL_Yeb, whose opening columns are
        ' ncj and ncd and whose movements are yj and yd per period. Accounts are filtered on gsdm
        ' against the year, m_PK_Corp and the fixed codes. A kjnd filter is added as well when
        ' GL_Kmxx has that column.
        OnTranGLBal97 = False

        If OnIsZZGLBal(mFormInfo) Then
            '余额按月份递增
            For m = BegPeriod To EndPeriod
                sSQL = "select kmdm"
                sSQL = sSQL & "," & m
                sSQL = sSQL & ",sum(fAmt)"
                sSQL = sSQL & ",sum(fQty)"
                sSQL = sSQL & ",sum(jf)"
                sSQL = sSQL & ",sum(df)"
                sSQL = sSQL & ",sum(jfsl)"
                sSQL = sSQL & ",sum(dfsl)"
                sSQL = sSQL & " from ("

                sSQL = sSQL & vbCrLf
                sSQL = sSQL & " SELECT k.kmdm"
                sSQL = sSQL & ",sum(y.ncj - y.ncd "
                For i = 1 To m - 1
                    sSQL = sSQL & " + y.yj" & i & " - y.yd" & i
                Next
                sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
                sSQL = sSQL & ",0 fQty"

                sSQL = sSQL & ",y.yj" & m & " as jf"
                sSQL = sSQL & ",y.yd" & m & " as df"

                sSQL = sSQL & ",0 as jfsl"
                sSQL = sSQL & ",0 as dfsl"

                ' Here the alias goes in as the second argument of fn_TbName, which gives the same
                ' text as passing 'GL_Yeb y' in one string.
                sSQL = sSQL & " from " & fn_TbName("GL_Yeb", "y")
                sSQL = sSQL & " ," & fn_TbName("GL_Kmxx", "k")


                sSQL = sSQL & " where y.kjnd = '" & CurYear & "'"
                sSQL = sSQL & " and y.yeblx = 'B'"

                If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") Then sSQL = sSQL & " and k.kjnd = '" & CurYear & "'"
                sSQL = sSQL & " and (k.gsdm = '" & CurYear & "' " & " or k.gsdm='" & m_PK_Corp & "'" & " or k.gsdm='_')"
                sSQL = sSQL & " and y.kmdm like rtrim(k.kmdm) + '%'"

                sSQL = sSQL & " group by k.kmdm,k.yefx"

                sSQL = sSQL & " , y.yj" & m
                sSQL = sSQL & " , y.yd" & m

                sSQL = sSQL & vbCrLf & " Union All" & vbCrLf
                sSQL = sSQL & " SELECT k.kmdm"
                sSQL = sSQL & ",0 fAmt"
                sSQL = sSQL & ",sum(y.ncj - y.ncd "
                For i = 1 To m - 1
                    sSQL = sSQL & " + y.yj" & i & " - y.yd" & i
                Next
                sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"

                sSQL = sSQL & ",0 as jf"
                sSQL = sSQL & ",0 as df"

                sSQL = sSQL & ",y.yj" & m & " as jfsl"
                sSQL = sSQL & ",y.yd" & m & " as dfsl"

                sSQL = sSQL & " from " & fn_TbName("GL_Kmxx", "k")

                ' The quantity branch joins with an inner join on the prefix match, where the
                ' amount branch uses a comma join with the match in the where clause.
                sSQL = sSQL & " inner join " & fn_TbName("GL_Yeb", "y")
                sSQL = sSQL & " on  y.kmdm like rtrim(k.kmdm) + '%'"

                sSQL = sSQL & " and y.kjnd = '" & CurYear & "'"
                sSQL = sSQL & " and y.yeblx = 'S'"

                If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") Then sSQL = sSQL & " and k.kjnd = '" & CurYear & "'"
                sSQL = sSQL & " and (k.gsdm = '" & CurYear & "' " & " or k.gsdm='" & m_PK_Corp & "'" & " or k.gsdm='_')"

                sSQL = sSQL & " group by k.kmdm,k.yefx"

                sSQL = sSQL & " , y.yj" & m
                sSQL = sSQL & " , y.yd" & m

                sSQL = sSQL & ") a"

                sSQL = sSQL & " group by kmdm "
                sSQL = sSQL & " order by 1,2"

                ' As in the 95 version, only the first period passes False as the flag, so each
                ' period is written by its own call in order.
                If m = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function
                Else
                    If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1, "") = False Then Exit Function
                End If


            Next

            ' In this version the stop check and the progress step come once, after all periods
            ' are written.
            If TranPgr.Stoped = True Then Exit Function

            TranPgr.AddStep()

        Else

            ' The single-query shape carries eleven code columns, fzdm0 to fzdm10, and the export
            ' is called with 11 as the column count. The first two branches group by account and
            ' output blank codes. The last two keep each row's codes and take only rows where at
            ' least one fzdm is not empty.
            sSQL = "select kmdm"
            For i = 0 To 10
                sSQL = sSQL & ",fzdm" & i
            Next
            sSQL = sSQL & ",sum(fAmt)"
            sSQL = sSQL & ",sum(fQty)"
            sSQL = sSQL & " from ("
            sSQL = sSQL & vbCrLf
            sSQL = sSQL & " SELECT k.kmdm"
            For i = 0 To 10
                sSQL = sSQL & ",''  fzdm" & i
            Next
            sSQL = sSQL & ",sum(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL = sSQL & " + y.yj" & i & " - y.yd" & i
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSQL = sSQL & ",0 fQty"


            sSQL = sSQL & " from " & fn_TbName("GL_Kmxx k")
            sSQL = sSQL & " left join " & fn_TbName("GL_Yeb y")
            sSQL = sSQL & " on  y.kmdm like rtrim(k.kmdm) + '%' "
            sSQL = sSQL & " where "

            sSQL = sSQL & " y.yeblx = 'B' "

            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") Then sSQL = sSQL & " and k.kjnd = '" & CurYear & "'"
            ' Every branch also requires zdydm to be empty.
            sSQL = sSQL & " and  y.zdydm='' "
            sSQL = sSQL & " and y.kjnd = '" & CurYear & "'"

            sSQL = sSQL & " and (k.gsdm = '" & CurYear & "' " & " or k.gsdm='" & m_PK_Corp & "'" & " or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"

            sSQL = sSQL & " group by k.kmdm,k.yefx"

            sSQL = sSQL & vbCrLf & " Union All" & vbCrLf

            sSQL = sSQL & " SELECT k.kmdm"
            For i = 0 To 10
                sSQL = sSQL & ",'' fzdm" & i
            Next
            sSQL = sSQL & ",0 fAmt"
            sSQL = sSQL & ",sum(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL = sSQL & " + y.yj" & i & " - y.yd" & i
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"

            sSQL = sSQL & " from " & fn_TbName("GL_Kmxx k")
            sSQL = sSQL & " left join " & fn_TbName("GL_Yeb y")
            sSQL = sSQL & " on  y.kmdm like rtrim(k.kmdm) + '%' "
            sSQL = sSQL & " where "
            sSQL = sSQL & " y.yeblx = 'S' and y.zdydm='' "
            sSQL = sSQL & " and y.kjnd='" & CurYear & "'"

            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") Then sSQL = sSQL & " and k.kjnd = '" & CurYear & "'"

            sSQL = sSQL & " and (k.gsdm = '" & CurYear & "' " & " or k.gsdm='" & m_PK_Corp & "'" & " or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"


            sSQL = sSQL & " group by k.kmdm,k.yefx"


            sSQL = sSQL & vbCrLf & " Union All" & vbCrLf

            sSQL = sSQL & " SELECT k.kmdm"
            For i = 0 To 10
                sSQL = sSQL & ",fzdm" & i
            Next

            sSQL = sSQL & ",(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL = sSQL & " + y.yj" & i & " - y.yd" & i
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSQL = sSQL & ",0 fQty"

            sSQL = sSQL & " from " & fn_TbName("GL_Kmxx k")
            sSQL = sSQL & " left join " & fn_TbName("GL_Yeb y")
            sSQL = sSQL & " on  y.kmdm like rtrim(k.kmdm) + '%' "
            sSQL = sSQL & " where "
            sSQL = sSQL & " y.yeblx = 'B'"


            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") Then sSQL = sSQL & " and k.kjnd = '" & CurYear & "'"

            sSQL = sSQL & " and  y.kjnd ='" & CurYear & "'"

            sSQL = sSQL & " and  y.zdydm='' "

            sSQL = sSQL & " and (k.gsdm = '" & CurYear & "' " & " or k.gsdm='" & m_PK_Corp & "'" & " or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"

            ' Builds the test fzdm0 <> '' or ... or fzdm10 <> '', so a row qualifies when any of
            ' its code columns is not empty.
            sSQL = sSQL & " and ("
            For i = 0 To 10
                '怕有空白和空格
                sSQL = sSQL & IIf(i = 0, " ", " or ")

                sSQL = sSQL & " y.fzdm" & i & " <> ''"

            Next
            sSQL = sSQL & " )"

            sSQL = sSQL & vbCrLf & " Union All" & vbCrLf

            sSQL = sSQL & " SELECT k.kmdm"

            For i = 0 To 10
                sSQL = sSQL & ",fzdm" & i
            Next

            sSQL = sSQL & ",0 fAmt"
            sSQL = sSQL & ",(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL = sSQL & " + y.yj" & i & " - y.yd" & i
            Next
            sSQL = sSQL & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSQL = sSQL & " from " & fn_TbName("GL_Kmxx k")
            sSQL = sSQL & " left join " & fn_TbName("GL_Yeb y")
            sSQL = sSQL & " on  y.kmdm like rtrim(k.kmdm) + '%'"

            sSQL = sSQL & " where "

            sSQL = sSQL & " y.yeblx = 'S' "


            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") Then sSQL = sSQL & " and k.kjnd = '" & CurYear & "'"
            sSQL = sSQL & " and  y.kjnd = '" & CurYear & "'"

            sSQL = sSQL & " and  y.zdydm='' "

            sSQL = sSQL & " and (k.gsdm = '" & CurYear & "' " & " or k.gsdm='" & m_PK_Corp & "'" & " or k.gsdm='' or k.gsdm='SY1' or k.gsdm='_')"
            sSQL = sSQL & " and ("
            For i = 0 To 10
                '怕有空白和空格
                sSQL = sSQL & IIf(i = 0, " ", " or ")
                sSQL = sSQL & " y.fzdm" & i & " <> ''"

            Next
            sSQL = sSQL & " )"
            ' The outer group by and order by list kmdm and all eleven code columns, so amount
            ' rows and quantity rows with the same codes merge into one line.
            sSQL = sSQL & vbCrLf & " ) a"
            sSQL = sSQL & " group by kmdm"
            For i = 0 To 10
                sSQL = sSQL & ",fzdm" & i
            Next
            sSQL = sSQL & " order by kmdm"
            For i = 0 To 10
                sSQL = sSQL & ",fzdm" & i
            Next

            If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 11, "") = False Then Exit Function

            If TranPgr.Stoped = True Then Exit Function

            TranPgr.AddStep()

        End If

        OnTranGLBal97 = True

    End Function

    '*****凭证录入信息

    Private Function OnTranGLVoucher97() As Boolean
        Dim sSQL As String = ""

        ' Produces the same voucher export as the 95 version, except that the code columns come
        ' straight from GL_Pznr. They are bmdm, xmdm, zydm, wldm and fzdm4 to fzdm10, eleven in
        ' all, matching the 11 passed to the export. No account join is needed because no column
        ' depends on fzhs.
        OnTranGLVoucher97 = False

        sSQL = "SELECT NULL"

        sSQL = sSQL & "," & fn_ToDate("m.pzrq")
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL = sSQL & ",substr(m.kjqj,5,2)"
            sSQL = sSQL & ",trim(substr(m.pzh,1,4))"
            sSQL = sSQL & ",trim(substr(m.pzh,5))"
        Else
            sSQL = sSQL & ",right(m.kjqj,2)"
            sSQL = sSQL & ",rtrim(left(m.pzh,4))"
            sSQL = sSQL & ",ltrim(right(m.pzh,Len(m.pzh)-4))"
        End If
        sSQL = sSQL & ",m.fjzs"
        sSQL = sSQL & ",b.kmdm"
        sSQL = sSQL & ",b.bmdm"
        sSQL = sSQL & ",b.xmdm"
        sSQL = sSQL & ",b.zydm"
        sSQL = sSQL & ",b.wldm"
        sSQL = sSQL & ",b.fzdm4"
        sSQL = sSQL & ",b.fzdm5"
        sSQL = sSQL & ",b.fzdm6"
        sSQL = sSQL & ",b.fzdm7"
        sSQL = sSQL & ",b.fzdm8"
        sSQL = sSQL & ",b.fzdm9"
        sSQL = sSQL & ",b.fzdm10"
        sSQL = sSQL & ",b.zy"
        sSQL = sSQL & ",case when b.jdbz='借' then b.je else 0 end"
        sSQL = sSQL & ",case when b.jdbz='贷' then b.je else 0 end"
        sSQL = sSQL & ",case when b.jdbz='借' then b.sl else 0 end"
        sSQL = sSQL & ",case when b.jdbz='贷' then b.sl else 0 end"
        sSQL = sSQL & ",m.sr"

        sSQL = sSQL & " From " & fn_TbName("GL_Pzml m")
        sSQL = sSQL & "," & fn_TbName("GL_Pznr b")

        sSQL = sSQL & " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "

        ' Headers are filtered on gsdm against the fixed codes and m_PK_Corp only, without the
        ' year value that the other 97 filters include.
        sSQL = sSQL & " and (m.gsdm='' or m.gsdm='SY1' or m.gsdm='_' or m.gsdm='" & m_PK_Corp & "')"
        sSQL = sSQL & " and (m.kjqj between '" & Format(CurYear, "0000") & Format(BegPeriod, "00")
        sSQL = sSQL & "' and '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "') "

        sSQL = sSQL & " and (b.je <> 0 or b.sl <> 0)"
        sSQL = sSQL & " and m.zt <> 0 "
        sSQL = sSQL & " order by m.pzrq,m.pzh,b.flh"


        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, 11, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranGLVoucher97 = True

    End Function

    '*****固定资产类别

    Private Function OnTranFA_Cate97() As Boolean
        Dim sSQL As String = ""

        ' Exports asset categories with the same three hierarchy columns as OnTranProject97,
        ' computed on FA_Gdlb by prefix matching with +. For the codes '01', '0101' and '010101',
        ' the row '0101' gets '01', 2 and 0.
        OnTranFA_Cate97 = False

        sSQL = "select lbdm"
        sSQL = sSQL & ",lbmc"

        sSQL = sSQL & ",(select max(lbdm) "
        sSQL = sSQL & " from " & fn_TbName("FA_Gdlb")
        sSQL = sSQL & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sSQL = sSQL & " and o.lbdm like lbdm+'%'"
        sSQL = sSQL & " and lbdm <>o.lbdm)"

        sSQL = sSQL & ",(select count(*) "
        sSQL = sSQL & " from " & fn_TbName("FA_Gdlb")
        sSQL = sSQL & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sSQL = sSQL & " and o.lbdm like lbdm+'%')"

        sSQL = sSQL & ",(select case when count(*) >1 then 0 else 1 end "
        sSQL = sSQL & " from " & fn_TbName("FA_Gdlb")
        sSQL = sSQL & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sSQL = sSQL & " and lbdm like o.lbdm+'%')"

        sSQL = sSQL & " from " & fn_TbName("FA_Gdlb o")
        sSQL = sSQL & " where (gsdm='' or gsdm='SY1' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sSQL = sSQL & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Cate97 = True


    End Function

    '*****固定资产卡片

    Private Function OnTranFA_Card97() As Boolean
        Dim sSQL As String = ""

        ' Exports the same card columns as the 95 version. The gsdm test accepts the fixed codes
        ' and m_PK_Corp.
        OnTranFA_Card97 = False

        sSQL = "select c.lbdm"
        sSQL = sSQL & ",c.kpbh"
        sSQL = sSQL & ",c.gddm"
        sSQL = sSQL & ",c.gdmc"
        sSQL = sSQL & ",c.gdgg"
        sSQL = sSQL & ",''"
        sSQL = sSQL & ",c.gdsl"
        sSQL = sSQL & "," & fn_ToDate("c.ksrq")
        sSQL = sSQL & ",z.zjffmc "
        sSQL = sSQL & ",c.yjnx*12"
        sSQL = sSQL & ",c.yz"
        sSQL = sSQL & ",c.ljzj"
        sSQL = sSQL & ",c.jczl"
        sSQL = sSQL & " from " & fn_TbName("FA_kp c")
        sSQL = sSQL & "," & fn_TbName("FA_Zjff z")
        sSQL = sSQL & " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        sSQL = sSQL & " and (c.gsdm='' or c.gsdm='SY1' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"

        sSQL = sSQL & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Card97 = True

    End Function

    '*****固定资产折旧

    Private Function OnTranFA_Depreciation97() As Boolean
        Dim sSQL As String = ""
        Dim m As Integer

        ' Builds the same per-period union as the 95 version. Each branch is also limited to
        ' FA_Zjfp rows whose kjnd is CurYear and whose gsdm is one of the fixed codes or
        ' m_PK_Corp. This version clamps EndPeriod to 12 in the same way.
        OnTranFA_Depreciation97 = False
        sSQL = ""

        '避免下标越界******
        If EndPeriod > 12 Then EndPeriod = 12


        For m = BegPeriod To EndPeriod
            If sSQL <> "" Then sSQL = sSQL & vbCrLf & " union all"
            sSQL = sSQL & " select " & m
            sSQL = sSQL & ",(select "
            sSQL = sSQL & " " & fn_ToDate("jsrq")
            sSQL = sSQL & " from " & fn_TbName("PubKjqj")
            sSQL = sSQL & " where kjnd ='" & CurYear & "'"
            sSQL = sSQL & " and kjqjxh =" & m
            sSQL = sSQL & ")"

            sSQL = sSQL & ",k.kpbh"
            sSQL = sSQL & ",k.yz"
            sSQL = sSQL & ",z.ZJL" & Format(m, "00")
            sSQL = sSQL & ",z.ZJ" & Format(m, "00")
            sSQL = sSQL & ",''"
            sSQL = sSQL & ",''"
            sSQL = sSQL & " from " & fn_TbName("FA_Zjfp z")
            sSQL = sSQL & "," & fn_TbName("FA_kp k")
            sSQL = sSQL & " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            sSQL = sSQL & " and (z.gsdm='' or z.gsdm='SY1' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"
            sSQL = sSQL & " and z.kjnd='" & CurYear & "'"

            sSQL = sSQL & " and z.zj" & Format(m, "00") & " <> 0 "
        Next

        sSQL = sSQL & vbCrLf & " order by 1,3"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped = True Then Exit Function

        TranPgr.AddStep()

        OnTranFA_Depreciation97 = True


    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        '产品的转出过程


        On Error GoTo Err_

        ' Runs the export for the account held in vAcct. It refreshes year, periods, path and
        ' export kinds from the base, builds m_DataConn, reads the company name and writes the
        ' definition file, then chooses the 97 or 95 family. An error is logged to the export path
        ' and the result stays False.
        OnMyTranProc = False


        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' The count is inclusive: periods 1 to 12 give 12, and a single period gives 1.
        lPeriodCount = EndPeriod - BegPeriod + 1


        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            m_Curdbname = vAcct(3).ToString.Trim
        Else
            m_Curdbname = vAcct(2)
        End If

        If bolConWithServer Then
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        Dim sSQL, sVersion As String


        sSQL = "select ZTMC from " & fn_TbName("GL_ZTCS")
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        ' ZTMC from GL_ZTCS is preferred. When nothing usable comes back, the trimmed database
        ' name is used as the company name instead.
        If IsNothing(mFormInfo.MyP8Client.GetValue) = False Then
            sCompanyName = mFormInfo.MyP8Client.GetValue.ToString.Trim
        End If

        If sCompanyName = "" Then
            sCompanyName = m_Curdbname.Trim
        End If

        MyBase.sCompanyName = sCompanyName

        TranPgr.SetTipText("正在创建主文件...")

        ' The definition file is written first and takes one progress step before any data step
        ' runs.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        TranPgr.AddStep()


        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        sSQL = "select version from " & fn_TbName("Sys_ControlVersion") & " where filename='database'"
        ' GetSQLValues uses its own client and returns an empty string on NULL or on any error. A
        ' database without a readable version value therefore takes the probe branch further down.
        sVersion = GetSQLValues(m_DataConn, sSQL)
        If sVersion <> "" Then
            ' A numeric value of 9.5 or less chooses the 95 family at once. A higher value, like
            ' an empty one, leads to a probe for a GL_Yeb table, and the 97 family runs only when
            ' the probe returns a value. For example '9' goes straight to 95, while '10' probes.
            If Val(sVersion) > 9.5 Or sVersion = "" Then
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                    sSQL = " select name from sysobjects where name='GL_Yeb' and xtype='U'"
                Else
                    ' On Oracle the probe searches all_tables and uses column 2 of the account row
                    ' as the owner.
                    sSQL = " select table_name from all_tables where upper(table_name)='GL_YEB' and OWNER='" & vAcct(2).ToString.Trim & "'"
                End If
                mFormInfo.MyP8Client.CommandText = sSQL
                If IsNothing(mFormInfo.MyP8Client.GetValue) = False Then
                    ' Both branches store the family's result as this method's result. OnExportOK
                    ' below runs after a family that returned False as well.
                    OnMyTranProc = OnTranProc_R97(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
                Else
                    OnMyTranProc = OnTranProc_R95(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
                End If
            Else
                OnMyTranProc = OnTranProc_R95(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            End If
        Else
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL = " select name from sysobjects where name='GL_Yeb' and xtype='U'"
            Else
                sSQL = " select table_name from all_tables where upper(table_name)='GL_YEB' and OWNER='" & vAcct(2).ToString.Trim & "'"
            End If
            mFormInfo.MyP8Client.CommandText = sSQL
            If IsNothing(mFormInfo.MyP8Client.GetValue) = False Then
                OnMyTranProc = OnTranProc_R97(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            Else
                OnMyTranProc = OnTranProc_R95(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            End If
        End If
        mExportClass.OnExportOK()


        Exit Function

Err_:
        ' Only an error reaches this point, and its message is written to the log under the export
        ' path.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function

    End Function

    '******************总帐数据转出过程********************

    Private Function OnTranProc_R95(ByVal sExportPath As String, _
            ByVal CurYear As Long, ByVal BegPeriod As Long, _
            ByVal EndPeriod As Long, _
            ByVal iExportInfo As ArrayList, _
            ByVal pAvi As SysProg.IProgress) As Boolean

        ' Runs the 95 family in a fixed order. With the ledger kind selected it runs period,
        ' categories, members, accounts, balances and vouchers, and with the asset kind it runs
        ' categories, cards and depreciation. A step runs only if CheckExportFile lists its file
        ' type, and the first step that returns False ends the run with False. The step methods
        ' read the class fields, not these parameters of the same names.
        Dim bBasicInfo, bFA As Boolean

        OnTranProc_R95 = False

        bBasicInfo = iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin)
        If bBasicInfo Then

            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If OnTranPeriod() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If OnTranProjectType95() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportProject) Then
                If OnTranProject95() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportAccount) Then
                If OnTranAccount95() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If OnTranGLBal95() = False Then Exit Function
            End If


            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If OnTranGLVoucher95() = False Then Exit Function
            End If

        End If

        bFA = iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_FA)
        If bFA Then

            If CheckExportFile(eExportFileType.iExportFA_Cate) Then
                If OnTranFA_Cate95() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportFA_Card) Then
                If OnTranFA_Card95() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportFA_Depreciation) Then
                If OnTranFA_Depreciation95() = False Then Exit Function
            End If
        End If


        OnTranProc_R95 = True

    End Function

    '******************总帐数据转出过程********************

    Private Function OnTranProc_R97(ByVal sExportPath As String, _
            ByVal CurYear As Long, ByVal BegPeriod As Long, _
            ByVal EndPeriod As Long, _
            ByVal iExportInfo As ArrayList, _
            ByVal pAvi As SysProg.IProgress) As Boolean

        Dim sSQL As String
        Dim bBasicInfo, bFA As Boolean

        OnTranProc_R97 = False

        ' m_PK_Corp is loaded first because every 97 step filters on it. It takes the value
        ' GetValue returns for the distinct ztbh query.
        sSQL = "select distinct ztbh from " & fn_TbName("GL_ZTCS")
        mFormInfo.MyP8Client.CommandText = sSQL
        m_PK_Corp = mFormInfo.MyP8Client.GetValue.ToString.Trim

        bBasicInfo = iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin)
        If bBasicInfo Then

            ' Same order and selection rules as the 95 family. The category step must come before
            ' the account step, because the account step uses vProj and iMaxProjectCount.
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If OnTranPeriod() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If OnTranProjectType97() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportProject) Then
                If OnTranProject97() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportAccount) Then
                If OnTranAccount97() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If OnTranGLBal97() = False Then Exit Function
            End If


            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If OnTranGLVoucher97() = False Then Exit Function
            End If

        End If

        bFA = iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_FA)
        If bFA Then
            If CheckExportFile(eExportFileType.iExportFA_Cate) Then
                If OnTranFA_Cate97() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportFA_Card) Then
                If OnTranFA_Card97() = False Then Exit Function
            End If

            If CheckExportFile(eExportFileType.iExportFA_Depreciation) Then
                If OnTranFA_Depreciation97() = False Then Exit Function
            End If
        End If

        OnTranProc_R97 = True

    End Function

    Function CheckExportFile(ByVal i As eExportFileType) As Boolean

        ' True when the file types selected in mclsExportFileType contain the numeric value of the
        ' given type.
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) Then
            CheckExportFile = True
        Else
            CheckExportFile = False
        End If
    End Function

    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        ' Qualifies a table for the current database type: on Oracle it prefixes m_Curdbname and a
        ' dot, otherwise it returns the trimmed name. An alias can come in sAliasName or already
        ' inside sTable, so 'GL_Kmxx k' becomes 'db.GL_Kmxx k' on Oracle when the database is db.
        On Error Resume Next

        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TbName = m_Curdbname & "." & Trim(sTable)
        Else
            fn_TbName = Trim(sTable)
        End If

        If sAliasName <> "" Then
            fn_TbName = fn_TbName & " " & sAliasName
        End If

    End Function

    Private Function fn_ToDate(ByVal sField As String) As String

        ' Returns SQL that turns an eight-character text field into a hyphenated 4-2-2 text.
        ' Oracle uses substr and ||; other databases use left, substring and +.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            Return "substr(" & sField & ",1,4) || '-' || substr(" & sField & ",5,2) || '-' || substr(" & sField & ",7,2)"
        Else
            Return "left(" & sField & ",4) +'-' + substring(" & sField & ",5,2) + '-' + substring(" & sField & ",7,2)"
        End If

    End Function

    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String

        ' Runs a one-value query on a new client for sConn and returns the value as text through
        ' xFormat. A DBNull result, an empty text or any error gives an empty string.
        On Error GoTo Err_

        Dim tmpClient As New P8Client(m_DataBaseType)

        GetSQLValues = ""

        tmpClient.ConnectionString = sConn
        tmpClient.CommandText = sSQL
        If tmpClient.GetValue Is DBNull.Value Then
            Exit Function
        End If

        Dim sValue As String = xFormat(tmpClient.GetValue.ToString, CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        If sValue <> "" Then
            GetSQLValues = sValue
        End If

        Exit Function

Err_:

    End Function

    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean

        ' Checks whether selecting sField from sTable succeeds on m_DataConn. It returns True only
        ' when Exec returns an empty string, and an error leaves it False. The export queries call
        ' it before adding kjnd filters, so it needs m_DataConn from OnMyTranProc.
        On Error GoTo Err_

        Dim tmpClient As New P8Client(m_DataBaseType)

        fn_Check = False

        Dim sSQL As String = " select " & sField & " from " & sTable
        tmpClient.ConnectionString = m_DataConn
        tmpClient.CommandText = sSQL
        fn_Check = (tmpClient.Exec() = "")

        Exit Function

Err_:

    End Function

    Private Function xGetCompanyName(ByVal sDBName As String) As String

        ' Reads ZTMC from GL_ZTCS in the named database over a fresh connection. It returns an
        ' empty string for an empty name or when no value comes back, and an error also shows an
        ' information box.
        On Error GoTo Err_

        Dim sConn, sSQL As String

        xGetCompanyName = ""

        If sDBName = "" Then
            Exit Function
        End If

        If bolConWithServer Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "select ZTMC from " & fn_TbName("GL_ZTCS")
        xGetCompanyName = GetSQLValues(sConn, sSQL)

        Exit Function

Err_:
        MsgBox(Err.Description, vbInformation, "")

    End Function

End Class
