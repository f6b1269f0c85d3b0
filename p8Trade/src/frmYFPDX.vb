' Reads accounting data stored as Paradox tables in local files and exports its periods, accounts,
' balances and vouchers through the inherited export framework. OnP8Search and OnAutoSearch find
' the data folder using the uninstall registry and an ini file. OnLoadTree fills the tree with one
' row per account set, and OnLoadTreeItem points the connection at the chosen set and loads its
' years and periods. OnTranProc runs one batch for each checked node, and OnMyTranProc writes the
' export files in a fixed order. The form-level fields m_sConn, vAcct and m_sFile carry state
' between these steps, and column 3 of every tree row holds the account-set folder.
Imports SysProg
Imports CommLib
Imports System.IO
Imports Microsoft.VisualBasic.CompilerServices
Imports p8Form

Public Class frmYFPDX

    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        '在 InitializeComponent() 调用之后添加任何初始化
    End Sub

    ''' <summary>
    ''' Holds the settings that OnP8Start passes to the base form, and the shared P8Client whose
    ''' ConnectionString each account switch overwrites.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' The tree row of the current account set: column 2 is the unit name and column 3 is the
    ''' folder that connection strings are built from.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' The base start is called once with Nothing and again after mFormInfo is filled, so the
    ''' second call receives the finished settings: local-file collection, financial export only,
    ''' Paradox database, and path pickers for both the account file and the data file.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Paradox}
        mFormInfo.AcctUsePath = True
        mFormInfo.AcctFile = ""
        mFormInfo.AcctFileCaption = "安装路径"
        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择财务软件数据文件存放路径"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns at most one entry, a Hashtable with sName (the uninstall DisplayName) and sPara (the
    ''' data folder), and only when that folder contains cw1\zt.db.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim sPath, sGSMC As String
        Dim arrResult As New ArrayList
        Dim dict As New Hashtable

        sPath = clsComm.xGetUninstallPath("*远方财务*", "-f")
        If sPath <> "" Then
            ' The first lookup gives the uninstall key name. Its DisplayName is read so that the
            ' second lookup can use the exact name, and that name also serves as the company name
            ' shown to the user.
            sGSMC = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sPath, "DisplayName", "")
            sPath = clsComm.xGetUninstallPath(sGSMC, "-f")
            sPath = sPath & "\yfcw.ini"
            If System.IO.File.Exists(sPath) Then
                sPath = xReadProFile(sPath, "Path", "DataPath")
                ' A trailing backslash is removed so that appending "\cw1\zt.db" does not produce
                ' a doubled separator.
                If Microsoft.VisualBasic.Right(sPath, 1) = "\" Then sPath = Microsoft.VisualBasic.Left(sPath, Len(sPath) - 1)
                If System.IO.File.Exists(sPath & "\cw1\zt.db") Then
                    dict.Add("sName", sGSMC)
                    dict.Add("sPara", sPath)
                    arrResult.Add(dict)
                End If
            End If

        End If
        Return arrResult

    End Function

    ''' <summary>
    ''' Expects a data folder of the same shape that OnP8Search stores in sPara. It succeeds only if
    ''' cw1\zt.db exists under that folder, and then it sets that file as the account file both in
    ''' mFormInfo and in the server box.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Dim bResult As Boolean = False
        Dim sPath As String
        If StartPara <> "" Then
            sPath = StartPara
            If System.IO.File.Exists(sPath & "\cw1\zt.db") Then
                mFormInfo.mAcctFile = sPath & "\cw1\zt.db"
                Me.cobServer.Text = sPath & "\cw1\zt.db"
                bResult = True
            End If
        End If
        Return bResult
    End Function
    ''' <summary>
    ''' The incoming database list is ignored, and the base receives a one-item list holding
    ''' m_sFile, which OnTranProc sets for each checked node.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim arr As New ArrayList
        arr.Add(m_sFile)
        MyBase.OnTranTableProc(arr, v)
    End Sub

    Private m_sFile As String
    Private pAvi As clsProgress
    ''' <summary>
    ''' Returns False without starting when OnCheckInput fails. Otherwise it creates one progress
    ''' bar, shared through pAvi and mFormInfo.TranPgr, whose step count comes from clsProStep.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim oProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(oProStep.OnGetSetp, 0)

        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                m_sFile = TVItems.Nodes(i).Tag.item(3)
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                ' m_sConn and the shared client's connection string are both rebuilt from the
                ' node's folder, so each batch reads the account set checked on that node.
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")
                mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")
                ' Node text from OnLoadAcctFile has the form "BH|MC". The part after the bar
                ' becomes the company name, and text without a bar is used whole.
                If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(1))
                Else
                    sCompanyName = Trim(TVItems.Nodes(i).Text)
                End If
                MyBase.OnTranBatch()
            End If
        Next
        ' Runs once, after all checked nodes have gone through their batches.
        MyBase.OnTranBatchOK()
        Return True
    End Function
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' On an error, a message box is shown and the tree is left as the base left it. A Nothing or
    ''' empty file also exits before any table is loaded.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err
        MyBase.OnLoadTree(Nothing)

        ' Stored for later use by OnLoadAcctFile, OnLoadYear and fn_GetOption, which build
        ' connections and clients from this type.
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim vTable As DataTable = Nothing

        If IsNothing(sFile) = True OrElse sFile = "" Then Exit Sub
        m_sFile = sFile

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTable = OnLoadAcctFile(m_sFile)
        Else
            vTable = OnLoadDataFile(m_sFile)
        End If
        MyBase.OnLoadTree(vTable)
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Reads the clicked node's row and refuses folders that do not exist, showing a message that
    ''' depends on the collect style. Otherwise it rebinds both connection strings to that folder
    ''' and then loads years before periods, because OnLoadPeriod uses the year that the base sets.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err
        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()

        m_sFile = vAcct(3)
        If Not System.IO.Directory.Exists(m_sFile) Then
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.ePeriod Then
                MsgBox("请最下级文件夹，或其他文件夹！", MsgBoxStyle.Critical, "")
            Else
                MsgBox("该账套下无数据，请选择其他账套！", MsgBoxStyle.Critical, "")
            End If

            Exit Sub
        End If

        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")
        mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), "", "", "", "", "", "", "", "")

        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)
        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Produces rows of (code, display text, unit name, folder). The first SELECT adds a main-set
    ''' row with code ' ' for every row of table P, and then one row is added per ZT record.
    ''' Ordering on column 1 places that blank code ahead of alphanumeric codes.
    ''' </summary>
    Public Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo Err

        Dim vTable As DataTable = Nothing

        ' Paradox connections are built from the folder, so the directory of sFile is used instead
        ' of the file itself.
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, Path.GetDirectoryName(sFile), "", "", "", "", "", "", "", "")

        Dim SqlCommand As String
        SqlCommand = "SELECT ' '"
        SqlCommand &= ",'主帐套'"
        SqlCommand &= ",'主帐套'"
        ' Single quotes are doubled so that a folder name containing an apostrophe still forms a
        ' valid SQL literal.
        SqlCommand &= ",'" & Replace(Path.GetDirectoryName(sFile), "'", "''") & "'"
        SqlCommand &= " FROM P"
        SqlCommand &= vbCrLf & " union all" & vbCrLf
        SqlCommand &= " SELECT BH"
        SqlCommand &= ",BH + '|'+ MC"
        SqlCommand &= ",DWMC"
        ' The folder text and BH are joined with no separator added. For example, folder "D:\d"
        ' and BH "2" give "D:\d2".
        SqlCommand &= ",'" & Replace(Path.GetDirectoryName(sFile), "'", "''") & "' + BH"
        SqlCommand &= " FROM ZT"
        SqlCommand &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SqlCommand
        Return mFormInfo.MyP8Client.GetDataTable

' Reached only through an error. It shows the message and returns Nothing.
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vTable
    End Function

    ''' <summary>
    ''' Used outside the account style. It builds a single row in the same four-column shape as
    ''' OnLoadAcctFile, with code "001", the file name without extension as both names, and the file
    ''' itself as the path.
    ''' </summary>
    Public Function OnLoadDataFile(ByVal sFile As String) As DataTable
        On Error GoTo Err

        Dim vTable As DataTable = Nothing
        Dim vDr As DataRow
        vTable = New DataTable
        vTable.Columns.Add("Fcode")
        vTable.Columns.Add("Fname")
        vTable.Columns.Add("FDWMC")
        vTable.Columns.Add("FPath")

        vDr = vTable.NewRow
        vDr.Item("Fcode") = "001"
        vDr.Item("Fname") = clsComm.xGetFileNameWOExt(sFile)
        vDr.Item("FDWMC") = clsComm.xGetFileNameWOExt(sFile)
        vDr.Item("FPath") = sFile
        vTable.Rows.Add(vDr)

        Return vTable
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The company name comes from the User/DW entry of yfcw.ini in the folder above the account
    ''' folder, or from the row's unit name when that ini file is absent. The year range comes from
    ''' columns Y and YZ of table P.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim sYearFile As String
        sYearFile = Path.GetDirectoryName(clsComm.xFormat(vAcct(3), clsComm.iDataFormat.iString, Nothing, 0)) & "\yfcw.ini"
        Dim sConnName As String
        If System.IO.File.Exists(sYearFile) Then
            sCompanyName = xReadProFile(sYearFile, "User", "DW")
        Else
            sCompanyName = IIf(IsDBNull(vAcct(2)), "", vAcct(2))
        End If

        sConnName = Trim(vAcct(3))
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, sConnName, "", "", "", "", "", "", "", "")

        ' fn_GetOption returns Nothing on an error, and VB treats Nothing = "" as True, so a
        ' failed read also produces this message.
        If fn_GetOption("Y") = "" Then
            MsgBox("无年度数据!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        iStartYear = clsComm.xFormat(fn_GetOption("Y"), clsComm.iDataFormat.iInteger, Nothing, 0)
        iEndYear = clsComm.xFormat(fn_GetOption("YZ"), clsComm.iDataFormat.iInteger, Nothing, 0)
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    ''' <summary>
    ''' Always offers months 1 to 12 of the year that OnLoadYear configured, and ignores the list it
    ''' is given.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arrTMPPeriod As New ArrayList
        CurYear = mFormInfo.iBegYear
        For i As Integer = 1 To 12
            arrTMPPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(arrTMPPeriod)
    End Function
    ''' <summary>
    ''' These are initialised from the base values when the form is built, and OnMyTranProc copies
    ''' those values again before every export.
    ''' </summary>
    Private CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo
    Private Function OnTranPeriod() As Boolean
        Dim sGLBalSql As String
        sGLBalSql = ""
        OnTranPeriod = False
        ' Declares 12 monthly periods for CurYear.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranPeriod = True
        End If

    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sGLBalSql As String
        sGLBalSql = ""
        OnTranProjectType = False
        ' Resetting this to 0 makes the later account, voucher and single-period balance exports
        ' pass zero as their project count.
        iMaxProjectCount = 0

        ' Project types and projects are written as empty files. Nothing is read from the database
        ' for them.
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, pAvi) Then
            Exit Function
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function

    Private Function OnTranProject() As Boolean
        Dim sGLBalSql As String
        sGLBalSql = ""
        OnTranProject = False
        If Not mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportProject, pAvi) Then
            Exit Function
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sGLBalSql As String
        sGLBalSql = ""
        OnTranAccount = False
        sGLBalSql = "SELECT KMDH"
        sGLBalSql &= ",KMMC1"
        sGLBalSql &= ",left(KMDH,1)"
        ' The direction is 1 for account codes starting with 1 or 4 and -1 for all other codes.
        ' The first character of the code also serves as the account category.
        sGLBalSql &= ",iif(left(KMDH,1)='1' or left(KMDH,1)='4',1,-1) "
        sGLBalSql &= ",0"
        sGLBalSql &= " FROM KM"
        sGLBalSql &= " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sGLBalSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function
    ''' <summary>
    ''' In JEKM, month n is stored in columns with suffix n+10. The DJE and JJE columns are
    ''' cumulative, so a month's amount is its column minus the previous one, except for month 1
    ''' (suffix 11). For example, BegPeriod 3 gives YJE13 + (DJE13-DJE12) - (JJE13-JJE12),
    ''' multiplied by the direction.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sGLBalSql As String
        sGLBalSql = ""
        OnTranGLBal = False
        Dim i As Integer
        ' This branch runs one query per period from BegPeriod to EndPeriod, and each row carries
        ' the period plus that month's JJE and DJE amounts.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod + 10 To EndPeriod + 10
                sGLBalSql = "select KMDH"
                sGLBalSql &= "," & i - 10
                sGLBalSql &= ",(YJE" & i
                sGLBalSql &= " + (DJE" & i
                If i > 11 Then sGLBalSql &= "-DJE" & i - 1

                sGLBalSql &= ")"
                sGLBalSql &= " - (JJE" & i
                If i > 11 Then sGLBalSql &= "-JJE" & i - 1
                sGLBalSql &= ")"

                sGLBalSql &= ")"

                sGLBalSql &= " * iif(left(KMDH,1)='1' or left(KMDH,1)='4',1,-1)"
                sGLBalSql &= ",0"
                sGLBalSql &= ",JJE" & i
                If i > 11 Then sGLBalSql &= "-JJE" & i - 1

                sGLBalSql &= ",DJE" & i
                If i > 11 Then sGLBalSql &= "-DJE" & i - 1

                sGLBalSql &= ",0"
                sGLBalSql &= ",0"

                sGLBalSql &= " FROM JEKM"
                sGLBalSql &= " ORDER BY 1,2"
                ' The first period's export passes False and later periods pass True to the same
                ' balance file type, so later months go to the file that the first month began.
                If i = BegPeriod + 10 Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sGLBalSql, pAvi, False, 1, "") Then
                        Exit Function
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sGLBalSql, pAvi, True, 1, "") Then
                        Exit Function
                    End If

                End If

            Next
            If pAvi.xStoped = True Then Exit Function

            pAvi.xAddStep()
            OnTranGLBal = True
        Else
            ' The other style exports only the balance of the start period, with no period or
            ' movement columns.
            i = BegPeriod + 10

            sGLBalSql = "select KMDH"
            sGLBalSql &= ",(YJE" & i
            sGLBalSql &= " + (DJE" & i
            If i > 11 Then sGLBalSql &= "-DJE" & i - 1

            sGLBalSql &= ")"
            sGLBalSql &= " - (JJE" & i
            If i > 11 Then sGLBalSql &= "-JJE" & i - 1
            sGLBalSql &= ")"

            sGLBalSql &= ")"

            sGLBalSql &= " * iif(left(KMDH,1)='1' or left(KMDH,1)='4',1,-1)"
            sGLBalSql &= ",0"

            sGLBalSql &= " FROM JEKM"
            sGLBalSql &= " ORDER BY KMDH"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sGLBalSql, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            Else
                If pAvi.xStoped = True Then Exit Function
                pAvi.xAddStep()
                OnTranGLBal = True
            End If
        End If
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim sGLBalSql As String
        sGLBalSql = ""
        OnTranGLVoucher = False
        sGLBalSql = "SELECT NULL"
        ' PMONTH is text offset by 10, so '13' becomes month 3 and the date reads CurYear-03-PDAY.
        sGLBalSql &= ",'" & CurYear & "-' + Format(cint(PMONTH)-10,'00') + '-' + PDAY"
        sGLBalSql &= ",cint(PMONTH)-10"
        ' The first six characters of PZBH fill one column and the last four fill the next.
        sGLBalSql &= ",left(PZBH,6)"
        sGLBalSql &= ",right(PZBH,4)"
        sGLBalSql &= ",AddNum"
        sGLBalSql &= ",KMDH"
        sGLBalSql &= ",ZYM"
        ' FX 'J' fills the first amount and quantity columns and FX 'D' fills the second, so each
        ' entry has a value on only one side.
        sGLBalSql &= ",iif(FX='J',JE,0)"
        sGLBalSql &= ",iif(FX='D',JE,0)"
        sGLBalSql &= ",iif(FX='J',SL,0)"
        sGLBalSql &= ",iif(FX='D',SL,0)"
        sGLBalSql &= ",(select MC from CWNet where noID = PZMM.ID)"

        sGLBalSql &= " FROM  PZMM "
        ' The comparison is on two-digit text, which orders the same way as numbers for 11 to 22.
        ' For example, periods 1 to 12 select '11' through '22'.
        sGLBalSql &= " where PMONTH between '" & Format(BegPeriod + 10, "00") & "' and '" & Format(EndPeriod + 10, "00") & "'"
        sGLBalSql &= " order by PMONTH,PZBH,NDXV "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sGLBalSql, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        Else
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If

    End Function

    Private m_sConn As String
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Copies period, path and selection state from the base, writes the definition file for
    ''' EndPeriod - BegPeriod + 1 periods, and then exports each selected file type in a fixed
    ''' order. The progress bar advances once after each step. Any runtime error logs the message to
    ''' the export path and returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()
        ' A step that returns False stops the later ones, and the function returns False.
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

        mExportClass.OnExportOK()
        Return True
Err:
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Tests whether a file type appears in the list of export file types the user selected.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Reads column sKey from table P through a new client on m_sConn, so m_sConn must already
    ''' point at the account set. It returns Nothing when the query raises an error.
    ''' </summary>
    Private Function fn_GetOption(ByVal sKey As String) As String
        On Error GoTo Err
        Dim cls As New P8Client(m_DataBaseType)

        Dim vColName As String = "select " & sKey & " from P"
        cls.ConnectionString = m_sConn
        cls.CommandText = vColName

        Return cls.GetValue()
Err:
    End Function
End Class
