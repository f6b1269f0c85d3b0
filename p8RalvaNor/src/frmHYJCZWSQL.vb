' Reads accounting data from a SQL Server database and writes it to export files through the base
' form's export class. OnP8Search finds the server in the registry under the ODBC DSN hySQL.
' OnAutoSearch splits a server|user|password text into mFormInfo. OnLoadTree lists account sets in
' one of two ways: from a catalog table in the hysys database (OnLoadAcct), or by scanning every
' user database on the server for a HYYDMK table (OnLoadAcctMore). Selecting or checking a set
' points m_sConn and the shared client at that set's database, and OnMyTranProc then runs the
' export steps in a fixed order. Those steps share CurYear, BegPeriod, EndPeriod,
' iMaxProjectCount, sExportPath and pAvi.
Imports p8Form.frmP8Form
Imports p8Form.clsForm
Imports p8Form.clsProStep
Imports CommLib.clsExportTran
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.clsReg
Imports CommLib.clsDate
Imports CommLib.clsADO
Imports CommLib.DBExpand
Public Class frmHYJCZWSQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one query client that
    ''' every method here reuses, so each query sets ConnectionString before CommandText.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount, lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the module values. OnLoadPeriod overwrites
    ''' BegPeriod and EndPeriod, and OnMyTranProc resets all three before exporting.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Written into the DBType column of every account row. OnLoadTree replaces it with
    ''' mFormInfo.eDataBaseType before any rows are built.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Count of auxiliary item columns passed to the account, balance and voucher exports. It is
    ''' set to 2 in OnMyTranProc and again in OnTranProjectType.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection to the selected account set's database. fn_Option always queries through it, so
    ''' it must be set before the year and period loaders run.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate, EndDate As String
    Dim mDBName As String = ""
    ''' <summary>
    ''' The base is called first with Nothing, then again after mFormInfo is filled. The settings
    ''' restrict this form to database collection, the finance export type and SQL Server only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        Call MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        Call MyBase.OnP8Start(mFormInfo)



    End Sub
    ''' <summary>
    ''' Returns at most one Hashtable, holding sName and sPara. It returns none when the uninstall
    ''' entry or the DSN server is missing. The password part of sPara is always empty. For example,
    ''' server SRV1 with Trusted_Connection "Yes" gives "SRV1||", and with LastUser "sa" it gives
    ''' "SRV1|sa|".
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim ht As New Hashtable
        Dim vAL As New ArrayList
        Dim sServer As String = ""
        Dim sUID As String = ""
        Dim sPWD As String = ""
        Dim lHKEY As Integer

        sName = clsComm.OnlyText(clsComm.xGetUninstall("汇苑集成帐务*"))
        If sName <> "" Then
            ' The uninstall lookup yields a key name. The DisplayName stored under that key
            ' replaces it and becomes the entry's sName.
            sName = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sName, "DisplayName", ""))

            ' The current-user DSN is checked before the machine-wide one. lHKEY records which
            ' hive supplied the server, so the later reads of Trusted_Connection and LastUser use
            ' that same hive.
            sServer = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.Hkey_Current_User, "Software\ODBC\ODBC.INI\hySQL", "Server", ""))
            If sServer <> "" Then
                lHKEY = clsReg.eHKEY_Area.Hkey_Current_User
            Else
                sServer = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\ODBC\ODBC.INI\hySQL", "Server", ""))
                lHKEY = clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE
            End If

            If sServer <> "" Then
                If clsComm.OnlyText(clsReg.RegGetValue(lHKEY, "Software\ODBC\ODBC.INI\hySQL", "Trusted_Connection", "")) = "Yes" Then
                    sUID = ""
                    sPWD = ""
                Else
                    sUID = clsComm.OnlyText(clsReg.RegGetValue(lHKEY, "Software\ODBC\ODBC.INI\hySQL", "LastUser", ""))
                    sPWD = ""
                End If
                Me.cobServer.Text = sServer & "|" & sUID & "|" & sPWD

                ht.Add("sName", sName)
                ht.Add("sPara", sServer & "|" & sUID & "|" & sPWD)
                vAL.Add(ht)
            End If

        End If

        Return vAL
    End Function
    ''' <summary>
    ''' Parts 0, 1 and 2 of the "|"-separated text go to server, user and password. Extra parts are
    ''' ignored, and missing parts leave those fields unchanged. For example, "SRV1|sa|" sets server
    ''' SRV1, user sa and an empty password. An empty StartPara, or an error raised inside the loop,
    ''' returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo SearchErr
        OnAutoSearch = False

        If StartPara <> "" Then
            Dim TmpAtyPara() As String
            Dim i As Integer

            TmpAtyPara = Split(StartPara, "|")
            For i = LBound(TmpAtyPara) To UBound(TmpAtyPara)
                Select Case i
                    Case 0 '服务器 
                        mFormInfo.AcctServer = TmpAtyPara(i)
                    Case 1 'UidAcct
                        mFormInfo.AcctUid = TmpAtyPara(i)
                    Case 2 'PwdAcct
                        mFormInfo.AcctPwd = TmpAtyPara(i)
                End Select
            Next
            OnAutoSearch = True
        End If
        Exit Function

SearchErr:

    End Function
    ''' <summary>
    ''' The return value is bound to the first empty table. If the query yields nothing or fails,
    ''' callers get an empty table, not Nothing. The account rows are read from the hysys database
    ''' on mFormInfo.AcctServer.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo loadacctErr

        Dim vData As New DataTable
        Dim vacctData As New DataTable
        Dim Conn, sql As String

        OnLoadAcct = vData

        Conn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "hysys", mFormInfo.AcctServer, , , mFormInfo.AcctUid, mFormInfo.AcctPwd)
        sql = "SELECT z.dwbh"
        sql &= ",z.ztmc"
        ' A scalar subquery fetches the description. SQL Server raises an error if one dwbh
        ' matches more than one hyysydw row, and that error ends in the error message box.
        sql &= ",(select dwsm from hyysydw where dwbh=z.dwbh)"
        sql &= ",z.ztdb"
        sql &= " FROM hyyztk z"
        sql &= " where z.cnxtbs='zw'"
        sql &= " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = Conn
        mFormInfo.MyP8Client.CommandText = sql
        vData = mFormInfo.MyP8Client.GetDataTable


        ' This column layout is shared with OnLoadAcctMore. OnLoadTree shows column 5 (DispName),
        ' OnLoadTreeItem reads columns 2 (Database) and 6 (Dwsm), and iniTranPar reads column 2.
        vacctData = New DataTable
        vacctData.TableName = "AcctData"
        vacctData.Columns.Add("ZtBh")
        vacctData.Columns.Add("ZtName")
        vacctData.Columns.Add("Database")
        vacctData.Columns.Add("ServerName")
        vacctData.Columns.Add("DBType")
        vacctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vacctData.Columns.Add("DispName")
        vacctData.Columns.Add("Dwsm")


        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("汇苑集成帐务财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer
        Dim vr As DataRow

        For i = 0 To vData.Rows.Count - 1
            ' Rows with an empty code are skipped.
            If CommLib.clsComm.xFormat(vData.Rows(i).Item(0)) <> "" Then
                vr = vacctData.NewRow
                vr("ZtBh") = clsComm.xFormat(vData.Rows(i).Item(0))
                vr("ZtName") = clsComm.xFormat(vData.Rows(i).Item(1))
                vr("Database") = clsComm.xFormat(vData.Rows(i).Item(3))
                vr("ServerName") = mFormInfo.AcctServer
                vr("DBType") = m_DataBaseType
                ' DispName is "code|name". iniTranPar later takes the trimmed part after "|" as
                ' the company name, so "001|Main" becomes "Main".
                vr("DispName") = clsComm.xFormat(vData.Rows(i).Item(0)) & "|" & clsComm.xFormat(vData.Rows(i).Item(1))
                vr("Dwsm") = clsComm.xFormat(vData.Rows(i).Item(2))
                vacctData.Rows.Add(vr)
            End If
        Next
        OnLoadAcct = vacctData
        Exit Function
loadacctErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function
    ''' <summary>
    ''' Unlike OnLoadAcct, this returns Nothing when no database qualifies or an error occurs, and
    ''' OnLoadTree then adds no nodes. It connects to master with the on-form credentials.
    ''' bolConWithServer chooses between the server text and the IP, instance and port fields.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo loadacctErr

        Dim vData As DataTable = Nothing
        Dim vTable As DataTable = Nothing
        Dim vTableSmal As DataTable = Nothing
        Dim vacctData As New DataTable
        Dim Conn, sql As String

        OnLoadAcctMore = vData
        If bolConWithServer Then
            Conn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Else
            Conn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        sql = ""
        sql &= " Select name "
        sql &= " from sysdatabases "
        ' Names are compared in upper case, so system and sample databases are skipped whatever
        ' their casing.
        sql &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sql &= " Order by name "

        mFormInfo.MyP8Client.ConnectionString = Conn
        mFormInfo.MyP8Client.CommandText = sql
        vTable = mFormInfo.MyP8Client.GetDataTable


        sql = ""
        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("无汇苑集成帐务财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        Else
            Dim k As Integer


            For k = 0 To vTable.Rows.Count - 1
                ' The separator goes only between parts, so one database gives a single SELECT
                ' with no UNION ALL.
                If sql <> "" Then sql &= " Union All "
                ' For every database, this part yields its name in four columns only if the
                ' database holds a user table HYYDMK. Databases without it add no row. The name is
                ' a text with quotes doubled and a bracketed database name with ']' doubled.
                sql &= " select '" & Replace(clsComm.xFormat(vTable.Rows(k).Item(0)), "'", "''") & "' n1"
                sql &= ",'" & Replace(clsComm.xFormat(vTable.Rows(k).Item(0)), "'", "''") & "' n2"
                sql &= ",'" & Replace(clsComm.xFormat(vTable.Rows(k).Item(0)), "'", "''") & "' n3"
                sql &= ",'" & Replace(clsComm.xFormat(vTable.Rows(k).Item(0)), "'", "''") & "' n4"
                sql &= " from [" & Replace(clsComm.xFormat(vTable.Rows(k).Item(0)), "]", "]]") & "].dbo.sysobjects "
                sql &= " where upper(name) ='HYYDMK' and type ='U'"

            Next

        End If
        ' In a UNION the ORDER BY applies to the combined result, so the sets come out sorted by
        ' database name.
        If sql <> "" Then sql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = Conn
        mFormInfo.MyP8Client.CommandText = sql
        vData = mFormInfo.MyP8Client.GetDataTable

        vacctData = New DataTable
        vacctData.TableName = "AcctData"
        vacctData.Columns.Add("ZtBh")
        vacctData.Columns.Add("ZtName")
        vacctData.Columns.Add("Database")
        vacctData.Columns.Add("ServerName")
        vacctData.Columns.Add("DBType")
        vacctData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vacctData.Columns.Add("DispName")
        vacctData.Columns.Add("Dwsm")


        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            MsgBox("无汇苑集成帐务财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        Dim i As Integer
        Dim vr As DataRow

        For i = 0 To vData.Rows.Count - 1
            If CommLib.clsComm.xFormat(vData.Rows(i).Item(0)) <> "" Then
                vr = vacctData.NewRow
                ' The code is the 1-based row position padded to three digits, so the third
                ' qualifying database gets "003".
                vr("ZtBh") = Format(i + 1, "000")
                vr("ZtName") = clsComm.xFormat(vData.Rows(i).Item(0))
                vr("Database") = clsComm.xFormat(vData.Rows(i).Item(0))
                vr("ServerName") = cobServer.Text
                vr("DBType") = m_DataBaseType
                vr("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(vData.Rows(i).Item(0))
                ' Dwsm here is the database name, which OnLoadTreeItem shows as the customer name.
                vr("Dwsm") = clsComm.xFormat(vData.Rows(i).Item(0))
                vacctData.Rows.Add(vr)
            End If
        Next
        OnLoadAcctMore = vacctData
        Exit Function
loadacctErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function
    ''' <summary>
    ''' Both arguments are ignored. The base is first cleared with 0,0, then the year is taken from
    ''' the first four characters of the lixtqyrq option. The loop runs exactly once, so the base
    ''' receives (n, n) for that single year. A year of zero or less shows a message and stops.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo LoadYearErr
        Dim i, n As Integer

        n = clsComm.xFormat(Strings.Left(fn_Option("lixtqyrq"), 4), clsComm.iDataFormat.iInteger)
        If n <= 0 Then
            MsgBox("无年度数据!", MsgBoxStyle.Information)
            Exit Function
        End If
        For i = n To n
            MyBase.OnLoadYear(n, i)
        Next

        Exit Function
LoadYearErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function
    ''' <summary>
    ''' The argument is ignored. Periods run from the month of the lixtqyrq date to 12. A start
    ''' month of 4 gives periods 4 to 12, nine entries. If the option text does not parse as a date,
    ''' the error goes to the message box.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo LoadPeriodErr
        MyBase.OnLoadPeriod(Nothing)

        Dim i, iBegY, iEndY As Integer
        Dim itmpArr As New ArrayList
        iBegY = mFormInfo.iBegYear

        BegPeriod = DateAndTime.Month(fn_Option("lixtqyrq"))
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            itmpArr.Add(i)
        Next
        MyBase.OnLoadPeriod(itmpArr)

        Exit Function
LoadPeriodErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function
    ''' <summary>
    ''' m_eLoadType picks the source. Any other load type leaves vbData as Nothing and exits after
    ''' the tree is cleared. The nodes are flat, and each node carries its AcctData row as its Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo LoadDataErr
        MyBase.OnLoadTree(Nothing)

        ' This is set before either loader runs, so the DBType column of the new rows gets the
        ' form's current database type.
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim vbData As DataTable = Nothing
        Dim i As Integer

        If m_eLoadType = eLoadType.Acct Then
            vbData = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vbData = OnLoadAcctMore()
        End If

        If IsNothing(vbData) Then Exit Sub
        For i = 0 To vbData.Rows.Count - 1
            ' Column 5 is DispName, the "code|name" text.
            Dim tb As TreeNode = TVItems.Nodes.Add(vbData.Rows(i)(5))
            tb.Tag = vbData.Rows(i)
        Next

        TVItems.ExpandAll()

        Call OnSelectFristAcct(TVItems)

        Exit Sub
LoadDataErr:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub
    ''' <summary>
    ''' Only nodes tagged with an AcctData row react. The connection is built and assigned before
    ''' OnLoadYear and OnLoadPeriod, because both read the lixtqyrq option through m_sConn.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim TmpSQL As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then   '表示选中的是帐套
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            txtCustName.Text = vAcct.Item(6)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, , , txtUID.Text, txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)



        End If
    End Sub
    ''' <summary>
    ''' Walks the tree recursively. The parameter is untyped, so both the TreeView and its TreeNodes
    ''' are accepted through their Nodes collections. Each checked leaf tagged with a DataRow is
    ''' exported, and every other node is descended into. The result of a recursive call is
    ''' discarded, so the top-level return is True only when a node directly under the given node
    ''' was exported.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim xnode As TreeNode
        For Each xnode In e.Nodes
            If xnode.Checked AndAlso xnode.Nodes.Count = 0 AndAlso xnode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(xnode)
            Else
                Call GetNode(xnode)
            End If
        Next


    End Function
    ''' <summary>
    ''' Prepares one account set: vAcct, mDBName, sCompanyName and m_sConn are all set before
    ''' MyBase.OnTranBatch runs. The batch therefore sees this set's database. Calling it for
    ''' several checked sets repoints the shared client each time.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = e.Tag
        mDBName = vAcct.Item(2)

        ' A text without "|" is used whole. With "|", the second part is trimmed, so "001 | Main"
        ' gives "Main".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, , , txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Returns early when the base input check fails. A single-bar progress is created and shared
    ''' through mFormInfo.TranPgr, and its step total comes from clsProStep. OnTranBatchOK runs
    ''' once, after every checked set has been processed.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        '设置进度条
        If Not MyBase.OnCheckInput Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim xStep As New clsProStep(Me) '载入步骤

        pAvi.xSetProgressStep(xStep.OnGetSetp)
        Call GetNode(TVItems)

        MyBase.OnTranBatchOK()


    End Function
    ''' <summary>
    ''' The year, periods, export path and selected export types are reloaded from the module values
    ''' first. Values left behind by OnLoadPeriod therefore do not carry into the export.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bom As Boolean
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        iMaxProjectCount = 2

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file receives the period count EndPeriod - BegPeriod + 1, so periods 1 to 12
        ' give 12.
        bom = mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod)
        If Not bom Then Exit Function
        '将点加1
        pAvi.xAddStep()

        ' Steps run in this order, and each runs only when its file type is selected. A step
        ' returning False stops the later ones.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then       '输出全账 套
            bom = CheckExportFile(eExportFileType.iExportPeriod)
            If bom AndAlso Not OnTranPeriod() Then Exit Function

            bom = CheckExportFile(eExportFileType.iExportProjectType)
            If bom AndAlso Not OnTranProjectType() Then Exit Function

            bom = CheckExportFile(eExportFileType.iExportProject)
            If bom AndAlso Not OnTranProject() Then Exit Function

            bom = CheckExportFile(eExportFileType.iExportAccount)
            If bom AndAlso Not OnTranAccount() Then Exit Function

            bom = CheckExportFile(eExportFileType.iExportGLBal)
            If bom AndAlso Not OnTranGLBal() Then Exit Function

            bom = CheckExportFile(eExportFileType.iExportGLVoucher)
            If bom AndAlso Not OnTranGLVoucher() Then Exit Function

        End If

        ' This is reached only when the define file and every selected step succeeded, and no step
        ' saw the progress stopped.
        mExportClass.OnExportOK()
        OnMyTranProc = True

    End Function
    ''' <summary>
    ''' Exports 12 monthly periods for CurYear. It returns False on failure or when the progress has
    ''' been stopped, and adds a step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim vData As Object
        Dim sql As String = ""

        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sql As String = ""
        OnTranProjectType = False

        ' OnTranAccount, OnTranGLBal and OnTranGLVoucher read this value. It is also set in
        ' OnMyTranProc, so they get 2 when the project type file is not selected. The value 2
        ' matches the two types F and W below.
        iMaxProjectCount = 2
        ' DISTINCT over a constant gives one row per type when its table has any rows, and none
        ' when it is empty. If only hysdwdbf has rows, just the F type is written.
        sql = "SELECT distinct 'F'"
        sql &= ",' 辅助核算'"
        sql &= " FROM hysdwdbf"
        sql &= " union all"
        sql &= " SELECT distinct 'W'"
        sql &= ",'往来单位'"
        sql &= " FROM hysrmdbf"
        sql &= " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' For F items the code is dw+xm. A row with empty xm is top level: empty parent, level 1, last
    ''' column 0. Any other row has parent dw, level 2 and last column 1. For example, dw "A1" with
    ''' xm "" gives code A1, while dw "A1" with xm "02" gives code A102 under A1. All W rows are
    ''' level 1 with last column 1.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String = ""
        OnTranProject = False

        sql = ""
        sql &= " SELECT 'F'"
        sql &= ",dw+xm"
        sql &= ",dwm"
        sql &= ",case when xm='' then '' else dw end"
        sql &= ",case when xm='' then 1 else 2 end"
        sql &= ",case when xm='' then 0 else 1 end"
        sql &= " FROM hysdwdbf"
        sql &= " union all"
        sql &= " SELECT 'W'"
        sql &= ",rm"
        sql &= ",rmm"
        sql &= ",''"
        sql &= ",1"
        sql &= ",1"
        sql &= " FROM hysrmdbf"
        ' Sorting by type, then code, puts a parent before its children, because the parent's code
        ' is a prefix of theirs.
        sql &= " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' jdfx=1 maps to direction 1 and anything else to -1. A kmlx of '6' flags the account and
    ''' links type F, '7' flags it and links type W, and any other kmlx gives 0 with two NULLs. The
    ''' two type columns match iMaxProjectCount = 2.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim sql As String = ""
        OnTranAccount = False
        sql = "SELECT km"
        sql &= ",kmm"
        sql &= ",lx"
        sql &= ",case when jdfx=1 then 1 else -1 end"
        sql &= ",case when kmlx in ('6','7') then 1 else 0 end"
        sql &= ",case  when kmlx='6' then 'F' else null end"
        sql &= ",case  when kmlx='7' then 'W' else null end"
        sql &= " FROM hyskmdbf"
        sql &= " Order By 1"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    ''' <summary>
    ''' Two layouts are chosen by clsFormExpand.OnIsZZGLBal. The first writes one query per period,
    ''' with an opening balance and that period's debit and credit. The second writes one opening
    ''' balance at BegPeriod. In both, a period's net movement is jh - dh for jdfx=1 and dh - jh
    ''' otherwise.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String = ""
        OnTranGLBal = False

        Dim i, ii As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            '余额租转换为借贷模式,过渡数据
            For i = BegPeriod To EndPeriod
                sql = "SELECT km,"
                sql &= CStr(i)
                sql &= ",ncs "
                For ii = 1 To i - 1
                    ' The opening balance of period i is ncs plus the signed movement of periods 1
                    ' to i-1. For i = 3 it adds periods 1 and 2, and for i = 1 the loop adds
                    ' nothing.
                    sql &= "+((jh" & ii & " - dh" & ii & ") * (case when jdfx=1 then 1 else -1 end))"
                Next
                sql &= ",ncsl"
                sql &= ",jh" & i
                sql &= ",dh" & i
                sql &= ",jsl"
                sql &= ",dsl"
                sql &= " from hyscwkmk "
                sql &= " where km in (select km from hyskmdbf)"
                sql &= " ORDER BY 1"


                ' The sixth argument is False only for the first exported period and True for
                ' every later one. A single progress step is added after all periods.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sql = "SELECT km"
            ' One NULL item column per auxiliary type is placed after km. These columns are later
            ' sorted on as positions 2 and up.
            For i = 1 To iMaxProjectCount
                sql &= ",NULL"
            Next
            sql &= ",ncs "
            ' With BegPeriod 4 the opening balance is ncs plus the signed movement of periods 1 to
            ' 3.
            For i = 1 To BegPeriod - 1
                sql &= "+((jh" & i & " - dh" & i & ") * (case when jdfx=1 then 1 else -1 end))"
            Next
            sql &= ",ncsl"

            sql &= " from hyscwkmk "
            sql &= " where km in (select km from hyskmdbf)"
            sql &= " ORDER BY 1"

            ' The positions are appended after "ORDER BY 1", so with 2 item columns the clause
            ' becomes "ORDER BY 1,2,3".
            For i = 1 To iMaxProjectCount
                sql &= "," & CStr(i + 1)
            Next

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' Each voucher line is split into a debit row and a credit row joined by UNION ALL. The debit
    ''' part puts jje in the eleventh column and 0 in the twelfth, and the credit part does the
    ''' reverse. A side whose account (jkm or dkm) is empty yields no row. Only vouchers dated from
    ''' the start of BegPeriod to the end of EndPeriod in CurYear are read.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sql As String = ""

        OnTranGLVoucher = False
        '"FG#PZZBH#PZNDYF#MS#HBBZ#HL#BBJE#WBJE#JE#RQ#FU#BBFX#YL1#YL2#KOU"

        sql = "SELECT NULL"
        sql &= ",date"
        sql &= ",month(date)"
        sql &= ",pz"
        sql &= ",pzh"
        sql &= ",fj"
        sql &= ",jkm"
        sql &= ",jdw+jxm"
        sql &= ",rm"
        sql &= ",zym"
        sql &= ",jje"
        sql &= ",0"
        sql &= ",clsl"
        sql &= ",0"
        sql &= ",lr"
        sql &= ",masterkey"
        sql &= " FROM hyspzbase "
        sql &= " Where date Between convert(datetime,'" & xOnGetBegDate(CurYear, BegPeriod, 0) & "') and convert(datetime,'" & xOnGetEndDate(CurYear, EndPeriod, 0) & "')"
        sql &= " and jkm <> ''"

        sql &= vbCrLf & " union all" & vbCrLf

        sql &= " SELECT NULL"
        sql &= ",date"
        sql &= ",month(date)"
        sql &= ",pz"
        sql &= ",pzh"
        sql &= ",fj"
        sql &= ",dkm"
        sql &= ",ddw+dxm"
        sql &= ",drm"
        sql &= ",zym"
        sql &= ",0"
        sql &= ",dje"
        sql &= ",0"
        sql &= ",dclsl"
        sql &= ",lr"
        sql &= ",masterkey"
        sql &= " FROM hyspzbase "
        sql &= " Where date Between convert(datetime,'" & xOnGetBegDate(CurYear, BegPeriod, 0) & "') and convert(datetime,'" & xOnGetEndDate(CurYear, EndPeriod, 0) & "')"
        sql &= " and dkm <> ''"

        ' Positions 2, 4 and 5 are date, pz and pzh. masterkey is resolved by the column name from
        ' the first SELECT, so both sides of one line sort next to each other.
        sql &= " Order by 2,4,5,masterkey"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' True when the selected export file types contain the numeric value of the given type.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Looks up an option in hyydmk for the zw module. It returns the first row's dmcc, or an empty
    ''' string when there is no row. It repoints the shared client at m_sConn, so it depends on a
    ''' set being selected first.
    ''' </summary>
    Private Function fn_Option(ByVal sKey As String) As String

        Dim sql As String
        Dim d_table As DataTable

        sql = "select dmcc from hyydmk where cnxtbs='zw' and dm='" & sKey & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        d_table = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(d_table) OrElse d_table.Rows.Count = 0 Then Return ""

        Return d_table.Rows(0).Item(0)

    End Function
    ''' <summary>
    ''' Wraps the field in the database-specific null-replacement expression, with "0" as the
    ''' default replacement.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
