' Drives export of finance data from Access set files named maocw.ma: it finds the program's
' install, lists the sets from the file in a tree, fills the year and period choices for the
' picked set, and exports each checked set through mExportClass. Choosing a node stores the set
' number in ID and the connection in m_sConn. fn_Option and fn_TbName both depend on those two
' values, so a set must be chosen before years or periods are read. For each checked set,
' OnTranProc reaches iniTranPar through GetNode, and OnMyTranProc runs the export steps in a fixed
' order.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports p8Form

Public Class frmMaoCWAcc
    Inherits frmP8Form
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the set being worked on: column 0 is the set number, column 2 the data file path.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    '起始日期的年、月，不是帐套的实际开始年、月
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Copied into each set row's DBType column by OnLoadDataFile and refreshed from mFormInfo in
    ''' OnLoadTree.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As System.Collections.ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType, then passed as the last argument of the later exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Holds the data file path taken from the set row, not a server database name.
    ''' </summary>
    Private mDBName As String = ""

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' Connection of the chosen set; fn_Option reads through it, so it must be set before
    ''' OnLoadYear or OnLoadPeriod run.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Set number; fn_TbName puts it as two digits into every table name.
    ''' </summary>
    Private ID As Integer

    ''' <summary>
    ''' The base is first called with Nothing and then with the filled form info, which sets a local
    ''' Access file called maocw.ma and the finance export as the only choice.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "maocw.ma"
        mFormInfo.DataFileCaption = "数据文件 (maocw.ma)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Dim TmpHash As New Hashtable
        Dim RetArr As New ArrayList
        Dim TmpStr As String = ""
        Dim TmpPath As String = ""

        ' Looks for an uninstall entry matching MAOCW; the result holds zero items or one.
        TmpPath = xGetUninstall("*MAOCW*")
        If TmpPath <> "" Then
            ' sPara is the part of the uninstall command that xGetUninstallPath finds at the "-n "
            ' marker; sName is the entry's DisplayName.
            TmpStr = xGetUninstallPath(TmpPath, "-n ")
            TmpPath = OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & TmpPath, "DisplayName"))
            TmpHash.Add("sName", TmpPath)
            TmpHash.Add("sPara", TmpStr)
            RetArr.Add(TmpHash)
        End If

        Return RetArr
    End Function

    ''' <summary>
    ''' Treats StartPara as a folder and returns True only when maocw.ma exists in it; an empty
    ''' folder or a missing file gives False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_Handle
        Dim ret As Boolean = False
        If StartPara = "" Then Exit Function
        StartPara = StartPara & "\maocw.ma"
        If System.IO.File.Exists(StartPara) Then
            mFormInfo.mAcctFile = StartPara
            cobServer.Text = StartPara
            Return True
        End If

Err_Handle:
        Return ret
    End Function

    ''' <summary>
    ''' Builds the AcctData table that OnLoadTree turns into nodes; Nothing comes back when the file
    ''' is missing or has no set rows.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim sConn As String = ""
        Dim sSql As String = ""
        Dim tmpTable As New DataTable
        Dim vTable As DataTable = Nothing
        Dim vRow As DataRow
        Dim i As Integer

        If System.IO.File.Exists(sFile) = False Then Exit Function

        sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "")
        ' Set list: MX is the set number and MBZ the set name, taken from M00_SYS rows whose MCSL
        ' marks set management.
        sSql = "select MX, MBZ "
        sSql = sSql & " from M00_SYS"
        sSql = sSql & " where MCSL = '帐套管理'"
        sSql = sSql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tmpTable = mFormInfo.MyP8Client.GetDataTable

        vTable = New DataTable
        vTable.TableName = "AcctData"
        vTable.Columns.Add("ZtBh")
        vTable.Columns.Add("ZtName")
        vTable.Columns.Add("Database")
        vTable.Columns.Add("ServerName")
        vTable.Columns.Add("DBType")
        vTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vTable.Columns.Add("DispName")
        ' If the file has no set rows, a message is shown and the function returns Nothing.
        ' OnLoadTree then leaves the tree empty.
        If IsNothing(tmpTable) = True OrElse tmpTable.Rows.Count = 0 Then
            ModPub.MsgBox("无MaoCW软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If
        For i = 0 To tmpTable.Rows.Count - 1
            ' Rows with an empty set number are skipped, so they get no tree node.
            If xFormat(tmpTable.Rows(i).Item(0), clsComm.iDataFormat.iString) = "" Then Continue For
            vRow = vTable.NewRow
            vRow("ZtBh") = xFormat(tmpTable.Rows(i).Item(0), clsComm.iDataFormat.iString)
            vRow("ZtName") = xFormat(tmpTable.Rows(i).Item(1), clsComm.iDataFormat.iString)
            vRow("Database") = sFile
            vRow("ServerName") = cobServer.Text
            vRow("DBType") = m_DataBaseType
            ' DispName joins number and name with "|", for example "3|Sales"; iniTranPar later
            ' splits off the part after "|" as the company name.
            vRow("DispName") = xFormat(tmpTable.Rows(i).Item(0), clsComm.iDataFormat.iString) & "|" & xFormat(tmpTable.Rows(i).Item(1), clsComm.iDataFormat.iString)

            vTable.Rows.Add(vRow)
        Next
        OnLoadDataFile = vTable
        OnLoadDataFile = vTable
    End Function

    ''' <summary>
    ''' Both option values are six-digit year-month strings: "201903" becomes the integer 201903,
    ''' its first four characters "2019", then Val gives 2019. The base receives zeros first and
    ''' then the real range.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrHandle

        Dim iBegYear, iEndYear2 As Integer

        iBegYear = fn_Option("起始年月")
        iBegYear = Val(Strings.Left(iBegYear, 4))

        iEndYear2 = fn_Option("当前年月")
        iEndYear2 = Val(Strings.Left(iEndYear2, 4))

        MyBase.OnLoadYear(iBegYear, iEndYear2)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists the month numbers that fall inside the selected year. Example: start "201903" and
    ''' current "202006" give 3 to 12 when CurYear is 2019 and 1 to 6 when it is 2020; a year
    ''' strictly between them gives 1 to 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrHandle
        MyBase.OnLoadPeriod(Nothing)

        Dim i, iBegM, iEndM, lBegM As Integer
        Dim iEndY, iEndM2, lEndM2 As Integer
        Dim TmpTable As DataTable = Nothing
        Dim tmpArr As New ArrayList

        CurYear = mFormInfo.iBegYear

        lBegM = fn_Option("起始年月")
        ' Despite the names, iBegM first holds the start year and iEndM the start month.
        iBegM = Val(Strings.Left(lBegM, 4))
        iEndM = Val(Strings.Right(lBegM, 2))

        lEndM2 = fn_Option("当前年月") & ""

        iEndY = Val(Strings.Left(lEndM2, 4))
        iEndM2 = Val(Strings.Right(lEndM2, 2))

        ' Only the first year of the set starts at its start month; every other year starts at
        ' month 1.
        If CurYear = iBegM Then
            iBegM = iEndM
        Else
            iBegM = 1
        End If

        ' Only the current year stops at the current month; earlier years run to 12.
        If CurYear = iEndY Then
            iEndM = iEndM2
        Else
            iEndM = 12
        End If

        For i = iBegM To iEndM
            tmpArr.Add(i)
        Next

        MyBase.OnLoadPeriod(tmpArr)
        Exit Function
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Each node shows DispName (column 5) and keeps the whole row in Tag, which OnLoadTreeItem and
    ''' iniTranPar read back.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        On Error GoTo ErrHandle
        Dim vTable As DataTable = Nothing
        Dim tmpNode As TreeNode
        Dim i As Integer

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        m_sFile = sFile
        vTable = OnLoadDataFile(sFile)
        If vTable Is Nothing Then Exit Sub

        For i = 0 To vTable.Rows.Count - 1
            tmpNode = TVItems.Nodes.Add(vTable.Rows(i).Item(5))
            tmpNode.Tag = vTable.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrHandle:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Only nodes that carry a set row are handled. The connection is stored before OnLoadYear and
    ''' OnLoadPeriod because both read options through m_sConn and ID.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim sConn As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            ID = vAcct(0)
            txtCustName.Text = e.Text
            ' With bolConWithServer the connection uses the server details in mFormInfo; otherwise
            ' it uses the IP, instance and port boxes.
            If bolConWithServer = True Then
                sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "")
            Else
                sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "")
            End If
            m_sConn = sConn
            mFormInfo.MyP8Client.ConnectionString = sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first. Each checked leaf that carries a set row is exported through
    ''' iniTranPar; any other node is searched in turn, so checked sets are handled in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes
            If n.Checked = True AndAlso n.Nodes.Count = 0 _
                AndAlso n.Tag.GetType Is GetType(DataRow) = True Then
                GetNode = True
                iniTranPar(n)
            Else
                GetNode(n)
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads the node's set into ID, mDBName, sCompanyName and the connection, then starts the base
    ''' batch for that set.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        ID = vAcct(0)
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function


    ''' <summary>
    ''' Stops early when the input check fails. It then sets up a single progress bar with the step
    ''' count from clsProStep, exports every checked set, and ends with the base batch-complete
    ''' call.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim i As New clsProStep(Me)
        pAvi.xSetProgressStep(i.OnGetSetp, 0)

        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Takes year and period range from the shared values each time, so every set in a batch uses
    ''' the same range. The define file gets a period count of EndPeriod - BegPeriod + 1, for
    ''' example 12 for periods 1 to 12.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolret As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolret = False
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()

        ' Steps run in this order and only when their file type is selected. The first failure or
        ' stop returns False, skips later steps and leaves OnExportOK uncalled.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        Return True
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim bolret As Boolean = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        Dim bolret As Boolean = False

        ' Must run before OnTranProject, which reads this count.
        iMaxProjectCount = 0
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, _
        sSql, pAvi, False, 1) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim tmpTable As DataTable = Nothing
        Dim bolret As Boolean = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, _
        sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim bolret As Boolean = False

        ' Account code is MK1 followed by "-level" for each later level above zero, for example
        ' MK1 1001, MK2 1, MK3 0 gives "1001-1". The first character of MK1 fills the third
        ' column, and constant values fill the last two.
        sSql = "SELECT cstr(MK1)"
        sSql = sSql & " +iif(MK2>0, '-'+cstr(MK2),'')"
        sSql = sSql & " +iif(MK3>0, '-'+cstr(MK3),'')"
        sSql = sSql & " +iif(MK4>0, '-'+cstr(MK4),'')"
        sSql = sSql & " +iif(MK5>0, '-'+cstr(MK5),'')"
        sSql = sSql & ",MKM"
        sSql = sSql & ",left(MK1,1)"
        sSql = sSql & ",1"
        sSql = sSql & ",0"
        ' Uses the account table of the end period, for example ID 3, year 2021, period 12 gives
        ' M03_202112KM.
        sSql = sSql & " FROM " & fn_TbName("KM", CurYear, EndPeriod)
        sSql = sSql & " Order By 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, _
        sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim bolret As Boolean = False

        Dim i As Integer

        ' One branch writes a row per period with opening balance, opening quantity and the
        ' cumulative debit and credit amounts and quantities. The other writes only opening
        ' balance and quantity from the start period's table.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod

                sSql = "SELECT cstr(MK1)"
                sSql = sSql & " +iif(MK2>0, '-'+cstr(MK2),'')"
                sSql = sSql & " +iif(MK3>0, '-'+cstr(MK3),'')"
                sSql = sSql & " +iif(MK4>0, '-'+cstr(MK4),'')"
                sSql = sSql & " +iif(MK5>0, '-'+cstr(MK5),'') AS KMDM,"
                sSql = sSql & i & " AS QJ "
                sSql = sSql & ",MSQ AS QCYE"
                sSql = sSql & ",MSQS AS QCSL"
                sSql = sSql & ",MBJ AS JFLJJE"
                sSql = sSql & ",MBD AS DFLJJE"
                sSql = sSql & ",MBJS AS JFLJSL"
                sSql = sSql & ",MBDS AS DFLJSL"
                sSql = sSql & " FROM " & fn_TbName("KM", CurYear, i)
                sSql = sSql & " ORDER BY 1,2"

                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
                sSql, pAvi, i > BegPeriod, 1) = False Then Exit Function
                If pAvi.xStoped = True Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = "SELECT cstr(MK1)"
            sSql = sSql & " +iif(MK2>0, '-'+cstr(MK2),'')"
            sSql = sSql & " +iif(MK3>0, '-'+cstr(MK3),'')"
            sSql = sSql & " +iif(MK4>0, '-'+cstr(MK4),'')"
            sSql = sSql & " +iif(MK5>0, '-'+cstr(MK5),'')"
            sSql = sSql & ",MSQ"
            sSql = sSql & ",MSQS"
            sSql = sSql & " FROM " & fn_TbName("KM", CurYear, BegPeriod)
            sSql = sSql & " ORDER BY 1"

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, _
            sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds one union query over all periods. Each period adds two selects, and the final ORDER
    ''' BY sorts the whole union by period, voucher number, line MX and sub-line MX.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        Dim bolret As Boolean = False

        Dim i As Integer

        sSql = ""
        For i = BegPeriod To EndPeriod
            If i > BegPeriod Then
                sSql = sSql & vbCrLf & " union all " & vbCrLf
            End If

            sSql = sSql & " SELECT ''"
            ' Voucher key is year, two-digit period and the character code of the header MZY's
            ' first character, for example "2021-05-65".
            sSql = sSql & ",'" & CurYear & "'+'-'+'" & xFormat(i, clsComm.iDataFormat.iString, "00") & "'+'-'+cstr(asc(v.MZY))"
            sSql = sSql & "," & i
            sSql = sSql & ",''"
            sSql = sSql & ",v.MPZH"
            sSql = sSql & ",v.MK1"
            sSql = sSql & ",cstr(b.MK1)"
            sSql = sSql & " +iif(b.MK2>0, '-'+cstr(b.MK2),'')"
            sSql = sSql & " +iif(b.MK3>0, '-'+cstr(b.MK3),'')"
            sSql = sSql & ",b.MZY"
            sSql = sSql & ",b.MJF"
            sSql = sSql & ",b.MDF"
            sSql = sSql & ",0"
            sSql = sSql & ",0"
            sSql = sSql & ",''"
            sSql = sSql & ",b.MX"
            sSql = sSql & ",0"
            sSql = sSql & " FROM " & fn_TbName("PZ", CurYear, i) & " as v"
            sSql = sSql & " Inner Join " & fn_TbName("PZ", CurYear, i) & " as b on v.MPZH = b.MPZH"
            ' MX 0 marks the header row (v). Lines (b) have MX from 10 to 999, and those ending in
            ' 0 are exported with their own debit and credit.
            sSql = sSql & " where v.MX=0"
            sSql = sSql & " and b.MX between 10 and 999"
            sSql = sSql & " and (b.MX mod 10) = 0"
            sSql = sSql & " union all"
            sSql = sSql & " SELECT ''"
            sSql = sSql & ",'" & CurYear & "'+'-'+'" & xFormat(i, clsComm.iDataFormat.iString, "00") & "'+'-'+cstr(asc(v.MZY))"
            sSql = sSql & "," & i
            sSql = sSql & ",''"
            sSql = sSql & ",v.MPZH"
            sSql = sSql & ",v.MK1"
            sSql = sSql & ",cstr(b.MK1)"
            sSql = sSql & " +iif(b.MK2>0, '-'+cstr(b.MK2),'')"
            sSql = sSql & " +iif(b.MK3>0, '-'+cstr(b.MK3),'')"
            ' Lines whose MX ends in 2 are expanded into sub-rows (c, MX above 999), and up to
            ' three c levels are added to the code.
            sSql = sSql & " +iif(c.MK1>0, '-'+cstr(c.MK1),'')"
            sSql = sSql & " +iif(c.MK2>0, '-'+cstr(c.MK2),'')"
            sSql = sSql & " +iif(c.MK3>0, '-'+cstr(c.MK3),'')"
            sSql = sSql & ",b.MZY"
            ' The b line's debit or credit decides which columns get the c amounts: a debit line
            ' fills columns 9 and 11, a credit line columns 10 and 12.
            sSql = sSql & ",iif(b.MJF<>0,c.MDF,0)"
            sSql = sSql & ",iif(b.MDF<>0,c.MDF,0)"
            sSql = sSql & ",iif(b.MJF<>0,c.MJF,0)"
            sSql = sSql & ",iif(b.MDF<>0,c.MJF,0)"
            sSql = sSql & ",''"
            sSql = sSql & ",b.MX"
            sSql = sSql & ",c.MX"
            sSql = sSql & " FROM (" & fn_TbName("PZ", CurYear, i) & " as v"
            sSql = sSql & "  Inner Join " & fn_TbName("PZ", CurYear, i) & " as b on v.MPZH = b.MPZH"
            sSql = sSql & ") Inner Join " & fn_TbName("PZ", CurYear, i) & " as c on b.MPZH = c.MPZH and (b.MX\10) = (c.MX\1000)"
            sSql = sSql & " where v.MX=0"
            sSql = sSql & " and b.MX between 10 and 999"
            sSql = sSql & " and (b.MX mod 10) = 2"
            sSql = sSql & " and c.MX > 999"

        Next

        sSql = sSql & " order by 3,5,14,15"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, _
        sSql, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    ''' <summary>
    ''' True when the numeric value of the file type is in the user's selected list.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads the set parameter whose MCSM equals sKey from the set's SYS table; an empty string
    ''' comes back when no row matches.
    ''' </summary>
    Private Function fn_Option(ByVal sKey As String) As String
        Dim sSql As String = ""
        Dim tmpTable As DataTable = Nothing

        fn_Option = ""
        sSql = "select MCSZ "
        sSql = sSql & " from " & fn_TbName("SYS")
        sSql = sSql & " where MCSL='帐套参数'"
        sSql = sSql & " and MCSM='" & sKey & "'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        tmpTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(tmpTable) = True OrElse tmpTable.Rows.Count = 0 Then
            fn_Option = ""
        Else
            fn_Option = xFormat(tmpTable.Rows(0).Item(0), clsComm.iDataFormat.iString)
        End If
    End Function

    ''' <summary>
    ''' Because &amp; binds after the arithmetic, the number is iYear*100+iPeriod. For example ID 3,
    ''' year 2021, period 5, "PZ" gives M03_202105PZ, while fn_TbName("SYS") gives M03_0SYS.
    ''' </summary>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal iYear As Integer = 0, Optional ByVal iPeriod As Integer = 0) As String
        fn_TbName = "M" & Format(ID, "00") & "_" & iYear * 100 + iPeriod & sTable
    End Function
End Class
