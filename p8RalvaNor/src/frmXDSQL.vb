' Reads a SQL Server accounting database and exports its financial data through the shared export
' classes. OnLoadTree fills a flat tree with one node per row, and each node's Tag holds the row
' itself. The rows come from one of two sources: the Bbdw company table of each database that
' DBExpand finds, or every user database that holds a Pz_Fb table. Selecting a node builds m_sConn
' for that database and loads its years and months. A transfer walks the checked nodes, points the
' shared client at each database and hands over to the base batch step. OnMyTranProc writes the
' define file and runs the selected export steps in a fixed order, all sharing sExportPath, pAvi
' and the period fields.
Imports CommLib
Imports p8Form

Public Class frmXDSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Every query here runs through its MyP8Client,
    ''' so each method sets ConnectionString before CommandText.
    ''' </summary>
    Dim mFormInfo As New clsForm
    Dim m_sFile As String = "" '数据文件名
    Dim vAcct As DataRow
    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod start from the shared globals and are read from them again
    ''' at the start of OnMyTranProc. OnLoadPeriod also sets CurYear from mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Starts as SQL Server and is replaced by mFormInfo.eDataBaseType on every OnLoadTree. It is
    ''' stored in each account row's DBType column and drives N2Z.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer

    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' The only assignment in this class is the reset to 0 in OnTranProjectType, so the account,
    ''' balance and voucher steps pass 0.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim vItem As DataTable
    Dim sItemValue As String
    ''' <summary>
    ''' Connection string of the selected database, rebuilt in OnLoadTreeItem and iniTranPar.
    ''' OnLoadYear and OnLoadPeriod query through it, so they only see data after one of those has
    ''' run.
    ''' </summary>
    Dim m_sConn As String
    Dim BegDate As String
    Dim EndDate As String
    Dim mDBName As String = ""

    ''' <summary>
    ''' Result of DBExpand.xSQL_FindDB. Only element 0 is used, as a DataTable whose first column
    ''' holds database names.
    ''' </summary>
    Dim SvAcct As New ArrayList

#Region " P8MODULE 事件"
    ''' <summary>
    ''' Calls the base first with Nothing, then again with the filled mFormInfo. The settings say
    ''' this form gathers from a database, offers only the financial export set and accepts only SQL
    ''' Server as the source type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        '基本的属性在开始时被定义


        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' No search results are offered, so the list is always empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Automatic start is not supported; False is returned for any parameter.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo Err
        Return False
Err:
    End Function
#End Region

    ''' <summary>
    ''' Builds the account table for the Acct load mode from the company name in each found
    ''' database's Bbdw table. After a message it returns Nothing when nothing is found or when any
    ''' step raises an error.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim vData As DataTable = Nothing
        Dim TmpConn As String
        Dim TmpSQL As String

        OnLoadAcct = Nothing

        ' Books are listed through the master database of the chosen server.
        If bolConWithServer Then
            TmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            TmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = TmpConn

        ' Searches the server through master for databases, passing the Pz_Fb table name and 0 to
        ' DBExpand.
        SvAcct = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "Pz_Fb", 0)

        ' Rows of the first result table are the database names; zero rows leads to the message in
        ' the Else branch.
        Dim iRows As Integer = CType(SvAcct(0), DataTable).Rows.Count

        Dim vDataItem As DataRow
        Dim dtAcctData As New DataTable
        dtAcctData.TableName = "AcctData"
        ' Column order matters: OnLoadTree reads index 5 (DispName) for the node text, and
        ' OnLoadTreeItem and iniTranPar read index 2 (Database).
        dtAcctData.Columns.Add("ZtBh")
        dtAcctData.Columns.Add("ZtName")
        dtAcctData.Columns.Add("Database")
        dtAcctData.Columns.Add("ServerName")
        dtAcctData.Columns.Add("DBType")

        ' DBType gets the enum type while the table is still empty, so the stored m_DataBaseType
        ' keeps its type instead of becoming text.
        dtAcctData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)

        dtAcctData.Columns.Add("DispName")

        If iRows > 0 Then
            TmpSQL = ""
            ' For databases A and B the loop yields select distinct 'A', '000', d_s_Dwmc FROM
            ' [A].dbo.Bbdw, then Union All and the same for B with '001'. The closing order by 1
            ' sorts by database name, so the number follows the search order, not the sorted
            ' order.
            For i As Integer = 0 To iRows - 1
                If i <> 0 Then
                    TmpSQL = TmpSQL & vbCrLf & " Union All " & vbCrLf
                End If
                ' SqlText doubles quotes for the string literal and SqlName doubles closing
                ' brackets for the bracketed name, so a database a]b is written as [a]]b].
                TmpSQL = TmpSQL & "  select distinct '" & SqlText(CType(SvAcct(0), DataTable).Rows(i).Item(0)) & "'"
                TmpSQL = TmpSQL & ",  '" & i.ToString("000") & "'"
                TmpSQL = TmpSQL & ", d_s_Dwmc"
                TmpSQL = TmpSQL & " FROM [" & SqlName(CType(SvAcct(0), DataTable).Rows(i).Item(0)) & "].dbo.Bbdw"
            Next
            TmpSQL = TmpSQL & " order by 1"

            mFormInfo.MyP8Client.ConnectionString = TmpConn
            mFormInfo.MyP8Client.CommandText = TmpSQL
            vData = mFormInfo.MyP8Client.GetDataTable

            ' An empty union result is reported as no account sets found, and Nothing is returned.
            If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
                ModPub.MsgBox("无信德财务软件帐套信息!", MsgBoxStyle.Information, "")
                Return OnLoadAcct
            End If

            For i As Integer = 0 To vData.Rows.Count - 1
                ' Rows with an empty database name are skipped. A database whose Bbdw holds
                ' several distinct company names gives several rows.
                If clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    vDataItem = dtAcctData.NewRow
                    vDataItem("ZtBh") = clsComm.xFormat(vData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0)
                    vDataItem("ZtName") = clsComm.xFormat(vData.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)

                    vDataItem("Database") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                    vDataItem("ServerName") = Me.cobServer.Text
                    vDataItem("DBType") = m_DataBaseType
                    ' DispName is number|company, e.g. 000|company name. iniTranPar later takes
                    ' the text after the pipe as the company name.
                    vDataItem("DispName") = clsComm.xFormat(vData.Rows(i).Item(1), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(vData.Rows(i).Item(2), clsComm.iDataFormat.iString, Nothing, 0)

                    dtAcctData.Rows.Add(vDataItem)
                End If

            Next
            Return dtAcctData
        Else
            ModPub.MsgBox("无信德财务软件帐套信息!", MsgBoxStyle.Critical, "")
            Return OnLoadAcct
        End If


        Exit Function
' Any runtime error above lands here. The message is shown and Nothing is returned, because the
' result was set to Nothing at the start.
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcct

    End Function

    ''' <summary>
    ''' Alternative to OnLoadAcct for the AcctMore mode. Lists every user database on the server
    ''' that has a user table named PZ_FB, numbered 001, 002 and so on in name order.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Err
        Dim vData As DataTable = Nothing
        Dim vData2 As DataTable = Nothing
        Dim TmpConn As String
        Dim TmpSQL As String

        OnLoadAcctMore = Nothing
        If bolConWithServer Then
            TmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            TmpConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If
        TmpSQL = " Select name "
        TmpSQL = TmpSQL & " from sysdatabases "
        ' System and sample databases are excluded by their upper-cased name, so letter case does
        ' not matter.
        TmpSQL = TmpSQL & " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        TmpSQL = TmpSQL & " Order by name "
        mFormInfo.MyP8Client.ConnectionString = TmpConn
        mFormInfo.MyP8Client.CommandText = TmpSQL
        vData2 = mFormInfo.MyP8Client.GetDataTable

        TmpSQL = ""
        If IsNothing(vData2) OrElse vData2.Rows.Count = 0 Then
            ModPub.MsgBox("无信德财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If

        ' One union branch per database. A branch returns the name three times only when that
        ' database's sysobjects holds a user table (type U) named PZ_FB, so databases without it
        ' drop out of the result.
        For i As Integer = 0 To vData2.Rows.Count - 1
            If TmpSQL <> "" Then TmpSQL = TmpSQL & vbCrLf & " union all "
            TmpSQL = TmpSQL & " select '" & SqlText(clsComm.xFormat(vData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n1"
            TmpSQL = TmpSQL & ",'" & SqlText(clsComm.xFormat(vData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n2"
            TmpSQL = TmpSQL & ",'" & SqlText(clsComm.xFormat(vData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n3"
            TmpSQL = TmpSQL & " from [" & SqlName(clsComm.xFormat(vData2.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)) & "].dbo.sysobjects "
            TmpSQL = TmpSQL & " where upper(name) like 'PZ_FB' and type ='U'"
        Next
        If TmpSQL <> "" Then
            ' order by 1 sorts by database name, and the numbering below follows this sorted
            ' order.
            TmpSQL = TmpSQL & " order by 1"
        End If
        If TmpSQL = "" Then
            ModPub.MsgBox("无信德财务软件帐套信息！", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If
        mFormInfo.MyP8Client.ConnectionString = TmpConn
        mFormInfo.MyP8Client.CommandText = TmpSQL
        vData = mFormInfo.MyP8Client.GetDataTable

        Dim vDataItem As DataRow
        Dim dtAcctData As New DataTable
        dtAcctData.TableName = "AcctData"
        dtAcctData.Columns.Add("ZtBh")
        dtAcctData.Columns.Add("ZtName")
        dtAcctData.Columns.Add("Database")
        dtAcctData.Columns.Add("ServerName")
        dtAcctData.Columns.Add("DBType")

        dtAcctData.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)

        dtAcctData.Columns.Add("DispName")

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then
            ModPub.MsgBox("无信德财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return OnLoadAcctMore
        End If

        For i As Integer = 0 To vData.Rows.Count - 1
            If clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vDataItem = dtAcctData.NewRow
                ' The number comes from the row position: the third row gets 003.
                vDataItem("ZtBh") = Format(i + 1, "000")
                ' With no company table read, the database name is both the display name and the
                ' database to connect to.
                vDataItem("ZtName") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vDataItem("Database") = clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vDataItem("ServerName") = Me.cobServer.Text
                vDataItem("DBType") = m_DataBaseType
                vDataItem("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(vData.Rows(i).Item(0), clsComm.iDataFormat.iString, Nothing, 0)

                dtAcctData.Rows.Add(vDataItem)
            End If

        Next
        Return dtAcctData


        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcctMore
    End Function

    ''' <summary>
    ''' Passes the first and last calendar year of the voucher dates in Pz_Fb to the base. The query
    ''' is ascending, so row 0 is the earliest year and the last row the latest; years 2019, 2020
    ''' and 2021 give 2019 to 2021. With no rows the message is shown and the base gets 0 and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iB As Integer
        Dim iE As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo Err
        Dim vData As DataTable
        Dim sSQL As String
        sSQL = ""
        sSQL = "select distinct year(d_d_Rq) from Pz_Fb order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vData2 As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData2) OrElse vData2.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iB = vData2.Rows(0).Item(0)
            iE = vData2.Rows(vData2.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iB, iE)
        Exit Function
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Collects the distinct months of all voucher dates in Pz_Fb in ascending order and gives them
    ''' to the base. The query has no year condition, so a month present in any year is listed. It
    ''' returns False in every case.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim vData As DataTable
        Dim sSQL As String
        Dim arr As New ArrayList
        sSQL = ""
        CurYear = mFormInfo.iBegYear
        sSQL = "select distinct month(d_d_Rq) from Pz_Fb order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vData2 As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData2) OrElse vData2.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i As Integer = 0 To vData2.Rows.Count - 1
                arr.Add(vData2.Rows(i).Item(0))
            Next
        End If
        MyBase.OnLoadPeriod(arr)
        Return False
    End Function
    ''' <summary>
    ''' Rebuilds the tree as a flat list, one node per account row, choosing the loader by
    ''' m_eLoadType. Any other load type, or a Nothing result, leaves the tree empty. After filling,
    ''' the first account is selected through the base helper.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err
        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim vData2 As DataTable = Nothing

        If m_eLoadType = eLoadType.Acct Then
            vData2 = OnLoadAcct()
        ElseIf m_eLoadType = eLoadType.AcctMore Then
            vData2 = OnLoadAcctMore()
        End If
        If IsNothing(vData2) Then Exit Sub

        Dim TNode As TreeNode
        For i As Integer = 0 To vData2.Rows.Count - 1
            ' Index 5 is DispName. The whole row is kept in Tag so later steps can read the
            ' database name from index 2.
            TNode = TVItems.Nodes.Add(vData2.Rows(i)(5))
            TNode.Tag = vData2.Rows(i)
        Next

        TVItems.ExpandAll()

        OnSelectFristAcct(TVItems)

        Exit Sub
Err:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' When a node carrying an account row is chosen, builds m_sConn for its database and reads the
    ''' company name from Bbdw into sCompanyName and the text box. It then loads years and periods,
    ''' which both query through that connection. Nodes without a DataRow tag are ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sSQL As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)

            mDBName = vAcct.Item(2)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            sCompanyName = DBExpand.xSQL_GetValue(mFormInfo.MyP8Client, "select d_s_Dwmc from Bbdw")
            txtCustName.Text = sCompanyName
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else

        End If
    End Sub
    ''' <summary>
    ''' Walks the tree depth first. Each checked node without children whose Tag is an account row
    ''' is exported through iniTranPar; any other node is searched for children. In the flat tree
    ''' from OnLoadTree every account node is a leaf, so each checked account is exported once, in
    ''' tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each vNode As TreeNode In e.Nodes()
            If vNode.Checked AndAlso vNode.Nodes.Count = 0 AndAlso vNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Me.iniTranPar(vNode)
            Else
                GetNode(vNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one account for export: reads the database name from the row and takes the company
    ''' name from the node text after the pipe. For example, 001|Name gives Name, and text without a
    ''' pipe is used whole after trimming. It then points the shared client at that database and
    ''' runs the base batch step.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)

        mDBName = vAcct.Item(2)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()

    End Function
    ''' <summary>
    ''' Starts a transfer. It stops when the input checks fail and gives the single-bar progress to
    ''' mFormInfo before any export runs. It then exports each checked account and reports the batch
    ''' as finished.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then
            Exit Function
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim mProStepClass As New clsProStep(Me)
        '设置进度步长
        pAvi.xSetProgressStep(mProStepClass.OnGetSetp, 0)
        GetNode(TVItems)
        '转出OK,
        Me.OnTranBatchOK()

    End Function
    ''' <summary>
    ''' Exports the current account. It refreshes year, periods, path and export selection from the
    ''' shared globals, writes the define file, then runs the selected steps in a fixed order:
    ''' periods, project types, projects, accounts, balances, vouchers. The first failing step ends
    ''' the method with False; True is returned only after OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean


        Dim TranOK As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        TranOK = False


        pAvi.xSetTipText("正在创建主文件...")

        ' The period count is EndPeriod minus BegPeriod plus one, so periods 3 to 5 give 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' The data steps run only when the financial export set is selected; otherwise only the
        ' define file is written before OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            Dim IsExport As Boolean
            IsExport = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If IsExport Then
                If Not Me.OnTranPeriod() Then Exit Function
            End If

            IsExport = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If IsExport Then
                If Not Me.OnTranProjectType() Then Exit Function
            End If

            IsExport = CheckExportFile(clsExportTran.eExportFileType.iExportProject)
            If IsExport Then
                If Not Me.OnTranProject() Then Exit Function
            End If

            IsExport = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If IsExport Then
                If Not Me.OnTranAccount() Then Exit Function
            End If

            IsExport = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If IsExport Then
                If Not Me.OnTranGLBal() Then Exit Function
            End If

            IsExport = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If IsExport Then
                If Not Me.OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        TranOK = True


        Return TranOK

    End Function
    ''' <summary>
    ''' Writes twelve monthly periods for CurYear. Every step function follows this pattern: the
    ''' result starts False and a failed export exits. A stop request on the progress jumps to Err
    ''' with the result still False. Only a finished step advances the progress and returns True.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim pArrType As String = ""
        OnTranPeriod = False

        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            GoTo Err
        End If
        pAvi.xAddStep()
        OnTranPeriod = True
Err:
        Exit Function

    End Function
    Private Function OnTranProjectType() As Boolean
        Dim pArrType As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, pArrType, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            GoTo Err
        End If
        pAvi.xAddStep()
        OnTranProjectType = True
Err:
        Exit Function

    End Function
    Private Function OnTranProject() As Boolean
        Dim pArrType As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, pArrType, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            GoTo Err
        End If
        pAvi.xAddStep()
        OnTranProject = True
Err:
        Exit Function

    End Function
    Private Function OnTranAccount() As Boolean
        Dim pArrType As String = ""
        OnTranAccount = False
        ' Account query: code, name, first character of the code, a direction of 1 when the
        ' balance direction is 借 (debit) and -1 otherwise, and 0.
        pArrType = "select d_s_Kmdm,d_s_Kmmc,left(d_s_Kmdm,1),case when d_s_Ncxz='借' then 1 else -1 end,0 from Kjkm order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, pArrType, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            GoTo Err
        End If
        pAvi.xAddStep()
        OnTranAccount = True
Err:
        Exit Function
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim pArrType As String = ""
        OnTranGLBal = False
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' One query per period reads that period's debit and credit columns by suffix. For
            ' period 3 it is select d_s_Kmdm,3,d_n_ycye,d_n_ycsl,d_n_jfse3,d_n_dfse3,0,0 from Kjkm
            ' order by 1. The flag argument i > BegPeriod is False for the first period only and
            ' True for each later one.
            For i As Integer = BegPeriod To EndPeriod

                pArrType = "select d_s_Kmdm"
                pArrType = pArrType & "," & i
                pArrType = pArrType & ",d_n_ycye"
                pArrType = pArrType & ",d_n_ycsl"
                pArrType = pArrType & ",d_n_jfse" & i
                pArrType = pArrType & ",d_n_dfse" & i
                pArrType = pArrType & ",0"
                pArrType = pArrType & ",0 from Kjkm order by 1"
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, pArrType, pAvi, i > BegPeriod, 1, "") Then
                    Exit Function
                End If
                If pAvi.xStoped Then
                    GoTo Err
                End If
            Next
            ' The progress advances once after all periods, not once per period.
            pAvi.xAddStep()
        Else
            ' Otherwise only account code, opening balance and quantity are exported, in a single
            ' query.
            pArrType = "select d_s_Kmdm,d_n_Ncye,d_n_Ycsl from Kjkm order by 1"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, pArrType, pAvi, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If pAvi.xStoped Then
                GoTo Err
            End If
            pAvi.xAddStep()

        End If
        OnTranGLBal = True
Err:
        Exit Function
    End Function
    ''' <summary>
    ''' Exports the voucher lines of Pz_Fb that fall in CurYear and the selected month range,
    ''' ordered by date, voucher type and voucher number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim pArrType As String = ""
        OnTranGLVoucher = False
        pArrType = "select null,"
        pArrType = pArrType & " d_d_Rq,"
        pArrType = pArrType & " month(d_d_Rq),"
        pArrType = pArrType & " d_s_Pzlx,"
        pArrType = pArrType & " d_i_Pzh,"
        pArrType = pArrType & " 0,"
        pArrType = pArrType & " d_s_Kmdm,"
        pArrType = pArrType & " d_s_Zy,"
        ' Amount and quantity are split by the direction field. A 借 line of 100 gives debit 100
        ' and credit 0; a 贷 line of 100 gives debit 0 and credit 100.
        pArrType = pArrType & " case when d_s_Jdxz='借' then d_n_Fse else 0 end,"
        pArrType = pArrType & " case when d_s_Jdxz='贷' then d_n_Fse else 0 end,"
        pArrType = pArrType & " case when d_s_Jdxz='借' then d_n_Sl else 0 end,"
        pArrType = pArrType & " case when d_s_Jdxz='贷' then d_n_Sl else 0 end,"
        pArrType = pArrType & " null "
        pArrType = pArrType & " from Pz_Fb "
        ' CurYear, BegPeriod and EndPeriod are integers, so they go into the SQL text without
        ' quotes.
        pArrType = pArrType & " where year(d_d_Rq)=" & CurYear
        pArrType = pArrType & " and month(d_d_Rq) between " & BegPeriod & " and " & EndPeriod
        pArrType = pArrType & " order by 2,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, pArrType, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then
            GoTo Err
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
Err:
        Exit Function

    End Function

    ''' <summary>
    ''' Looks up the numeric value of the file type in the list of types chosen for export.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Wraps a field in the null-replacement expression for m_DataBaseType, with 0 as the default
    ''' value.
    ''' </summary>
    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(Me.m_DataBaseType, sField, sDevalutValue)
    End Function

    '用于 SQL 字符串常量
    Private Function SqlText(ByVal vValue As Object) As String
        ' Doubles single quotes, so O'Neil becomes O''Neil. Nothing joined with an empty string
        ' gives an empty string.
        Return (vValue & "").Replace("'", "''")
    End Function
    '用于 SQL 方括号中的名称
    Private Function SqlName(ByVal vValue As Object) As String
        ' Doubles closing brackets so the name stays inside one pair of [ ]; opening brackets need
        ' no change.
        Return (vValue & "").Replace("]", "]]")
    End Function

End Class
