' Exports financial data from a dBase III accounting package into the export files written by the
' shared export library. It finds an install through the Windows uninstall registry keys and loads
' the account-set list from a_dwdm.DBF into a tree. Selecting a set scans its a_km<year>.dbf files
' for the year range and its a_yj<year> table for periods. The export runs on an AsyncHelper
' background worker: WorkProc walks the checked tree nodes, points the shared client at each set's
' folder and calls the base batch routine. OnMyTranProc writes the define file, then periods,
' project types, projects, accounts, balances and vouchers in that order. fn_TbName adds the
' current year to every table name, so CurYear must be set before any query is built.
Imports SysProg.SysProgress
Imports CommLib.clsComm
Imports CommLib


Imports CommLib.clsExportTran
Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Data.OleDb
Imports System.Data 
Imports SysProg
Imports CommLib.DBExpand
Imports CommLib.clsFormExpand
Imports Microsoft.Win32.Registry
Imports p8Form
Imports CommLib.clsReg

Public Class frm3xDBF
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings object passed to the base form; its MyP8Client is the one database client every
    ''' query here uses, and its connection string is reassigned for each account set.
    ''' </summary>
    Private mFormInfo As New clsForm

    ''' <summary>
    ''' Tag row of the current account set, in OnLoadAcctFile's column order: index 2 is the company
    ''' name, 3 the data folder, 4 the start date (DWRQ).
    ''' </summary>
    Dim vAcct As DataRow

    Private m_sFile As String
    Dim TranPgr As AsyncHelper
    ''' <summary>
    ''' These three start from module-level values when the form is created; OnMyTranProc reloads
    ''' them before each export so later changes are picked up.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    Private iExportInfo As ArrayList = mArrExportInfo

    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType

    Private m_sConn As String

    ''' <summary>
    ''' Number of project columns given to the export calls for accounts, balances and vouchers.
    ''' </summary>
    Private iMaxProjectCount As Integer = 1


    ''' <summary>
    ''' The first base call passes Nothing; the second passes the filled settings, so the base sees
    ''' the finished configuration.
    ''' </summary>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)


        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.LocalFile

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_DBaseIII} '0-sql 1-oledb 2-access 3-sqlserver 4-dbf 5-fox 

        ' The account source is chosen as a single file, while the data source below is chosen as
        ' a folder.
        mFormInfo.AcctUsePath = False

        mFormInfo.AcctFile = "a_dwdm.DBF"
        mFormInfo.AcctFileCaption = "安易帐套文件 (a_dwdm.DBF)"

        mFormInfo.DataUsePath = True

        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择安易财务软件数据文件存放路径"

        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overloads Overrides Function OnP8Search() As ArrayList

        Dim param As New Hashtable

        Dim mRet As New ArrayList

        Dim sDWLJ As String
        Dim sPara As String = ""

        Dim mAcctData1 As String() = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")

        For i As Integer = 0 To mAcctData1.Length - 1

            If Strings.Left(mAcctData1(i), 8) = "安易账务集成系统" Then
                sDWLJ = mAcctData1(i)
                sPara = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sDWLJ, "UninstallString", "")

                If sDWLJ <> "" Then


                    Dim arr_Para As Object = Split(sPara, " ")


                    sPara = IO.Path.GetDirectoryName(arr_Para(0))

                    param = New Hashtable
                    param.Add("sName", sDWLJ)
                    param.Add("sPara", sPara)
                    mRet.Add(param)

                    Exit For
                End If

            End If

        Next

        Return mRet
    End Function

    ''' <summary>
    ''' Builds the path of a_dwdm.dbf under the ZWsys subfolder of the found directory; an empty
    ''' StartPara leaves the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo lErr
        OnAutoSearch = False
        If StartPara <> "" Then
            mFormInfo.mAcctFile = StartPara & "\ZWsys\a_dwdm.dbf"
            cobServer.Text = mFormInfo.mAcctFile
            MyBase.OnAutoSearch(StartPara)
            Return True
        End If

lErr:
        Exit Function
    End Function


    ''' <summary>
    ''' The incoming list is replaced by the single folder in m_sFile, last set by WorkProc or
    ''' OnLoadTreeItem.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)

        Dim dbnametmp As ArrayList = New ArrayList

        dbnametmp.Add(m_sFile)
        MyBase.OnTranTableProc(dbnametmp, v)

    End Sub

    ''' <summary>
    ''' Checks input, disables the controls and sets up the progress helper. The step total comes
    ''' from ProgStepManage, and the helper is shared through mFormInfo.TranPgr so the library can
    ''' report progress. The work then continues in WorkProc on the background thread, and
    ''' CompleteProc re-enables the form.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function

        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, FormStyle.iLeft_Right Or FormStyle.iShowTime Or FormStyle.iShowProg Or FormStyle.iShowStop Or FormStyle.iShowStep, AviType.iCopy)

        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)


        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()


    End Function

    ''' <summary>
    ''' Runs on the worker thread. Each checked top-level node gets its own connection to the set's
    ''' data folder (tag column 3) before the batch runs. An exception stops the remaining nodes and
    ''' puts the message in e.Result, and the progress display is always disposed.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Try

            For i As Integer = 0 To TVItems.Nodes.Count - 1
                If TVItems.Nodes(i).Checked Then

                    m_sFile = TVItems.Nodes(i).Tag.item(3)

                    vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)

                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")

                    ' Node text "001|Main Co" yields "Main Co"; text without a bar is used whole.
                    If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                        sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                    Else
                        sCompanyName = Trim(TVItems.Nodes(i).Text)
                    End If


                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' A non-null Result is treated as error text from WorkProc; only when there is none does the
    ''' success step run.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If e.Error Is Nothing AndAlso Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If

        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Fills the tree from the chosen file and selects the first set; any error is shown as a
    ''' message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo lErr

        MyBase.OnLoadTree(Nothing)


        m_DataBaseType = mFormInfo.eDataBaseType


        Dim dt As DataTable = Nothing

        ' With no file chosen, the tree stays cleared by the base call above.
        If IsNothing(sFile) OrElse sFile = "" Then Exit Sub


        m_sFile = CStr(sFile)


        ' Account mode lists every set in a_dwdm; the other mode treats the chosen path as one
        ' set.
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(m_sFile)
        Else
            dt = OnLoadDataFile(m_sFile)
        End If

        MyBase.OnLoadTree(dt)

        OnSelectFristAcct(TVItems)

        Exit Sub

lErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Loads years and periods for the clicked set. A folder without a_cz.DBF is rejected with a
    ''' message before any connection is made.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo lErr

        MyBase.OnLoadTreeItem(Nothing)

        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        e.Nodes.Clear()

        m_sFile = vAcct(3)

        If Not System.IO.File.Exists(m_sFile & "\a_cz.DBF") Then
            If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
                MsgBox("请最下级文件夹，或其他文件夹！", MsgBoxStyle.Critical, "")
            Else
                MsgBox("该账套下无数据，请选择其他账套！", MsgBoxStyle.Critical, "")
            End If
            Exit Sub
        End If


        mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")

        ' Years load first; OnLoadPeriod then takes CurYear from mFormInfo.iBegYear and builds
        ' table names from it.
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)


        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
lErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Connects to the folder that holds a_dwdm.DBF and lists the sets. Each set's path is that
    ''' file's grandparent folder joined with DWLJ. For example, "D:\App\ZWsys\a_dwdm.DBF" gives
    ''' "D:\App\" + DWLJ. Single quotes in the path are doubled to keep the SQL literal intact. Rows
    ''' with an empty DWRQ are left out.
    ''' </summary>
    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        On Error GoTo lErr

        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, IO.Path.GetDirectoryName(sFile), "", "", "", "", "", "", "", "")

        Dim sSql As String = "select DWDM"
        sSql &= ",DWDM+'|'+DWMC"

        sSql &= ",DWMC"

        sSql &= ",'" & Replace(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(sFile)), "'", "''") & "\' + DWLJ"
        sSql &= ",DWRQ"
        sSql &= " from a_dwdm "
        sSql &= " where DWRQ<>''"

        sSql &= " order by DWDM"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        Return mFormInfo.MyP8Client.GetDataTable

lErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Builds one row with the same five-column layout as OnLoadAcctFile, so index 3 holds the
    ''' chosen path and the rest of the form works unchanged.
    ''' </summary>
    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable

        On Error GoTo lErr

        Dim dt As DataTable
        Dim dr As DataRow

        dt = New DataTable
        dt.Columns.Add("Fcode")
        dt.Columns.Add("Fname")
        dt.Columns.Add("FDWMC")
        dt.Columns.Add("FPath")
        dt.Columns.Add("FDWRQ")

        dr = dt.NewRow
        dr("Fcode") = ""
        dr("Fname") = xGetFileNameWOExt(sFile)
        dr("FDWMC") = xGetFileNameWOExt(sFile)
        dr("FPath") = sFile
        dr("FDWRQ") = ""
        dt.Rows.Add(dr)

        Return dt

lErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Derives the year range from file names. Characters 5–8 of each a_km*.dbf name are read as
    ''' the year, so "a_km2008.dbf" gives 2008. Names where Val yields 0, such as "a_km.dbf", are
    ''' skipped.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iYear As Integer
        Dim sFile, sPath As String
        Dim arrYear As New ArrayList

        MyBase.OnLoadYear(0, 0)

        sCompanyName = vAcct(2)

        sPath = Trim(vAcct(3))
        sFile = Dir(sPath & "\a_km*.dbf", FileAttribute.Normal)

        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sPath, "", "", "", "", "", "", "", "")

        Do While sFile <> ""
            iYear = CInt(Val(Mid(sFile, 5, 4)))
            If iYear > 0 Then arrYear.Add(iYear)
            sFile = Dir()
        Loop

        If arrYear.Count <> 0 Then
            ' Dir gives no sorted order; the first and last years bound the range.
            arrYear.Sort()
            MyBase.OnLoadYear(arrYear(0), arrYear(arrYear.Count - 1))
        Else
            MsgBox("无可用的帐套文件!", MsgBoxStyle.Critical, "")
        End If
    End Function

    ''' <summary>
    ''' Reads period numbers as the last two characters of NY in a_yj&lt;year&gt;, keeping rows
    ''' whose NY compares at or after the set's start date (DWRQ) as text. When there are no rows, a
    ''' message is shown and the base gets an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim sSql As String
        Dim dt As DataTable
        Dim arrList As New ArrayList

        CurYear = mFormInfo.iBegYear

        sSql = "Select val(right(NY,2))"
        sSql = sSql & " from " & fn_TbName("a_yj")
        sSql = sSql & " where NY >= '" & vAcct(4) & "'"
        sSql &= " order by 1"

        mFormInfo.MyP8Client.CommandText = sSql
        dt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To dt.Rows.Count - 1
                arrList.Add(dt.Rows(i)(0))
            Next
        End If

        MyBase.OnLoadPeriod(arrList)
    End Function

    ''' <summary>
    ''' Each period's end date is the next period's start minus one day, found by joining a_yj to
    ''' itself on period number + 1. The last period has no match, so it falls back to January 1 of
    ''' the next year minus one. With CurYear 2008, period 12 ends 2008-12-31.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        sSql = "select right(b.NY,2)"
        sSql &= ",b.KJBEGIN"
        sSql = sSql & ",iif(IsNull(e.KJBEGIN),CDate('" & CStr(CurYear + 1) & "-01-01'), e.KJBEGIN)-1"
        sSql = sSql & " from  a_yj" & CStr(CurYear) & " as b "
        sSql = sSql & " Left Join a_yj" & CStr(CurYear) & " as e "
        sSql &= " On val(right(b.NY,2)) + 1 = val(right(e.NY,2)) "
        sSql &= " order by b.NY"

        ' Each export step follows this pattern: a failed write or a user stop returns False, and
        ' otherwise the progress bar advances one step.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Produces one project type, 'C', for counterparties. DISTINCT collapses all wldm rows into a
    ''' single row, and an empty wldm table gives no rows.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False

        ' OnTranAccount, OnTranGLBal and OnTranGLVoucher all read this count. It starts at 1 where
        ' it is declared, so it is the same when the project-type export is not selected.
        iMaxProjectCount = 1

        sSql = "SELECT distinct 'C'"
        sSql &= ",'往来单位'"
        sSql = sSql & " FROM " & fn_TbName("wldm")
        sSql &= " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports counterparties whose WLMX is '1' as projects of type 'C', keyed by DWBH, followed by
    ''' fixed columns that fill the export layout.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        sSql = "SELECT 'C'"
        sSql &= ",DWBH"
        sSql &= ",DWMC"
        sSql &= ",''"
        sSql &= ",1"
        sSql &= ",1"
        sSql = sSql & " FROM " & fn_TbName("wldm")
        sSql &= " where WLMX='1'"
        sSql &= " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Account balance direction comes from the account's kmye row with no currency code: 1 for
    ''' debit, -1 otherwise. KMLB '1' marks an account that tracks counterparties and links it to
    ''' project type 'C'.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        sSql = "SELECT k.KMDM"
        sSql &= ",k.KMMC"
        sSql &= ",k.KMXZ"
        sSql = sSql & ",(select iif(KMYEFX='借', 1,-1) from " & fn_TbName("kmye") & " where KMDM like k.KMDM and (WBDM like '' or WBDM is null))"
        sSql &= ",iif(k.KMLB='1',1,0)"
        sSql &= ",iif(k.KMLB='1','C','')"
        sSql = sSql & " FROM " & fn_TbName("a_km", "k")
        sSql &= " Order By 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Two layouts are possible: per-period balances when OnIsZZGLBal holds, otherwise opening
    ''' balances at BegPeriod with counterparty detail.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim i, j As Integer
        Dim sSql As String = ""
        OnTranGLBal = False

        ' For each period i, the opening balance is the year-opening KMNCYE plus debits minus
        ' credits of periods 1 to i-1. For i = 3 this is KMNCYE + (0 + KMJF1 - KMDF1 + KMJF2 -
        ' KMDF2). Quantities follow the same pattern from kmsl.
        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sSql = "SELECT  y.KMDM "
                sSql = sSql & "," & CStr(i)

                sSql &= ",sum((y.KMNCYE + (0"
                For j = 1 To i - 1
                    sSql = sSql & " + y.KMJF" & CStr(j) & " - y.KMDF" & CStr(j)
                Next
                ' The amount is negated for a credit-direction row, then negated again when the
                ' no-currency row d has the other direction. A credit row with a matching d gives
                ' -1 × 1 = -1.
                sSql &= ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))"

                sSql &= ",sum((s.KMSLYE + (0"
                For j = 1 To i - 1
                    sSql = sSql & " + s.KMJFSL" & CStr(j) & " - s.KMDFSL" & CStr(j)
                Next
                sSql &= ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))"

                sSql = sSql & ",y.KMJF" & CStr(i)
                sSql = sSql & ",y.KMDF" & CStr(i)
                sSql = sSql & ",s.KMJFSL" & CStr(i)
                sSql = sSql & ",s.KMDFSL" & CStr(i)

                sSql = sSql & " FROM (" & fn_TbName("kmye", "y")
                sSql = sSql & "  left join " & fn_TbName("kmsl", "s") & " on y.KMDM like s.KMDM"
                sSql = sSql & ") inner join " & fn_TbName("kmye", "d") & " on y.KMDM like d.KMDM"
                sSql &= " where d.WBDM like '' or d.WBDM is null"
                sSql = sSql & " group by y.KMDM,y.KMJF" & CStr(i) & ",y.KMDF" & CStr(i) & ",s.KMJFSL" & CStr(i) & ",s.KMDFSL" & CStr(i)
                sSql &= " ORDER BY 1,2"

                ' The first period creates the file and later periods append to it.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, False, 1, "") Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, True, 1, "") Then Exit Function
                End If
            Next

            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        Else
            sSql = "SELECT  y.KMDM "
            For i = 1 To iMaxProjectCount
                sSql &= ",'' "
            Next

            sSql &= ",sum((y.KMNCYE + (0"
            For i = 1 To BegPeriod - 1
                sSql = sSql & " + y.KMJF" & CStr(i) & " - y.KMDF" & CStr(i)
            Next
            sSql &= ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))"

            sSql &= ",sum((s.KMSLYE + (0"
            For i = 1 To BegPeriod - 1
                sSql = sSql & " + s.KMJFSL" & CStr(i) & " - s.KMDFSL" & CStr(i)
            Next
            sSql &= ") * iif(y.KMYEFX='借', 1,-1)) * iif(d.KMYEFX=y.KMYEFX, 1,-1))"

            sSql = sSql & " FROM (" & fn_TbName("kmye", "y")
            sSql = sSql & "  left join " & fn_TbName("kmsl", "s") & " on y.KMDM like s.KMDM"
            sSql = sSql & ") inner join " & fn_TbName("kmye", "d") & " on y.KMDM like d.KMDM"
            sSql &= " where d.WBDM like '' or d.WBDM is null"
            sSql &= " group by y.KMDM"

            ' The counterparty half supplies one DWBH column, so both halves line up while
            ' iMaxProjectCount is 1.
            sSql &= vbCrLf & " union all " & vbCrLf

            sSql &= " SELECT w.KMDM"
            sSql &= ",w.DWBH"

            ' Counterparty opening balance is the opening debit minus the opening credit, plus the
            ' net of periods before BegPeriod, signed by the account's direction.
            sSql &= ",sum((w.NCJFYE-w.NCDFYE"
            For i = 1 To BegPeriod - 1
                sSql = sSql & " + w.WLJF" & CStr(i) & " - w.WLDF" & CStr(i)
            Next
            sSql &= ") * iif(y.KMYEFX='借',1,-1))"

            sSql &= ",sum((s.NCJFSL-s.NCDFSL"
            For i = 1 To BegPeriod - 1
                sSql = sSql & " + s.WLJFSL" & CStr(i) & " - s.WLDFSL" & CStr(i)
            Next
            sSql &= ") * iif(y.KMYEFX='借',1,-1))"

            sSql = sSql & " from (" & fn_TbName("kmye", "y")
            sSql = sSql & " Inner Join " & fn_TbName("wlkm", "w") & " on w.KMDM like y.KMDM"
            sSql = sSql & ")left join " & fn_TbName("wlsl") & " s on w.KMDM like s.KMDM and w.DWBH like s.DWBH"
            sSql &= " group by w.KMDM,w.DWBH"

            sSql &= " Order by 1"
            ' Sorts by account, then by each project column; with one project column this gives
            ' "Order by 1,2".
            For i = 1 To iMaxProjectCount
                sSql = sSql & "," & CStr(i + 1)
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
            If TranPgr.Stoped Then Exit Function
            TranPgr.AddStep()
        End If

        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' PZRQ holds the month in characters 1–2 and the day in 3–4. With CurYear 2008, "0315" becomes
    ''' "2008-03-15" in period 03. PZH is split into its first four characters and the remainder.
    ''' Amounts and quantities go to the debit or credit side according to JD.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        sSql = "SELECT NULL"
        sSql = sSql & ",'" & CStr(CurYear) & "-' + mid(PZRQ,3,2) + '-' + right(PZRQ,2)"
        sSql &= ",left(PZRQ,2)"
        sSql &= ",left(PZH,4)"
        sSql &= ",right(PZH,Len(PZH)-4)"
        sSql &= ",FJZS"
        sSql &= ",KMDM"
        sSql &= ",WLDM"
        sSql &= ",ZY"
        sSql &= ",iif(JD='借',RMB,0)"
        sSql &= ",iif(JD='贷',RMB,0)"
        sSql &= ",iif(JD='借',SL,0)"
        sSql &= ",iif(JD='贷',SL,0)"
        sSql &= ",SR"

        ' a_pz<year> is used when it exists, otherwise a_z<year>.
        If CheckTableExist(mFormInfo.MyP8Client, fn_TbName("a_pz"), "") Then
            sSql = sSql & " FROM " & fn_TbName("a_pz")
        Else
            sSql = sSql & " FROM " & fn_TbName("a_z")
        End If

        sSql = sSql & " WHERE val(Left(PZRQ,2)) between " & CStr(BegPeriod) & " and " & CStr(EndPeriod)
        sSql &= " and PZRQ is not null"
        sSql &= " order by PZRQ,PZH"

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, TranPgr, False, iMaxProjectCount, "") Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Reloads the year and period settings, writes the define file for EndPeriod - BegPeriod + 1
    ''' periods, then runs each selected export in a fixed order. The project-type step resets
    ''' iMaxProjectCount before the account, balance and voucher steps read it. Any failure returns
    ''' False, and runtime errors are written to the export log.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo lErr

        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        TranPgr.SetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        TranPgr.AddStep()

        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        Return True

lErr:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    ''' <summary>
    ''' With CurYear 2008, ("kmye", "y") gives "kmye2008 y" and ("wldm") gives "wldm2008".
    ''' </summary>
    Private Function fn_TbName(ByVal sTbName As String, Optional ByVal sAlias As String = "") As String
        Return sTbName & Format(CurYear, "0000") & IIf(sAlias <> "", " " & sAlias, "")
    End Function

    ''' <summary>
    ''' True when the list of selected export file types contains i.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
