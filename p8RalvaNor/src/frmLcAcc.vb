' Reads a desktop accounting program's Access databases and feeds them to the export pipeline of a
' p8Form host form. OnP8Search finds the installed program through the registry. OnAutoSearch and
' OnLoadTree turn an ini file or a chosen .mdb file into tree nodes whose Tag is an account
' DataRow. Selecting a node builds m_sConn and fills the year and period lists from that database.
' OnTranProc walks the checked nodes and rebuilds m_sConn for each one, while OnMyTranProc writes
' a define file and then runs the period, project, account, balance and voucher exports in a fixed
' order, all through mFormInfo.MyP8Client and sharing progress through pAvi.
Imports System.IO
Imports CommLib
Imports SysProg
Public Class frmLcAcc
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Shared with the host: holds the collect settings, the account file path, the credentials,
    ''' the chosen begin year and the MyP8Client that every query in this form runs through.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Dim m_sFile As String = ""
    ''' <summary>
    ''' Account row of the node last selected or exported; column 2 holds the database path.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress reporter created in OnTranProc; each export step checks xStoped after its work and
    ''' then adds one step.
    ''' </summary>
    Dim pAvi As clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' Year and period bounds start from the global values and are reloaded from them at the start
    ''' of OnMyTranProc; OnLoadPeriod also overwrites CurYear with the chosen begin year.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Project count passed to the later export steps; OnTranProjectType resets it to 0 and nothing
    ''' here raises it.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string to the selected account's database, built in OnLoadTreeItem and iniTranPar
    ''' and read by every query that follows.
    ''' </summary>
    Dim m_sConn As String
    Dim sKJN As String = ""
    Dim sQYKJY As String = ""
    ''' <summary>
    ''' Base setup is called twice: first with Nothing, then with mFormInfo once it describes the
    ''' local-file source, the Access type, the ini account file and the .mdb data file pattern with
    ''' their captions.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        '
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "Lccw.ini"
        mFormInfo.AcctFileCaption = "帐套文件 (Lccw.ini)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "Lccw*.mdb"
        mFormInfo.DataFileCaption = "数据文件 (Lccw*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Dim MenuItem As New Hashtable
        OnP8Search = New ArrayList
        Dim mPath As String = ""
        Dim mPara As String = ""
        Dim mName As String = ""

        ' App Paths keys hold the program's full path in their default value; the trial-version
        ' key is read only when the main key gives nothing.
        mPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                                "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\Lccw.EXE", _
                                                "", _
                                                ""))
        If mPath = "" Then
            mPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, _
                                                    "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\Lccw试用版.EXE", _
                                                    "", _
                                                    ""))
        End If
        mName = "立成通用帐务系统"

        ' mName is a constant, so an item is added only when a path was found; the list holds zero
        ' or one entry, whose sPara is the program path.
        If Not mPath = "" And Not mName = "" Then
            MenuItem.Add("sName", mName)
            MenuItem.Add("sPara", mPath)
            OnP8Search.Add(MenuItem)
        End If
        Return OnP8Search
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        OnAutoSearch = False
        If StartPara <> vbNullString Then
            ' The ini file is looked for in a lccwdata folder under the parent path of StartPara.
            Dim FilePath As String = clsFile.GetParentPath(StartPara) & "\lccwdata\" & "Lccw.ini"
            If System.IO.File.Exists(FilePath) Then
                mFormInfo.mAcctFile = FilePath
                cobServer.Text = mFormInfo.mAcctFile
                OnAutoSearch = True
            End If
        End If
' Any error jumps here, and the function returns False.
L0:
    End Function
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        '查找生产软件的帐套调整表，返回所有的调整帐套
        Dim vAcctList As New DataTable
        Dim mPrograSN As String = ""

        ' The return value is bound to this empty, column-less table, so every early exit below,
        ' including an empty query result or an error, hands back a table with no rows.
        OnLoadAcctFile = vAcctList
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If
        Dim st As StreamReader = New StreamReader(sFile, System.Text.Encoding.Default)
        Dim tempStr As String
        ' Each line overwrites mPrograSN, so only the trimmed last line counts; if it is blank, no
        ' database is opened and the empty table is returned.
        While st.Peek > -1
            tempStr = st.ReadLine
            mPrograSN = Trim(tempStr)
        End While
        st.Close()

        If mPrograSN <> "" Then
            ' Example: a last line of 001 gives Lccw001.mdb in the ini file's parent folder.
            sFile = clsFile.GetParentPath(sFile) & "\" & "Lccw" & mPrograSN & ".mdb"

            Dim sConn As String = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            '配置帐套信息
            Dim sTemp As String
            ' The number and path are embedded as string literals with single quotes doubled, so
            ' each row comes back as number, unit name and database path.
            sTemp = "select '" & Replace(mPrograSN, "'", "''") & "'"
            sTemp = sTemp & " ,系统设置内容 "
            sTemp = sTemp & " ,'" & Replace(sFile, "'", "''") & "' "
            sTemp = sTemp & " from 10系统设置"
            sTemp = sTemp & " where 系统设置名称='单位名称'"
            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sTemp
            vAcctList = mFormInfo.MyP8Client.GetDataTable
            Dim resultTable As New DataTable
            resultTable.TableName = "AcctData"
            resultTable.Columns.Add("ZtBh")
            resultTable.Columns.Add("ZtName")
            resultTable.Columns.Add("Database")
            resultTable.Columns.Add("ServerName")
            resultTable.Columns.Add("DBType")
            resultTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            resultTable.Columns.Add("DispName")
            If IsNothing(vAcctList) OrElse vAcctList.Rows.Count = 0 Then
                ModPub.MsgBox("财务软件帐套信息丢失!", MsgBoxStyle.Information, "")
                Exit Function
            End If
            Dim addrow As DataRow
            For loopi = 0 To vAcctList.Rows.Count - 1
                If clsComm.xFormat(vAcctList.Rows(loopi).Item(0)) <> "" Then
                    addrow = resultTable.NewRow
                    addrow.Item("ZtBh") = clsComm.xFormat(vAcctList.Rows(loopi).Item(0))
                    addrow.Item("ZtName") = clsComm.xFormat(vAcctList.Rows(loopi).Item(1))
                    addrow.Item("Database") = clsComm.xFormat(vAcctList.Rows(loopi).Item(2))
                    addrow.Item("ServerName") = cobServer.Text
                    addrow.Item("DBType") = m_DataBaseType
                    ' DispName joins number and unit name with a pipe, e.g. 001|ABC; OnLoadTree
                    ' shows column 5, and iniTranPar takes the text after the pipe as the company
                    ' name.
                    addrow.Item("DispName") = clsComm.xFormat(vAcctList.Rows(loopi).Item(0)) & "|" & clsComm.xFormat(vAcctList.Rows(loopi).Item(1))

                    resultTable.Rows.Add(addrow)
                End If
            Next
            Return resultTable
        End If
        Exit Function

L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        ' Stays Nothing when the file is missing; OnLoadTree replaces Nothing with an empty table.
        Dim resultTable As DataTable = Nothing
        Dim addrow As DataRow
        If System.IO.File.Exists(sFile) = False Then
            Exit Function
        End If
        resultTable = New DataTable
        resultTable.TableName = "AcctData"
        resultTable.Columns.Add("ZtBh")
        resultTable.Columns.Add("ZtName")
        resultTable.Columns.Add("Database")
        resultTable.Columns.Add("ServerName")
        resultTable.Columns.Add("DBType")
        resultTable.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        resultTable.Columns.Add("DispName")
        ' KJN and QYKJY columns are added but not filled here.
        resultTable.Columns.Add("KJN")
        resultTable.Columns.Add("QYKJY")

        If System.IO.File.Exists(sFile) Then
            addrow = resultTable.NewRow
            ' One row for the chosen .mdb file, whose name without extension serves as number,
            ' name and display text, e.g. Lccw001.mdb gives Lccw001.
            addrow.Item("ZtBh") = clsComm.xGetFileNameWOExt(sFile)
            addrow.Item("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            addrow.Item("Database") = sFile
            addrow.Item("ServerName") = cobServer.Text
            addrow.Item("DBType") = m_DataBaseType
            addrow.Item("DispName") = clsComm.xGetFileNameWOExt(sFile)

            resultTable.Rows.Add(addrow)
        End If
        Return resultTable
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim mEndYear As Integer
        Dim mStartYear As Integer
        ' Base is first called with both years at 0, before the database is queried; the
        ' iStartYear and iEndYear arguments are not used.
        MyBase.OnLoadYear(mEndYear, mStartYear)
        On Error GoTo L0
        Dim sTemp As String = ""
        sTemp = "select 口令代号"
        sTemp = sTemp & " ,系统设置内容 "
        sTemp = sTemp & " from 10系统设置"
        sTemp = sTemp & " where 系统设置名称='单位名称'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sTemp
        Dim Table As DataTable
        Dim mtable As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mtable) OrElse mtable.Rows.Count = 0 Then
            ModPub.MsgBox("财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
        Else

            ' The unit name goes to txtCustName; OnLoadTreeItem falls back to the node text when
            ' this stays empty.
            txtCustName.Text = clsComm.xFormat(mtable.Rows(0).Item(1))
        End If


        ' Work months are text such as 2020-03, so left 4 is the year, and sorting puts the
        ' earliest year first and the latest last.
        sTemp = "select distinct left(工作年月,4)"
        sTemp = sTemp & " from 11工作状态"
        sTemp = sTemp & " order by 1 "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sTemp
        Table = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Table) OrElse Table.Rows.Count = 0 Then
            ModPub.MsgBox("财务软件帐套年度信息丢失!", MsgBoxStyle.Critical, "")
        Else
            mStartYear = clsComm.xFormat(Table.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
            mEndYear = clsComm.xFormat(Table.Rows(Table.Rows.Count - 1).Item(0), clsComm.iDataFormat.iInteger)
        End If

        ' When no years are found, both stay 0 and are passed on as 0. The function value is never
        ' set, so it returns False; Return skips the error handler.
        MyBase.OnLoadYear(mStartYear, mEndYear)
        Return OnLoadYear
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        Dim mStartYear As Integer
        Dim mEndYear As Integer
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim sTemp As String
        Dim st As DataTable = Nothing
        Dim nPeriod As ArrayList = New ArrayList

        CurYear = mFormInfo.iBegYear
        ' right(…,2) is the two-digit month within CurYear; the first and last sorted rows give
        ' the range.
        sTemp = "select distinct right(工作年月,2)"
        sTemp = sTemp & " from 11工作状态"
        sTemp = sTemp & " where left(工作年月,4)='" & CurYear & "'"
        sTemp = sTemp & " order by 1 "
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sTemp
        st = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(st) OrElse st.Rows.Count = 0 Then
            ModPub.MsgBox("财务软件帐套年度信息丢失!", MsgBoxStyle.Critical, "")
        Else
            mStartYear = clsComm.xFormat(st.Rows(0).Item(0), clsComm.iDataFormat.iInteger)
            mEndYear = clsComm.xFormat(st.Rows(st.Rows.Count - 1).Item(0), clsComm.iDataFormat.iInteger)
        End If
        ' Every month between the first and the last is listed, gaps included: months 01, 03 and
        ' 04 give 1, 2, 3, 4. With no rows the list holds just 0.
        For loopi = mStartYear To mEndYear
            nPeriod.Add(loopi)
        Next
        MyBase.OnLoadPeriod(nPeriod)
        Return OnLoadPeriod
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    '抬头事件,选择帐套
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        ' Copied here so the rows built below carry the form's current database type.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim dtAcct As DataTable = Nothing
        m_sFile = sFile
        ' In account mode the ini path in mFormInfo is used and sFile is ignored; otherwise sFile
        ' itself is the data file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dtAcct = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dtAcct = OnLoadDataFile(sFile)
        End If
        If dtAcct Is Nothing Then dtAcct = New DataTable

        Dim New_Node As TreeNode
        Dim mCount As Integer
        For mCount = 0 To dtAcct.Rows.Count - 1
            ' Column 5 is DispName in both table layouts, and the DataRow kept in Tag is what
            ' OnLoadTreeItem and GetNode test for.
            New_Node = Me.TVItems.Nodes.Add(dtAcct.Rows(mCount).Item(5))
            New_Node.Tag = dtAcct.Rows(mCount)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    '抬头事件(点帐套)选择帐套后 显示年、月
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '1:选择帐套或数据文件
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            ' bolConWithServer chooses between the server in mFormInfo and the IP, instance and
            ' port fields; both branches use the database path from column 2.
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            ' m_sConn is set before OnLoadYear and OnLoadPeriod because both query through it;
            ' years load first, then periods.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            If txtCustName.Text = "" Then
                txtCustName.Text = e.Text
            End If
        Else
        End If
    End Sub
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim i As TreeNode
        ' e may be the TreeView or a TreeNode, since both expose Nodes through late binding; the
        ' walk recurses into any node that is not a checked account leaf.
        For Each i In e.Nodes
            If i.Checked = True AndAlso i.Nodes.Count = 0 AndAlso _
                i.Tag.GetType Is GetType(DataRow) Then
                ' Each checked leaf with a DataRow tag is exported in tree order; results of
                ' recursive calls are discarded, so the return value reflects only this level.
                GetNode = True
                iniTranPar(i)
            Else
                GetNode(i)
            End If
        Next
    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        ' The company name is the part after the pipe, e.g. 001|ABC gives ABC; a data-file node
        ' without a pipe uses its whole text.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If

        ' The connection is rebuilt per account, the same way as in OnLoadTreeItem, before
        ' OnTranBatch, since the export queries read m_sConn.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function
        ' The progress object is stored in both pAvi and mFormInfo.TranPgr before the walk; its
        ' step total comes from clsProStep.OnGetSetp.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim MyRef As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(MyRef.OnGetSetp, 0)

        ' Passing the TreeView starts the walk at its root nodes.
        GetNode(TVItems)

        OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bResult As Boolean = False
        ' Bounds, export path and export info are refreshed from the globals for each account.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo

        '从配置表读取科目分割符号
        Dim sKMFGF As String = ""
        Dim sTemp As String

        sTemp = "select 系统设置内容"
        sTemp = sTemp & " from 10系统设置"
        ' The account-code separator is read from settings; if it is missing, a message is shown
        ' and an empty separator is passed on.
        sTemp = sTemp & " where 系统设置名称='科目分割号'"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sTemp
        Dim mtable As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mtable) OrElse mtable.Rows.Count = 0 Then
            ModPub.MsgBox("财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
        Else
            sKMFGF = mtable.Rows(0).Item(0)
        End If

        bResult = False

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give 3. If the define
        ' file fails, nothing else runs and False is returned.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                        EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, _
                        sKMFGF, 0, 0, "", "") = False Then
        Else
            pAvi.xAddStep()



            ' Steps run in this fixed order, each only when its file type is selected; the first
            ' failure or stop returns False without OnExportOK. OnTranProjectType runs before
            ' OnTranProject, so the project step sees iMaxProjectCount after its reset.
            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
            End If

            mExportClass.OnExportOK()
            bResult = True

        End If
        Return bResult
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sTemp As String = ""
        OnTranPeriod = False
        ' Exports twelve monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If mExportClass.xExportPeriod(sExportPath, _
                                clsComm.ePeriodType.iPeriodMonth _
                                , 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    '导出项目类别文件
    Private Function OnTranProjectType() As Boolean
        Dim sTemp As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' Passes an empty query text and a count of 1.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                             mFormInfo.MyP8Client, sTemp, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    '导出项目文件
    Private Function OnTranProject() As Boolean
        Dim sTemp As String = ""
        Dim mTable As DataTable = Nothing
        OnTranProject = False

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                             mFormInfo.MyP8Client, sTemp, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim sTemp As String = ""
        Dim str1 As String = ""
        OnTranAccount = False
        sTemp = "SELECT 科目代码"
        sTemp &= ",科目名称"
        ' Columns: code, name, first character of the code as category, direction -1 where 科目性质 is
        ' 贷 (credit) and 1 otherwise, and a constant 0.
        sTemp &= ",left(科目代码,1)"
        sTemp &= ",iif(科目性质='贷',-1,1)"
        sTemp &= ",0"
        sTemp &= " FROM 02明细科目"
        ' The chart is taken from the EndPeriod month, e.g. CurYear 2020 and EndPeriod 3 give
        ' '2020-03'.
        sTemp &= " where 工作年月='" & CurYear & "-" & Format(EndPeriod, "00") & "'"
        sTemp &= " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, _
                             mFormInfo.MyP8Client, sTemp, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim sTemp As String = ""
        OnTranGLBal = False
        Dim i As Integer
        '是否是分月余额表
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sTemp = "SELECT 科目代码 ," & i
                sTemp &= ",本币期初余额"
                sTemp &= ",数量期初余额"
                sTemp &= ",本币借方发生"
                sTemp &= ",本币贷方发生"
                sTemp &= ",数量借方发生"
                sTemp &= ",数量贷方发生"
                sTemp &= " FROM 02明细科目"
                sTemp &= " where 工作年月='" & CurYear & "-" & Format(i, "00") & "'"
                sTemp &= " Order By 1"
                ' The flag is False only for the first month and True for the later ones, and the
                ' count here is 1 rather than iMaxProjectCount.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                     mFormInfo.MyP8Client, sTemp, pAvi, _
                                     i > BegPeriod, 1L, "") = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            ' Only one progress step is added for all the months together.
            pAvi.xAddStep()
        Else
            ' Otherwise only the opening balances of the BegPeriod month are exported.
            sTemp = "SELECT 科目代码"
            sTemp &= ",本币期初余额"
            sTemp &= ",数量期初余额"
            sTemp &= " FROM 02明细科目"
            sTemp &= " where 工作年月='" & CurYear & "-" & Format(BegPeriod, "00") & "'"
            sTemp &= " Order By 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                 mFormInfo.MyP8Client, sTemp, pAvi, _
                                 False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If


        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sTemp As String = ""
        OnTranGLVoucher = False
        ' Columns are positional for the voucher file: blank first and fourth fields, the month
        ' taken from the work month, the serial number and a constant 0, then account, summary,
        ' amounts and quantities.
        sTemp = "SELECT null"
        sTemp &= ",凭证录入日期"
        sTemp &= ",right(工作年月,2)"
        sTemp &= ",''"
        sTemp &= ",凭证连续编号"
        sTemp &= ",0"
        sTemp &= ",科目代码"
        sTemp &= ",摘要"
        sTemp &= ",借方金额"
        sTemp &= ",贷方金额"
        sTemp &= ",借方数量"
        sTemp &= ",贷方数量"
        sTemp &= ",''"
        sTemp &= " FROM 04会计凭证"
        ' Text comparison works as a range because months are zero-padded: '2020-02' to '2020-11'
        ' covers February through November.
        sTemp &= " where 工作年月 between '" & CurYear & "-" & Format(BegPeriod, "00") & "' and '" & CurYear & "-" & Format(EndPeriod, "00") & "'"
        '由于源数据文件中存在相同的凭证连续编号混凭证的情况，故将分录顺序号加入排序字段中
        sTemp &= " order by 凭证连续编号,凭证录入日期,分录顺序号"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                             mFormInfo.MyP8Client, sTemp, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the selected export file types include this one; OnMyTranProc skips any step
        ' that fails this test.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
