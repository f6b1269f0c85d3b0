' Exports general-ledger data from a SQL Server accounting database into export files through
' hooks that the form's base class calls. The loading hooks list account sets in a tree; for the
' selected node they build the data connection string m_DataConn, load the year range and load the
' period list. OnTranProc starts a background AsyncHelper whose WorkProc walks the checked nodes,
' rebuilds m_DataConn for each one and calls OnTranBatch. OnMyTranProc writes a definition file
' and then runs the chosen export steps in a fixed order. The steps share mFormInfo.MyP8Client,
' the period fields, iMaxProjectCount and TranPgr, so TranPgr must exist before any step runs.
Imports System.ComponentModel
Imports p8Form
Imports p8Form.ProgStepManage
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.clsFormExpand
Imports CommLib.clsExportTran
Imports SysProg.SysProgress
Imports SysProg

''' <summary>
''' Fields are shared by every hook, so the tree handlers and the export steps see the account set,
''' connection and period range chosen most recently.
''' </summary>
Public Class frm6xSQL
    ''' <summary>
    ''' Holds the settings passed to the base in OnP8Start, including MyP8Client, the one query
    ''' client; each method overwrites its ConnectionString and CommandText before it queries or
    ''' exports.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Tag row of the current tree node. In account mode its columns follow the OnLoadTree query
    ''' (code, "code | name" label, name, regno), so index 2 is the name and index 3 names the
    ''' database used for data connections; in the other mode index 0 names the database.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' OnTranTableProc passes this as the only entry of the table list it gives the base.
    ''' </summary>
    Private m_sFile As String
    ''' <summary>
    ''' OnTranProc creates a new helper for each run; the step methods read Stoped and call AddStep
    ''' on it, so they can only run after OnTranProc.
    ''' </summary>
    Private TranPgr As SysProg.AsyncHelper
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod copy the shared iCurYear, iBegPeriod and iEndPeriod; both
    ''' the constructor and OnMyTranProc copy them, so an export uses the values current when it
    ''' starts.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' OnMyTranProc runs the finance steps only when this list holds iExportInfo_Fin.
    ''' </summary>
    Private iExportInfo As ArrayList
    Private m_DataBaseType As eDataBaseType
    ''' <summary>
    ''' m_sConn points at the system database that lists account sets; m_DataConn points at the
    ''' selected account set's own database, and every export query runs on it.
    ''' </summary>
    Private m_sConn, m_DataConn As String
    ''' <summary>
    ''' Number of dimension columns (C, D, P) passed to the export for accounts, balances and
    ''' vouchers.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' The shared year, period and export-info values are copied before InitializeComponent, so the
    ''' fields hold values even before any export has run.
    ''' </summary>
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo
        InitializeComponent()
    End Sub

#Region "接口函数定义"

    ''' <summary>
    ''' Calls the base first with Nothing and then with mFormInfo set for database collection,
    ''' finance export only and SQL Server only, so the second call hands the base the final
    ''' settings.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' 搜索安易V6软件信息
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function OnP8Search() As ArrayList
        ' Finds the general-ledger Start-menu shortcut under the current user's Programs folder,
        ' or failing that under All Users, resolves its target and keeps the target's folder. The
        ' result is an empty list when no shortcut exists, otherwise a list with one Hashtable
        ' whose "sName" is the display label and "sPara" the folder.
        Dim ArrKey As Hashtable = New Hashtable
        OnP8Search = New ArrayList
        Dim sName As String = ""
        Dim sPara As String = ""

        sPara = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
        ' When the Programs path is empty the suffix is not added, File.Exists fails on "", the
        ' All Users attempt fails too, and the function exits with an empty list.
        If sPara <> "" Then
            sPara += "\安易ERP-V6(FOR SQL)\总账.lnk"
        End If
        If Not System.IO.File.Exists(sPara) Then
            ' Only a path segment exactly equal to the user name is swapped, so
            ' "\<user>\...\Programs" becomes "\All Users\...\Programs"; if the profile folder has
            ' any other name the path is left unchanged and the search ends.
            sPara = Replace(sPara, "\" + Environment.UserName + "\", "\All Users\")
            If System.IO.File.Exists(sPara) Then
                sPara = Lnkrder(sPara)
                ' The folder kept here is the form OnAutoSearch takes as StartPara, since it
                ' appends "\dbsql.ini" to it.
                sPara = xGetPath(sPara)
            Else
                Exit Function
            End If
        Else
            sPara = Lnkrder(sPara)
            sPara = xGetPath(sPara)
        End If
        sName = "安易ERP-V6(For SQL)@(SQL Server)"
        ArrKey = New Hashtable
        ArrKey.Add("sName", sName)
        ArrKey.Add("sPara", sPara)
        OnP8Search.Add(ArrKey)
    End Function
    ''' <summary>
    ''' Fills the server, user and password boxes from the Setup section of dbsql.ini in the
    ''' StartPara folder, writing only non-empty values so existing entries survive blank keys. It
    ''' returns True for any non-empty StartPara, even when the file is absent, and False for an
    ''' empty one or when a read raises an error.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrL
        OnAutoSearch = False
        If StartPara <> "" Then
            Dim sIniFile As String
            Dim sIniIP As String
            Dim sIniUID As String
            Dim sIniPWD As String
            sIniFile = StartPara + "\dbsql.ini"
            If System.IO.File.Exists(sIniFile) Then
                sIniIP = Trim(xReadProFile(sIniFile, "Setup", "Server"))
                sIniUID = Trim(xReadProFile(sIniFile, "Setup", "user"))
                sIniPWD = Trim(xReadProFile(sIniFile, "Setup", "pass"))
                If sIniIP <> "" Then
                    Me.cobServer.Text = sIniIP
                End If
                If sIniUID <> "" Then
                    Me.txtUID.Text = sIniUID
                End If
                If sIniPWD <> "" Then
                    Me.txtPWD.Text = sIniPWD
                End If
            End If
            Return True
        End If
        Exit Function
ErrL:
    End Function
    ''' <summary>
    ''' The caller's dbname list is not used; the base always receives a one-item list holding
    ''' m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim iarr As New ArrayList
        iarr.Add(Me.m_sFile)
        MyBase.OnTranTableProc(iarr, v)
    End Sub
    ''' <summary>
    ''' 执行数据转换的处理过程
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        ' Checks the input, disables the form's controls, creates the progress helper with
        ' WorkProc and CompleteProc wired to it, then starts the worker and returns without
        ' waiting. When OnCheckInput fails, nothing is disabled and no worker starts.
        If Not MyBase.OnCheckInput() Then
            Exit Function
        End If
        ' CompleteProc turns the controls back on, so this call and that one bracket each run.
        MyBase.EnableTranStatus(False)

        '建立一个后台过程来执行跨库数据拷贝工作
        '这节要讲的执行SQL的过程关联到BackgroundWorker的DoWork事件
        TranPgr = New SysProg.AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' GetStep(Me) gives the total, and counting starts at 0. The definition file and each
        ' finished export step call AddStep, and OnTranGLBal adds one per period in its per-period
        ' mode.
        TranPgr.SetProgressStep(GetStep(Me), 0) '这节将要将进度的控件和进度的步骤关联起来
        ' Storing the helper in mFormInfo gives any code holding mFormInfo the same progress
        ' object as this form.
        mFormInfo.TranPgr = TranPgr
        '启动后台过程
        TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' 执行数据转换的处理过程
    ''' </summary>
    ''' <param name="o">后台执行过程的BackgroundWork对象</param>
    ''' <param name="e">过程参数</param>
    ''' <remarks>这个过程给新的线程执行</remarks>
    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        ' Runs on the worker thread. For each checked top-level node of TVItems it loads the
        ' node's row into vAcct, sets sCompanyName and m_DataConn, then calls OnTranBatch. The
        ' first exception ends the loop and its message becomes e.Result for CompleteProc. The
        ' Finally block disposes the progress display on success and failure alike.
        Try
            For i As Integer = 0 To Me.TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then
                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                    ' Column 2 is the account set name; in account mode it is dwmc from the
                    ' OnLoadTree query.
                    sCompanyName = vAcct(2)
                    ' OnMyTranProc connects through m_DataConn; it is built from this node as
                    ' OnLoadYear builds it (the Period format does not reload the periods).
                    If bolConWithServer Then
                        m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(If(mFormInfo.eCollectStyle = eCollectStyle.eAcct, 3, 0)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                    Else
                        m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(If(mFormInfo.eCollectStyle = eCollectStyle.eAcct, 3, 0)), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                    End If
                    Me.OnTranBatch()
                End If
            Next
        Catch ex As Exception
            ' Putting the text in Result instead of rethrowing leaves e.Error empty, and that is
            ' the case CompleteProc checks before showing the message.
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' 执行结束时被事件回调
    ''' </summary>
    ''' <param name="o">事件发送者</param>
    ''' <param name="e">事件参数</param>
    ''' <remarks>执行结束时会执行这段代码需要改写。</remarks>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' Re-enables the controls first, so the form is usable after every run. A message in
        ' e.Result means WorkProc caught an exception: it is shown and OnTranBatchOK is skipped;
        ' otherwise OnTranBatchOK runs.
        Me.EnableTranStatus(True)
        If e.Error Is Nothing AndAlso Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        Me.OnTranBatchOK()
    End Sub

    '载入接口
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Lists the account sets for the tree. In account mode it reads distinct rows from a_dwdm
        ' in the system database; in the other mode it connects to master and uses element 0 of
        ' what xSQL_FindDB returns for table name A_QJ. The table goes to the base, and then
        ' OnSelectFristAcct is called on TVItems.
        Dim mySql As String, rsData As DataTable
        On Error GoTo ErrL
        MyBase.OnLoadTree(Nothing)

        mySql = ""
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            If bolConWithServer Then
                ' When bolConWithServer is set, the server name comes from cobServer; otherwise
                ' the address, instance and port boxes are used. Every connection built in this
                ' file makes the same choice.
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "anyisysdb", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "anyisysdb", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            mySql = "select distinct dwdm,"
            mySql += "dwdm + ' | ' + dwmc ,"
            mySql += "dwmc,"
            mySql += "regno"
            mySql += " from a_dwdm"
            ' "order by 1" sorts on dwdm, the first selected column, and DISTINCT drops repeated
            ' code, name and regno rows.
            mySql += " order by 1"

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = mySql
            rsData = mFormInfo.MyP8Client.GetDataTable()
            ' With no rows, the message is shown and the method leaves before the second base
            ' call, so the tree gets no new data.
            If IsNothing(rsData) OrElse rsData.Rows.Count = 0 Then
                MsgBox("无安易V6财务软件帐套信息!", MsgBoxStyle.Critical, "")
                Exit Sub
            End If
        Else '操作简单版数据处理
            If bolConWithServer Then
                mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            rsData = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "A_QJ", 0)(0)
        End If

        MyBase.OnLoadTree(rsData)
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
ErrL:
        ' Any error, including a failed connection, ends here with the message shown and no tree
        ' data loaded.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Makes the clicked node current: its tag becomes vAcct, its child nodes are removed, and the
    ''' year range and periods are reloaded. OnLoadPeriod runs second and takes its year from
    ''' mFormInfo.iBegYear, not from OnLoadYear's result.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrL
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
ErrL:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Ignores both arguments. It rebuilds m_DataConn from the current vAcct, reads the lowest and
    ''' highest four-character year prefix of a_qj.ny and hands that range to the base. A key ny is
    ''' a year followed by a two-digit period, so rows "YYYY01" to "YYYY12" across two years yield
    ''' the first and last of those years. On failure it shows a message and returns without passing
    ''' a range to the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim yearBeg As Integer
        Dim mySql, CompanyName As String
        Dim rsData As DataTable
        Dim yearEnd As Integer
        On Error GoTo ErrL
        MyBase.OnLoadYear(0, 0)

        ' Account mode names the database by column 3 of the tree row and the other mode by column
        ' 0; OnLoadPeriod and WorkProc make the same choice.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            If bolConWithServer Then
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
        Else
            If bolConWithServer Then
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(0), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
        End If

        '获取财务软件的年度信息
        mySql = "select distinct min(left(ny,4))"
        ' MIN and MAX without GROUP BY give exactly one row, so with an empty a_qj that row holds
        ' NULLs; the Rows.Count test passes, and the yearBeg check below reports the missing data.
        mySql += " ,max(left(ny,4)) "
        mySql += " from a_qj "
        mySql += " Order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = mySql
        rsData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(rsData) OrElse rsData.Rows.Count = 0 Then
            MsgBox("财务软件年度信息丢失!", MsgBoxStyle.Critical, "")
            cobServer.Text = ""
            Exit Function
        Else
            yearBeg = xFormat(rsData.Rows(0)(0), iDataFormat.iInteger, Nothing, 0)
            yearEnd = xFormat(rsData.Rows(0)(1), iDataFormat.iInteger, Nothing, 0)
        End If

        CompanyName = vAcct(2)
        ' A year of 0 or less stops here, so sCompanyName is updated only once the range is valid.
        If yearBeg <= 0 Then
            MsgBox("财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        sCompanyName = CompanyName
        MyBase.OnLoadYear(yearBeg, yearEnd)
        Exit Function
ErrL:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Ignores its argument and lists the periods of the year in mFormInfo.iBegYear: the last two
    ''' characters of each a_qj.ny whose first four match that year, sorted. Rows "YYYY01" to
    ''' "YYYY12" give "01" to "12", which go to the base as an ArrayList. An empty result shows a
    ''' message and skips the base call.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim mySql As String
        Dim yearSelected As Integer
        Dim rsData As Object
        Dim arrPrd As New ArrayList
        Dim k As Integer

        On Error GoTo ErrL
        MyBase.OnLoadPeriod(Nothing)

        yearSelected = mFormInfo.iBegYear

        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            If bolConWithServer Then
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
        Else
            If bolConWithServer Then
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_DataConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(0), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
        End If

        mySql = "select right(ny,2)"
        mySql += " from a_qj"
        ' The year is quoted so it compares as text with left(ny,4).
        mySql += " where left(ny,4)=" & "'" & CStr(yearSelected) & "'"
        mySql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        mFormInfo.MyP8Client.CommandText = mySql
        rsData = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(rsData) OrElse rsData.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        For k = 0 To rsData.Rows.Count - 1
            arrPrd.Add(rsData.Rows(k).Item(0))
        Next

        MyBase.OnLoadPeriod(arrPrd)
        Exit Function
ErrL:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

#End Region

#Region " 数据处理事件 "

    ''' <summary>
    ''' Writes one row per period of CurYear: the period number, its start date ksrq, and its end
    ''' date, which is the next period's start minus one day. Periods are paired by ny plus one, so
    ''' period 03 ends on period 04's ksrq minus a day. The last period has no row at ny+1, so its
    ''' end falls back to January 1 of CurYear+1 minus one day, the last day of CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim mySql As String = ""
        Dim bEnd As Boolean = False,
            bRet As Boolean
        mySql = "select right(b.ny,2)"      '期间
        mySql += ",b.ksrq"                      '开始日期
        ' VB evaluates CurYear + 1 before the & concatenation, so the literal is the first day of
        ' the following year; subtracting 1 from a SQL Server datetime removes one day.
        mySql += ",IsNull(e.ksrq,convert(datetime, '" & CurYear + 1 & "-01-01'))-1"  '结束日期
        mySql += " from a_qj as b "
        mySql += " Left Join a_qj as e On convert(int,b.ny) + 1 = convert(int,e.ny) "
        mySql += " where b.ny like '" & CurYear & "%'"
        mySql += " order by b.ny"

        ' False is the flag that OnTranGLBal sets to True for its later periods, and 1 sits where
        ' the account, balance and voucher exports pass iMaxProjectCount.
        bRet = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, mySql,
                                        TranPgr, False, 1, "")
        ' A failed export leaves the result False, and so does a stop request after a successful
        ' export; either one makes OnMyTranProc end the run. AddStep runs only when the export
        ' succeeded and no stop was requested.
        If Not bRet Then
        Else
            bEnd = TranPgr.Stoped
            If bEnd Then
                Exit Function
            End If
            TranPgr.AddStep()
            OnTranPeriod = True
        End If
    End Function
    ''' <summary>
    ''' Writes the dimension types in use for CurYear: C for a_wl, D for a_bm and P for a_xm, each
    ''' with its Chinese label (counterparties, department accounting, project accounting). DISTINCT
    ''' collapses each table to one row, and a table with no rows for the year adds none, so the
    ''' file holds zero to three rows.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim mySql As String = "", bEnd As Boolean = False, bRet As Boolean
        ' Sets the dimension-column count used by OnTranAccount, OnTranGLBal and
        ' OnTranGLVoucher; OnMyTranProc also sets it, so it is 3 when this step is skipped. The
        ' three dimensions are C, D and P.
        iMaxProjectCount = 3
        mySql = "SELECT distinct 'C'"
        mySql += ",'往来单位'"
        mySql += " FROM a_wl"
        mySql += " where yr = " & CurYear
        mySql += " union all"
        mySql += " SELECT distinct 'D'"
        mySql += ",'部门核算'"
        mySql += " FROM a_bm"
        mySql += " where yr = " & CurYear
        mySql += " union all"
        mySql += " SELECT distinct 'P'"
        mySql += ",'项目核算'"
        mySql += " FROM a_xm"
        mySql += " where yr = " & CurYear
        mySql += " ORDER BY 1"

        bRet = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, mySql,
                                           TranPgr, False, 1, "")
        If Not bRet Then
        Else
            bEnd = TranPgr.Stoped
            If bEnd Then
                Exit Function
            End If
            TranPgr.AddStep()
            OnTranProjectType = True
        End If
    End Function


    ''' <summary>
    ''' Writes the items of each dimension for CurYear: type letter, code, name, an empty column and
    ''' two constant 1 columns. Only rows whose WLMX, BMMX or XMMX flag is '1' are taken, the same
    ''' filter the balance query uses. The result is ordered by type and then by code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim mySql As String = "", bEnd As Boolean = False, bret As Boolean

        '获取往来单位
        mySql = ""
        mySql = "SELECT 'C'"
        mySql += ",wldm"
        mySql += ",wlmc"
        mySql += ",''"
        mySql += ",1"
        mySql += ",1"
        mySql += " FROM a_wl"
        mySql += " where yr = " & CurYear
        mySql += " and WLMX='1'"

        '获取部门信息
        mySql += " union all"
        mySql += " SELECT 'D'"
        mySql += ",BMDM"
        mySql += ",BMMC"
        mySql += ",''"
        mySql += ",1"
        mySql += ",1"
        mySql += " FROM a_bm"
        mySql += " where yr = " & CurYear
        mySql += " and BMMX='1'"

        '获取项目信息
        mySql += " union all"
        mySql += " SELECT 'P'"
        mySql += ",XMDM"
        mySql += ",XMMC"
        mySql += ",''"
        mySql += ",1"
        mySql += ",1"
        mySql += " FROM a_xm"
        mySql += " where yr = " & CurYear
        mySql += " and XMMX='1'"
        mySql += " order by 1,2"

        bret = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, mySql,
                                           TranPgr, False, 1, "")
        If Not bret Then
        Else
            bEnd = TranPgr.Stoped
            If bEnd Then
                Exit Function
            End If
            TranPgr.AddStep()
            OnTranProject = True
        End If
    End Function

    ''' <summary>
    ''' Writes each account of CurYear with its code, name, KMXZ, a direction sign, the number of
    ''' dimensions it carries, and one column per dimension. The sign is 1 when KMXZ is '1' or '4'
    ''' and -1 otherwise. The count adds the '0'/'1' flags wl, bm and xm as integers, so wl='1',
    ''' bm='1', xm='0' gives 2 with columns C, D and NULL.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim mySql As String = "", bEnd As Boolean = False, bret As Boolean
        mySql = "SELECT kmdm"
        mySql += ",kmmc"
        mySql += ",KMXZ"
        mySql += ",case when kmxz= '1' or kmxz='4' then 1 else -1 end"
        mySql += ",convert(int,wl)+convert(int,bm)+convert(int,xm) "
        mySql += ",case when wl='1' then 'C' else NULL end "
        mySql += ",case when bm='1' then 'D' else NULL end "
        mySql += ",case when xm='1' then 'P' else NULL end "
        mySql += " FROM a_km "
        mySql += " where yr=" & CurYear
        mySql += " Order By kmdm"
        bret = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, mySql,
                                           TranPgr, False, iMaxProjectCount, "")
        If Not bret Then
        Else
            bEnd = TranPgr.Stoped
            If bEnd Then
                Exit Function
            End If
            TranPgr.AddStep()
            OnTranAccount = True
        End If
    End Function

    ''' <summary>
    ''' Writes opening balances, plus period movements in one mode. When OnIsZZGLBal is true it
    ''' exports one query per period from BegPeriod to EndPeriod; otherwise it exports one union
    ''' query with the opening balance at BegPeriod for each account and for each dimension
    ''' combination. Each opening value is the year-start debit minus credit plus the net of all
    ''' earlier periods, multiplied by the account's direction sign; quantities are computed the
    ''' same way.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim mySql As String = "", bEnd As Boolean = False
        Dim iBegPeriod, i As Integer
        Dim sec1, sec2 As String


        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then
            For iBegPeriod = BegPeriod To EndPeriod
                ' The opening sum is rebuilt from scratch for every period. For period 3 the
                ' amount part reads "(y.ncjfye - y.ncdfye + y.jfje1 - y.dfje1 + y.jfje2 - y.dfje2
                ' ) * (sign)"; for period 1 the loop adds nothing.
                sec1 = "(y.ncjfye - y.ncdfye"
                sec2 = "(y.ncjfsl - y.ncdfsl"
                For i = 1 To iBegPeriod - 1
                    sec1 += " + y.jfje" & i & " - y.dfje" & i
                    sec2 += " + y.jfsl" & i & " - y.dfsl" & i
                Next
                sec1 += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
                sec2 += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"

                mySql = "SELECT y.kmdm "
                mySql += "," & iBegPeriod
                mySql += "," & sec1
                mySql += "," & sec2

                ' The four columns with suffix N follow the opening figures, so each row carries
                ' the opening values and that period's own movement columns.
                mySql += ",jfje" & iBegPeriod
                mySql += ",dfje" & iBegPeriod
                mySql += ",jfsl" & iBegPeriod
                mySql += ",dfsl" & iBegPeriod

                mySql += " FROM a_kmye y"
                ' kmxz, used in the sign expression, comes from a_km, so the balance rows are
                ' joined to accounts on code and year.
                mySql += " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
                mySql += " WHERE y.yr=" & CurYear
                ' The first period writes with the flag False and later periods with True. Each
                ' period adds one progress step, and a failure or stop ends the method with False.
                If iBegPeriod = BegPeriod Then
                    bEnd = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mySql,
                                                       TranPgr, False, 1, "")
                    ' bEnd holds the export result here, not the stop flag.
                    If Not bEnd Then
                        Exit Function
                    ElseIf TranPgr.Stoped Then
                        Exit Function
                    Else
                        TranPgr.AddStep()
                    End If
                Else
                    bEnd = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mySql,
                                                       TranPgr, True, 1, "")
                    If Not bEnd Then
                        Exit Function
                    ElseIf TranPgr.Stoped Then
                        Exit Function
                    Else
                        TranPgr.AddStep()
                    End If
                End If
            Next
        Else
            ' In the single-query mode only periods before BegPeriod are summed; with BegPeriod 1
            ' the value is the year-start figure alone.
            sec1 = "(y.ncjfye - y.ncdfye"
            sec2 = "(y.ncjfsl - y.ncdfsl"
            For i = 1 To BegPeriod - 1
                sec1 += " + y.jfje" & i & " - y.dfje" & i
                sec2 += " + y.jfsl" & i & " - y.dfsl" & i
            Next
            sec1 += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
            sec2 += " ) * (case when kmxz= '1' or kmxz='4' then 1 else -1 end)"
            '科目余额
            mySql = "SELECT y.kmdm "
            ' Adds iMaxProjectCount empty dimension columns. Every other branch of the union
            ' hard-codes three (wldm, bmdm, xmdm); OnMyTranProc sets the count to 3, so they
            ' line up.
            For i = 1 To iMaxProjectCount
                mySql += ",'' "
            Next
            mySql += "," & sec1
            mySql += "," & sec2
            mySql += " FROM a_kmye y"
            mySql += " inner Join a_km k on y.kmdm=k.kmdm and y.yr=k.yr"
            mySql += " WHERE y.yr=" & CurYear
            mySql += vbCrLf + " Union All" + vbCrLf

            '往来单位余额
            mySql += " SELECT y.kmdm "
            ' Columns keep the order wldm, bmdm, xmdm, with '' where a branch has no such
            ' dimension.
            mySql += ",y.wldm "
            mySql += ",'' "
            mySql += ",'' "
            mySql += "," & sec1
            mySql += "," & sec2
            mySql += " FROM (a_km k"
            mySql += "   inner Join a_wlye y on k.kmdm=y.kmdm and k.yr=y.yr"
            mySql += " ) inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            mySql += " WHERE k.yr=" & CurYear
            ' Each dimension branch takes only accounts whose wl, bm and xm flags match its
            ' combination exactly, so an account's dimension balances come from a single table.
            ' Only detail items flagged '1' are joined.
            mySql += " and k.wl='1' and k.bm='0' and k.xm='0'"
            mySql += " and w.wlmx='1'"

            '部门余额
            mySql += vbCrLf + " Union All" + vbCrLf
            mySql += " SELECT y.kmdm "
            mySql += ",'' "
            mySql += ",y.bmdm "
            mySql += ",'' "
            mySql += "," & sec1
            mySql += "," & sec2
            mySql += " FROM (a_km k"
            mySql += "   inner Join a_bmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            mySql += " ) inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            mySql += " WHERE k.yr=" & CurYear
            mySql += " and k.wl='0' and k.bm='1' and k.xm='0'"
            mySql += " and b.bmmx='1'"

            '项目余额
            mySql += vbCrLf + " Union All" + vbCrLf
            mySql += " SELECT y.kmdm "
            mySql += ",'' "
            mySql += ",'' "
            mySql += ",y.xmdm "
            mySql += "," & sec1
            mySql += "," & sec2
            mySql += " FROM (a_km k"
            mySql += "   inner Join a_xmye y on k.kmdm=y.kmdm and k.yr=y.yr"
            mySql += " ) inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            mySql += " WHERE k.yr=" & CurYear
            mySql += " and k.wl='0' and k.bm='0' and k.xm='1'"
            mySql += " and x.xmmx='1'"

            '部门+往来单位余额
            mySql += vbCrLf + " Union All" + vbCrLf
            mySql += " SELECT y.kmdm "
            mySql += ",y.wldm "
            mySql += ",y.bmdm "
            mySql += ",'' "
            mySql += "," & sec1
            mySql += "," & sec2
            ' Two-dimension balances come from the pair tables a_bmwl, a_bmxm and a_xmwl, and each
            ' is joined to both matching item tables.
            mySql += " FROM ((a_km k"
            mySql += "  inner Join a_bmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            mySql += ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            mySql += ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            mySql += " WHERE k.yr=" & CurYear
            mySql += " and k.wl='1' and k.bm='1' and k.xm='0'"
            mySql += " and b.bmmx='1'"
            mySql += " and w.wlmx='1'"

            '部门+项目 余额
            mySql += vbCrLf + " Union All" + vbCrLf
            mySql += " SELECT y.kmdm "
            mySql += ",'' "
            mySql += ",y.bmdm "
            mySql += ",y.xmdm "
            mySql += "," & sec1
            mySql += "," & sec2
            mySql += " FROM ((a_km k"
            mySql += "  inner Join a_bmxm y on k.kmdm=y.kmdm and k.yr=y.yr"
            mySql += ") inner Join a_bm b on k.yr=b.yr and y.bmdm=b.bmdm"
            mySql += ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            mySql += " WHERE k.yr=" & CurYear
            mySql += " and k.wl='0' and k.bm='1' and k.xm='1'"
            mySql += " and b.bmmx='1'"
            mySql += " and x.xmmx='1'"

            '往来单位+项目 余额
            mySql += vbCrLf + " Union All" + vbCrLf

            mySql += " SELECT y.kmdm "
            mySql += ",y.wldm "
            mySql += ",'' "
            mySql += ",y.xmdm "
            mySql += "," & sec1
            mySql += "," & sec2
            mySql += " FROM ((a_km k"
            mySql += "  inner Join a_xmwl y on k.kmdm=y.kmdm and k.yr=y.yr"
            mySql += ") inner Join a_xm x on k.yr=x.yr and y.xmdm=x.xmdm"
            mySql += ") inner Join a_wl w on k.yr=w.yr and y.wldm=w.wldm"
            mySql += " WHERE k.yr=" & CurYear
            mySql += " and k.wl='1' and k.bm='0' and k.xm='1'"
            mySql += " and x.xmmx='1'"
            mySql += " and w.wlmx='1'"
            mySql += " order by 1"
            ' With iMaxProjectCount at 3 this turns "order by 1" into "order by 1,2,3,4", sorting
            ' by account and then by the three dimension columns.
            For i = 1 To iMaxProjectCount
                mySql += "," & i + 1
            Next
            bEnd = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, mySql,
                                               TranPgr, False, iMaxProjectCount, "")
            If Not bEnd Then
                Exit Function
            ElseIf TranPgr.Stoped Then
                Exit Function
            Else
                TranPgr.AddStep()
            End If
        End If
        ' Reached only when every export in the chosen mode succeeded without a stop; every early
        ' exit leaves the result False.
        OnTranGLBal = True
    End Function

    '保存凭证的处理
    Private Function OnTranGLVoucher() As Boolean
        ' Writes the voucher lines of CurYear whose month lies between BegPeriod and EndPeriod
        ' inclusive, joining header and body on pzh, yr and mon. Each row holds a NULL first
        ' column, the header date and month, the voucher key split in two, m.fj, the line's kmdm,
        ' wl, bm, xm, zy, j_je, d_je, jfsl and dfsl, and finally m.lr. Rows are ordered by date,
        ' voucher key and line sequence, so the lines of one voucher stay together.
        Dim mySql As String = "", bEnd As Boolean = False, bret As Boolean
        OnTranGLVoucher = False

        mySql = ""
        mySql += "SELECT NULL"
        mySql += ",m.pzrq"
        mySql += ",m.mon"
        ' The key is taken to have at least eight characters: characters 1 to 8, right-trimmed,
        ' form one column and the rest forms the next, so a key of 8 + n characters gives an
        ' n-character second part.
        mySql += ",rtrim(left(m.pzh,8))"
        mySql += ",right(m.pzh,Len(m.pzh)-8)"
        mySql += ",m.fj"
        mySql += ",b.kmdm"
        mySql += ",b.wl"
        mySql += ",b.bm"
        mySql += ",b.xm"
        mySql += ",b.zy"
        mySql += ",b.j_je"
        mySql += ",b.d_je"
        mySql += ",b.jfsl"
        mySql += ",b.dfsl"
        mySql += ",m.lr"
        mySql += " FROM a_pzHead m "
        mySql += " Inner Join a_pzBody b on m.pzh=b.pzh and m.yr=b.yr and m.mon = b.mon "
        mySql += " WHERE m.yr=" & CurYear
        mySql += " and m.mon between " & BegPeriod & " and " & EndPeriod
        mySql += " order by m.pzrq,m.pzh,b.seq"
        bret = mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, mySql,
                                           TranPgr, False, iMaxProjectCount, "")
        If Not bret Then
        Else
            bEnd = TranPgr.Stoped
            If bEnd Then
                Exit Function
            End If
            TranPgr.AddStep()
            OnTranGLVoucher = True
        End If
    End Function

#End Region

#Region " 导出设计的过程 "

    ''' <summary>
    ''' Runs one account set's export on the connection that WorkProc built. It refreshes the period
    ''' range, export path and export-info list from the shared values, writes the definition file
    ''' and then runs each chosen step. It returns True only after OnExportOK; any error is logged
    ''' to the export path and the result is False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrL
        OnMyTranProc = False

        '以下在数据导入的时候直接使用按安易数据库定义的结构定义，不需要修改
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 3
        ' All step queries reuse this client, so it must point at the current node's database
        ' before the first step runs.
        mFormInfo.MyP8Client.ConnectionString = m_DataConn

        '创建主文件
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 1 to 12 give 12. If the
        ' definition file cannot be written, no step runs.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        TranPgr.AddStep()

        ' Steps run in a fixed order. iMaxProjectCount is set above, so the account, balance
        ' and voucher steps get three dimension columns. A failed or stopped step ends the
        ' export before the later ones.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            ' A step whose file type the user did not choose is skipped and adds no progress step.
            If CheckExportFile(eExportFileType.iExportPeriod) Then '期间导出
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProjectType) Then '项目类型导出
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportProject) Then '项目导出
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportAccount) Then '科目导出
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLBal) Then '总账余额导出
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' Reached only when every chosen step returned True.
        mExportClass.OnExportOK()
        Return True
ErrL:
        ' The result stays False because it was set at the start; only the log records the error.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

#End Region

#Region "私有函数"
    ''' <summary>
    ''' True when the user's list of chosen file types contains Val(i), the numeric value of the
    ''' enum member.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    '返回路径所在的目录
    Private Function xGetPath(ByVal sPath As String) As String
        On Error Resume Next
        xGetPath = ""
        If Strings.Right(sPath, 1) = "\" Then
            sPath = Strings.Left(sPath, Len(sPath) - 1)
        End If
        If InStr(1, sPath, "\") = 0 Then
            xGetPath = ""
        Else
            ' InStr on the reversed text finds the last backslash counted from the end. For
            ' "C:\A\x.exe" (10 characters) that is position 6, so Left keeps 10 - 6 = 4
            ' characters.
            xGetPath = Strings.Left(sPath, Len(sPath) - InStr(1, StrReverse(sPath), "\"))
        End If
    End Function
    '解析MyLnk文件，返回Lnk对应的快捷方式
    Public Shared Function Lnkrder(ByVal LnkPath As String) As String
        Dim objShell As Object
        Dim objShortcut As Object
        Lnkrder = ""
        If Not System.IO.File.Exists(LnkPath) Or Strings.Right(LnkPath, 4) <> ".lnk" Then Exit Function
        Try
            objShell = CreateObject("wscript.shell")
            objShortcut = objShell.CreateShortcut(LnkPath)
            Lnkrder = objShortcut.targetpath
        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, "")
        End Try
    End Function

#End Region
End Class
