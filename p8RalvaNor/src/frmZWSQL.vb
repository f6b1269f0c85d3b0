' Exports financial data from SQL Server account sets to the export files of the base form.
' OnLoadTree lists account sets as tree nodes, from one database file or, for SQL Server, from
' every database holding an xtcs table, and tags each node with its DataRow. Selecting a node
' stores that row in vAcct and reloads its years and periods from zzbz. OnTranProc walks the
' checked nodes, sets vAcct, mZTNO and m_sConn for each and calls OnTranBatch. OnMyTranProc writes
' the define file, then the period, project type, project, account, balance and voucher files in
' that order, each only when selected, and stops at the first failure.
Imports CommLib
Imports CommLib.DBExpand
Imports p8Form
Public Class frmZWSQL
    Inherits frmP8Form

    ''' <summary>
    ''' Configured in OnP8Start and handed to the base form; its MyP8Client runs every query here,
    ''' with the connection string switched per account set.
    ''' </summary>
    Private mFormInfo As New clsForm
    Private m_sFile As String
    ''帐套和财务公司出现一对多，先不考虑
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' Seeded from shared values and reloaded from them at the start of OnMyTranProc; OnLoadPeriod
    ''' also overwrites CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Copied from mFormInfo in OnLoadTree, where it picks between the server scan and the
    ''' single-file loader.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Written by OnLoadDataFile, OnLoadYear and OnTranProc; OnLoadPeriod reuses whatever
    ''' OnLoadYear last set.
    ''' </summary>
    Private m_sConn As String




    ''' <summary>
    ''' Reset to 0 in OnMyTranProc before the project type export and passed to every xExport_ToFile
    ''' call.
    ''' </summary>
    Private iMaxProjectCount As Integer


    Private dict As Dictionary(Of String, Object)
    ''' <summary>
    ''' Set per checked node in OnTranProc; filters the account, balance and voucher queries to one
    ''' set inside a shared database.
    ''' </summary>
    Private mZTNO As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with no form info, then again after mFormInfo has its collect
        ' type, export info and database type.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function
    ''' <summary>
    ''' 加载帐套信息
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo errH
        ' An empty path returns Nothing, which OnLoadTree treats as no list.
        If sFile = "" Then Exit Function
        OnLoadAcctFile = OnLoadDataFile(sFile)
        Exit Function
errH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vTable As DataTable = Nothing
        ' A missing file returns Nothing with no message.
        If Not System.IO.File.Exists(sFile) Then Exit Function

        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sFile, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")

        Dim sSQL As String
        sSQL = "select zcmc,qyrq,zxtmc,zcm,zcrq from P_ZXTQY_ZT"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vTmp As New DataTable
        vTmp = mFormInfo.MyP8Client.GetDataTable

        Dim vData As New DataTable
        vData.TableName = "SQLData"

        vData.Columns.Add("ZtBh")
        vData.Columns.Add("ZtName")
        vData.Columns.Add("DispName")
        vData.Columns.Add("Database")
        ' When the table has no rows, a message is shown and Nothing is returned even though the
        ' columns were already built.
        If IsNothing(vTmp) OrElse vTmp.Rows.Count = 0 Then MsgBox("无新兴财务帐套信息!", MsgBoxStyle.Information, "") : Exit Function

        Dim vRow As DataRow
        For I As Integer = 0 To vTmp.Rows.Count - 1
            ' Rows with an empty first column are skipped, but ZtBh comes from the row index, so
            ' numbering keeps gaps: non-empty rows 0 and 2 become 001 and 003.
            If CommLib.clsComm.xFormat(vTmp.Rows(I).Item(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                vRow = vData.NewRow
                vRow.Item("ZtBh") = Format$(I + 1, "000")
                vRow.Item("ZtName") = CommLib.clsComm.xFormat(vTmp.Rows(I).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRow.Item("DispName") = CommLib.clsComm.xFormat(vTmp.Rows(I).Item(0), clsComm.iDataFormat.iString, Nothing, 0)
                vRow.Item("Database") = sFile

                vData.Rows.Add(vRow)
            End If
        Next
        vTable = vData
        OnLoadDataFile = vTable
    End Function
    ''' <summary>
    ''' 加载中网帐套列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo errH
        Dim I As Integer
        Dim K As Integer
        Dim vTable As DataTable = Nothing
        Dim vDt As New DataTable
        Dim vArr As New ArrayList
        Dim vTmp As Object

        Dim sSQL As String
        Dim vRow As DataRow
        Dim sConn As String

        sConn = CommLib.DBExpand.xGetConntionString(ConfigData, m_DataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        ' The first table returned lists the databases holding an xtcs table; its first column is
        ' the database name used below.
        vTable = DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "xtcs", 0)(0)
        If vTable Is Nothing OrElse vTable.Rows.Count = 0 Then MsgBox("无财务帐套！", MsgBoxStyle.Information, "") : Exit Function

        vDt.TableName = "AcctData"
        vDt.Columns.Add("AcctNum")
        vDt.Columns.Add("AcctName")
        vDt.Columns.Add("DispName")
        vDt.Columns.Add("DBName")
        vDt.Columns.Add("sConn")

        For I = 0 To vTable.Rows.Count - 1
            ' The database name is bracketed so the query can reach xtcs in each database through
            ' one client.
            sSQL = "select zth,ztname from [" & vTable.Rows(I).Item(0) & "].dbo.xtcs  order by 1"
            mFormInfo.MyP8Client.CommandText = sSQL
            vTmp = DBExpand.xSQL_GetRows(mFormInfo.MyP8Client, "")
            ' vTmp is two-dimensional with rows on the second dimension; vTmp(0,K) is zth and
            ' vTmp(1,K) is ztname.
            For K = 0 To UBound(vTmp, 2)
                vRow = vDt.NewRow
                vRow.Item("AcctNum") = vTmp(0, K)
                vRow.Item("AcctName") = vTmp(1, K)
                vRow.Item("DispName") = vTmp(1, K)
                vRow.Item("DBName") = vTable.Rows(I).Item(0)
                ' Each row carries its own connection string for its database.
                vRow.Item("sConn") = DBExpand.xGetConntionString(ConfigData, m_DataBaseType, vTable.Rows(I).Item(0), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                vDt.Rows.Add(vRow)
            Next
        Next

        If vDt Is Nothing Or vDt.Rows.Count = 0 Then MsgBox("无中网财务帐套！", MsgBoxStyle.Information, "") : Exit Function

        OnLoadAcctMore = vDt
        Exit Function
errH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo errH
        Dim iBegYear As Integer, iEndYear1 As Integer
        MyBase.OnLoadYear(0, 0)

        Dim sSQL As String
        sSQL = ""
        ' Column 3 of vAcct is the database of the set, so the connection follows the selected
        ' node.
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' kjqj is read as a four-character year followed by a two-character period; years come
        ' back ascending.
        sSQL = "select distinct left(kjqj,4) "
        sSQL = sSQL & " from zzbz "
        sSQL = sSQL & " where zth='" & vAcct(0) & "'"
        sSQL = sSQL & " order by 1 "

        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vTable As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo outputData
        End If

        ' The first row holds the smallest year and the last the largest, so the base gets
        ' (smallest, largest); one year gives the same value twice, and no rows gives (0, 0).
        iEndYear1 = vTable.Rows(0).Item(0)
        iBegYear = vTable.Rows(vTable.Rows.Count - 1).Item(0)


outputData:
        MyBase.OnLoadYear(iEndYear1, iBegYear)
        Exit Function
errH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo errH
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String
        Dim vTable As DataTable = Nothing
        Dim vData As New ArrayList
        ' Periods are read for the start year chosen in the base form.
        CurYear = mFormInfo.iBegYear

        ' Periods stay two-character strings such as 01 and are passed to the base as read.
        sSQL = "select right(kjqj,2) "
        sSQL = sSQL & " from zzbz "
        sSQL = sSQL & " where zth = '" & vAcct(0) & "'"
        sSQL = sSQL & " and left(kjqj,4)=" & CurYear
        sSQL = sSQL & " order by 1 "

        ' Relies on m_sConn from OnLoadYear, so OnLoadYear must run first, as OnLoadTreeItem does.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL
        vTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vTable) OrElse vTable.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            GoTo outputData
        End If

        For I As Integer = 0 To vTable.Rows.Count - 1
            vData.Add(vTable.Rows(I).Item(0))
        Next
outputData:
        MyBase.OnLoadPeriod(vData)
        Exit Function
errH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo errH
        m_DataBaseType = mFormInfo.eDataBaseType
        Me.TVItems.Nodes.Clear()
        Dim oNode As TreeNode
        Dim vTable As DataTable = Nothing
        m_sFile = sFile
        ' eAcct style reads a file; otherwise SQL Server scans the server and any other type reads
        ' the file.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vTable = OnLoadAcctFile(sFile)
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                vTable = OnLoadAcctMore()
            Else
                vTable = OnLoadDataFile(sFile)
            End If
        End If
        If vTable Is Nothing Then Exit Sub
        Dim I As Integer
        For I = 0 To vTable.Rows.Count - 1
            ' Node text is column 2, the display name; the whole row goes into Tag, where later
            ' code reads it by column index.
            oNode = Me.TVItems.Nodes.Add(vTable.Rows(I).Item(2))
            oNode.Tag = vTable.Rows(I)
        Next
        Me.TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)

        Exit Sub
errH:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Sub
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Only DataRow tags are handled; years load before periods because the period query needs
        ' the year and connection set there.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag

            Me.OnLoadYear(0, 0)
            Me.OnLoadPeriod(Nothing)

            sCompanyName = vAcct.Item(1)
        End If
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        ' If the base input check fails, nothing is exported and False is returned.
        If Not MyBase.OnCheckInput() Then Exit Function

        ' The double-bar progress is shared through mFormInfo.TranPgr and gets its step count from
        ' clsProStep.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iDoubleBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        For I As Int32 = 0 To Me.TVItems.Nodes.Count - 1

            ' Each checked node overwrites vAcct, sCompanyName, mZTNO and m_sConn before its
            ' batch, so the export queries read that node's set; unchecked nodes are skipped.
            If Me.TVItems.Nodes(I).Checked Then
                vAcct = IIf(IsNothing(Me.TVItems.Nodes(I).Tag), "", Me.TVItems.Nodes(I).Tag)
                sCompanyName = vAcct.Item(1)
                mZTNO = vAcct.Item(0)

                ' The connection is built from this set's database (column 3), as in OnLoadYear.
                ' Sets in one database are kept apart in the queries by mZTNO.
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct(3), Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                Me.OnTranBatch()
            End If
        Next
        ' Runs once after all checked sets have been batched.
        Me.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        ' Year and period bounds are refreshed from the shared values on every batch, replacing
        ' any earlier change.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1, so periods 3 to 5 give 3.
        If Me.mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1L, 0L, "", "") = False Then Return False
        pAvi.xAddStep()


        ' The detail files are written only when financial export info is chosen; otherwise only
        ' the define file and OnExportOK run.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If  ''期间
            iMaxProjectCount = 0

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If  ''项目类别


            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If  ''项目

            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If  ''科目

            ''科目余额
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If

            ''凭证
            If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If
        ' Reached only when every selected step succeeded; any earlier Exit Function returns
        ' False.
        Me.mExportClass.OnExportOK()

        Return True
    End Function

    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number before the lookup in the selected file types.
        Return Me.mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function


    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        '''期间
        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever BegPeriod and EndPeriod are.
        If Not Me.mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        ' A stop in the progress bar returns False without adding a step, which ends OnMyTranProc;
        ' every export step below follows this pattern.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        ''项目类型
        OnTranProjectType = False
        Dim sSQL As String = ""

        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranProject() As Boolean
        ''项目
        OnTranProject = False
        Dim sSQL As String = ""

        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranAccount() As Boolean
        ''科目
        OnTranAccount = False
        Dim sSQL As String = ""

        ' Columns are code, name, first digit of the code, direction (1 for J, else -1), a
        ' constant 0, parent code, level and sfzm.
        sSQL = "select kh"
        sSQL = sSQL & ",km"
        sSQL = sSQL & ",left(kh,1)"
        sSQL = sSQL & ",(case when jdfx ='J' then 1 else -1 end)"
        sSQL = sSQL & ",0 " ''djsx
        ' kmhjcd is read as two-digit code lengths; with '040608' a 6-digit code finds '06' at
        ' position 3, takes the preceding '04' and gets its first 4 digits as parent, while a
        ' 4-digit code matches the first pair and gets no parent.
        sSQL = sSQL & ",case when len(kh)=convert(int,left(kmhjcd,2)) then '' " ''上级科目
        sSQL = sSQL & " else left(kh,cast(substring(kmhjcd,charindex(right('0'+cast(len(kh) as varchar(2)),2),kmhjcd)-2,2) as int)) "
        sSQL = sSQL & " end "

        ' Level is (position + 1) / 2, so position 1 gives level 1 and position 3 gives level 2.
        sSQL = sSQL & ",(charindex(right('0'+cast(len(kh) as varchar(2)),2),kmhjcd)+1)/2 "
        sSQL = sSQL & ",sfzm "  ''科目代码计数宏编码
        sSQL = sSQL & " from km "
        ' Only this set's accounts for CurYear with a non-empty code, ordered by code.
        sSQL = sSQL & " where zth='" & mZTNO & "'"
        sSQL = sSQL & " and kmyear='" & CurYear & "'"
        sSQL = sSQL & " and kh <>''"
        sSQL = sSQL & " order by 1"

        ' Gated by iExportAccount but written with the iExportAccount2 file type.
        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function




    Private Function OnTranGLBal() As Boolean
        Dim I As Integer
        OnTranGLBal = False
        Dim sSQL As String = ""
        ' When OnIsZZGLBal is true, no query runs, no step is added and True is returned.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = False Then
            sSQL = "select a.kh"
            ' Debit minus credit is kept for J accounts and negated for all others; quantities use
            ' the same sign.
            sSQL = sSQL & ",sum(b.jje-b.dje)*(case when a.jdfx='J' then 1 else -1 end)"
            sSQL = sSQL & ",sum(b.jsl-b.dsl)*(case when a.jdfx='J' then 1 else -1 end)"
            sSQL = sSQL & " from kmfse b"
            ' Each movement joins its account in the same set and in the year taken from
            ' left(kjqj,4).
            sSQL = sSQL & " inner join km a on a.zth=b.zth and a.kmyear=left(b.kjqj,4) and a.kh=b.kh "
            sSQL = sSQL & " where b.zth = '" & mZTNO & "'"
            ' The list holds the bare year plus every period before BegPeriod; with BegPeriod 3
            ' and year Y it is 'Y', 'Y01' and 'Y02', and with BegPeriod 1 only 'Y'.
            sSQL = sSQL & " and b.kjqj in ('" & CurYear & "'"
            For I = 1 To BegPeriod - 1
                sSQL = sSQL & ",'" & CurYear * 100 + I & "'"
            Next
            sSQL = sSQL & ")"
            sSQL = sSQL & " group by a.kh,a.jdfx"
            sSQL = sSQL & " order by 1"

            If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False
        Dim sSQL As String = ""
        ' The first column is always null; dates have slashes replaced by dashes and the period
        ' keeps its last two characters.
        sSQL = "select null"
        sSQL = sSQL & ",replace(v.pzrq,'/','-')"
        sSQL = sSQL & ",right(v.kjqj,2)"
        sSQL = sSQL & ",v.pzlbzh"
        sSQL = sSQL & ",v.pzh"
        sSQL = sSQL & ",m.fjs"
        sSQL = sSQL & ",v.kh"
        sSQL = sSQL & ",v.zy"
        sSQL = sSQL & ",v.jje"
        sSQL = sSQL & ",v.dje"
        sSQL = sSQL & ",v.jsl"
        sSQL = sSQL & ",v.dsl"
        sSQL = sSQL & ",m.zdy "

        sSQL = sSQL & " from pz v"
        ' Lines join their header on set, period, category and number to pick up fjs and zdy.
        sSQL = sSQL & " inner join pzms m on m.zth=v.zth and m.kjqj=v.kjqj and m.pzlbbh=v.pzlbbh and m.pzh=v.pzh"
        sSQL = sSQL & " where v.zth = '" & mZTNO & "'"
        ' Bounds are CurYear*100 plus the period, compared as six-character strings; periods 3 to
        ' 5 of year Y give 'Y03' to 'Y05'.
        sSQL = sSQL & " and v.kjqj between '" & CurYear * 100 + BegPeriod & "' and '" & CurYear * 100 + EndPeriod & "'"
        ' Ordering by set, period, category, number and line keeps each voucher's lines together
        ' and in line order.
        sSQL = sSQL & " order by v.zth,v.kjqj,v.pzlbbh,v.pzh,v.hc"

        If Not Me.mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function
End Class
