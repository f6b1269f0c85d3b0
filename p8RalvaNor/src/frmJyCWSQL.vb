' Collects accounting data for export from a SQL Server financial database, then writes it to
' export files through the shared export class. Account sets are found either from an ini file
' under a start folder or by scanning the server for databases that hold a given config table.
' Each set becomes a tree node whose Tag is its DataRow. Selecting a node builds the connection
' string and reloads years and periods. On export, each checked node sets mDBName, m_AcctID and
' m_sConn in turn, and then OnMyTranProc runs the enabled export steps in a fixed order against
' that connection.
Imports P8Form
Imports SysProg
Imports CommLib
Public Class frmJyCWSQL
    Inherits P8Form.frmP8Form

    ''' <summary>
    ''' Form settings filled in OnP8Start and handed to the base form. Its MyP8Client is the one
    ''' client whose ConnectionString is switched before every query here.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the account set last selected or being exported: column 0 is the set number, column 2
    ''' the database name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer

    ''' <summary>
    ''' Copied from module-level values when the class is created, and copied again at the start of
    ''' every OnMyTranProc, so the SQL builders see the current year and period range.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and then passed as the count argument to the account,
    ''' balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    ''' <summary>
    ''' Connection string of the selected account database, set by OnLoadTreeItem and iniTranPar and
    ''' used by OnLoadYear.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate, EndDate As String
    ''' <summary>
    ''' Database that holds the account tables. OnAutoSearch reads it from the ini file,
    ''' OnLoadAcctMore sets it to each database it scans, and node selection sets it from the row.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Result of the database search. Item 0 is a DataTable whose first column holds the database
    ''' names.
    ''' </summary>
    Dim SvAcct As New ArrayList
    ''' <summary>
    ''' Account set number used to quote the zth filter in every export query.
    ''' </summary>
    Dim m_AcctID As String

    ''' <summary>
    ''' The base is first called with Nothing and then with the filled form info, so the collection
    ''' type, export kind and SQL Server type are in place for the second call.
    ''' </summary>
    Public Overloads Overrides Sub OnP8Start(ByVal vClsForm As P8Form.clsForm)

        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overloads Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim vDic As New Hashtable
        Dim Lists As New ArrayList
        Dim sPara As String = "", DisplayName As String = ""
        ' Looks for an installed program whose uninstall entry matches the pattern. An empty
        ' result returns an empty list and leaves the server box unchanged.
        Dim sApp As String = clsComm.xGetUninstall("荆艺财务*")
        If sApp <> "" Then
            DisplayName = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sApp, "DisplayName", ""))
            sPara = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & sApp, "UninstallString", ""))
            ' Keeps only the text after the first double quote of the uninstall command. For
            ' example, "abc"def becomes abc"def.
            sPara = Strings.Right(sPara, Len(sPara) - InStr(1, sPara, """"))

            ' Then drops the last 13 characters. The result is used as the search parameter and is
            ' also shown in the server box.
            sPara = Strings.Left(sPara, Len(sPara) - 13)
            Me.cobServer.Text = sPara

            vDic.Add("sName", DisplayName)
            vDic.Add("sPara", sPara)
            Lists.Add(vDic)
        End If
        Return Lists
    End Function


    Public Overloads Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        ' Any error jumps to the end and returns False.
        On Error GoTo L0

        Dim sPara As String = ""
        Dim sIniFile As String
        OnAutoSearch = False
        If StartPara <> "" Then
            sIniFile = StartPara & "\KinnFMS.ini"

        End If

        ' With no start folder, the server becomes the local host name and the function returns
        ' False. With a folder, the server and database come from the System section of the ini
        ' file, and the login is sa with an empty password.
        If StartPara = "" Then
            Dim sName As String
            sName = System.Net.Dns.GetHostName
            mFormInfo.AcctServer = sName
        Else
            mFormInfo.AcctServer = DBExpand.xReadProFile(sIniFile, "System", "ServerName")
            mDBName = DBExpand.xReadProFile(sIniFile, "System", "databasename")
            mFormInfo.AcctUid = "sa"
            mFormInfo.AcctPwd = ""
            Return True
        End If
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Lists the account sets in the single database that OnAutoSearch found. If mDBName is empty,
    ''' a message is shown and an empty table is returned.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim vtb As DataTable
        Dim dt As New DataTable
        Dim sCon, sSQL As String
        OnLoadAcct = dt
        If mDBName = "" Then
            ModPub.MsgBox("未找到帐套文件中所对应的数据库，请使用数据库搜索方式采集!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' bolConWithServer chooses between connecting by server name and connecting by IP,
        ' instance and port. The same choice is repeated wherever a connection string is built
        ' here.
        If bolConWithServer Then
            sCon = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sCon = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        sSQL = "SELECT zth"
        ' The second column joins set number and name with "|", for example 01|Main. It becomes
        ' DispName, and iniTranPar later splits it.
        sSQL = sSQL & ",zth+'|'+ZT_MC"
        sSQL = sSQL & ",ZT_MC"
        sSQL = sSQL & " FROM ztk"
        sSQL = sSQL & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sCon
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        ' Column order matters: OnLoadTree reads item 5 (DispName), and OnLoadTreeItem and
        ' iniTranPar read items 0 and 2.
        vtb = New DataTable
        vtb.TableName = "AcctData"
        vtb.Columns.Add("ZtBh")
        vtb.Columns.Add("ZtName")
        vtb.Columns.Add("Database")
        vtb.Columns.Add("ServerName")
        vtb.Columns.Add("DBType")
        vtb.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vtb.Columns.Add("DispName")

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then ModPub.MsgBox("荆艺财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "") : Exit Function

        For iRow As Integer = 0 To dt.Rows.Count - 1
            ' Rows with an empty set number are skipped.
            If clsComm.xFormat(dt.Rows(iRow).Item(0)) <> "" Then
                Dim newRow As DataRow
                newRow = vtb.NewRow()
                newRow("ZtBh") = clsComm.xFormat(dt.Rows(iRow).Item(0))
                newRow("ZtName") = clsComm.xFormat(dt.Rows(iRow).Item(2))
                newRow("Database") = mDBName
                newRow("ServerName") = Me.cobServer.Text
                newRow("DBType") = Me.m_DataBaseType
                newRow("DispName") = clsComm.xFormat(dt.Rows(iRow).Item(1))
                vtb.Rows.Add(newRow)

            End If
        Next
        Return vtb
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Scans the server for account databases. It connects to master, finds every database holding
    ''' the ZTKCNFG table, then lists the account sets of each one.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0

        Dim dt As New DataTable, vtb As DataTable
        Dim sCon, sSQL As String
        Dim BillCount As Integer

        If bolConWithServer Then
            sCon = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            sCon = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sCon

        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ZTKCNFG", 0)
        ' The number of databases found. Zero shows a message and returns the empty table.
        BillCount = CType(SvAcct(0), DataTable).Rows.Count
        vtb = New DataTable
        vtb.TableName = "AcctData"
        vtb.Columns.Add("ZtBh")
        vtb.Columns.Add("ZtName")
        vtb.Columns.Add("Database")
        vtb.Columns.Add("ServerName")
        vtb.Columns.Add("DBType")
        vtb.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vtb.Columns.Add("DispName")
        If BillCount > 0 Then
            For i As Integer = 0 To BillCount - 1
                ' mDBName is overwritten on each pass, so it is left holding the last database
                ' scanned. Each row therefore records its own database.
                mDBName = CType(SvAcct(0), DataTable).Rows(i).Item(0)
                If bolConWithServer Then
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                Else
                    sCon = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                End If
                sSQL = "SELECT zth"
                sSQL = sSQL & ",zth+'|'+ZT_MC"
                sSQL = sSQL & ",ZT_MC"
                sSQL = sSQL & " FROM ztk"
                sSQL = sSQL & " order by 1"
                mFormInfo.MyP8Client.ConnectionString = sCon
                mFormInfo.MyP8Client.CommandText = sSQL
                dt = mFormInfo.MyP8Client.GetDataTable
                ' A database with no account rows adds nothing, and the scan moves on to the next
                ' one.
                If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
                Else

                    For iRow As Integer = 0 To dt.Rows.Count - 1
                        If clsComm.xFormat(dt.Rows(iRow).Item(0)) <> "" Then
                            Dim newRow As DataRow
                            newRow = vtb.NewRow()
                            newRow("ZtBh") = clsComm.xFormat(dt.Rows(iRow).Item(0))
                            newRow("ZtName") = clsComm.xFormat(dt.Rows(iRow).Item(2))
                            newRow("Database") = mDBName
                            newRow("ServerName") = Me.cobServer.Text
                            newRow("DBType") = Me.m_DataBaseType
                            newRow("DispName") = clsComm.xFormat(dt.Rows(iRow).Item(1))
                            vtb.Rows.Add(newRow)

                        End If
                    Next
                End If
            Next
        Else
            ModPub.MsgBox("无荆艺财务软件帐套信息!", MsgBoxStyle.Critical, "")
        End If
        Return vtb
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Sets the year range from the latest working year in ZTK, using m_sConn, so a node must be
    ''' selected first. If that year is Y, the range is Y-10 to Y+5. With no rows, it is the current
    ''' year minus 10 to the current year.
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim iStart, iEnd As Integer, sSQL As String = ""

        sSQL = "Select DISTINCT ZT_GZND "
        sSQL = sSQL & " from ZTK"
        sSQL = sSQL & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            iStart = Year(Date.Now) - 10
            iEnd = Year(Date.Now)
        Else
            iStart = dt.Rows(dt.Rows.Count - 1).Item(0) - 10
            iEnd = dt.Rows(dt.Rows.Count - 1).Item(0) + 5
        End If
        MyBase.OnLoadYear(iStart, iEnd)

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    Public Overloads Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        ' The periods offered are always 1 to 12, and BegPeriod and EndPeriod are reset to that
        ' range.
        MyBase.OnLoadPeriod(Nothing)
        Dim iCurIdx, i As Integer

        Dim arr As New ArrayList
        iCurIdx = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12
        For j As Integer = BegPeriod To EndPeriod
            arr.Add(j)
        Next
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overloads Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim vtb As DataTable = Nothing
        ' The load type picks the source: one database from the ini file, or a scan of the server.
        ' Any other type adds no nodes.
        If m_eLoadType = P8Form.frmP8Form.eLoadType.Acct Then
            vtb = OnLoadAcct()
        ElseIf m_eLoadType = P8Form.frmP8Form.eLoadType.AcctMore Then
            vtb = OnLoadAcctMore()
        End If
        If IsNothing(vtb) Then Exit Sub
        Dim i As Integer, newNode As TreeNode
        For i = 0 To vtb.Rows.Count - 1
            ' Node text is DispName (item 5), and the Tag keeps the whole row for selection and
            ' export.
            newNode = Me.TVItems.Nodes.Add(vtb.Rows(i).Item(5))
            newNode.Tag = vtb.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Selecting a node that holds a row switches the shared client to that set's database and
    ''' refreshes the year and period lists. Nodes with any other Tag are ignored.
    ''' </summary>
    Public Overloads Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim par As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = vAcct(2)
            m_AcctID = vAcct(0)
            Me.txtCustName.Text = e.Text
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else


        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth first. Each checked leaf whose Tag is a DataRow is exported at once
    ''' through iniTranPar. Any other node is searched for children, so checked parents with
    ''' children are never exported themselves.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim nodeCur As TreeNode

        For Each nodeCur In e.Nodes
            If nodeCur.Checked AndAlso nodeCur.Nodes.Count = 0 AndAlso ((nodeCur.Tag.GetType Is GetType(DataRow))) Then

                GetNode = True
                iniTranPar(nodeCur)

            Else
                GetNode(nodeCur)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account set for export. It sets the row, database, set number and company name,
    ''' points the shared client at that database, and then starts the base batch step.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct(2)
        m_AcctID = vAcct(0)
        ' For text 01|Main the company name is Main. Text without "|" is used whole after
        ' trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()

    End Function

    ''' <summary>
    ''' Stops if the base input check fails. Otherwise it creates the two-bar progress that every
    ''' export step advances and stops, exports each checked set, and then finishes the batch.
    ''' </summary>
    Public Overloads Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pMainStep As New clsProStep(Me)
        pAvi.xSetProgressStep(pMainStep.OnGetSetp, 0)

        Call GetNode(Me.TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Runs the export for the set currently on the client. Settings are refreshed first, and the
    ''' main definition file is written before any data file. If that write fails, the export ends
    ''' with False.
    ''' </summary>
    Public Overloads Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function
        pAvi.xAddStep()

        ' Steps run in this fixed order, each only when its file type is selected. A failing step
        ' ends the export before the ones after it.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function

        End If
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function


    ''' <summary>
    ''' Writes 12 monthly periods for CurYear. A stop request from the progress bar returns False
    ''' before the step is counted.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = "", BillCount, i As Integer

        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True

    End Function

    ''' <summary>
    ''' Passes an empty query, so the file content is left to the export class.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean


        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean

        Dim sSQL As String = ""

        OnTranProject = False
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Reads accounts from the year table, for example KMK plus the year padded to four digits.
    ''' Column 3 is 1 for codes starting with 1 or 4 and -1 for all others. A parent of '0' becomes
    ''' empty, and a detail flag of 'T' becomes 1.
    ''' </summary>
    Private Function OnTranAccount() As Boolean

        Dim sSQL As String = ""
        OnTranAccount = False
        sSQL = "SELECT distinct KMDM"
        sSQL = sSQL & ",KM_MC"
        sSQL = sSQL & ",left(KMDM,1)"
        sSQL = sSQL & ",case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",case when parentdm='0' then '' else parentdm end "
        sSQL = sSQL & ",km_jc "
        sSQL = sSQL & ",case when km_mxbz ='T' then 1 else 0 end"
        sSQL = sSQL & " FROM KMK" & Format(CurYear, "0000")
        ' Quotes inside the set number are doubled so the literal stays intact. Code '0' rows are
        ' left out.
        sSQL = sSQL & " Where zth= '" & Replace(m_AcctID, "'", "''") & "' and KMDM<>'0'"

        sSQL = sSQL & " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        OnTranGLBal = False
        ' When the base reports per-period balances, one query runs per period from BegPeriod to
        ' EndPeriod. Otherwise a single opening balance is written for BegPeriod.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                sSQL = "SELECT distinct KMDM,"
                sSQL = sSQL & i
                ' The opening balance of period 1 is the year-start column ZZ_NCYE. For period i
                ' it is the prior closing column, so period 3 reads ZZ_YE02. It is multiplied by
                ' the same 1 or -1 sign used for accounts.
                If i = 1 Then
                    sSQL = sSQL & ",ZZ_NCYE*(case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end)"
                Else
                    sSQL = sSQL & ",ZZ_YE" & Format(i - 1, "00") & " *(case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end)"
                End If
                sSQL = sSQL & ",0"
                ' Debit and credit amounts come from the columns with the period's two-digit
                ' suffix, for example ZZ_JJE03 and ZZ_DJE03.
                sSQL = sSQL & ",ZZ_JJE" & Format((i), "00")
                sSQL = sSQL & ",ZZ_DJE" & Format((i), "00")
                sSQL = sSQL & ",0,0 "
                sSQL = sSQL & " FROM zz" & Format(CurYear, "0000")
                sSQL = sSQL & " Where zth= '" & Replace(m_AcctID, "'", "''") & "' and KMDM<>'0'"
                sSQL = sSQL & " ORDER BY 1"
                ' The append-style argument is False for the first period and True for every
                ' period after it, so all periods go to one balance file. The step is counted
                ' once, after the loop.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, (i > BegPeriod), 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSQL = "SELECT distinct KMDM"
            If BegPeriod = 1 Then
                sSQL = sSQL & ",ZZ_NCYE*(case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end)"
            Else
                sSQL = sSQL & ",ZZ_YE" & Format(BegPeriod - 1, "00") & " *(case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end)"
            End If
            sSQL = sSQL & ",0"
            sSQL = sSQL & " FROM zz" & Format(CurYear, "0000")
            sSQL = sSQL & " Where zth= '" & Replace(m_AcctID, "'", "''") & "' and KMDM<>'0'"
            sSQL = sSQL & " ORDER BY 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        OnTranGLBal = True

    End Function
    ''' <summary>
    ''' Joins voucher headers to detail lines by set and voucher number in the year tables. It keeps
    ''' lines whose date falls in CurYear with a month in the period range. NULL and 0 columns fill
    ''' places in the export row that have no source here.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sSQL As String = ""
        OnTranGLVoucher = False
        sSQL = "SELECT NULL"
        sSQL = sSQL & ",d.px_rq  "
        sSQL = sSQL & ",MONTH(d.px_rq)"
        sSQL = sSQL & ",NULL"
        sSQL = sSQL & ",m.PZH"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",d.KMDM"
        sSQL = sSQL & ",d.px_zy"
        sSQL = sSQL & ",d.px_jje"
        sSQL = sSQL & ",d.px_dje"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",0"
        sSQL = sSQL & ",m.pz_zdr"
        sSQL = sSQL & ",d.pxxh"
        sSQL = sSQL & " FROM pzk" & Format(CurYear, "0000") & " m"
        sSQL = sSQL & " INNER JOIN pxk" & Format(CurYear, "0000") & " d ON m.zth = d.zth and m.pzh = d.pzh"
        sSQL = sSQL & " Where m.zth= '" & Replace(m_AcctID, "'", "''") & "'"
        sSQL = sSQL & " and MONTH(d.px_rq) Between " & BegPeriod & " and " & EndPeriod
        sSQL = sSQL & " and Year(d.px_rq)= '" & CurYear & "'"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    ''' <summary>
    ''' Checks whether a file type is selected in the shared list by its numeric value. OnMyTranProc
    ''' skips each step that returns False.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Wraps a field so SQL returns the default, "0" unless given, when the field is null, using
    ''' the current database type.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

End Class
