' Reads accounting sets from an Access file or from SQL Server databases, lists them in a tree,
' and exports the checked sets' periods, accounts, opening balances and vouchers through the
' shared export class. OnLoadTree picks a loader and tags each tree node with that set's DataRow.
' Selecting a node runs OnLoadYear, which scans CWPZ tables to fill the year range and dict, then
' OnLoadPeriod, which reads dict. OnTranProc walks the checked nodes, setting vAcct, mZTNO and the
' connection before each batch. The SQL built by the export steps reads mZTNO, m_DataBaseType,
' CurYear, BegPeriod and EndPeriod from fields, so those must be set before the steps run.
Imports SysProg
Imports CommLib
Imports CommLib.clsFormExpand
Imports CommLib.DBExpand
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports p8Form
Imports System.IO

Public Class AccountExportForm2

    Dim mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Private m_sFile As String
    ''' <summary>
    ''' Row taken from a tree node's Tag: column 0 is the set number, 1 the set name and 3 the
    ''' database (the file path for Access rows, the database name for SQL Server rows).
    ''' </summary>
    Private vAcct As DataRow
    Dim pAvi As clsProgress
    ''' <summary>
    ''' These start from the shared globals at construction; OnMyTranProc copies the globals in
    ''' again before each export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Dim iExportInfo As ArrayList = mArrExportInfo
    Dim m_sConn As String
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Keys look like "2024_BegPeriod" and "2024_EndPeriod", and values are two-digit period
    ''' strings. OnLoadYear rebuilds it and OnLoadPeriod reads it, so a year missing from it sends
    ''' OnLoadPeriod to its error handler.
    ''' </summary>
    Dim dict As Dictionary(Of String, Object)
    ''' <summary>
    ''' Set number with single quotes doubled, spliced into every DataDWMC filter of the export
    ''' queries.
    ''' </summary>
    Dim mZTNO As String

    Public Sub New()

        ' 此为 Windows 窗体设计器所必需的。
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The base is called once with Nothing and again with the filled-in settings, which offer
    ''' Access and SQL Server as sources and finance data as the only export kind.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access, CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "*.mdb"
        mFormInfo.AcctFileCaption = "今朝财务数据文件 (*.mdb)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.mdb"
        mFormInfo.DataFileCaption = "今朝财务数据文件 (*.mdb)"
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList

    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' An empty path returns Nothing. On a runtime error the message is shown and the function ends
    ''' with its default value, Nothing.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        If sFile = "" Then Return Nothing

        Return Me.OnLoadDataFile(sFile)
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
    ''' <summary>
    ''' Returns Nothing when the file is missing or holds no set rows. The connection string is also
    ''' kept in m_sConn. The columns must stay in this order, because the tree shows column 2 and
    ''' the transfer code reads columns 0, 1 and 3 by position.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dtRet As DataTable = Nothing

        If Not IO.File.Exists(sFile) Then
            Return dtRet
        End If
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)

        Dim strSQL As String = "select rtrim(DataDWMC),DVMZchina from qiTbleSYDVinfo order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL

        Dim dtTmp As New DataTable
        dtTmp = mFormInfo.MyP8Client.GetDataTable

        Dim dt As New DataTable("AcctData")
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("DispName")
        dt.Columns.Add("Database")

        If IsNothing(dtTmp) OrElse dtTmp.Rows.Count = 0 Then
            MsgBox("无今朝财务软件帐套信息!", MsgBoxStyle.Information)
            Return Nothing
        End If
        Dim i As Integer
        For i = 0 To dtTmp.Rows.Count - 1
            ' Rows whose trimmed set number is blank are skipped, so the result can have fewer
            ' rows than the query returned.
            If clsComm.xFormat(dtTmp.Rows(i)(0), clsComm.iDataFormat.iString) <> "" Then
                Dim dr As DataRow = dt.NewRow
                dr("ZtBh") = clsComm.xFormat(dtTmp.Rows(i)(0), clsComm.iDataFormat.iString)
                dr("ZtName") = clsComm.xFormat(dtTmp.Rows(i)(1), clsComm.iDataFormat.iString)
                dr("DispName") = clsComm.xFormat(dtTmp.Rows(i)(1), clsComm.iDataFormat.iString)
                dr("Database") = sFile
                dt.Rows.Add(dr)
            End If
        Next
        Return dt

    End Function
    ''' <summary>
    ''' Builds the same four positional columns as OnLoadDataFile, plus a connection string per row,
    ''' for every database in the first table returned by xSQL_FindDB for CWKMTBLE. temp is never
    ''' assigned a table, so every failure path returns Nothing and OnLoadTree shows no nodes.
    ''' </summary>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo L0
        Dim dt As New DataTable
        Dim dbs As New ArrayList
        Dim dbi, i As Integer
        Dim temp As DataTable
        Dim sConn As String
        Dim strSQL As String
        Dim dr As DataRow
        Dim dtTmp As DataTable = Nothing

        temp = dtTmp
        strSQL = xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        dtTmp = xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "CWKMTBLE")(0)

        If dtTmp Is Nothing OrElse dtTmp.Rows.Count = 0 Then
            MsgBox("无财务帐套！", MsgBoxStyle.Information)
            Return temp
        End If
        dt.TableName = "AcctData"
        dt.Columns.Add("AcctNum")
        dt.Columns.Add("AcctName")
        dt.Columns.Add("DispName")
        dt.Columns.Add("DBName")
        dt.Columns.Add("sConn")

        Dim tmp
        For dbi = 0 To dtTmp.Rows.Count - 1
            ' Doubling ']' keeps a database name inside its brackets; for example, a]b becomes
            ' [a]]b].
            strSQL = "select rtrim(DataDWMC),DVMZchina from [" & Replace(dtTmp.Rows(dbi)(0).ToString(), "]", "]]") & "].dbo.qiTbleSYDVinfo order by 1"

            mFormInfo.MyP8Client.CommandText = strSQL
            tmp = xSQL_GetRows(mFormInfo.MyP8Client)
            ' xSQL_GetRows is read as a two-dimensional array indexed (field, row), so the upper
            ' bound of dimension 2 is the last row index.
            For i = 0 To UBound(tmp, 2)
                dr = dt.NewRow
                dr("AcctNum") = tmp(0, i)
                dr("AcctName") = tmp(1, i)
                ' The database name goes in front of the set name, which tells apart sets with the
                ' same name that sit in different databases.
                dr("DispName") = dtTmp.Rows(dbi)(0) & " | " & tmp(1, i)
                dr("DBName") = dtTmp.Rows(dbi)(0)
                dr("sConn") = xGetConntionString(ConfigData, m_DataBaseType, dtTmp.Rows(dbi)(0), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                dt.Rows.Add(dr)
            Next
        Next
        If dt Is Nothing Or dt.Rows.Count = 0 Then
            MsgBox("无财务帐套！", MsgBoxStyle.Information)
            Return temp
        End If
        Return dt
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return temp
    End Function
    ''' <summary>
    ''' The incoming year arguments are overwritten. Each user table named CWPZ followed by digits
    ''' is read as four digits of year and two of period; for example, CWPZ202403 gives year 2024
    ''' and period "03". The first match sets the start year, and every match moves the end year, so
    ''' the range follows the order in which the schema rows come back.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0
        MyBase.OnLoadYear(Nothing, Nothing)

        Dim i As Integer

        Dim dt As DataTable = Nothing
        sCompanyName = vAcct(1)
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, CStr(vAcct(3)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Dim Conn = CreateObject("ADODB.Connection")
        '设置连接对象属性 ConnectionString ，必须是上面的连接字符串 
        Conn.ConnectionString = m_sConn
        '设置连接对象属性 CursorLocation 为客户端缓冲数据（2：服务器，3：客户端）
        Conn.CursorLocation = 3
        Conn.Open()
        '打开数据库连接，获取数据库信息集合 
        Dim rst = Conn.OpenSchema(20)
        '只保留用户表
        rst.Filter = "TABLE_TYPE = 'TABLE'"
        dict = New Dictionary(Of String, Object)()
        Dim c As Integer = 0
        ' After the filter, RecordCount and the 1-based AbsolutePosition refer only to the
        ' filtered rows.
        For i = 1 To rst.RecordCount
            '逐行定位并检查表名
            rst.AbsolutePosition = i
            If rst.Fields("Table_Name").Value Like "CWPZ*" Then
                Dim tbName As String = Trim(Replace(rst.Fields("Table_Name").Value, "CWPZ", ""))
                If IsNumeric(tbName) Then
                    c = c + 1
                    If c = 1 Then
                        iStartYear = Mid(tbName, 1, 4)
                        iEndYear = Mid(tbName, 1, 4)
                    Else
                        iEndYear = Mid(tbName, 1, 4)
                    End If
                    ' A year's begin period is written once. For the start year it is the period
                    ' of its first table; later years always begin at "01". The end period is
                    ' overwritten by every table. With tables CWPZ202307, CWPZ202308 and
                    ' CWPZ202401, year 2023 runs from 07 to 08 and year 2024 from 01 to 01.
                    If Not dict.ContainsKey(Mid(tbName, 1, 4) & "_BegPeriod") Then
                        If Mid(tbName, 1, 4) = iStartYear Then
                            dict(Mid(tbName, 1, 4) & "_BegPeriod") = Mid(tbName, 5, 2)
                        Else
                            dict(Mid(tbName, 1, 4) & "_BegPeriod") = "01"
                        End If
                    End If
                    dict(Mid(tbName, 1, 4) & "_EndPeriod") = Mid(tbName, 5, 2)
                End If
            End If
        Next
        rst.Close()
        Conn.Close()

        MyBase.OnLoadYear(iStartYear, iEndYear)
        Return Nothing
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return Nothing
    End Function

    ''' <summary>
    ''' The argument is ignored. The period list comes from dict for the selected begin year, and
    ''' the global iBegPeriod and iEndPeriod are set on the way. For example, "07" and "08" give the
    ''' list {7, 8}.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0
        MyBase.OnLoadPeriod(Nothing)
        Dim dt As DataTable = Nothing

        '虚化期间
        Dim period As New ArrayList
        Dim i As Integer
        CurYear = mFormInfo.iBegYear
        iBegPeriod = CInt(dict(CurYear & "_BegPeriod"))
        iEndPeriod = CInt(dict(CurYear & "_EndPeriod"))
        For i = 0 To iEndPeriod - iBegPeriod
            period.Add(iBegPeriod + i)
        Next
        MyBase.OnLoadPeriod(period)
        Return Nothing
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return Nothing
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        ' The database type is captured here, before any loader runs, and the account, balance and
        ' voucher steps later choose their SQL dialect from it.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = CStr(sFile)

        ' Set-file style always uses the file loader. Otherwise SQL Server lists the sets of every
        ' matching database, and Access reads the one data file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                dt = OnLoadAcctMore()
            Else
                dt = OnLoadDataFile(sFile)
            End If
        End If
        If dt Is Nothing Then Exit Sub
        Dim j As Integer
        Dim tNode As TreeNode
        For j = 0 To dt.Rows.Count - 1
            ' The node text is the display name, and the whole DataRow rides along in Tag for
            ' later steps.
            tNode = TVItems.Nodes.Add(CStr(dt.Rows(j).Item(2)))
            tNode.Tag = dt.Rows(j)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub
    ''' <summary>
    ''' Year must load before period, because OnLoadPeriod reads the dict that OnLoadYear rebuilds.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If Not e.Tag.GetType Is GetType(DataRow) Then Exit Sub
        vAcct = e.Tag
        OnLoadYear(Nothing, Nothing)
        OnLoadPeriod(Nothing)

    End Sub
    ''' <summary>
    ''' Progress steps are set once. For each checked node, the set's row, company name, quoted set
    ''' number and connection are put in place before its batch runs. OnTranBatchOK runs once, after
    ''' all sets are done.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Me.OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        '1. 设置步骤
        Dim vStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vStep.OnGetSetp, 0)
        Dim i As Integer
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(1)
                mZTNO = Replace(CStr(vAcct(0)), "'", "''")
                m_sConn = xGetConntionString(ConfigData, m_DataBaseType, CStr(vAcct(3)), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Fixed order of steps: the define file, then period, project type, project, account, balance
    ''' and voucher. A False from any step except vouchers ends the export before OnExportOK. The
    ''' define file is told the period count EndPeriod - BegPeriod + 1, so periods 7 to 8 give 2.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim vResult As Boolean = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, ".") = False Then Exit Function
        pAvi.xAddStep()
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not Me.OnTranPeriod() Then Exit Function
            ' Reset here so the project-type step starts from zero, and the same field is then
            ' handed to the steps that follow.
            iMaxProjectCount = 0
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not Me.OnTranProjectType() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not Me.OnTranProject() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not Me.OnTranAccount() Then Exit Function
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not Me.OnTranGLBal() Then Exit Function
            ' Not stopped on: a range whose months have no CWPZ table leaves only the ORDER BY,
            ' so the voucher step returns False although there is nothing to export.
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then Me.OnTranGLVoucher()

        End If

        mExportClass.OnExportOK()
        vResult = True
        Return vResult
    End Function
    ''' <summary>
    ''' True when the numeric value of the file type is in the list of selected export files.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Exports twelve monthly periods for CurYear. Like the other steps, it returns False on export
    ''' failure or when the progress dialog was stopped, and it adds one progress step on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        Dim vResult As Boolean = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        vResult = True
        Return vResult
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim vResult As Boolean = False
        Dim strSQL As String = ""

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount) = False Then Return vResult
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        vResult = True
        Return vResult
    End Function
    Private Function OnTranProject() As Boolean
        Dim vResult As Boolean = False
        vResult = True
        Return vResult
    End Function
    ''' <summary>
    ''' Builds one code list from three levels of the CWYE table for CurYear. A level-1 row is KMDM,
    ''' a level-2 row adds ".ZMDM", and a level-3 row adds ".SMDM", each with a matching name
    ''' column. Sub-codes are converted to integers, so KMDM 1001, ZMDM 01 and SMDM 002 give
    ''' 1001.1.2. UNION removes codes repeated across rows, and the result is sorted by the code
    ''' text.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim vResult As Boolean = False
        Dim strSQL As String = ""
        strSQL = ""
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            strSQL += "select distinct KMDM as kmdm"
            strSQL += ",KMMZ"
            strSQL += ",left(KMDM,1)"
            ' The third column is the first digit of the code, and the fourth is its balance
            ' direction: codes starting with 1 or 4 get 1 and all others get -1, so 2201 gives -1.
            strSQL += ",iif(left(KMDM,1)=1 or left(KMDM,1)=4,1,-1)"
            strSQL += ",0"
            strSQL += " from CWYE" & CurYear
            strSQL += " where iif(isnull(KMDM),'',KMDM)<>''"
            strSQL += " and DataDWMC='" & mZTNO & "'"
            strSQL += vbCr & " union " & vbCr
            strSQL += "select distinct KMDM+iif(isnull(ZMDM),'','.'+cstr(clng(ZMDM))) as kmdm"
            strSQL += ",ZMMZ"
            strSQL += ",left(KMDM,1)"
            strSQL += ",iif(left(KMDM,1)=1 or left(KMDM,1)=4,1,-1)"
            strSQL += ",0"
            strSQL += " from CWYE" & CurYear
            strSQL += " where iif(isnull(ZMDM),'',rtrim(ZMDM))<>''"
            strSQL += " and DataDWMC='" & mZTNO & "'"
            strSQL += vbCr & " union " & vbCr
            strSQL += "select distinct KMDM+iif(isnull(ZMDM),'','.'+cstr(clng(ZMDM)))+iif(isnull(SMDM),'','.'+cstr(clng(SMDM)))  as kmdm"
            strSQL += ",SMMZ"
            strSQL += ",left(KMDM,1)"
            strSQL += ",iif(left(KMDM,1)=1 or left(KMDM,1)=4,1,-1)"
            strSQL += ",0"
            strSQL += " from CWYE" & CurYear
            strSQL += " where iif(isnull(SMDM),'',rtrim(SMDM))<>''"
            strSQL += " and DataDWMC='" & mZTNO & "'"

        Else
            ' Same three levels and column order as the Access query, written with CASE, ISNULL
            ' and CONVERT in place of IIF, ISNULL and CLNG.
            strSQL = "select distinct KMDM as kmdm"
            strSQL += ",KMMZ"
            strSQL += ",left(KMDM,1)"
            strSQL += ",case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end "
            strSQL += ",0"
            strSQL += " from CWYE" & CurYear
            strSQL += " where rtrim(isnull(KMDM,''))<>''"
            strSQL += " and DataDWMC='" & mZTNO & "'"

            strSQL += vbCr & " union " & vbCr
            strSQL += "select distinct KMDM+(case when rtrim(isnull(ZMDM,''))<>'' then '.'+convert(nvarchar,(convert(bigint,ZMDM))) else '' end) as kmdm"
            strSQL += ",ZMMZ"
            strSQL += ",left(KMDM,1)"
            strSQL += ",case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end "
            strSQL += ",0"
            strSQL += " from CWYE" & CurYear
            strSQL += " where rtrim(isnull(ZMDM,''))<>''"
            strSQL += " and DataDWMC='" & mZTNO & "'"

            strSQL += vbCr & " union " & vbCr
            strSQL += "select distinct KMDM+(case when rtrim(isnull(ZMDM,''))<>'' then '.'+convert(nvarchar,(convert(bigint,ZMDM))) else '' end)+case when rtrim(isnull(SMDM,''))<>'' then '.'+convert(nvarchar,(convert(bigint,SMDM))) else '' end  as kmdm"
            strSQL += ",SMMZ"
            strSQL += ",left(KMDM,1)"
            strSQL += ",case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end "
            strSQL += ",0"
            strSQL += " from CWYE" & CurYear
            strSQL += " where rtrim(isnull(SMDM,''))<>''"
            strSQL += " and DataDWMC='" & mZTNO & "'"
        End If
        strSQL += vbCr & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount) = False Then Return vResult
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        vResult = True
        Return vResult
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim vResult As Boolean = False
        Dim strSQL As String = ""
        '不要顺序数据时导入期初
        If Not clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            strSQL = "select kmdm,sum(qcye),sum(qcsl) from"
            strSQL += "("
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
                strSQL += "select KMDM+iif(isnull(ZMDM),'','.'+cstr(clng(ZMDM)))+iif(isnull(SMDM),'','.'+cstr(clng(SMDM))) as kmdm"
                strSQL += " ,JE*iif(left(KMDM,1)=1 or left(KMDM,1)=4,1,-1) as qcye"
            Else
                strSQL += "select KMDM+case when rtrim(isnull(ZMDM,''))<>'' then '.'+convert(nvarchar,(convert(bigint,ZMDM))) else '' end+case when rtrim(isnull(SMDM,''))<>'' then '.'+convert(nvarchar,(convert(bigint,SMDM))) else '' end as kmdm"
                strSQL += " ,convert(decimal(18,2),JE)*(case when left(KMDM,1)=1 or left(KMDM,1)=4 then 1 else -1 end) as qcye"
            End If
            strSQL += ",0 as qcsl"
            strSQL += " from CWYE" & CurYear
            ' Format pads to two digits: BegPeriod 7 selects '06', and BegPeriod 1 selects '00'.
            strSQL += " where iperiod='" & Format(BegPeriod - 1, "00") & "' "
            strSQL += " and DataDWMC='" & mZTNO & "'"
            strSQL += ") b"
            strSQL += " group by kmdm"
            strSQL += " order by 1"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount) = False Then Exit Function
            If pAvi.xStoped() Then Exit Function
            pAvi.xAddStep()
        Else
            ' In this branch each period from BegPeriod to EndPeriod gets its own export call. The
            ' sixth argument is False only for the first period, and the progress bar moves one
            ' step after the loop.
            Dim iPeriod As Integer
            For iPeriod = BegPeriod To EndPeriod
                strSQL = ""

                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, iPeriod > BegPeriod, 1) = False Then Exit Function
                If pAvi.xStoped() Then Exit Function
            Next
            pAvi.xAddStep()
        End If

        vResult = True
        Return vResult
    End Function

    ''' <summary>
    ''' For each month in the range, a count query on that month's table decides whether it takes
    ''' part. For example, CurYear 2024 and month 3 name CWPZ202403. The SELECTs of the taking
    ''' months are joined with UNION ALL, which keeps identical voucher lines, and the result is
    ''' sorted by month, the empty column, voucher number and date.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim vResult As Boolean = False
        Dim strSQL As String = ""
        Dim I As Integer

        For I = BegPeriod To EndPeriod

            Dim rtn As String
            Dim Sql As String = "select count(*) from CWPZ" & CurYear & Format(I, "00")

            mFormInfo.MyP8Client.CommandText = Sql
            rtn = xSQL_GetValue(mFormInfo.MyP8Client)
            If rtn <> "" Then
                ' The separator is added only when earlier text exists, so months skipped at the
                ' start leave no leading UNION ALL.
                If I > BegPeriod And strSQL <> "" Then strSQL = strSQL & vbCr & " union all" & vbCr

                ' Column order for the voucher file: a null, the date, its month, an empty string,
                ' voucher number, FDJSL, the full account code built as in the account export,
                ' summary, debit amount, credit amount, two zeros, then zz.
                strSQL = strSQL & "select null"
                strSQL = strSQL & " ,NYR"
                strSQL = strSQL & " ,month(NYR)"
                strSQL = strSQL & " ,''"
                strSQL = strSQL & " ,PZH"
                strSQL = strSQL & " ,FDJSL"
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
                    strSQL = strSQL & " ,KMDM+iif(isnull(ZMDM),'','.'+cstr(clng(ZMDM)))+iif(isnull(SMDM),'','.'+cstr(clng(SMDM)))"
                Else
                    strSQL = strSQL & " ,KMDM+case when rtrim(isnull(ZMDM,''))<>'' then '.'+convert(nvarchar,(convert(bigint,ZMDM))) else '' end+case when rtrim(isnull(SMDM,''))<>'' then '.'+convert(nvarchar,(convert(bigint,SMDM))) else '' end"
                End If
                strSQL = strSQL & " ,ZY"
                strSQL = strSQL & " ,JFJE"
                strSQL = strSQL & " ,DFJE"
                strSQL = strSQL & " ,0"
                strSQL = strSQL & " ,0"
                strSQL = strSQL & " ,zz "
                strSQL = strSQL & " from CWPZ" & CurYear & Format(I, "00")
                strSQL = strSQL & " where DataDWMC='" & mZTNO & "'"

            End If

        Next

        strSQL = strSQL & vbCr & " order by 3,4,5,2"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount) = False Then Exit Function
        If pAvi.xStoped() Then Exit Function
        pAvi.xAddStep()
        vResult = True
        Return vResult
    End Function

End Class
