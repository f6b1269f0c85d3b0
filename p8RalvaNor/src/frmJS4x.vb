' Exports account sets from an accounting program through the p8Form base form. It first checks
' two ODBC entries in the current user's registry to find data sources. It then lists account
' sets, either from one chosen .db file or from every SQL Server database that holds a zw_xt_szztt
' table, and shows each set as a node in TVItems. Selecting a node copies the row's code,
' database, year and BMCD value into shared fields and points mFormInfo.MyP8Client at that
' database. On transfer, OnTranProc walks the tree, and for each checked leaf iniTranPar reloads
' those fields before starting the base batch. OnMyTranProc, which reads those fields, writes the
' define file and then runs the period, project type, project, account, balance and voucher steps
' in that order, each handing SQL built from the shared fields to mExportClass through the one
' MyP8Client connection.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsP8App
Imports System.IO
Imports p8Form

Public Class frmJS4x
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the single query object for
    ''' the whole form, so each loader sets its ConnectionString before setting CommandText.
    ''' </summary>
    Private mFormInfo As New clsForm

    Private m_vBegDate() As Date
    Private m_sConn As String = ""
    Private mDBName As String = ""
    Private vAcct As DataRow
    ''' <summary>
    ''' Copy of mFormInfo.eDataBaseType, refreshed in OnLoadTree. It decides whether account sets
    ''' come from a file or from a server, and whether OnTranProjectType emits English or Chinese
    ''' type names. It is also written into every account row's DBType column.
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Created in OnTranProc before the tree is walked. Every export step checks its xStoped flag
    ''' and advances it with xAddStep.
    ''' </summary>
    Private pAvi As CommLib.clsProgress

    Private m_dbArr() As ArrayList = Nothing
    Private sBegDate, sEndDate, strDate As String
    ''' <summary>
    ''' Filled from the base form in OnMyTranProc. OnLoadPeriod also sets BegPeriod and EndPeriod to
    ''' 1 and 12.
    ''' </summary>
    Private CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer

    Private iExportInfo As ArrayList     '导出数据信息类型
    ''' <summary>
    ''' Number of auxiliary columns (B, E, C, X) passed to the account, balance and voucher exports.
    ''' It also sets how many blank columns and order-by positions OnTranGLBal adds.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Loop counter shared at class level. OnTranGLBal uses it because it declares no local i.
    ''' </summary>
    Private i As Integer
    Private sBegPeriod As String         '记录的实际开始月份

    Private TmpData As DataTable
    Private sql As String = ""
    ''' <summary>
    ''' sYear, sID and sBMCD hold columns 6 (Year), 0 (ZtBh) and 7 (BMCD) of the selected account
    ''' row. Every export query filters on sID.
    ''' </summary>
    Private sYear As Integer
    Private sID As String
    Private sBMCD As String

    ''' <summary>
    ''' Doubles single quotes so the value can sit inside a '...' SQL literal; for example O'Neil
    ''' becomes O''Neil. Null and DBNull both convert to an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Brackets a database name for use as an identifier and doubles any ']' inside it, so a]b
    ''' becomes [a]]b].
    ''' </summary>
    Private Shared Function SqlName(ByVal value As Object) As String
        Return "[" & Convert.ToString(value).Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Declares the two supported database types, financial export only, Anywhere as the default
    ''' type, and a *.db file picker. The filled settings are passed to the base form after the
    ''' first call has passed Nothing.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_AnyWhere, DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere
        m_DataBaseType = mFormInfo.eDataBaseType

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.db"
        mFormInfo.DataFileCaption = "Anywhere数据文件(*.db)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Each of the two ODBC entries whose Driver value is non-empty adds one hashtable with a
    ''' display name in sName and a database type in sPara. The first entry maps to Anywhere and the
    ''' second to SQL Server. If neither entry exists, the list is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim ph As New Hashtable
        Dim p8Search As New ArrayList
        Dim sAcctDBType As String = ""
        Dim sName As String = ""
        Dim vDriver As String = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\Sjgy_sjzt", "Driver", ""))

        If vDriver <> "" Then
            sName = "金沙财务@单机版4x@(Anywhere)"
            ' sAcctDBType is a String, so the enum is stored as its number in text form, which
            ' OnAutoSearch later turns back with CInt.
            sAcctDBType = DBExpand.eDataBaseType.eDB_AnyWhere
            ph = New Hashtable
            ph.Add("sName", sName)
            ph.Add("sPara", sAcctDBType)
            p8Search.Add(ph)
        End If

        vDriver = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\ZW_DQ", "Driver", ""))
        If vDriver <> "" Then
            sName = "金沙财务@网络版4x@(Anywhere)"
            sAcctDBType = DBExpand.eDataBaseType.eDB_SQLServer
            ph = New Hashtable
            ph.Add("sName", sName)
            ph.Add("sPara", sAcctDBType)
            p8Search.Add(ph)
        End If

        Return p8Search
    End Function

    ''' <summary>
    ''' Reads the database type from the first '|'-separated field of StartPara. It returns True
    ''' only when that field is non-empty and converts. Any conversion error jumps to myError,
    ''' leaving the result False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo myError
        OnAutoSearch = False

        If StartPara <> "" Then
            Dim Paras As Array = StartPara.Split("|")
            If Paras(0) = "" Then Exit Function
            mFormInfo.eDataBaseType = CInt(Paras(0))
            OnAutoSearch = True
        End If
        Exit Function
myError:
    End Function

    ''' <summary>
    ''' Lists the account sets inside a single Anywhere .db file. A missing file, an empty result or
    ''' any error all return the column-less table assigned at the start, because the function's
    ''' return variable still holds that first object after vAcctView is reassigned. OnLoadTree then
    ''' simply adds no nodes.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo myError
        Dim vAcctView As DataTable = New DataTable
        Dim sql As String = ""
        OnLoadAcctFile = vAcctView
        If Not File.Exists(sFile) Then Exit Function
        Dim vConstr As String = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)

        ' Result columns are 0 ztdm, 1 the display text "ztdm|ztmc(year of qyrq)", 2 dwmc, 3 that
        ' year as text, 4 the file path and 5 bmcd. The loop below depends on these positions.
        sql = " select ztdm"
        sql += ",ztdm + '|' + ztmc + '(' + convert(varchar(4),datepart(yy,qyrq)) + ')'"
        sql += ",dwmc"
        sql += ",convert(varchar(4),datepart(yy,qyrq))"
        ' The file path is selected as a constant, so each row carries it as Database. iniTranPar
        ' later uses it to build the connection string.
        sql += ",'" & SqlText(sFile) & "'"
        sql += ",bmcd"
        sql += " from zw_xt_szztt"
        sql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = vConstr
        mFormInfo.MyP8Client.CommandText = sql
        vAcctView = mFormInfo.MyP8Client.GetDataTable()

        ' Column order must match OnLoadAcct exactly. OnLoadTree reads column 5 (DispName) as the
        ' node text, and OnLoadTreeItem and iniTranPar read columns 0, 2, 6 and 7 by position.
        Dim xDataView As New DataTable
        xDataView.TableName = "AcctData"
        xDataView.Columns.Add("ZtBh")
        xDataView.Columns.Add("ZtName")
        xDataView.Columns.Add("Database")
        xDataView.Columns.Add("ServerName")
        xDataView.Columns.Add("DBType")
        xDataView.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        xDataView.Columns.Add("DispName")
        xDataView.Columns.Add("Year")
        xDataView.Columns.Add("BMCD")

        If IsNothing(vAcctView) OrElse vAcctView.Rows.Count = 0 Then
            ModPub.MsgBox("无金沙财软件帐套信息!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly)
            Return OnLoadAcctFile
        End If

        Dim j As Integer, NewRow As DataRow
        For j = 0 To vAcctView.Rows.Count - 1
            ' Rows with an empty ztdm are skipped, so they never become tree nodes.
            If clsComm.xFormat(vAcctView.Rows(j).Item(0), clsComm.iDataFormat.iString) <> "" Then
                NewRow = xDataView.NewRow
                NewRow.Item("ZtBh") = clsComm.xFormat(vAcctView.Rows(j).Item(0), clsComm.iDataFormat.iString)
                NewRow.Item("ZtName") = clsComm.xFormat(vAcctView.Rows(j).Item(2), clsComm.iDataFormat.iString)
                NewRow.Item("Database") = clsComm.xFormat(vAcctView.Rows(j).Item(4), clsComm.iDataFormat.iString)
                NewRow.Item("ServerName") = cobServer.Text
                NewRow.Item("DBType") = m_DataBaseType
                NewRow.Item("DispName") = clsComm.xFormat(vAcctView.Rows(j).Item(1), clsComm.iDataFormat.iString)
                NewRow.Item("Year") = clsComm.xFormat(vAcctView.Rows(j).Item(3), clsComm.iDataFormat.iInteger)
                NewRow.Item("BMCD") = clsComm.xFormat(vAcctView.Rows(j).Item(5), clsComm.iDataFormat.iString)
                xDataView.Rows.Add(NewRow)
            End If
        Next
        Return xDataView
myError:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Server mode. It connects to master, lists the user databases, keeps only those that contain
    ''' a user table named zw_xt_szztt, and unions the account-set query across them. Each database
    ''' name is written into column 4 so a row knows where it came from. Every early exit returns
    ''' the empty table with the full column set.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo myError
        '获取所有帐套信息(含帐套号、Database)
        Dim i As Integer
        Dim xDataView As New DataTable
        xDataView.TableName = "AcctData"
        xDataView.Columns.Add("ZtBh")
        xDataView.Columns.Add("ZtName")
        xDataView.Columns.Add("Database")
        xDataView.Columns.Add("ServerName")
        xDataView.Columns.Add("DBType")
        xDataView.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        xDataView.Columns.Add("DispName")
        xDataView.Columns.Add("Year")
        xDataView.Columns.Add("BMCD")
        OnLoadAcct = xDataView

        Dim mConStr As String
        ' When bolConWithServer is True, the server comes from cobServer alone; otherwise the
        ' server is assembled from the IP, instance and port boxes.
        If bolConWithServer = True Then
            mConStr = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            mConStr = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        Dim sTmpSql As String = "Select name from sysdatabases where name not in ('master','model','tempdb')"
        Dim viewTmp As DataTable, mDB As DataTable

        '1.遍历所有数据库
        mFormInfo.MyP8Client.ConnectionString = mConStr
        mFormInfo.MyP8Client.CommandText = sTmpSql
        viewTmp = mFormInfo.MyP8Client.GetDataTable ' 获取所有数据库,形成一个表
        If IsNothing(viewTmp) OrElse viewTmp.Rows.Count <= 0 Then Exit Function

        '2.排除不必备的表
        sTmpSql = ""

        For i = 0 To viewTmp.Rows.Count - 1
            If i <> 0 Then sTmpSql += vbCrLf & " union all " & vbCrLf
            ' For databases A and B this builds "Select distinct 'A' from [A].dbo.sysobjects where
            ' type ='U' and name ='zw_xt_szztt' union all Select distinct 'B' ...". A database
            ' without the table contributes no row, and distinct keeps one row per database. An
            ' error in any part of the union goes to myError.
            sTmpSql &= " Select distinct '" & SqlText(viewTmp.Rows(i).Item(0)) & "' from " & SqlName(viewTmp.Rows(i).Item(0)) & ".dbo.sysobjects"
            sTmpSql += " where type ='U'"
            sTmpSql += " and name ='zw_xt_szztt'"
        Next
        ' The order by applies to the whole union, not only to the last select.
        sTmpSql += " Order by 1 "

        '3.再次查询数据库
        mFormInfo.MyP8Client.ConnectionString = mConStr
        mFormInfo.MyP8Client.CommandText = sTmpSql
        mDB = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(mDB) OrElse mDB.Rows.Count <= 0 Then Exit Function

        '4.遍历各数据库下的帐套信息
        sTmpSql = ""
        Dim j As Integer
        Dim NewRow As DataRow

        For j = 0 To mDB.Rows.Count - 1
            If j <> 0 Then sTmpSql += vbCrLf & " union all " & vbCrLf '多个库
            sTmpSql += " select ztdm"
            sTmpSql += ",ztdm + '|' + ztmc + '(' + convert(varchar(4),datepart(yy,qyrq)) + ')'"
            sTmpSql += ",dwmc"
            sTmpSql += ",convert(varchar(4),datepart(yy,qyrq))"
            ' The database name is selected as a literal so it lands in column 4 (Database), the
            ' same position the file loader uses for the file path.
            sTmpSql += ",'" & SqlText(mDB.Rows(j).Item(0)) & "'"
            sTmpSql += ",bmcd"
            sTmpSql += " from " & SqlName(mDB.Rows(j).Item(0)) & ".dbo.zw_xt_szztt"
        Next
        ' Sorts by database name, then by display text.
        sTmpSql += " Order by 5,2"

        '5.再次查询数据库
        mFormInfo.MyP8Client.ConnectionString = mConStr
        mFormInfo.MyP8Client.CommandText = sTmpSql
        viewTmp = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(viewTmp) OrElse viewTmp.Rows.Count = 0 Then
            ModPub.MsgBox("金沙财务软件系统帐套信息丢失!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly)
            Exit Function
        End If

        For j = 0 To viewTmp.Rows.Count - 1
            If clsComm.xFormat(viewTmp.Rows(j).Item(0), clsComm.iDataFormat.iString) <> "" Then
                NewRow = xDataView.NewRow
                NewRow.Item("ZtBh") = clsComm.xFormat(viewTmp.Rows(j).Item(0), clsComm.iDataFormat.iString)
                NewRow.Item("ZtName") = clsComm.xFormat(viewTmp.Rows(j).Item(2), clsComm.iDataFormat.iString)
                NewRow.Item("Database") = clsComm.xFormat(viewTmp.Rows(j).Item(4), clsComm.iDataFormat.iString)
                NewRow.Item("ServerName") = Me.cobServer.Text
                NewRow.Item("DBType") = m_DataBaseType
                NewRow.Item("DispName") = clsComm.xFormat(viewTmp.Rows(j).Item(1), clsComm.iDataFormat.iString)
                NewRow.Item("Year") = clsComm.xFormat(viewTmp.Rows(j).Item(3), clsComm.iDataFormat.iInteger)
                NewRow.Item("BMCD") = clsComm.xFormat(viewTmp.Rows(j).Item(5), clsComm.iDataFormat.iString)
                xDataView.Rows.Add(NewRow)
            End If
        Next
        Return xDataView
myError:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores its arguments. It clears the base year list, then offers only sYear, the year of the
    ''' selected account set, as both the first and the last year. sYear must therefore be set
    ''' before this runs.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo myError
        MyBase.OnLoadYear(sYear, sYear)
        Exit Function
myError:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Always offers months 1 to 12 and resets the BegPeriod and EndPeriod fields to match. The
    ''' real range is read back from the base form in OnMyTranProc.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo myError
        MyBase.OnLoadPeriod(Nothing)
        Dim mArrPeriod As New ArrayList
        Dim iYear, i As Integer

        iYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            mArrPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(mArrPeriod)
        Exit Function
myError:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Rebuilds the tree as flat root nodes, one per account row, with the DataRow kept in Tag.
    ''' Both loaders return a table rather than Nothing, even on failure, so the loop simply runs
    ''' zero times when nothing was found.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo myError
        Dim vAcctView As DataTable, i As Integer
        Dim node As TreeNode

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        vAcctView = Nothing

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            vAcctView = OnLoadAcctFile(sFile)
        Else
            vAcctView = OnLoadAcct()
        End If

        For i = 0 To vAcctView.Rows.Count - 1
            ' Column 5 is DispName, for example "ztdm|ztmc(year)".
            node = TVItems.Nodes.Add(vAcctView.Rows(i).Item(5))
            node.Tag = vAcctView.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
myError:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Only nodes tagged with a DataRow react. It copies the row into the shared fields and then
    ''' reloads the year and period lists. The credentials come from mFormInfo.AcctUid and AcctPwd
    ''' here, while iniTranPar reads them from the text boxes.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        '树形结点单击事件
        If e.Tag.GetType Is GetType(DataRow) Then

            vAcct = e.Tag
            Me.sYear = vAcct.Item(6)
            mDBName = vAcct.Item(2)
            sID = vAcct.Item(0)
            sBMCD = vAcct.Item(7)

            Me.txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", _
                   "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, _
                   Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' The order matters: sYear was set above, and OnLoadYear reads it.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk over the tree. Every checked leaf tagged with a DataRow is exported in turn
    ''' through iniTranPar. Any other node is searched recursively, so checked parents and unchecked
    ''' leaves export nothing themselves. The results of the recursive calls are not used.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim node_i As TreeNode

        For Each node_i In e.Nodes
            If node_i.Checked AndAlso _
                node_i.Nodes.Count() = 0 AndAlso _
                node_i.Tag.GetType Is GetType(DataRow) Then
                GetNode = True

                iniTranPar(node_i)
            Else
                GetNode(node_i)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads one account row into the shared fields, sets the connection for its database and
    ''' starts the base batch. The company name is the text after the first '|', so "01|A(Y)" gives
    ''' "A(Y)" and "01|A|B" gives "A". Text without a '|' is used whole.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        sYear = vAcct.Item(6)

        mDBName = vAcct.Item(2)
        sID = vAcct.Item(0)
        sBMCD = vAcct.Item(7)

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", _
               "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, _
                            Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Returns early when input checks fail. Otherwise it creates a one-bar progress and registers
    ''' it with mFormInfo, so pAvi exists before any export step uses it. It then sets the step
    ''' count, exports each checked account set through GetNode, and finishes with the base
    ''' OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim s As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(s.OnGetSetp())

        GetNode(TVItems)
        Call MyBase.OnTranBatchOK()
    End Function

    Public Overloads Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the numeric value of the file type is in the list of enabled export file
        ' types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    ''' <summary>
    ''' Copies the year, periods, path and info selection from the base form. It writes the define
    ''' file with a period count of EndPeriod - BegPeriod + 1 (months 1 to 12 give 12), then runs
    ''' the enabled steps in a fixed order. A failing or stopped step exits and returns False, so
    ''' OnExportOK is skipped. A failed define file also returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolSuccess As Boolean = False
        m_dbArr = Nothing

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        ' Set here so the account, balance and voucher steps see 4 even when the project type step
        ' is disabled.
        iMaxProjectCount = 4

        bolSuccess = False

        pAvi.xSetTipText("正在创建主文件...")

        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, _
                                     EndPeriod - BegPeriod + 1, _
                                     CurYear, _
                                     BegPeriod, EndPeriod) = False Then
        Else
            pAvi.xAddStep()

            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
            End If

            Call mExportClass.OnExportOK()
            bolSuccess = True
        End If
        Return bolSuccess
    End Function

    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        ' Exports 12 monthly periods of CurYear. The result is False when the export fails or the
        ' user stopped the progress.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
        Else
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False

        ' OnMyTranProc also sets the count. The account, balance and voucher steps read it, so
        ' they see 4 even when this step does not run.
        iMaxProjectCount = 4

        sSql = ""
        ' Each union part yields at most one row, and only when that table holds any row for the
        ' account set, so only auxiliary types that are actually used are exported. The two
        ' branches differ only in the type names. The letters B, E, C and X are the same ones used
        ' by OnTranProject and OnTranAccount.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_AnyWhere Then
            sSql += " SELECT distinct 'B','Department'"
            sSql += " from zw_zd_bmdyb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT distinct 'E','Employee'"
            sSql += " from zw_zd_wlgrb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT distinct 'C','Customer'"
            sSql += " from zw_zd_wldwb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT distinct 'X','Item'"
            sSql += " from zw_zd_xmdyb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " order by 1"
        Else
            sSql += " SELECT distinct 'B','部门核算'"
            sSql += " from zw_zd_bmdyb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT distinct 'E','人员核算'"
            sSql += " from zw_zd_wlgrb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT distinct 'C','往来核算'"
            sSql += " from zw_zd_wldwb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT distinct 'X','项目核算'"
            sSql += " from zw_zd_xmdyb"
            sSql += " where ztdm='" & SqlText(sID) & "'"

            sSql += vbCrLf & " order by 1"
        End If

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi) = False Then
        Else
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False


        ' Columns are type letter, code, name, parent code, level and leaf flag. Only department
        ' codes get a hierarchy, derived from sBMCD by the clsComm helpers; the other types are
        ' flat, with an empty parent, level 1 and leaf 1.
        sSql = " SELECT 'B'"
        sSql += " ,bmdm"
        sSql += " ,bmmc"
        sSql += " ," & clsComm.xGetParentCode(m_DataBaseType, "bmdm", Trim(sBMCD), "")
        sSql += " ," & clsComm.xGetCodeLevel(m_DataBaseType, "bmdm", Trim(sBMCD), "")
        '是否为最后节点
        sSql += " ,(select case when count(*)>1 then 0 else 1 end "
        sSql += " from zw_zd_bmdyb "
        sSql += " where ztdm='" & SqlText(sID) & "' "
        sSql += " and bmdm like b.bmdm+'%'"
        sSql += ")"
        sSql += " from zw_zd_bmdyb b"
        sSql += " where ztdm='" & SqlText(sID) & "'"
        sSql += " and bmdm<>''"

        sSql += vbCrLf & " union all" & vbCrLf
        sSql += " SELECT 'E'"
        ' The employee code is the department code followed by rydm, so the same rydm under two
        ' departments stays distinct. The balance and voucher queries build this code the same
        ' way.
        sSql += " ,bmdm + rydm"
        sSql += " ,ryxm"
        sSql += " ,''"
        sSql += " ,1"
        sSql += " ,1"
        sSql += " from zw_zd_wlgrb"
        sSql += " where ztdm='" & SqlText(sID) & "'"

        sSql += vbCrLf & " union all" & vbCrLf
        sSql += " SELECT 'C'"
        sSql += " ,dwdm"
        sSql += " ,dwmc"
        sSql += " ,''"
        sSql += " ,1"
        sSql += " ,1"
        sSql += " from zw_zd_wldwb"
        sSql += " where ztdm='" & SqlText(sID) & "'"
        sSql += " and dwdm<>''"

        sSql += vbCrLf & " union all" & vbCrLf
        sSql += " SELECT 'X'"
        sSql += " ,xmdm"
        sSql += " ,xmmc"
        sSql += " ,''"
        sSql += " ,1"
        sSql += " ,1"
        sSql += " from zw_zd_xmdyb"
        sSql += " where ztdm='" & SqlText(sID) & "'"

        sSql += vbCrLf & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi) = False Then
        Else
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        OnTranAccount = False

        '0"科目代码"
        '1"科目名称"
        '2"科目类别" 1.资产 2.负债 3.所有者权益 4.成本 5.损益类 6.共同类
        '3"科目方向"
        '4"所设辅助数"
        '5"是否有部门核算"
        '6"是否有人员核算"
        '7"是否有往来核算"
        '8"是否有项目核算"

        sSql = "SELECT kmdm"
        sSql += ",kmmc"
        ' Any kmlx not listed falls into category 6.
        sSql += ",case when kmlx='资产' then 1"
        sSql += "  when kmlx='负债' then 2"
        sSql += "  when kmlx='权益' then 3"
        sSql += "  when kmlx='成本' then 4"
        sSql += "  when kmlx='损益' then 5"
        sSql += "  else 6 end "
        ' A debit direction (借) gives 1, and anything else gives -1.
        sSql += ",Case when jdbz = '借' then 1 else -1 end"
        sSql += ",datalength(hslx) / 4"
        ' Accounts using personal accounting (个人) are also marked for departments, because
        ' employee codes include the department code. Column 7 marks C only when 往来 appears
        ' without 个人.
        sSql += ",case when hslx like '%部门%' or hslx like '%个人%' then 'B' else NULL end"
        sSql += ",case when hslx like '%个人%' then 'E' else NULL end"
        '往来核算外的往来机构
        sSql += ",case when hslx like '%往来%' and not hslx like '%个人%' then 'C' else NULL end"
        sSql += ",case when hslx like '%项目%' then 'X' else NULL end"
        sSql += " FROM zw_xt_kmdyb"
        sSql += " where ztdm='" & SqlText(sID) & "'"
        sSql += " Order By 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, , iMaxProjectCount) = False Then
        Else
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function


    ''' <summary>
    ''' OnIsZZGLBal picks one of two paths. The first calls the exporter once per period, with an
    ''' empty query, passing True as the flag for every period after the first. The second builds
    ''' one opening-balance query for BegPeriod across six tables, with columns kmdm, B, E, C, X,
    ''' qcye and qcsl.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, i > BegPeriod, 1) = False Then
                    Exit Function
                Else
                    If pAvi.xStoped Then Exit Function
                End If
            Next
            pAvi.xAddStep()
        Else
            sSql = "SELECT kmdm "
            ' Only this first select adds its blanks from iMaxProjectCount. The other selects
            ' hard-code four auxiliary columns, so the union lines up only while the count is 4.
            For i = 1 To iMaxProjectCount
                sSql += ",''"
            Next

            sSql += ",qcye"
            sSql += ",qcsl"
            sSql += " FROM zw_zz_zzsjb"
            sSql += " where ztdm='" & SqlText(sID) & "'"
            ' Format gives two digits, so period 1 matches yfff '01'.
            sSql += " and yfff='" & Format(BegPeriod, "00") & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT kmdm "
            sSql += ",bmdm"
            sSql += ",''"
            sSql += ",''"
            sSql += ",''"
            sSql += ",qcye"
            sSql += ",qcsl"
            sSql += " FROM zw_zz_bmzzb"
            sSql += " where ztdm='" & SqlText(sID) & "'"
            sSql += " and yfff='" & Format(BegPeriod, "00") & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT kmdm "
            sSql += ",bmdm"
            sSql += ",bmdm+rydm"
            sSql += ",''"
            sSql += ",''"
            sSql += ",qcye"
            sSql += ",qcsl"
            sSql += " FROM zw_zz_grwlz"
            sSql += " where ztdm='" & SqlText(sID) & "'"
            sSql += " and yfff='" & Format(BegPeriod, "00") & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT kmdm "
            sSql += ",bmdm"
            sSql += ",''"
            sSql += ",dwdm"
            sSql += ",''"
            sSql += ",qcye"
            sSql += ",qcsl"
            sSql += " FROM zw_zz_dwwlz"
            sSql += " where ztdm='" & SqlText(sID) & "'"
            sSql += " and yfff='" & Format(BegPeriod, "00") & "'"

            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT kmdm "
            sSql += ",bmdm"
            sSql += ",''"
            sSql += ",''"
            sSql += ",xmdm"
            sSql += ",qcye"
            sSql += ",qcsl"
            sSql += " FROM zw_zz_xmzzb"
            sSql += " where ztdm='" & SqlText(sID) & "'"
            sSql += " and yfff='" & Format(BegPeriod, "00") & "'"

            '多项目核算
            sSql += vbCrLf & " union all" & vbCrLf
            sSql += " SELECT kmdm "
            sSql += ",''"
            sSql += ",''"
            sSql += ",dwdm"
            sSql += ",xmdm"
            sSql += ",qcye"
            sSql += ",qcsl"
            sSql += " FROM zw_zz_xmwlz"
            sSql += " where ztdm='" & SqlText(sID) & "'"
            sSql += " and yfff='" & Format(BegPeriod, "00") & "'"

            sSql += vbCrLf & " order by 1"

            ' With a count of 4, this turns "order by 1" into "order by 1,2,3,4,5", sorting by
            ' account and then by each auxiliary code.
            For i = 1 To iMaxProjectCount
                sSql += "," & i + 1
            Next

            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
                Exit Function
            Else
                If pAvi.xStoped Then Exit Function
            End If
        End If

        pAvi.xAddStep()
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Voucher lines p are joined to their auxiliary rows f with the legacy *= left outer join on
    ''' five key columns. A line without f rows gives one row with NULL auxiliary codes. A line with
    ''' several f rows gives one row each, and f's summary, amounts and quantities replace p's when
    ''' they are not null.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""
        OnTranGLVoucher = False

        '1.字段列
        '0"凭证ID"
        '1"日期"
        '2"月份"
        '3"凭证字"
        '4"凭证号"
        '5"附单据数"
        '6"科目代码"
        '7"部门代码"
        '8"人员代码"
        '9"往来单位代码"
        '10"项目代码"

        '11"摘要"
        '12"借方金额"
        '13"贷方金额"
        '14"借方数量"
        '15"贷方数量"
        '凭证冲红
        '16"冲销原凭证号"

        sSql = "SELECT NULL"          '凭证ID
        sSql += ",p.pzrq"
        sSql += ",datepart(mm,p.pzrq)"
        ' Looks up the voucher type name for this line's pzlx within the same account set.
        sSql += ",(select lxmc from zw_xt_pzlxb where pzlx= p.pzlx and ztdm = p.ztdm)"
        sSql += ",p.pzbh"
        sSql += ",p.pzfj"
        sSql += ",p.kmdm"
        sSql += ",f.bmdm"
        sSql += ",f.bmdm + f.rydm"
        sSql += ",f.dwdm"
        sSql += ",f.xmdm"
        sSql += ",case when f.zyyy is null then p.zyyy else f.zyyy end"
        sSql += ",case when f.jfje is null then p.jfje else f.jfje end"
        sSql += ",case when f.dfje is null then p.dfje else f.dfje end"
        sSql += ",case when f.jfsl is null then p.jfsl else f.jfsl end"
        sSql += ",case when f.dfsl is null then p.dfsl else f.dfsl end"
        sSql += ",p.zdyy"
        sSql += " From zw_da_pzsjb p,zw_pz_fzhsb f"
        sSql += " where p.ztdm= '" & SqlText(sID) & "'"
        ' The range runs from xOnGetBegDate for the first period to xOnGetEndDate for the last
        ' period of CurYear.
        sSql += " and p.pzrq between Convert(datetime,'" & xOnGetBegDate(CurYear, BegPeriod) & "')"
        sSql += " and Convert(datetime,'" & xOnGetEndDate(CurYear, EndPeriod) & "')"

        sSql += " and p.ztdm *= f.ztdm"
        sSql += " and p.pzrq *= f.pzrq"
        sSql += " and p.pzlx *= f.pzlx"
        sSql += " and p.pzbh *= f.pzbh"
        sSql += " and p.pzhh *= f.pzhh"

        ' The convert(int, p.pzbh) makes voucher numbers sort numerically, but the query then
        ' requires pzbh to hold integer text. f.zwid orders the auxiliary rows within one line.
        sSql += " order by p.pzrq,p.pzlx,convert(int,p.pzbh),p.pzhh,f.zwid"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) = False Then
        Else
            If pAvi.xStoped Then Exit Function

            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If
    End Function

End Class
