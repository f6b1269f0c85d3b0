' Lists account sets from a SQL Server source in a tree, then exports the checked sets' periods,
' project types, projects, accounts, balances and vouchers through the shared export class.
' OnLoadTree fills the tree from either a database file's P_ZXTQY_ZT table or the databases that
' hold zw_kmdm, and stores each set's DataRow in its node's Tag. Selecting a node loads the year
' range from zw_pzti and periods 1 to 12. OnTranProc walks the checked nodes and points
' mFormInfo.MyP8Client at each set's database, and OnMyTranProc writes the define file and runs
' each enabled export step in a fixed order, stopping at the first failure. The shared client,
' vAcct and m_sConn carry state between these methods.
Imports System.Windows.Forms
Imports System.Data
Imports p8Form
Imports System.Data.SqlClient
Imports CommLib
Imports SysProg
Imports CommLib.clsExportTran.eExportFileType
Imports CommLib.DBExpand.eDataBaseType
Imports CommLib.clsComm
Imports CommLib.DBExpand

Public Class frmJSMSQL
    Inherits frmP8Form

    ''' <summary>
    ''' Settings handed to the base form; its MyP8Client is the database client that every query
    ''' here runs through, and its connection string is reset before each use.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm

    Private m_sFile As String

    ''' <summary>
    ''' Row of the account set being loaded or exported: column 1 is the company name, column 2 the
    ''' tree text and column 3 the database or file the connection is built on.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Progress window created for each export run in OnTranProc; each export step advances it once
    ''' and checks xStoped so the run can end early.
    ''' </summary>
    Private pAvi As clsProgress

    ''' <summary>
    ''' Snapshots taken when the form is built; OnMyTranProc refreshes them from the shared values
    ''' before exporting.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    Dim m_DataBaseType As eDataBaseType = eDataBaseType.eDB_SQLServer
    Dim iExportInfo As ArrayList = mArrExportInfo

    '连接字符串保存为公用的
    Dim m_sConn As String

    ''' <summary>
    ''' Reset to 0 for each exported set before the project steps, and passed to every
    ''' xExport_ToFile call.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Private dict As Dictionary(Of String, Object)

    Public Sub New()


        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub
    

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is started twice: first with no settings, then with mFormInfo once its collect
        ' type, financial export info and SQL Server database type are set.
        MyBase.OnP8Start(Nothing)

        '初始化子窗口信息
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' 返回所有帐套DataTable
    ''' </summary>
    ''' <param name="sFile">文件串,若为空,返回空</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        ' Any error raised while loading shows a message and yields Nothing; an empty path yields
        ' Nothing without a message.
        On Error GoTo Err
        '填充树
        If sFile = "" Then Return Nothing

        Return OnLoadDataFile(sFile)

Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return Nothing

    End Function

    ''' <summary>
    ''' 从数据库里面取的帐套信息
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable
        Dim dtResult As DataTable = Nothing
        Dim dtAcct As DataTable
        Dim SQL As String

        Dim i As Integer
        Dim newRow As DataRow

        '连接对应帐套数据库取帐套信息
        If Not System.IO.File.Exists(sFile) Then
            Return dtResult
        End If

        ' The file path is used as the database argument of the connection string, and m_sConn
        ' keeps the result.
        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, _
                "", "", txtUID.Text, txtPWD.Text)
        SQL = "select zcmc,qyrq,zxtmc,zcm,zcrq from P_ZXTQY_ZT"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = SQL

        dtAcct = New DataTable
        dtAcct = mFormInfo.MyP8Client.GetDataTable()

        dt = New DataTable
        dt.TableName = "SQLData"
        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("DispName")
        dt.Columns.Add("Database")


        If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then
            MsgBox("无新兴财务帐套信息!", MsgBoxStyle.Information)
        Else
            For i = 0 To dtAcct.Rows.Count - 1
                ' Rows with an empty name are skipped but still use up a number, because ZtBh
                ' comes from the loop index: if only rows 0 and 2 are kept, they become 001 and
                ' 003.
                If xFormat(dtAcct.Rows(i)(0)) <> "" Then
                    newRow = dt.NewRow
                    newRow("ZtBh") = Strings.Format(i + 1, "000")
                    newRow("ZtName") = xFormat(dtAcct.Rows(i)(0))
                    newRow("DispName") = xFormat(dtAcct.Rows(i)(0))
                    ' The file path goes into column 3, which OnLoadYear and OnTranProc later pass
                    ' back as the connection's database.
                    newRow("Database") = sFile

                    dt.Rows.Add(newRow)
                End If
            Next
            dtResult = dt
        End If

        Return dtResult
    End Function

    ''' <summary>
    ''' 返回所有帐套DataTable 金3账套
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo Err

        Dim dt As DataTable = Nothing
        '填充树
        Dim dtAcct As New DataTable

        Dim newRow As DataRow
        Dim i As Integer
        Dim islist As New ArrayList
        Dim sConn As String
        Dim retDT As DataTable = dt


        sConn = xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, _
            "", "", txtUID.Text, txtPWD.Text)

        '取数据库中的所用相关的帐套信息
        dt = xSQL_FindDB(eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "zw_kmdm", 0)(0)


        If (dt Is Nothing OrElse dt.Rows.Count = 0) Then
            MsgBox("无金三门财务帐套！", MsgBoxStyle.Information)
            Return retDT
        End If


        dtAcct.TableName = "AcctData"
        dtAcct.Columns.Add("AcctNum")
        dtAcct.Columns.Add("AcctName")
        dtAcct.Columns.Add("DispName")
        dtAcct.Columns.Add("DBName")
        dtAcct.Columns.Add("sConn")

        For i = 0 To dt.Rows.Count - 1
            newRow = dtAcct.NewRow

            ' Numbering here is not padded, so the first set is 1 rather than 001.
            newRow("AcctNum") = i + 1
            newRow("AcctName") = dt.Rows(i)(0)
            newRow("DispName") = dt.Rows(i)(0)
            newRow("DBName") = dt.Rows(i)(0)
            ' Each set keeps its own connection string in column 4, while column 3 holds the
            ' database name that OnLoadYear and OnTranProc read.
            newRow("sConn") = xGetConntionString(ConfigData, m_DataBaseType, _
                CType(dt.Rows(i)(0), String), cobServer.Text, _
                "", "", txtUID.Text, txtPWD.Text)

            dtAcct.Rows.Add(newRow)
        Next

        If (dtAcct Is Nothing Or dtAcct.Rows.Count = 0) Then
            MsgBox("无金三门财务帐套！", MsgBoxStyle.Information)
            Return retDT
        End If


        Return dtAcct

' Any error shows its message and returns Nothing.
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Return retDT

    End Function

 
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        On Error GoTo Err

        ' The base is first cleared with 0,0; if the query has no rows, the later call also
        ' receives 0,0 because BegYear and EndYear keep their default value.
        MyBase.OnLoadYear(0, 0)

        Dim SQL As String = ""
        Dim dt As DataTable
        Dim BegYear As Integer
        Dim EndYear As Integer

        m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, _
                "", "", txtUID.Text, txtPWD.Text)

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        '取年度信息
        SQL = "Select distinct fyear "
        SQL += " from zw_pzti "
        SQL += " order by 1"

        mFormInfo.MyP8Client.CommandText = SQL
        dt = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical)
        Else
            ' The distinct years are sorted, so the first row is the earliest and the last row the
            ' latest: years 2018, 2019 and 2021 give the range 2018 to 2021.
            BegYear = CType(dt.Rows(0)(0), Integer)
            EndYear = CType(dt.Rows(dt.Rows.Count - 1)(0), Integer)
        End If

        MyBase.OnLoadYear(BegYear, EndYear)

        Exit Function

Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function
 

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo Err

        MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer
        Dim dtFirst As DataTable = Nothing
        Dim arrIntPeriod As New ArrayList

        ' The year comes from mFormInfo.iBegYear, and all twelve months are always offered: i runs
        ' from 0 to 11 and adds 1 through 12.
        CurYear = mFormInfo.iBegYear
        iBegPeriod = 1
        iEndPeriod = 12

        For i = 0 To iEndPeriod - iBegPeriod
            arrIntPeriod.Add(iBegPeriod + i)
        Next

        MyBase.OnLoadPeriod(arrIntPeriod)
        Exit Function
Err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim dtAcct As DataTable = Nothing

        On Error GoTo Err

        ' The file query is used for the account collect style or for database types other than
        ' SQL Server; SQL Server in any other style lists databases on the server instead.
        m_DataBaseType = mFormInfo.eDataBaseType

        '添加从SQL中选择账套对话框

        TVItems.Nodes.Clear()


        m_sFile = sFile

        '填充树
        If mFormInfo.eCollectStyle = eCollectStyle.eAcct Then
            dtAcct = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = eDataBaseType.eDB_SQLServer Then
                dtAcct = OnLoadAcctMore()
            Else
                dtAcct = OnLoadDataFile(sFile)
            End If
        End If

        If dtAcct Is Nothing Then Exit Sub

        Dim tvNode As TreeNode
        For i As Integer = 0 To dtAcct.Rows.Count - 1
            ' Node text is column 2 (DispName), and the whole row is kept in Tag, which
            ' OnLoadTreeItem and OnTranProc read back.
            tvNode = TVItems.Nodes.Add(dtAcct.Rows(i)(2))
            tvNode.Tag = dtAcct.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        OnSelectFristAcct((TVItems))
        Exit Sub

Err:
        MsgBox(Err.Description(), MsgBoxStyle.Critical)
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        '加载年度信息


        If e.Tag.GetType Is GetType(DataRow) Then
            ' Only DataRow tags are handled; years are loaded before periods, which take their
            ' year from mFormInfo.iBegYear.
            vAcct = e.Tag
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
            sCompanyName = vAcct(1)

        End If

    End Sub


    Public Overrides Function OnTranProc() As Boolean
        Dim pStep As clsProStep

        ' If the input check fails, nothing is exported and no progress window is created.
        If Not OnCheckInput() Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        pStep = New clsProStep(Me)

        '设置主进度条
        pAvi.xSetProgressStep(pStep.OnGetSetp)


        ' Checked nodes are exported in tree order; each one sets the company name, sets mZTNO
        ' from column 0 and sets the client connection before its batch runs.
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then

                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sCompanyName = vAcct(1)
                mZTNO = vAcct(0)
                ' Builds m_sConn on the database of this checked set.
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), cobServer.Text, _
                        "", "", txtUID.Text, txtPWD.Text)
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                '执行转换

                OnTranBatch()
            End If
        Next

        ' Called once after all checked sets, not once per set.
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Number of the set being exported, taken from column 0 of its row.
    ''' </summary>
    Dim mZTNO As String

    Public Overrides Function OnMyTranProc() As Boolean
        
        ' Reloads year, periods, export path and export list from the shared values, so each set
        ' uses the current selection.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count passed is EndPeriod - BegPeriod + 1, so 1 to 12 gives 12; if the define
        ' file fails, the method ends returning False.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
        iExportInfo, EndPeriod - BegPeriod + 1, CurYear, _
        BegPeriod, EndPeriod) Then
            Exit Function
        End If


        pAvi.xAddStep()



        '账表信息
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            '选择导出期间信息
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                ' Steps run in this order and only when their file type is enabled; the first step
                ' that fails or is stopped ends the method with False, which skips the later files
                ' and OnExportOK.
                If Not OnTranPeriod() Then Exit Function
            End If


            iMaxProjectCount = 0

            If CheckExportFile(eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            '项目信息
            If CheckExportFile(eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If


            '导出科目信息
            If CheckExportFile(eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            '导出科目余额信息
            If CheckExportFile(eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If


            If CheckExportFile(eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If

        ' Reached only when every enabled step succeeded.
        mExportClass.OnExportOK()


        OnMyTranProc = True
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tests whether the numeric value of the file type is in the shared list of enabled types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

 
    Private Function OnTranPeriod() As Boolean
        Dim sErr As String = ""
        OnTranPeriod = False

        ' Writes twelve monthly periods for CurYear; a false result or a stop request returns
        ' False, otherwise the progress bar moves one step. The project steps below follow the
        ' same pattern.
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sErr As String = ""
        OnTranProjectType = False

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sErr, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean
        Dim sErr As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportProject, mFormInfo.MyP8Client, sErr, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function

        pAvi.xAddStep()

        OnTranProject = True
    End Function

    '导出科目
    Private Function OnTranAccount() As Boolean
        Dim SQL As String = ""

        OnTranAccount = False

        ' Columns: trimmed code, name, first character of the code as the category, direction (1
        ' when fjdfx is 1, otherwise -1), a 0, the parent code, the level, and a leaf flag that is
        ' 1 when fifmx is 0.
        SQL = " SELECT  rtrim(a.[fkmdm]), a.[fkmmc],left( a.[fkmdm],1),case when  a.[fjdfx]=1 then 1 else -1 end ,0 "
        ' The parent is the numerically largest code of the same year that is a proper prefix of
        ' this one: for 100201, with codes 1002 and 10 present, max gives 1002; a top-level code
        ' gets NULL.
        SQL += ",(SELECT max(convert(int,rtrim([fkmdm])))  FROM [zw_kmdm] where  rtrim(a.[fkmdm]) like rtrim([fkmdm])+'%' and rtrim(a.[fkmdm])>rtrim([fkmdm]) and a.fyear=fyear)"
        SQL += ",a.fkmjb "
        SQL += ", case when a.fifmx =0 then 1 else 0 end "
        SQL += " FROM [zw_kmdm] a "
        SQL += " where  a.fyear = " & CurYear
        SQL += " order by 1"

        ' The query is written as iExportAccount2, although the step is enabled by iExportAccount.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportAccount2, mFormInfo.MyP8Client, SQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False

        Dim strSQL As String = ""

        ' When OnIsZZGLBal holds, every period's row is exported with its opening balance and its
        ' debit and credit amounts, ordered by code then period.
        If OnIsZZGLBal(mFormInfo) Then

            strSQL = "Select  [fkmdm]"
            strSQL += " ,[fterm]"
            strSQL += " ,[fqcye]"
            strSQL += " ,0"
            strSQL += " ,[fjffse]"
            strSQL += " ,[fdffse]"
            strSQL += " ,0"
            strSQL += "  ,0"
            strSQL += "  FROM [zw_kmye]"
            strSQL += "  WHERE [fyear]=" & CurYear
            strSQL += "  Order by 1,2"
        Else
            ' Otherwise only the opening balance of BegPeriod is exported, signed by the account
            ' direction: 500 with fjdfx 2 becomes -500, and a balance with no matching account
            ' also gets -1 because the CASE sees NULL.
            strSQL = "SELECT rtrim(a.[fkmdm])"
            strSQL += ",a.[fqcye] * case when b.[fjdfx]=1 then 1 else -1 end"
            strSQL += ",0" & vbCr
            strSQL += "  FROM [zw_kmye]  a left join [zw_kmdm] b "
            strSQL += " on rtrim(a.[fkmdm])=rtrim(b.[fkmdm])"
            strSQL += "  WHERE a.[fyear]=" & CurYear
            strSQL += "  and a.[fterm]= " & BegPeriod
            strSQL += "  Order by 1,2"
        End If

        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""

        OnTranGLVoucher = False

        strSQL = "SELECT null"
        ' Builds the date as year-term-day without zero padding, so year 2020, term 3 and day 5
        ' give 2020-3-5.
        strSQL += ",rtrim(convert(char(10),b.fyear))+'-'+rtrim(convert(char(10),b.fterm))+'-'+rtrim(convert(char(10),b.fri))"
        strSQL += ",b.fterm"
        strSQL += ",'记帐'"
        strSQL += ",b.fpzbh"
        strSQL += ",b.ffjzs"
        strSQL += ",rtrim(a.fkmdm)"
        strSQL += ",a.fzy"
        strSQL += ",a.fjfje"
        strSQL += ",a.fdfje"
        strSQL += ",0"
        strSQL += ",0"
        strSQL += ",b.fjz " & vbCr
        ' Lines in zw_pzti are joined to headers in zw_pzto by fpzxh and year; because the filter
        ' tests b.fterm, lines without a header drop out.
        strSQL += " FROM zw_pzti a left join zw_pzto b "
        strSQL += "  on a.fpzxh=b.fpzxh and a.fyear=b.fyear "
        strSQL += " WHERE b.fterm between " & BegPeriod & " and " & EndPeriod & " " & vbCr
        strSQL += " and a.fyear =" & CurYear
        ' Sorted by period, then the fixed text column, then voucher number fpzbh, then date.
        strSQL += " order by 3,4,5,2"

        ' Same pattern as the other steps: failure or a stop request returns False, and success
        ' advances the progress bar.
        If Not mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function
End Class
