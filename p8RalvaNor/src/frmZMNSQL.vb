' Lets a user pick accounts from a financial database on SQL Server and export their data to
' files. OnP8Search and OnAutoSearch find the installation and its server name. OnLoadTree lists
' each database that has an account_sign table and the accounts in each one. OnLoadTreeItem builds
' m_sConn for the clicked account and fills its years and periods. OnTranProc walks the checked
' account nodes, and for each one iniTranPar sets m_PK_Acct and m_sConn before starting a batch.
' OnMyTranProc then writes the definition file and the selected exports, all filtered on
' m_PK_Acct.
Imports SysProg
Imports p8Form
Imports CommLib

Public Class frmZMNSQL
    Inherits frmP8Form
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Account row (columns ZtBh, ZtName, Database, ServerName, DBType, DispName) of the account
    ''' now being viewed or exported; column 0 holds the account_sign sign_id.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created in OnTranProc; OnMyTranProc and every OnTran* export step read it,
    ''' so it must exist before any export runs.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' These start from the shared globals when the form is built, and OnMyTranProc reloads them
    ''' for each exported account.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed to the account, opening-balance and voucher
    ''' exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Database being scanned by OnLoadTree; OnLoadAcct connects to it and copies it into each
    ''' account row's Database column.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Connection string for the selected account's database, built from that row's Database value;
    ''' the year, period and export queries run on it.
    ''' </summary>
    Private m_sConn As String

    ''' <summary>
    ''' sign_id of the current account; every year, period, balance and voucher query filters on it
    ''' with single quotes doubled.
    ''' </summary>
    Private m_PK_Acct As String

    ''' <summary>
    ''' The base OnP8Start is called with Nothing first, then mFormInfo is set to database
    ''' collection, the Fin export and SQL Server only, and passed to the base again.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Returns at most one entry: the Windows uninstall DisplayName matching the pattern as sName,
    ''' and the DB_ConnSet.ini path on the system drive as sPara.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim objHash As New Hashtable
        Dim objArr As New ArrayList
        Dim sVal As String = ""
        Dim sFile As String = ""

        sName = clsComm.xGetUninstall("*啄木鸟*财务*")
        If sName <> "" Then
            sName = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""))
            ' When the systemdrive variable is empty, "C" is used as the drive part.
            sFile = CStr(IIf(Environ("systemdrive") = "", "C", Environ("systemdrive")) & "\DB_ConnSet.ini")
            objHash.Add("sName", sName)
            objHash.Add("sPara", sFile)
            objArr.Add(objHash)
        End If
        Return objArr
    End Function

    ''' <summary>
    ''' Reads every section name of the given ini file; each section matching the pattern sets
    ''' cobServer from its ServerName key, so the last match wins. Any error, including a non-array
    ''' result, lands at Err and returns the flag as it stands.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Dim i As Integer
        Dim sName As String = ""
        Dim sFile As String = ""
        Dim sServer As String = ""
        Dim arrValue As New Object
        Dim AutoSearch As Boolean = False
        If StartPara = "" Then Return AutoSearch
        sFile = StartPara
        If Not IO.File.Exists(sFile) Then Return AutoSearch
        DBExpand.xReadProFileSectionNames(sFile, arrValue)
        For i = LBound(arrValue) To UBound(arrValue)
            If arrValue(i) Like "*啄木鸟*财务*" Then
                sServer = Trim(DBExpand.xReadProFile(sFile, arrValue(i), "ServerName"))
                ' An empty ServerName becomes "." (the local server).
                If sServer = "" Then
                    sServer = "."
                End If
                cobServer.Text = sServer
                AutoSearch = True
            End If
        Next
Err:
        Return AutoSearch
    End Function
    ''' <summary>
    ''' Lists the accounts in database mDBName, so the caller must set mDBName first. The dinner
    ''' table's first value (or mDBName when there is none) prefixes the name, e.g. sign_id "001",
    ''' prefix "X", sign_name "Y" give ZtName "X(Y)" and DispName "001|X(Y)".
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim dBaseAcct As New DataTable
        Dim dAcct As New DataTable
        Dim dtTmp As New DataTable
        Dim sAcct As String, sConn As String
        Dim sSQL As String, sDBName As String
        '加载所有账套
        OnLoadAcct = dBaseAcct
        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "select dinnername from dinner"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dtTmp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dtTmp) OrElse dtTmp.Rows.Count = 0 Then
            sDBName = mDBName
        Else
            sDBName = dtTmp.Rows(0)(0)
        End If
        '加载账套信息
        sSQL = "select sign_id"
        ' Column 1 of the result is built in SQL as prefix + "(" + sign_name + ")"; column 2 is
        ' the bare sign_name.
        sSQL &= ",'" & Replace(sDBName, "'", "''") & "('"
        sSQL &= " + sign_name +')'"
        sSQL &= ",sign_name "
        sSQL &= " from account_sign "
        sSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dAcct = mFormInfo.MyP8Client.GetDataTable

        dBaseAcct = New DataTable
        dBaseAcct.TableName = "AcctData"
        dBaseAcct.Columns.Add("ZtBh")
        dBaseAcct.Columns.Add("ZtName")
        dBaseAcct.Columns.Add("Database")
        dBaseAcct.Columns.Add("ServerName")
        dBaseAcct.Columns.Add("DBType")
        ' Typed as the enum so that the m_DataBaseType assigned below keeps its type.
        dBaseAcct.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        ' DispName is column index 5, which OnLoadTree uses as the tree node text.
        dBaseAcct.Columns.Add("DispName")


        If IsNothing(dAcct) OrElse dAcct.Rows.Count = 0 Then
            MsgBox("啄木鸟财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Return dBaseAcct
        End If
        Dim nRow As DataRow


        For I As Integer = 0 To dAcct.Rows.Count - 1
            ' Rows with an empty sign_id are skipped.
            If clsComm.xFormat(dAcct.Rows(I)(0), clsComm.iDataFormat.iString) <> "" Then
                nRow = dBaseAcct.NewRow

                nRow("ZtBh") = clsComm.xFormat(dAcct.Rows(I)(0), clsComm.iDataFormat.iString)
                nRow("ZtName") = clsComm.xFormat(dAcct.Rows(I)(1), clsComm.iDataFormat.iString)
                nRow("Database") = mDBName
                nRow("ServerName") = cobServer.Text
                nRow("DBType") = m_DataBaseType
                nRow("DispName") = clsComm.xFormat(dAcct.Rows(I)(0), clsComm.iDataFormat.iString) & "|" & clsComm.xFormat(dAcct.Rows(I)(1), clsComm.iDataFormat.iString)
                dBaseAcct.Rows.Add(nRow)

            End If
        Next
        Return dBaseAcct
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadAcct
    End Function
    ''' <summary>
    ''' Connects to the master database and asks DBExpand for the databases that contain an
    ''' account_sign table. OnLoadTree reads element 0 as a DataTable of database names in column 0.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo Err
        OnLoadDB = New ArrayList
        Dim arrDB As New ArrayList
        Dim str As String, sConn As String
        OnLoadDB = arrDB
        ' With no server chosen, the empty list is returned without connecting.
        If cobServer.Text = "" Then Exit Function

        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn

        arrDB = DBExpand.xSQL_FindDB(Me.mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "account_sign", 0)

        If arrDB.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Return arrDB
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadDB
    End Function

    ''' <summary>
    ''' Calls the base with 0,0 to reset the years, then passes the first and last distinct years of
    ''' the account's vouchers. For example, rows 2021, 2022 and 2023 give the range 2021 to 2023.
    ''' With no rows a message is shown and 0,0 is passed again.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err
        Dim sSQL As String = ""
        Dim dYear As DataTable
        Dim iBeg As Integer
        Dim iEnd As Integer
        sSQL = ""
        sSQL = "select distinct year(account_date) "
        sSQL &= " from account_book "
        sSQL &= " where sign_id='" & Replace(m_PK_Acct, "'", "''") & "'"
        sSQL &= " order by 1 "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dYear = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dYear) OrElse dYear.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            iBeg = dYear.Rows(0)(0)
            iEnd = dYear.Rows(dYear.Rows.Count - 1)(0)
        End If

        MyBase.OnLoadYear(iBeg, iEnd)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Reads mFormInfo.iBegYear, which is expected to be set after OnLoadYear, and exits at once
    ''' while it is 0. Otherwise it passes the distinct voucher months of that year, in ascending
    ''' order, to the base.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err
        MyBase.OnLoadPeriod(Nothing)
        Dim arrPeriod1 As New ArrayList
        Dim iYear As Integer
        Dim sSQL As String = ""
        Dim dPeriod As Object
        iYear = mFormInfo.iBegYear
        If iYear = 0 Then Exit Function
        sSQL = "select distinct month(account_date) "
        sSQL &= " from account_book "
        sSQL &= " where sign_id='" & Replace(m_PK_Acct, "'", "''") & "'"
        sSQL &= " and year(account_date)=" & iYear
        sSQL &= " order by 1 "
        mFormInfo.MyP8Client.CommandText = sSQL

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        dPeriod = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dPeriod) OrElse dPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            For i As Integer = 0 To dPeriod.Rows.Count - 1
                arrPeriod1.Add(dPeriod.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arrPeriod1)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return OnLoadPeriod
    End Function
    ''' <summary>
    ''' Builds a two-level tree: one top node per database (Tag is the name) with one child per
    ''' account (Tag is the account DataRow). mDBName must be set before each OnLoadAcct call,
    ''' because OnLoadAcct connects to that database.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim arrTmp As ArrayList
        Dim dAcct As DataTable
        Dim tnTop As TreeNode
        Dim tnLv3 As TreeNode
        arrTmp = OnLoadDB()
        Dim dDB As DataTable = arrTmp(0)
        For i As Integer = 0 To dDB.Rows.Count - 1

            tnTop = Me.TVItems.Nodes.Add(dDB.Rows(i)(0))
            tnTop.Tag = dDB.Rows(i)(0)
            mDBName = dDB.Rows(i)(0)


            dAcct = OnLoadAcct()
            If IsNothing(dAcct) OrElse dAcct.Rows.Count = 0 Then
                ' A database with no usable accounts keeps its top node but gets no children.
                Continue For
            End If
            '载入所有账套
            dAcct.TableName = "AcctData"
            For j As Integer = 0 To dAcct.Rows.Count - 1


                tnLv3 = tnTop.Nodes.Add(dAcct.Rows(j)(5))
                tnLv3.Tag = dAcct.Rows(j)

            Next j
            tnTop.Expand()
        Next i
        ' Selects the first account node once every database is loaded.
        OnSelectFristAcct(TVItems)
        Exit Sub
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Sub

    End Sub
    ''' <summary>
    ''' Only account nodes have a DataRow Tag; clicks on database nodes do nothing. The connection
    ''' is built before the year and period loads, and years come before periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sCompanyName As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            m_PK_Acct = vAcct(0)
            txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(vAcct("Database")), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(vAcct("Database")), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Walks the tree recursively. Each checked leaf whose Tag is an account row is exported
    ''' through iniTranPar, in tree order; every other child is searched deeper.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim child As TreeNode
        Dim ncd As Boolean
        For Each child In e.Nodes
            If child.Checked AndAlso child.Nodes.Count = 0 AndAlso child.Tag.GetType Is GetType(DataRow) Then
                ncd = True
            Else
                ncd = False
            End If
            If ncd Then
                GetNode = True
                iniTranPar(child)
            Else
                GetNode(child)
            End If
        Next child
    End Function
    ''' <summary>
    ''' Loads the node's account state: m_PK_Acct, sCompanyName from the part after "|" in the node
    ''' text (e.g. "001|X(Y)" gives "X(Y)"), and m_sConn. It then starts one base batch for that
    ''' account.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        m_PK_Acct = vAcct(0)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(vAcct("Database")), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, CStr(vAcct("Database")), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = Me.m_sConn
        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates one progress bar shared by all the
    ''' export steps, runs a batch for each checked account through GetNode, and then calls the base
    ''' completion.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean


        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim pStep As New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Writes the definition file first and then each selected Fin export in a fixed order. Any
    ''' failure or stop exits early with the default False, and OnExportOK is reached only when
    ''' every step succeeds.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolResult As Boolean = False

        '更新期间变量,不能用界面选中的数据,必须用循环中的数据
        '因为依次选中所用单位后,界面中保存的是最后一个单位的期间
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bolResult = False

        pAvi.xSetTipText("正在创建主文件...") '创建主文件内容
        ' The period count passed is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If

        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function '科目对照表
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function '期初
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function  '会计分录
        End If
        mExportClass.OnExportOK()

        bolResult = True
        Return bolResult
    End Function
    ''' <summary>
    ''' Exports 12 monthly periods for CurYear whatever range was selected; a stop request after the
    ''' export returns False without adding a progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim bStoped As Boolean
        Dim sSQL As String = ""

        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        bStoped = pAvi.xStoped()
        If bStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim bStoped As Boolean, sSQL As String = ""

        iMaxProjectCount = 0
        OnTranProjectType = False

        ' Passes an empty SQL string; the query for this file type is left to mExportClass.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function

        bStoped = pAvi.xStoped()
        If bStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim bStoped As Boolean, sSQL As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then Exit Function

        bStoped = pAvi.xStoped()
        If bStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    ''' <summary>
    ''' Exports the accounts in use as code, name, first character of the code (e.g. "1001" gives
    ''' "1"), km_sign and a constant 0, ordered by code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim bStoped As Boolean
        OnTranAccount = False
        sSQL = ""
        sSQL = "select km_id"
        sSQL &= ",km_name"
        sSQL &= ",left(km_id,1)"
        sSQL &= ",km_sign"
        sSQL &= ",0 "
        sSQL &= " from account_km "
        sSQL &= " where is_used='Y' "

        sSQL &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function
        bStoped = pAvi.xStoped()
        If bStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' With the per-period option, one opening-balance query runs for each period from BegPeriod to
    ''' EndPeriod; otherwise a single query gives the balance before BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Dim iCurP As Integer
            Dim iEndP As Integer
            iCurP = BegPeriod
            iEndP = EndPeriod
            ' For BegPeriod 1 and EndPeriod 3 this runs three queries. The append argument is
            ' False for period 1 and True for periods 2 and 3, and one progress step is added
            ' after the loop.
            For i As Integer = iCurP To iEndP
                sSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sSQL &= " FROM ( "
                sSQL &= " select a.km_id as KMDM,"
                ' The period number is written into every row as QJ, so both halves of the UNION
                ' share it.
                sSQL &= i & " AS QJ "
                ' Year-opening rows add their ye balance, negated for credit (贷), while detail
                ' rows add 0. Both add (debit - credit) times km_sign.
                sSQL &= ",sum((case when a.reg_type='明细账' then 0 else a.ye end)*(case when a.jiedai='贷' then -1 else 1 end))"
                sSQL &= " +(sum(a.jfje)-sum(a.dfje)) *b.km_sign AS QCYE"
                sSQL &= ", 0 AS QCSL "
                sSQL &= ", 0 AS JFLJJE "
                sSQL &= ", 0 AS DFLJJE "

                sSQL &= ", 0 AS JFLJSL "
                sSQL &= ", 0 AS DFLJSL "

                sSQL &= " from account_register a"
                sSQL &= " left join account_km b on a.km_id=b.km_id"
                sSQL &= " where a.reg_type in ('明细账','年初余额') "
                '可能存在上年补录的期初金额
                sSQL &= " and a.FiscalYear<'" & Format(CurYear, "0000") & Format(i, "00") & "'"
                sSQL &= " and a.sign_id = '" & Replace(m_PK_Acct, "'", "''") & "'"
                ' Grouping also by jiedai splits debit and credit openings; the outer GROUP BY
                ' V.KMDM sums them back into one row per account.
                sSQL &= " group by a.km_id,b.km_sign,a.jiedai"
                sSQL &= " UNION ALL "
                sSQL &= " select a.km_id as KMDM,"
                sSQL &= i & " AS QJ "
                sSQL &= " ,0 AS QCYE"
                sSQL &= ", 0 AS QCSL "
                sSQL &= ", sum(a.jfje) AS JFLJJE "
                sSQL &= ", sum(a.dfje) AS DFLJJE "
                sSQL &= ", 0 AS JFLJSL "
                sSQL &= ", 0 AS DFLJSL "
                sSQL &= " from account_register a"
                sSQL &= " left join account_km b on a.km_id=b.km_id"
                sSQL &= " where a.reg_type in ('明细账') "
                ' The second half adds this period's detail debit and credit totals, e.g. CurYear
                ' 2023 and i 3 match FiscalYear '202303'.
                sSQL &= " and a.FiscalYear='" & Format(CurYear, "0000") & Format(i, "00") & "'"
                sSQL &= " and a.sign_id = '" & Replace(m_PK_Acct, "'", "''") & "'"
                sSQL &= " group by a.km_id,b.km_sign,a.jiedai"
                sSQL &= " )V "
                sSQL &= " GROUP BY V.KMDM"
                sSQL &= " order by 1,2"
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod) Then Exit Function
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSQL = "select a.km_id,"
            sSQL &= " sum((case when a.reg_type='明细账' then 0 else a.ye end)"
            sSQL &= " *(case when a.jiedai='贷' then -1 else 1 end))"
            sSQL &= " +(sum(a.jfje)-sum(a.dfje))"
            sSQL &= " *b.km_sign,"
            sSQL &= " 0 "
            sSQL &= " from account_register a"
            sSQL &= " left join account_km b on a.km_id=b.km_id"
            sSQL &= " where a.reg_type in ('明细账','年初余额') "
            ' Six-digit year-month strings compare in date order, so e.g. '202212' < '202301'
            ' takes every entry before the first exported period, including earlier years.
            sSQL &= " and a.FiscalYear<'" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "'"
            sSQL &= " and a.sign_id = '" & Replace(m_PK_Acct, "'", "''") & "'"
            sSQL &= " group by a.km_id,b.km_sign,a.jiedai"
            sSQL &= " order by 1"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Exports voucher lines of CurYear between BegPeriod and EndPeriod, excluding the summary
    ''' voucher type (汇总凭证). Amounts go to the debit column when jiedai is 借 and to the credit
    ''' column when it is 贷, and lines are ordered by month, voucher type and voucher number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False

        sSQL = "select null"
        sSQL &= ",b.account_date"
        sSQL &= ",month(b.account_date)"
        sSQL &= ",b.book_type "
        sSQL &= ",b.account_no"
        sSQL &= ",fjs=0"
        sSQL &= ",a.km_id"
        sSQL &= ",a.remark "
        sSQL &= ",case when jiedai='借' then a.amount else 0 end"
        sSQL &= ",case when jiedai='贷' then a.amount else 0 end"
        sSQL &= ",0"
        sSQL &= ",0"
        sSQL &= ",c.operator_name "
        sSQL &= " from account_book_detail a "
        sSQL &= " left join account_book b on a.Book_id=b.Book_id "
        sSQL &= " left join operator c on b.operator_id=c.operator_id "
        sSQL &= " where year(b.account_date)=" & CurYear
        sSQL &= " and month(b.account_date) between " & BegPeriod & " and " & EndPeriod
        sSQL &= " and b.book_type <> '汇总凭证' and b.sign_id='" & Replace(m_PK_Acct, "'", "''") & "'"
        sSQL &= " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the enum's numeric value is in the list of export file types chosen for this run.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the trimmed table name, plus a space and the alias when one is given, e.g.
    ''' ("account_km","b") gives "account_km b" for SQL Server.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = Trim(sTableName)
        fn_TBName = ""

        If Me.m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_ODBC_Drv Then
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then fn_TBName &= " " & sAliasName
    End Function

End Class
