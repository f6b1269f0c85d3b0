' Drives a data-export form that reads accounting data from SQL Server or Oracle databases and
' writes it out through mExportClass. OnLoadTree lists each database found by the KJDW lookup,
' with its KJDW companies as child nodes. Selecting a node points the shared connection at that
' database and loads its years and periods. OnTranProc runs one batch for each checked company
' node, and OnMyTranProc then writes the main file followed by the selected period, project,
' account, balance and voucher files in a fixed order. Every query shares mFormInfo.MyP8Client,
' whose ConnectionString and CommandText are overwritten by each step, including the table-name
' lookups done in fn_TBName.
Imports System.Data
Imports CommLib

Public Class frmJSWSQL

    ''' <summary>
    ''' Holds the shared client, the chosen database type and the selected year. Every query in this
    ''' form goes through its MyP8Client.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""


    ''' <summary>
    ''' The AcctData row of the company being loaded or exported. Column 0 is the company id and
    ''' column 2 is the database name.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These start from the globals when the form is created and are read from them again at the
    ''' start of each OnMyTranProc run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Chooses the SQL dialect and the way fn_TBName qualifies table names. It stays SQL Server
    ''' until OnLoadTree copies mFormInfo.eDataBaseType into it.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and passed to the account, balance and voucher exports that
    ''' run after it.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' The database that every connection string targets. OnLoadTree sets it while it loops, and
    ''' node selection and iniTranPar reset it from the row's Database column.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' The most recently built connection string. Node selection, iniTranPar and every SQL Server
    ''' call to fn_TBName rebuild it.
    ''' </summary>
    Private m_sConn As String

    Private SvAcct As ArrayList = New ArrayList
    ''' <summary>
    ''' The company id, taken from column 0 of the AcctData row. Every query quotes it after
    ''' doubling its apostrophes.
    ''' </summary>
    Private m_PK_Corp As String
    ''' <summary>
    ''' Set only by OnTranAccount. It decides the company filters and joins in OnTranGLBal and
    ''' OnTranGLVoucher.
    ''' </summary>
    Private bVer3 As Boolean


    ''' <summary>
    ''' The base start runs twice: first with Nothing, then with the configured form info. The only
    ''' allowed types are SQL Server and Oracle, with SQL Server preselected and the financial
    ''' export as the only export choice.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CLSCOMM.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Oracle}

        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Always returns an empty list.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim ArrRetAcct As New ArrayList
        Return ArrRetAcct
    End Function

    ''' <summary>
    ''' Does nothing and returns the default False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        Exit Function
L0:


    End Function


    ''' <summary>
    ''' Returns the first table that DBExpand.xSQL_FindDB gives for the "KJDW" lookup. OnLoadTree
    ''' treats column 0 of each row as a database name. On an empty server box, an empty lookup or
    ''' an error it returns the empty table created here.
    ''' </summary>
    Private Function OnLoadDB() As DataTable


        On Error GoTo L0
        Dim SQL As String = ""
        Dim sConn As String = ""
        Dim DT As New DataTable
        Dim DT1 As New DataTable
        Dim arrRet As ArrayList
        Dim iCount As Integer
        OnLoadDB = DT

        ' When no server is chosen, this exits before any connection is attempted.
        If cobServer.Text = "" Then Exit Function


        arrRet = New ArrayList

        ' In server mode the connection uses the server combo with a blank instance and port.
        ' Otherwise it uses the IP, instance and port boxes. Every connection builder in this form
        ' repeats this pattern.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else


            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The lookup receives m_DataBaseType, not mFormInfo.eDataBaseType. OnLoadTree copies one
        ' into the other before it calls this method.
        arrRet = DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "KJDW")


        If arrRet.Count = 0 Then
            ModPub.MsgBox("帐套数据库不存在!", MsgBoxStyle.Critical)
            Exit Function
        End If
        DT = arrRet(0)

        OnLoadDB = DT
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Reads the KJDW companies of the database named by mDBName into a six-column AcctData table.
    ''' If there are no companies it shows a message and returns the empty table; if an error occurs
    ''' it returns an empty table.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim SQL As String
        Dim sConn As String
        Dim DT As New DataTable

        OnLoadAcct = DT

        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else


            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If


        SQL = "select rtrim(KJDW_KJDWID)"
        SQL += ",rtrim(KJDW_QC)"
        ' On SQL Server, fn_TBName runs its own owner query on the shared client. It therefore has
        ' to finish before CommandText is set, which is why every query here is built in full
        ' before it is assigned.
        SQL += " from " & fn_TBName("KJDW")

        SQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = SQL

        DT = mFormInfo.MyP8Client.GetDataTable()


        Dim DT1 As New DataTable
        Dim i As Integer
        Dim dr As DataRow
        ' The column order is fixed because readers use positions: Item(0) is the id, Item(2) the
        ' database and Item(5) the display text.
        DT1.TableName = "AcctData"
        DT1.Columns.Add("ZtBh")
        DT1.Columns.Add("ZtName")
        DT1.Columns.Add("Database")
        DT1.Columns.Add("ServerName")
        DT1.Columns.Add("DBType")
        DT1.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        DT1.Columns.Add("DispName")

        If IsNothing(DT) OrElse DT.Rows.Count = 0 Then
            ModPub.MsgBox("金思维财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If
        Dim sCOrpid As String

        ' Rows with a blank id are skipped. DispName joins id and name with a bar, so id 001 with
        ' name ABC gives "001|ABC", which iniTranPar splits on the bar.
        For i = 0 To DT.Rows.Count - 1
            sCOrpid = clsComm.xFormat(DT.Rows(i).Item(0))
            If clsComm.xFormat(DT.Rows(i).Item(0)) <> "" Then
                dr = DT1.NewRow
                dr.Item("ZtBh") = clsComm.xFormat(DT.Rows(i).Item(0))
                dr.Item("ZtName") = clsComm.xFormat(DT.Rows(i).Item(1))
                dr.Item("Database") = mDBName
                dr.Item("ServerName") = cobServer.Text
                dr.Item("DBType") = m_DataBaseType
                dr.Item("DispName") = clsComm.xFormat(DT.Rows(i).Item(0)) & "|" & clsComm.xFormat(DT.Rows(i).Item(1))
                DT1.Rows.Add(dr)
            End If
        Next
        Return DT1
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Function


    ''' <summary>
    ''' Finds the first and last voucher year of the selected company, counting only months above 0,
    ''' and passes that range to the base class. The base is first called with 0, 0, and those zeros
    ''' remain the range when there are no vouchers.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim YB As Integer
        Dim YE As Integer

        On Error GoTo L0

        Dim sSQL As String = ""

        sSQL = "Select distinct ZZPZ_YEAR"

        sSQL += " from " & fn_TBName("ZZPZ")

        ' Doubling apostrophes keeps an id such as O'K inside one literal: 'O''K'.
        sSQL += " where ZZPZ_KJDWID='" & Replace(m_PK_Corp, "'", "''") & "' and ZZPZ_MONTH>0"
        sSQL += " order by ZZPZ_YEAR "

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim DTYear As DataTable = mFormInfo.MyP8Client.GetDataTable()

        ' The rows are sorted, so rows 2018, 2019 and 2021 give the range 2018 to 2021.
        If Not (IsNothing(DTYear) OrElse DTYear.Rows.Count = 0) Then
            YB = DTYear.Rows(0).Item(0)
            YE = DTYear.Rows(DTYear.Rows.Count - 1).Item(0)
        End If


        MyBase.OnLoadYear(YB, YE)

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Loads the KJQJ months for mFormInfo.iBegYear into the base period list. A year of 0 leaves
    ''' only the earlier base call with Nothing.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim DTPeriod As Object
        Dim arr As ArrayList = New ArrayList
        Dim iYear As Integer = mFormInfo.iBegYear
        If iYear = 0 Then Exit Function
        Dim SQL As String = "Select KJQJ_MONTH"
        SQL += " from " & fn_TBName("KJQJ")
        SQL += " where KJQJ_YEAR=" & iYear
        SQL += " order by KJQJ_MONTH  "
        mFormInfo.MyP8Client.CommandText = SQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        DTPeriod = mFormInfo.MyP8Client.GetDataTable()


        ' When no months are found, a message is shown and the base class still receives the empty
        ' list.
        If IsNothing(DTPeriod) OrElse DTPeriod.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
        Else
            Dim i As Integer
            For i = 0 To DTPeriod.Rows.Count - 1
                arr.Add(DTPeriod.Rows(i).Item(0))
            Next

        End If
        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one root node per database and one child per company. Each child is
    ''' tagged with its AcctData row. At the end the first account is selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()

        Dim DTDB As DataTable = OnLoadDB()
        Dim DTAcct As DataTable
        Dim rootNode As TreeNode
        Dim rootDB As TreeNode
        Dim node As TreeNode
        Dim i, ii As Integer
        For i = 0 To DTDB.Rows.Count - 1
            rootDB = Me.TVItems.Nodes.Add(DTDB.Rows(i).Item(0))
            rootDB.Tag = DTDB.Rows(i).Item(0)
            ' mDBName must be set before OnLoadAcct, because that method and fn_TBName both
            ' connect to it.
            mDBName = DTDB.Rows(i).Item(0)

            DTAcct = OnLoadAcct()


            If IsNothing(DTAcct) OrElse DTAcct.Rows.Count = 0 Then Continue For


            DTAcct.TableName = "AcctData"
            For ii = 0 To DTAcct.Rows.Count - 1
                ' Column 5 is DispName. The row in the Tag is what OnLoadTreeItem and GetNode use
                ' to tell company nodes from database nodes.
                node = rootDB.Nodes.Add(DTAcct.Rows(ii).Item(5))
                node.Tag = DTAcct.Rows(ii)

            Next
            rootDB.Expand()
        Next

        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub




    ''' <summary>
    ''' Only nodes tagged with a DataRow (company nodes) do anything. They switch the connection to
    ''' that row's database and company, then reload years and periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            m_PK_Corp = vAcct.Item(0)
            mDBName = vAcct.Item(2)
            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else


                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn


            ' Both loaders query through m_sConn, so they run only after it is rebuilt above.
            ' OnLoadPeriod reads mFormInfo.iBegYear as it stands after OnLoadYear.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
        End If

    End Sub

    ''' <summary>
    ''' Walks the tree recursively. Every checked leaf tagged with a DataRow starts one export batch
    ''' through iniTranPar, in tree order. Any other node is searched for checked children.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim r As TreeNode

        Dim sDwID As String
        For Each r In e.Nodes
            If r.Checked AndAlso r.Nodes.Count = 0 AndAlso r.Tag.GetType Is GetType(DataRow) Then
                GetNode = True

                iniTranPar(r)


            Else
                GetNode(r)

            End If

        Next

    End Function

    ''' <summary>
    ''' Makes the given company node current, sets sCompanyName and the connection, then runs
    ''' OnTranBatch for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        m_PK_Corp = vAcct.Item(0)
        mDBName = vAcct.Item(2)
        ' The text after the bar is the name, so "001|ABC" gives ABC. Text without a bar is used
        ' whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Checks the input, then creates the progress bar and its step count. It starts a batch for
    ''' each checked company and then calls OnTranBatchOK once.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean


        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi

        Dim ProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(ProStep.OnGetSetp)

        GetNode(TVItems)
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Period settings are re-read from the globals on every run. The file count is EndPeriod -
    ''' BegPeriod + 1, e.g. 3..5 gives 3. Returns False when the main file or a sub-export fails.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bFailTran As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath


        iExportInfo = mArrExportInfo
        bFailTran = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The main file receives the period count together with the year and period range. If it
        ' fails, the run stops and returns False before any data file is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                                        mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If

        '-----若选择数据提取
        pAvi.xAddStep()

        ' The order matters. OnTranAccount sets bVer3 for the balance and voucher queries. If the
        ' account file is not selected, they use whatever bVer3 holds from an earlier run, which
        ' is False at the start.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If


        mExportClass.OnExportOK()
        Return True

    End Function

    ''' <summary>
    ''' Exports the month number, start and end of each KJQJ period for CurYear, ordered by month.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False


        sSQL = "Select KJQJ_MONTH"
        sSQL += ",KJQJ_START"
        sSQL += ",KJQJ_END"

        sSQL += " from " & fn_TBName("KJQJ")

        sSQL += " where KJQJ_YEAR=" & CurYear
        sSQL += " order by KJQJ_MONTH  "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sSQL, pAvi) Then

            Exit Function

        End If
        ' A stop from the progress bar returns False. The step is added only after a finished
        ' export.
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True


        Return bOK
    End Function

    ''' <summary>
    ''' Clears iMaxProjectCount, then uses the same export, stop and step pattern with an empty
    ''' query text.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False
        iMaxProjectCount = 0

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi) Then

            Exit Function

        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True


        Return bOK

    End Function

    ''' <summary>
    ''' Uses the same export, stop and step pattern with the project file type and an empty query
    ''' text.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi) Then

            Exit Function

        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True


        Return bOK

    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False
        ' The version flag is true when a table named XMLB exists in the current database.
        bVer3 = fn_ExistTable("XMLB")

        ' The columns are: trimmed code, name, first character of the code, a direction of 1 for J
        ' and -1 for anything else, and a constant 0, followed by the three derived columns.
        sSQL = "SELECT distinct rtrim(b.KJKM_KMID)"
        sSQL += ",rtrim(b.KJKM_MC)"
        sSQL += ",substr(b.KJKM_KMID,1,1)"
        sSQL += ",case when b.KJKM_JD='J' then 1 else -1 end "

        sSQL += ",0"
        ' Each account gets three derived columns from other account rows of the same company
        ' and year. The
        ' first is the parent: the longest shorter code that is a prefix of this one. The second
        ' is the level: the number of such prefixes plus one, which both CASE branches produce.
        ' The third is a leaf flag: 1 when no longer code starts with this one. Example: with 1002
        ' and 100201 present, 100201 gets parent 1002, level 2, leaf 1, and 1002 gets level 1,
        ' leaf 0.
        sSQL += ",(SELECT max(KJKM_KMID) as pcode FROM " & fn_TBName("KJKM") & " where  b.KJKM_KMID like KJKM_KMID||'%' and b.KJKM_KMID>KJKM_KMID and KJKM_YEAR=b.KJKM_YEAR and KJKM_KJDWID=b.KJKM_KJDWID)"
        sSQL += ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  as jc  FROM " & fn_TBName("KJKM") & " where  b.KJKM_KMID like KJKM_KMID||'%' and b.KJKM_KMID>KJKM_KMID and KJKM_YEAR=b.KJKM_YEAR and KJKM_KJDWID=b.KJKM_KJDWID)"
        sSQL += ",(SELECT case when count(*)=0 then 1 else 0 end FROM " & fn_TBName("KJKM") & " where KJKM_KMID like b.KJKM_KMID||'%' and KJKM_KMID>b.KJKM_KMID and KJKM_YEAR=b.KJKM_YEAR and KJKM_KJDWID=b.KJKM_KJDWID)"

        sSQL += " FROM " & fn_TBName("KJKM", "b")
        ' With the flag set, accounts are filtered by company and year. Without it, only CurYear
        ' filters them.
        If bVer3 Then
            sSQL += " Where b.KJKM_KJDWID='" & Replace(m_PK_Corp, "'", "''") & "' and b.KJKM_YEAR=" & CurYear
        Else
            sSQL += " Where b.KJKM_YEAR=" & CurYear
        End If
        sSQL += " Order By 1"


        ' The query is written in Oracle syntax. For SQL Server, substr(...) becomes
        ' substring(...) and KJKM_KMID||'%' becomes KJKM_KMID+'%'.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = sSQL.Replace("substr", "substring").Replace("||", "+")
        End If


        ' Although this step is chosen by the iExportAccount selection, the file is written as the
        ' iExportAccount2 type.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then

            Exit Function

        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True


        Return bOK

    End Function

    ''' <summary>
    ''' Writes the general-ledger balances. Which of the two forms is used depends on OnIsZZGLBal.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False


        If OnIsZZGLBal(mFormInfo) Then
            ' Builds and exports one query for each period. Each row gives the account, the
            ' period, the signed KMHZ amount of that month, the voucher debit and credit sums of
            ' that month, and zeros in the other columns.
            For i As Integer = BegPeriod To EndPeriod
                sSQL = " select v.kmhz_kmid "
                sSQL += "," & i & " AS QJ "
                sSQL += ",sum (v.qcje),0,sum(v.jffs),sum(v.dffs),0,0 from "
                ' The sign comes from the account direction. An account with no KJKM match has a
                ' null direction, fails the 'J' test and so counts as -1.
                sSQL += " (select a.kmhz_kmid,(case when b.kjkm_jd='J' then 1 else -1 end)*(kmhz_Jfje-kmhz_DFJE) as qcje,0 as jffs,0 dffs "

                sSQL += " from " & fn_TBName("kmhz", "") & " a left join " & fn_TBName("kjkm", "") & "  b  "

                sSQL += " on a.kmhz_kmid=b.kjkm_kmid  "
                sSQL += " and a.kmhz_year=b.kjkm_year "
                sSQL += " and a.kmhz_kjdwid=b.kjkm_kjdwid"


                sSQL += " where a.kmhz_month=" & i & " and a.kmhz_kjdwid='" & Replace(m_PK_Corp, "'", "''") & "' and a.kmhz_year=" & CurYear

                sSQL += " union all "

                ' The second part of the union adds that month's voucher detail sums per account,
                ' with 0 in the amount position. The outer GROUP BY then merges both parts for
                ' each account.
                sSQL += " select b.ZZMX_kmid,0,sum (b.zzmx_jfje),sum (b.zzmx_dfje) "
                sSQL += " from " & fn_TBName("zzpz") & " a "

                sSQL += " inner join  " & fn_TBName("zzmx") & "  b on a.ZZPZ_KJDWID=b.ZZMX_KJDWID "

                sSQL += " and a.ZZPZ_Year=b.zzmx_year "
                sSQL += " and a.ZZPZ_month=b.zzmx_month "
                sSQL += " and a.ZZPZ_zpzh=b.zzmx_zpzh "

                sSQL += " where a.ZZPZ_month=" & i & " and a.ZZPZ_Year=" & CurYear & " and a.ZZPZ_KJDWID='" & Replace(m_PK_Corp, "'", "''") & "'"
                sSQL += " group by b.ZZMX_kmid "
                sSQL += " ) v group by v.kmhz_kmid "
                sSQL += " order by 1,2"


                ' The last argument is False only for the first period, so periods 3 to 5 pass
                ' False, True, True.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod) Then

                    Exit Function

                End If
                If pAvi.xStoped Then Exit Function


            Next
            ' One step is added for the whole loop, not one for each period.
            pAvi.xAddStep()

        Else
            ' Each account p receives the signed KMHZ totals of every account whose code starts
            ' with p's code, using p's direction, for the months before BegPeriod. With BegPeriod
            ' 3, months 1 and 2 count. An amount on 100201 is added to both 1002 and 100201.
            If bVer3 Then
                sSQL = "select rtrim(p.kjkm_kmid)"
                sSQL += ",sum((case when p.kjkm_jd='J' then 1 else -1 end)*(b.kmhz_jfje-b.kmhz_dfje))"
                sSQL += " ,0"
                sSQL += " from ( " & fn_TBName("kmhz") & " b inner join " & fn_TBName("kjkm") & ""
                sSQL += " a on b.kmhz_kjdwid=a.kjkm_kjdwid and b.kmhz_year=a.kjkm_year and b.kmhz_kmid=a.kjkm_kmid )," & fn_TBName("kjkm") & "  p"
                ' The prefix pattern uses || on Oracle and + on any other type.
                sSQL += " where p.kjkm_year=a.kjkm_year and p.kjkm_kjdwid=a.kjkm_kjdwid and p.kjkm_year=" & CurYear & " and (rtrim(a.kjkm_kmid) like rtrim(p.kjkm_kmid) " & IIf(m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle, "||", "+") & "'%') and b.kmhz_kjdwid='" & Replace(m_PK_Corp, "'", "''") & "'"
                sSQL += " and b.kmhz_year=" & CurYear & " and b.kmhz_month<" & BegPeriod
                sSQL += " group by rtrim(p.kjkm_kmid)"
            Else

                ' Gives one total per KMHZ account over the months before BegPeriod. The direction
                ' comes from KJKM joined on year and code only.
                sSQL = "Select rtrim(b.KMHZ_KMID)"
                sSQL += ",sum((b.KMHZ_JFJE-b.KMHZ_DFJE)*(case when k.KJKM_JD='J' then 1 else -1 end ))"
                sSQL += ",0"
                sSQL += " from " & fn_TBName("KMHZ") & " b left join " & fn_TBName("KJKM") & " k on b.KMHZ_YEAR=k.KJKM_YEAR and b.KMHZ_KMID=k.KJKM_KMID "

                sSQL += " where b.KMHZ_KJDWID='" & Replace(m_PK_Corp, "'", "''") & "' and b.KMHZ_YEAR=" & CurYear & " and b.KMHZ_MONTH<" & BegPeriod

                ' On SQL Server, a KMHZ row with no KJKM match has a null company id, so this
                ' comparison is not true and the row is dropped.
                sSQL += " and k.kjkm_kjdwid<>''"

                sSQL += " group by rtrim(b.KMHZ_KMID) "
            End If
            sSQL += " order by 1"


            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then

                Exit Function

            End If
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()

        End If
        bOK = True

        Return bOK

    End Function

    ''' <summary>
    ''' Exports the voucher lines of the company for CurYear from BegPeriod to EndPeriod. Each row
    ''' has the posting date, month, voucher type, numbers, account, summary, debit and credit, plus
    ''' the value from ZZPZ_LRY.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        Dim bOK As Boolean = False

        sSQL = "SELECT NULL"
        sSQL += ",m.zzpz_jzrq"
        sSQL += ",m.zzpz_month"

        ' With the flag set, the voucher type is shown by its PZLB name. Without it, the raw PZLB
        ' code is shown.
        If bVer3 Then
            sSQL += ",l.pzlb_mc"
        Else
            sSQL += ",l.pzlb_pzlb"
        End If
        sSQL += ",m.zzpz_fpzh"
        sSQL += ",m.zzpz_fdjs"
        sSQL += ",s.zzmx_kmid"

        sSQL += ",s.zzmx_ZY "
        sSQL += ",s.zzmx_jfje"
        sSQL += ",s.zzmx_dfje"
        sSQL += ",0"
        sSQL += ",0 "
        sSQL += ",m.ZZPZ_LRY"

        If bVer3 Then

            sSQL += " from (" & fn_TBName("zzpz") & " m inner join " & fn_TBName("zzmx") & " s on m.ZZPZ_KJDWID=s.ZZMX_KJDWID "


            sSQL += " and m.ZZPZ_Year=s.zzmx_year and m.ZZPZ_month=s.zzmx_month and m.ZZPZ_zpzh=s.zzmx_zpzh ) left join " & (fn_TBName("kjkm"))

            sSQL += " k on s.zzmx_kjdwid=k.kjkm_kjdwid and s.ZZmx_Year=k.kjkm_year and s.ZZmx_kmid=k.kjkm_kmid left join " & (fn_TBName("pzlb"))

            sSQL += " l on m.zzpz_kjdwid=l.pzlb_kjdwid and m.ZZpz_pzlb=l.pzlb_pzlb "
            sSQL += " where m.zzpz_KJDWID='" & Replace(m_PK_Corp, "'", "''") & "' and m.zzpz_YEAR=" & CurYear

            ' Vouchers whose trimmed ZZPZ_JZY or ZZPZ_SHY equals the literal '作废' are left out.
            ' Months are compared with two-digit text, so periods 3 to 5 give between '03' and
            ' '05'.
            sSQL += " and rtrim(m.ZZPZ_JZY)<>'作废' and rtrim(m.ZZPZ_SHY)<>'作废' and (m.zzpz_month between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "') "
        Else

            sSQL += " from (" & fn_TBName("zzpz") & " m inner join " & fn_TBName("zzmx") & " s on m.ZZPZ_KJDWID=s.ZZMX_KJDWID "

            sSQL += " and m.ZZPZ_Year=s.zzmx_year and m.ZZPZ_month=s.zzmx_month and m.ZZPZ_zpzh=s.zzmx_zpzh ) left join " & (fn_TBName("kjkm"))

            ' Without the flag, the KJKM and PZLB joins do not match on company.
            sSQL += " k on s.ZZmx_Year=k.kjkm_year and s.ZZmx_kmid=k.kjkm_kmid  left join " & (fn_TBName("pzlb"))

            sSQL += " l on m.ZZpz_pzlb=l.pzlb_pzlb "

            sSQL += " where m.zzpz_KJDWID='" & Replace(m_PK_Corp, "'", "''") & "' and m.zzpz_YEAR=" & CurYear


            sSQL += " and rtrim(m.ZZPZ_JZY)<>'作废' and rtrim(m.ZZPZ_SHY)<>'作废' and (m.zzpz_month between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "') "
        End If


        ' Lines are grouped by month, voucher type and voucher number, and kept in ZZMX_FLXH order
        ' within each voucher.
        sSQL += " order by m.zzpz_month,m.zzpz_pzlb,m.zzpz_fpzh,s.zzmx_flxh"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, , iMaxProjectCount) Then

            Exit Function

        End If
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        bOK = True


        Return bOK
    End Function

    ''' <summary>
    ''' True when the list of selected export file types contains this type.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the table name qualified for the current database type, with the alias appended
    ''' after a space when one is given. On SQL Server the name is prefixed with the owning user of
    ''' the user table found in sysobjects, so "KJKM", "b" gives "owner.KJKM b". The other types use
    ''' the bare name.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sSQL As String = ""
        Dim oViewName, sViewName As Object
        sTableName = Trim(sTableName)
        fn_TBName = ""

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = "SELECT u.name"

            sSQL += " FROM sysobjects t INNER JOIN sysusers u ON t.uid = u.uid"

            sSQL += " WHERE (t.name = '" & sTableName & "') AND (t.xtype = 'U')"

            ' On SQL Server this lookup rebuilds m_sConn for mDBName and overwrites the shared
            ' client's ConnectionString and CommandText.
            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else


                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn

            mFormInfo.MyP8Client.CommandText = sSQL
            oViewName = DBExpand.xSQL_GetValue(mFormInfo.MyP8Client)

            ' An empty owner result falls back to the dbo schema.
            If oViewName <> "" Then
                fn_TBName = Trim(clsComm.xFormat(oViewName)) & "." & sTableName
            Else
                fn_TBName = "dbo." & sTableName
            End If

        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TBName = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            fn_TBName = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLLite Then
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName

        End If

    End Function
    ''' <summary>
    ''' Reports whether a table with the exact given name exists. On Oracle it queries all_tables;
    ''' on SQL Server it queries sysobjects for system or user tables, using m_sConn.
    ''' </summary>
    Private Function fn_ExistTable(ByVal sTbl As String) As Boolean
        On Error GoTo L0
        Dim sSQL As String = ""

        fn_ExistTable = False
        sSQL = "select * from all_tables where TABLE_NAME='" & sTbl & "'"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = "select * from sysobjects where NAME='" & sTbl & "' and type in('S','U')"
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim RsTable As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(RsTable) OrElse RsTable.Rows.Count = 0 Then
            fn_ExistTable = False
            Exit Function
        End If

        Return True
' An error jumps here with the result still False, so a failed check reads as "table absent".
L0:

    End Function
End Class
