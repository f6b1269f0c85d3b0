' Connects to a SQL Server instance, lists each database that has a SYS_SET table as an account
' set, and exports the inventory data of the checked accounts to files through mExportClass.
' OnLoadTree gets the account rows from OnLoadAcctMore and shows one tree node per account.
' Selecting a node (OnLoadTreeItem) points the connection at that database and reloads its year
' range and its periods. OnTranProc creates the progress bar and walks the tree with GetNode; for
' each checked account, iniTranPar resets the shared connection and calls the base batch step.
' OnMyTranProc writes the define file and then each selected data file in a fixed order, all
' through the single shared client and the fields m_sConn, mDBName and CurYear.
Imports CommLib.ModPub
Imports System.Math
Imports System.Data.SqlClient
Imports CommLib.clsComm.eExportInfo

Public Class MedicalExportForm

    Public Sub New()
        MyBase.New()

        '该调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Holds the settings handed to the base form in OnP8Start. Its MyP8Client is the one
    ''' connection object behind every query here, so its ConnectionString is reassigned before each
    ''' group of queries.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    Private lPeriodCount, lDays As Integer
    ''' <summary>
    ''' These three take the module-level values when the form is built; OnMyTranProc reads them
    ''' again so that it uses the year and periods current at export time.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    Private iMaxProjectCount As Integer
    Private iItemCount As Integer
    Private vItem As DataTable
    Private sItemValue As String

    Private m_sConn As String
    Private mDBName As String = ""
    Private sVersion As String
    Private BegDate, EndDate As String
    Private SvAcct As ArrayList = New ArrayList


    ''' <summary>
    ''' The base is first called with Nothing and then with the configured info, which limits the
    ''' form to SQL Server sources and the inventory export type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Inv}
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' The search finds no instances, so it always returns an empty list; it only resets the
    ''' database type to SQL Server.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo L0
        m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
        Return New ArrayList
L0:
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Return False
L0:
    End Function

    ''' <summary>
    ''' Any error from the account load is shown in a message box, and Nothing is returned.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Return OnLoadAcctMore()
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the account table. Reading the first column of the first table returned by
    ''' xSQL_FindDB as database names, it sends one UNION ALL query that reads each database's
    ''' unit-name value. An empty result shows a message and returns Nothing; an error shows its
    ''' text and also returns Nothing.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim n As Integer
        Dim dtView As DataTable, dtData As DataTable
        Dim sSql As String, sConn As String
        sSql = ""
        Dim dt As DataTable = Nothing

        Dim dtMain As DataTable = Nothing
        Dim dtTemail As DataTable = Nothing

        If bolConWithServer Then
            ' The server list and the IP, instance and port fields are two ways to reach the
            ' server. Both connect to master, because the list of databases has to be read before
            ' a particular account is chosen.
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        SvAcct = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "SYS_SET", 0)
        ' If xSQL_FindDB returns an empty list, this line raises an error, and control goes to L0.
        n = CType(SvAcct(0), DataTable).Rows.Count

        dtData = New DataTable
        dtData.TableName = "AcctData"
        dtData.Columns.Add("ZtBh")
        dtData.Columns.Add("ZtName")
        dtData.Columns.Add("Database")
        dtData.Columns.Add("ServerName")
        dtData.Columns.Add("DBType")
        dtData.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        dtData.Columns.Add("DispName")
        Dim row As DataRow

        Dim i As Integer
        Dim AcctCount As Integer, j As Integer
        Dim sDbName As String
        If n > 0 Then
            sSql = ""
            ' For databases A and B the query reads "select distinct 'A', 001, [VALUE] FROM
            ' [A].dbo.SYS_SET where ... Union All select distinct 'B', 002, ...". SQL reads 001 as
            ' the number 1, so the leading zeros do not reach the result.
            For i = 0 To n - 1
                If i <> 0 Then
                    sSql &= vbCrLf & " Union All " & vbCrLf
                End If
                sDbName = CType(SvAcct(0), DataTable).Rows(i).Item(0).ToString
                sSql &= "  select distinct '" & sDbName.Replace("'", "''") & "'"
                sSql &= ",  " & (i + 1).ToString("000")
                sSql &= ", [VALUE]"
                sSql &= " FROM [" & sDbName.Replace("]", "]]") & "].dbo.SYS_SET"
                ' A database can give no row or several distinct values for this key, so one
                ' database may give zero or several accounts.
                sSql &= " where rtrim([XM])='使用单位'"
            Next
            ' ORDER BY 1 sorts the accounts by database name, not by the sequence number.
            sSql &= " order by 1"

            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSql
            dtMain = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(dtMain) OrElse dtMain.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("无天高医药管理软件帐套信息!", MsgBoxStyle.Information, "")
                Exit Function
            End If

            AcctCount = dtMain.Rows.Count - 1
            For j = 0 To AcctCount
                ' Rows whose database column is empty are skipped, so fewer accounts than result
                ' rows can come back.
                If CommLib.clsComm.xFormat(dtMain.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    row = dtData.NewRow
                    row("ZtBh") = CommLib.clsComm.xFormat(dtMain.Rows(j).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    row("ZtName") = CommLib.clsComm.xFormat(dtMain.Rows(j).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    row("Database") = CommLib.clsComm.xFormat(dtMain.Rows(j).Item(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    row("ServerName") = cobServer.Text
                    ' m_DataBaseType is the value that OnLoadTree copied from mFormInfo before
                    ' calling this method.
                    row("DBType") = m_DataBaseType
                    ' DispName joins the number and the unit name, as in "1|Unit". iniTranPar
                    ' splits the node text on "|" and takes the part after it as the company name.
                    row("DispName") = CommLib.clsComm.xFormat(dtMain.Rows(j).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "|" & CommLib.clsComm.xFormat(dtMain.Rows(j).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                    dtData.Rows.Add(row)
                End If
            Next
            Return dtData
        Else
            CommLib.ModPub.MsgBox("无天高医药管理软件帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    ''' <summary>
    ''' The base is first called with 0, 0, and later with the real range. The range comes from the
    ''' receipt dates in RKDS_YC_SHJL of the database in m_sConn, so OnLoadTreeItem must set m_sConn
    ''' first.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iYear1, iYear0 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim sSql As String = ""
        sSql = "SELECT DISTINCT year(SHRQ)  "
        sSql &= " FROM   RKDS_YC_SHJL "
        sSql &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim dtMain As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtMain) OrElse dtMain.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        Else
            ' The years are sorted ascending, so the first row is the earliest and the last row
            ' the latest. For 2019, 2020 and 2021 the range passed to the base is 2019 to 2021.
            iYear0 = CType(dtMain.Rows(0).Item(0), Integer)
            iYear1 = CType(dtMain.Rows(dtMain.Rows.Count - 1).Item(0), Integer)
        End If

        MyBase.OnLoadYear(iYear0, iYear1)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim iBegPeriod0 As Integer
        Dim sSql As String = ""
        Dim arr As ArrayList = New ArrayList

        iBegPeriod0 = mFormInfo.iBegYear
        Dim i As Integer
        ' The period list is always the twelve months 1 to 12, whatever the account holds.
        For i = 1 To 12
            arr.Add(i)
        Next

        MyBase.OnLoadPeriod(arr)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The tree is a flat list: each root node shows the account's DispName (column 5) and carries
    ''' the account's DataRow in Tag. GetNode and OnLoadTreeItem both use that Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dtTree As DataTable = Nothing
        dtTree = OnLoadAcctMore()
        If IsNothing(dtTree) Then Exit Sub
        Dim rootNode As TreeNode
        Dim i As Integer
        For i = 0 To dtTree.Rows.Count - 1
            rootNode = TVItems.Nodes.Add(dtTree.Rows(i).Item(5))
            rootNode.Tag = dtTree.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Acts only on account nodes. Column 2 of the row is the database name. The connection string
    ''' is built before OnLoadYear runs, because OnLoadYear queries through m_sConn.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Walks the nodes recursively. A checked leaf whose Tag is an account row starts that
    ''' account's export, and any other node is searched for its children. Accounts are exported in
    ''' tree order.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim treeNodeX As TreeNode
        For Each treeNodeX In e.Nodes
            If treeNodeX.Checked AndAlso treeNodeX.Nodes.Count = 0 AndAlso treeNodeX.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(treeNodeX)
            Else
                GetNode(treeNodeX)
            End If
        Next
    End Function

    ''' <summary>
    ''' Sets the shared account state (vAcct, mDBName, sCompanyName, m_sConn and the client's
    ''' connection) before calling the base batch step. With no "|" in the node text, the whole
    ''' trimmed text becomes the company name.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when the base input check fails. The progress bar must exist before any export,
    ''' because every OnTran method steps it and checks it for a stop. It is also stored in
    ''' mFormInfo.TranPgr.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput() Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim mclsProStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(mclsProStep.OnGetSetp, 0)

        ' Each checked account is handled in turn inside GetNode. The base batch-finish step runs
        ' once, after all of them.
        GetNode(TVItems)
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Writes one account's files. The year and periods are read again from the module values, and
    ''' the export path comes from the temporary export path.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        Dim rtn As Boolean = False
        '1.1 “Define.txt”
        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is given the period count EndPeriod - BegPeriod + 1, which is 12 for
        ' periods 1 to 12. If it fails, the method returns False before any data file is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then Exit Function

        pAvi.xAddStep()

        ' Each data file is written only if its type was selected. A function that fails or is
        ' stopped ends the export before the files after it, and False is returned.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICCate) AndAlso Not OnTranICCate() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICType) AndAlso Not OnTranICType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICItem) AndAlso Not OnTranICItem() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICStock) AndAlso Not OnTranICStock() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBussType) AndAlso Not OnTranICBussType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICBal) AndAlso Not OnTranICBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportICList) AndAlso Not OnTranICList() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportIC_Buy) AndAlso Not OnTranIC_Buy() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportIC_Sale) AndAlso Not OnTranIC_Sale() Then Exit Function
        End If

        mExportClass.OnExportOK()
        Return True
    End Function

    ''' <summary>
    ''' This source has no item types to read, so a file with no rows is written for this type.
    ''' </summary>
    Private Function OnTranICType() As Boolean
        Dim sSql As String = ""
        OnTranICType = False
        If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICType, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICType = True

    End Function

    Private Function OnTranICCate() As Boolean
        Dim sSql As String = ""
        OnTranICCate = False

        ' Columns are passed by position. The empty string and the two 1s fill slots of the
        ' category layout that this source has no data for.
        sSql = "select LBBH,YPLB,'',1,1 from YPLBXXB ORDER BY 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICCate = True
    End Function

    Private Function OnTranICItem() As Boolean
        Dim sSql As String = ""
        OnTranICItem = False

        ' DISTINCT keeps each distinct combination of the selected columns once, so the output has
        ' no repeated item rows. The empty strings and the 0 fill the layout's remaining slots.
        sSql = "SELECT DISTINCT ypbh "
        sSql &= ",ypmc"
        sSql &= ",jx"
        sSql &= ",''"
        sSql &= ",gg"
        sSql &= ",dw"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",0"
        sSql &= " FROM YPDM "
        sSql &= " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICItem = True
    End Function

    Private Function OnTranICStock() As Boolean
        Dim sSql As String = ""
        OnTranICStock = False

        sSql = "SELECT CCKQDM"
        sSql &= ",CCKQ"
        sSql &= " FROM CCKQ"
        sSql &= " ORDER BY 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICStock = True
    End Function

    Private Function OnTranICBussType() As Boolean
        Dim sSql As String = ""
        OnTranICBussType = False

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBussType = True
    End Function

    Private Function OnTranICBal() As Boolean
        Dim sSql As String = ""
        OnTranICBal = False

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBal = True
    End Function

    Private Function OnTranICList() As Boolean
        Dim sSql As String = ""
        OnTranICList = False

        ' Reads the receipt records for CurYear. The left join adds the supplier name where ghdw
        ' matches a supplier code and leaves it NULL where none matches. ORDER BY 4,2,3 sorts by
        ' receipt date, then jsfs, then djh.
        sSql = "SELECT NULL"
        sSql &= ",a.jsfs"
        sSql &= ",a.djh"
        sSql &= ",a.shrq"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",b.KHMC "
        sSql &= ",a.ypbh"
        sSql &= ",a.jj"
        sSql &= ",a.sl"
        sSql &= ",a.je"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= " FROM RKDS_YC_SHJL a "
        sSql &= " LEFT JOIN GHSDM b ON a.ghdw = b.KHBH "
        sSql &= " WHERE year(a.shrq) = " & CurYear
        sSql &= " ORDER BY 4,2,3"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICList = True
    End Function

    ''' <summary>
    ''' Exports purchase-plan detail rows. The header gives the date, YPDM gives the unit and GHSDM
    ''' gives the supplier name.
    ''' </summary>
    Private Function OnTranIC_Buy() As Boolean
        Dim sSql As String = ""
        OnTranIC_Buy = False

        sSql = "SELECT NULL"
        sSql &= ",N.rq"
        sSql &= ",''"
        sSql &= ",S.no"
        sSql &= ",''"
        ' A trimmed GHS shorter than 6 characters is treated as a supplier code and replaced by
        ' the supplier's name: "A01" is looked up, while a 6-character or longer text is kept as
        ' it is.
        sSql &= ",CASE WHEN LEN(RTRIM(S.GHS))<6 THEN P.KHMC  ELSE RTRIM(S.GHS) END "
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",S.ypbh"
        sSql &= ",S.sl"
        sSql &= ",Q.DW"
        sSql &= ",S.dj"
        sSql &= ",S.dj*S.sl"
        sSql &= ",0"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",S.jhbz"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= " FROM CGJH_MX S "
        sSql &= " LEFT JOIN CGJH_MC N  ON S.no = N.no "
        sSql &= " LEFT JOIN YPDM Q on S.ypbh=Q.ypbh "
        sSql &= " LEFT JOIN GHSDM P on RTRIM(S.GHS)=P.KHBH "
        ' A detail row without a matching header has a NULL date, and this filter drops it. Column
        ' 3 is a constant, so the ordering works out to date, then plan number.
        sSql &= " WHERE year(N.rq) = " & CurYear
        sSql &= " Order by 3,2,4"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Buy = True
    End Function

    Private Function OnTranIC_Sale() As Boolean
        Dim sSql As String = ""
        OnTranIC_Sale = False

        sSql = "SELECT NULL"
        sSql &= ",S.RQ"
        sSql &= ",S.SYFS"
        sSql &= ",S.NO"
        sSql &= ",''"
        ' The subquery takes one customer name for the customer code and gives NULL when no
        ' customer matches. It never repeats sale rows the way a join could.
        sSql &= ",(SELECT top 1 KHMC FROM KHDM WHERE KHBH=S.KHBH) as S "
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",S.YPBH"
        sSql &= ",S.SL"
        sSql &= ",Q.DW"
        sSql &= ",S.DJ"
        sSql &= ",S.JE"
        sSql &= ",0"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= ",''"
        sSql &= " FROM XSFP S "
        sSql &= " LEFT JOIN YPDM Q  ON S.YPBH = Q.YPBH "
        sSql &= " WHERE year(S.RQ) = " & CurYear
        ' Rows are sorted by SYFS, then date, then document number.
        sSql &= " Order by 3,2,4"

        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranIC_Sale = True
    End Function

    ''' <summary>
    ''' Val turns the enum into a Double. ArrayList.Contains compares with Equals, so a type matches
    ''' only when the list holds it as a boxed Double; a boxed Integer with the same value does not
    ''' match.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
