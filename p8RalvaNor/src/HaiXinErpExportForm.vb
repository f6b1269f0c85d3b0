' Lists accounting databases on a SQL Server instance in a tree and exports the financial data of
' each checked one to files. OnLoadTree fills the tree from one of two loaders, OnLoadAcct or
' OnLoadAcctMore, and tags each node with its DataRow. Selecting a node runs OnLoadTreeItem, which
' points m_sConn at that database and then loads its years and periods. OnTranProc walks the
' checked leaves through GetNode and iniTranPar; iniTranPar repoints the shared client and calls
' MyBase.OnTranBatch. OnMyTranProc then writes the definition file and each selected data file in
' a fixed order, and all these steps share one progress object, pAvi. Every query runs through the
' single client in mFormInfo.MyP8Client, so its ConnectionString is always set just before the
' CommandText.
Imports CommLib
Imports p8Form
Imports SysProg

Public Class HaiXinErpExportForm
    Inherits frmP8Form

    ''' <summary>
    ''' Set up in OnP8Start. Its MyP8Client is the one database client every method shares, and its
    ''' connection string is reassigned before each query.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String = ""

    ''' <summary>
    ''' DataRow of the account set that is selected or being exported. Item 2 is the Database column
    ''' and item 6 is EntName.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc. Every OnTran* step uses it for tips, progress steps and the stop
    ''' check, so those steps assume OnTranProc has run first.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the shared year and period values and are read again from them at the
    ''' start of OnMyTranProc.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Written into the DBType column of the loaded rows and used by N2Z. OnLoadTree copies
    ''' mFormInfo.eDataBaseType into it before loading.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed to the account, voucher and single-query balance
    ''' exports. When the project-type file is not selected, it keeps whatever value it already had.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private vItem As DataTable
    Private sItemValue As String
    ''' <summary>
    ''' Connection string to the chosen account database rather than master. It is built by
    ''' OnLoadTreeItem and iniTranPar, and OnLoadYear and OnLoadPeriod query through it.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
    ''' <summary>
    ''' Filled by OnLoadAcct from xSQL_FindDB. Item 0 is read as a DataTable whose first column
    ''' holds database names.
    ''' </summary>
    Private SvAcct As New ArrayList

    Public Sub New()
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The base is called twice: once with Nothing, then again after mFormInfo is limited to
    ''' database collection, the financial export and SQL Server.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Returns False on both paths, because the error handler leaves the default value.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err_
        Return False
        Exit Function
Err_:
    End Function

    ''' <summary>
    ''' Returns a table with the columns ZtBh, ZtName, Database, ServerName, DBType, DispName and
    ''' EntName, or Nothing when no account set is found or an error occurs.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err_
        Dim sConnectionString As String
        Dim sSQL As String
        Dim dt, dt1 As DataTable
        Dim k As Integer
        dt1 = Nothing
        ' The return value starts as Nothing, so each early Exit Function and the error path
        ' return Nothing, which OnLoadTree treats as an empty tree.
        OnLoadAcct = dt1
        ' bolConWithServer picks the server name from cobServer. Otherwise the connection is built
        ' from IP, instance and port. Either way it opens master.
        If bolConWithServer Then
            sConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        '连接ＳＱＬ,获取数据库信息
        mFormInfo.MyP8Client.ConnectionString = sConnectionString
        ''下面根据海信编号取对应的数据库(能找到账套数据库才认可)
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "AccSuite", 0)

        ' If xSQL_FindDB returns an empty list, SvAcct(0) raises an error and control jumps to
        ' Err_.
        k = CType(SvAcct(0), DataTable).Rows.Count
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        ' The column is typed as the enum before any row is added, so DBType holds enum values.
        dt.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        dt.Columns.Add("EntName")
        If k > 0 Then   '只有找到一个数据库时才行

            sSQL = ""
            Dim i As Integer
            For i = 0 To k - 1
                If i <> 0 Then
                    sSQL += vbCrLf + " Union All " + vbCrLf
                End If
                ' With databases A and B this builds "select distinct
                ' 'A',nSuiteID,sEntName,sSuiteName,sDatabase from [A].dbo.AccSuite Union All
                ' select distinct 'B',...". So result column 0 is the source database name and
                ' columns 1 to 4 are the suite fields.
                sSQL = sSQL & " select distinct '" & SqlText(CType(SvAcct(0), DataTable).Rows(i).Item(0)) & "',nSuiteID "
                sSQL += ",sEntName"
                sSQL += ",sSuiteName"
                sSQL += ",sDatabase"
                sSQL = sSQL & " from " & SqlName(CType(SvAcct(0), DataTable).Rows(i).Item(0)) & ".dbo.AccSuite "

            Next
            ' The ORDER BY applies to the whole union and sorts by source database name.
            sSQL += " order by 1"
            '连接ＳＱＬ,获取数据库信息
            mFormInfo.MyP8Client.ConnectionString = sConnectionString
            mFormInfo.MyP8Client.CommandText = sSQL
            dt1 = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
                ModPub.MsgBox("无海信ERP财务软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If
            For i = 0 To dt1.Rows.Count - 1
                ' Rows whose first column formats to an empty string are skipped.
                If clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Dim dr As DataRow = dt.NewRow
                    dr.Item("ZtBh") = clsComm.xFormat(dt1.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                    dr.Item("ZtName") = clsComm.xFormat(dt1.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                    dr.Item("Database") = clsComm.xFormat(dt1.Rows(i).Item(4), clsComm.iDataFormat.iString, Nothing, 0)
                    ' ServerName always comes from cobServer, even when the connection was built
                    ' from the IP fields.
                    dr.Item("ServerName") = cobServer.Text
                    dr.Item("DBType") = m_DataBaseType
                    ' For nSuiteID 3 and sSuiteName Main, DispName is "3|Main". OnLoadTree uses it
                    ' as the node text, and iniTranPar later takes the part after the bar.
                    dr.Item("DispName") = clsComm.xFormat(dt1.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(dt1.Rows(i).Item(3), clsComm.iDataFormat.iString, Nothing, 0)
                    dr.Item("EntName") = clsComm.xFormat(dt1.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)
                    dt.Rows.Add(dr)
                End If
            Next
            Return dt
        Else
            ModPub.MsgBox("无海信ERP财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        Exit Function
Err_:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' Fallback loader: any user database that has a user table named GLVOUCHERDETAIL becomes an
    ''' account set, numbered by its position in the result.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err_
        Dim sConnectionString As String
        Dim sSQL As String
        Dim dt, dt1 As DataTable
        Dim k As Integer
        dt1 = Nothing
        dt = Nothing
        OnLoadAcctMore = dt1


        If bolConWithServer Then
            sConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConnectionString = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = " Select name "
        sSQL = sSQL + " from sysdatabases "
        ' upper() makes the exclusion of system and sample databases case-insensitive.
        sSQL = sSQL + " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL = sSQL + " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sConnectionString
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable

        sSQL = ""

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("无海信ERP财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            If sSQL <> "" Then
                sSQL += vbCrLf + " union all "
            End If
            ' Each database contributes one row holding its name three times (n1 to n3), and only
            ' when its sysobjects has the matching table.
            sSQL = sSQL & " select '" & SqlText(clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n1"
            sSQL = sSQL & ",'" & SqlText(clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n2"
            sSQL = sSQL & ",'" & SqlText(clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n3"

            sSQL = sSQL & " from " & SqlName(clsComm.xFormat(dt.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & ".dbo.sysobjects "
            ' With no wildcard, LIKE on the upper-cased name behaves as a case-insensitive
            ' equality test.
            sSQL = sSQL + " where upper(name) like 'GLVOUCHERDETAIL' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL += " order by 1"
        End If
        If sSQL = "" Then
            ModPub.MsgBox("无海信ERP财务软件帐套信息！", MsgBoxStyle.Information, "")
            Exit Function
        End If

        '连接ＳＱＬ,获取数据库信息
        mFormInfo.MyP8Client.ConnectionString = sConnectionString
        mFormInfo.MyP8Client.CommandText = sSQL
        dt1 = mFormInfo.MyP8Client.GetDataTable

        ' The table is built before the result check. When dt1 is empty, the function still
        ' returns Nothing, because the return value was set at the start.
        dt = New DataTable
        dt.TableName = "AcctData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns.Item("DBType").DataType = GetType(DBExpand.eDataBaseType)
        dt.Columns.Add("DispName")
        dt.Columns.Add("EntName")
        If IsNothing(dt1) OrElse dt1.Rows.Count = 0 Then
            ModPub.MsgBox("无海信ERP财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        For i = 0 To dt1.Rows.Count - 1
            If clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim dr As DataRow = dt.NewRow
                ' The number comes from the row index i. The third row gives "003" and a DispName
                ' of "003|<database>".
                dr.Item("ZtBh") = Format(i + 1, "000")
                dr.Item("ZtName") = clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("Database") = clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("ServerName") = cobServer.Text
                dr.Item("DBType") = m_DataBaseType
                dr.Item("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                dr.Item("EntName") = clsComm.xFormat(dt1.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)

                dt.Rows.Add(dr)
            End If
        Next
        Return dt
        Exit Function
Err_:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Reads the distinct nYear values from glVoucherDetail in the selected database. Because of
    ''' the ascending sort, the first row is the lowest year and the last row the highest.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer
        ' This base call comes before On Error, so an error inside it is not handled here.
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err_
        Dim sSQL As String = ""
        sSQL = "Select distinct nYear"
        sSQL += " from glVoucherDetail"
        sSQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ' When no year is found, iBegYear stays 0 and iEndYear keeps the value passed in,
            ' which is 0 from OnLoadTreeItem.
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = dt.Rows(0).Item(0)
            iEndYear = dt.Rows(dt.Rows.Count - 1).Item(0)
        End If
        Call MyBase.OnLoadYear(iBegYear, iEndYear)
        Exit Function
Err_:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Passes the distinct periods of the year in mFormInfo.iBegYear to the base in ascending
    ''' order. With no rows, an empty list is passed. This method has no error handler, so a query
    ''' error reaches the caller.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim dt As DataTable
        Dim arr As New ArrayList
        sSQL = ""
        CurYear = mFormInfo.iBegYear
        sSQL = "Select distinct nPeriod"
        sSQL += " from glVoucherDetail "
        sSQL += " Where nYear = " & CurYear
        sSQL += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        dt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To dt.Rows.Count - 1
                arr.Add(dt.Rows(i).Item(0))
            Next
        End If
        Call MyBase.OnLoadPeriod(arr)
    End Function

    ''' <summary>
    ''' Only the Acct and AcctMore load types fill the tree. Any other type leaves dt as Nothing and
    ''' the tree empty.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_
        Call MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        If m_eLoadType = eLoadType.Acct Then
            dt = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            dt = OnLoadAcctMore()
        End If
        If IsNothing(dt) Then Exit Sub
        Dim tmpNode As TreeNode
        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1
            ' Item 5 is DispName. The node Tag keeps the whole DataRow, which OnLoadTreeItem and
            ' GetNode test for.
            tmpNode = TVItems.Nodes.Add(dt.Rows(i).Item(5))
            tmpNode.Tag = dt.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Only nodes tagged with a DataRow are handled.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sConnectionString As String = ""
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            txtCustName.Text = vAcct.Item(6)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            ' The years are loaded before the periods, because OnLoadPeriod queries through
            ' m_sConn for the year in mFormInfo.iBegYear.
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
    End Sub

    ''' <summary>
    ''' Recursive walk. A checked leaf tagged with a DataRow is exported through iniTranPar. Every
    ''' other node is descended into, whether or not it is checked. The result is True only when a
    ''' match occurs directly under e; results of the recursive calls are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim eNode As TreeNode
        ' e is late-bound, so the same method accepts the TreeView at the top and each TreeNode
        ' when recursing.
        For Each eNode In e.Nodes
            If eNode.Checked AndAlso eNode.Nodes.Count = 0 AndAlso _
                eNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(eNode)
            Else
                GetNode(eNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account set for export: it sets vAcct, mDBName, sCompanyName and the client
    ''' connection, then runs MyBase.OnTranBatch with that state in place.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        If InStr(e.Text, "|") > 0 Then
            ' Node text "003|Sales" gives "Sales". With more than one bar, only the second part is
            ' kept: "a|b|c" gives "b".
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        ' If validation fails, the function returns False before any progress object is created.
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim clsProStep As New p8Form.clsProStep(Me)
        ' The number of progress steps comes from clsProStep.OnGetSetp.
        Call pAvi.xSetProgressStep(clsProStep.OnGetSetp, 0)
        GetNode(Me.TVItems)
        ' Runs once, after every checked account set has been passed to iniTranPar.
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Export for the account set the client currently points at. It returns True only after every
    ''' selected file is written.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3. A False result
        ' stops the export before any data file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath _
                        , mFormInfo.eDataBaseType, Me.iExportInfo _
                    , EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod _
                    , "", 0, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' Files are written in this fixed order, each only if selected. A failed or stopped file
        ' ends the export before the later ones, and False is returned.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' Reached only when every selected file succeeded.
        mExportClass.OnExportOK()
        Return True
    End Function
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        '期间表
        OnTranPeriod = False
        ' Writes monthly periods, 12 of them, for CurYear.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, _
               12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        ' A stop requested through the progress object makes the step return False even though the
        ' file was written, and OnMyTranProc then ends.
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' An empty SQL string is passed, and the step count argument is 1.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, _
                        pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
            mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' Each account row is code, name, first character of the code, then the constants 1 and 0.
    ''' Code 1001 gives a third column of "1". Rows are sorted by code.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = ""
        OnTranAccount = False

        sSQL = "SELECT sAccCode"
        sSQL += ",sAccName"
        sSQL += ",left(sAccCode,1)"
        sSQL += ",1 "
        sSQL += ",0 "
        sSQL += " FROM glAccCode "
        sSQL += " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, _
                    pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        '余额表
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranGLBal = False
        ' One query is run per period; the flag passed is False only for BegPeriod and True for
        ' the later periods. Each branch adds one progress step.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For i = BegPeriod To EndPeriod
                sSQL = " SELECT sAccCode AS KMDM, "
                ' The loop period is written as the literal column QJ, so each query's rows carry
                ' their own period number.
                sSQL += i & " AS QJ "
                sSQL += " ,case when eStartDirection =0 then fStartAmount else 0-fStartAmount end AS QCYE "
                sSQL += " ,case when eStartDirection =0 then fStartQty else 0-fStartQty end AS QCSL "
                sSQL += " ,fDeAmount AS JFLJJE "
                sSQL += " ,fCrAmount AS DFLJJE "
                sSQL += " ,fDeQty AS JFLJSL "
                sSQL += " ,fCrQty AS DFLJSL "
                sSQL += " FROM glAccSheet "
                sSQL += " where nYear=" & CurYear
                sSQL += " and nPeriod = " & i
                sSQL += " order by 1,2"
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, _
                                               pAvi, i > BegPeriod, 1, "") = False Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            '月初余额
            sSQL = "SELECT sAccCode"
            sSQL += ",case when eStartDirection =0 then fStartAmount else 0-fStartAmount end "
            sSQL += ",case when eStartDirection =0 then fStartQty else 0-fStartQty end "
            sSQL += " FROM glAccSheet "
            sSQL += " where nYear=" & CurYear
            sSQL += " and nPeriod =1 "
            sSQL += " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, _
                                               pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher = False
        ' Thirteen columns in a fixed order, with constants in the places the source has no value.
        ' The two amount columns are fDesum and fCrSum.
        sSQL = "SELECT NULL"
        sSQL += ",dInputDate"
        sSQL += ",nPeriod"
        sSQL += ",sVoucherWord"
        sSQL += ",nVoucherNo"
        sSQL += ",0"
        sSQL += ",sAccCode"
        sSQL += ",sBrief"
        sSQL += ",fDesum"
        sSQL += ",fCrSum"
        sSQL += ",0"
        sSQL += ",0"
        sSQL += ",''"
        sSQL += " FROM glVoucherDetail "
        ' The period range is inclusive. Sorting by period, voucher word and voucher number keeps
        ' the lines of one voucher together.
        sSQL += " WHERE nYear = " & CurYear & " and nPeriod between " & BegPeriod & " and " & EndPeriod & "  ORDER BY 3,4,5  "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, _
                                               pAvi, False, iMaxProjectCount, "") = False Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    '检查是否有导出文件
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a Double, and ArrayList.Contains matches with Equals, so only an
        ' entry of the same value and type counts as selected.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        ' Wraps sField in the null test that DBExpand builds for m_DataBaseType, with "0" as the
        ' default replacement.
        N2Z = DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

    Private Function SqlText(ByVal vValue As Object) As String
        ' Doubles single quotes so the value can sit inside a string literal: O'Neil becomes
        ' O''Neil. Nothing becomes an empty string through Convert.ToString.
        Return Replace(Convert.ToString(vValue), "'", "''")
    End Function

    Private Function SqlName(ByVal vValue As Object) As String
        ' Brackets the value as an identifier and doubles any closing bracket, so a]b becomes
        ' [a]]b].
        Return "[" & Replace(Convert.ToString(vValue), "]", "]]") & "]"
    End Function


End Class
