' Reads accounting data from Oracle schemas and exports it through the inherited export class.
' OnLoadTree lists the databases found by OnLoadDB and, for each one, sets mDBName and calls
' OnLoadAcct to add account-set nodes tagged with DataRows. Selecting an account-set node runs
' OnLoadTreeItem, which builds m_sConn and then loads years and periods in that order. OnTranProc
' walks the checked account-set nodes through GetNode and iniTranPar, which reset the connection
' before calling the base OnTranBatch; OnMyTranProc writes the define file and the chosen sections
' in a fixed order. Every table name goes through fn_TBName, so mDBName and m_DataBaseType must be
' set before a query is built.
Imports CommLib
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports p8Form
Imports SysProg

Public Class frmYTDOra
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base form. Its single MyP8Client has its ConnectionString
    ''' reassigned by each loader, so a query runs on whichever connection was set last.
    ''' </summary>
    Private mFormInfo As clsForm = New clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row tag of the account-set node most recently selected or exported.
    ''' </summary>
    Dim vAcct As DataRow
    Dim pAvi As clsProgress

    Dim lPeriodCount As Integer
    Dim lDays As Integer
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod take the shared values when the form is built and are read
    ''' again at the start of OnMyTranProc.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType

    Dim iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Reset to 0 in OnTranProjectType and passed to every later xExport_ToFile call, so the
    ''' project-type section must run before the sections that use it.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection to the selected account set's schema, built in OnLoadTreeItem and iniTranPar and
    ''' used by OnLoadYear and OnLoadPeriod.
    ''' </summary>
    Dim m_sConn As String
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' The base start runs once with no form info, then again after the collection type, export
        ' info and database types have been filled in.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle

        MyBase.OnP8Start(mFormInfo)

    End Sub
    Public Overrides Function OnP8Search() As ArrayList

        Dim arr As New ArrayList

        Return arr
    End Function

    ''' <summary>
    ''' Exits before reaching the handler, so it returns the default False on every path.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo err_Renamed
        Exit Function


err_Renamed:

        Return False
    End Function

    ''' <summary>
    ''' Connects with mDBName as the database name and reads the account-set table into an AcctData
    ''' table. Rows with a blank code are skipped. On no rows or on an error it returns the empty
    ''' table with no columns, and OnLoadTree then adds no children for that database.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable

        On Error GoTo err_Renamed
        Dim tmpTable As DataTable
        Dim vDataTable As New DataTable
        Dim mDataTable As New DataTable

        Dim m_sConn1, m_sSQL As String

        ' tmpTable keeps the first empty table so the error path still returns it after vDataTable
        ' is reassigned.
        tmpTable = vDataTable

        If bolConWithServer Then
            '获取连接数据库连接字符串
            m_sConn1 = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn1 = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        '获取当前数据库连接下的帐套信息
        m_sSQL = "SELECT GZ_ZL_NO"
        ' Oracle's || joins code and name, so code 001 with name Main gives the display text
        ' "001|Main"; iniTranPar later splits this on the bar.
        m_sSQL = m_sSQL & ",GZ_ZL_NO || '|' || GZ_ZL"
        m_sSQL = m_sSQL & ",GZ_ZL"
        m_sSQL = m_sSQL & " from " & fn_TBName("GZ_ZL")

        m_sSQL = m_sSQL & " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn1
        mFormInfo.MyP8Client.CommandText = m_sSQL
        vDataTable = mFormInfo.MyP8Client.GetDataTable()

        '帐套信息结构
        mDataTable = New DataTable
        ' Column order matters: OnLoadTree reads index 5, DispName, as the node text.
        With mDataTable
            .TableName = "AcctData"
            .Columns.Add("ZtBh")
            .Columns.Add("ZtName")
            .Columns.Add("Database")
            .Columns.Add("ServerName")
            .Columns.Add("DBType")
            .Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
            .Columns.Add("DispName")
        End With

        If IsNothing(vDataTable) OrElse vDataTable.Rows.Count = 0 Then
            MsgBox("源通达财务软件系统帐套信息丢失!", MsgBoxStyle.Information, "")
            Return tmpTable
        End If
        Dim iRow As Integer
        Dim vRow As DataRow

        For iRow = 0 To vDataTable.Rows.Count - 1
            If xFormat(vDataTable.Rows(iRow).Item(0)) <> "" Then
                vRow = mDataTable.NewRow
                vRow.Item("ZtBh") = xFormat(vDataTable.Rows(iRow).Item(0))
                vRow.Item("ZtName") = xFormat(vDataTable.Rows(iRow).Item(2))
                vRow.Item("Database") = mDBName
                vRow.Item("ServerName") = cobServer.Text
                ' Set from mFormInfo in OnLoadTree before this method is called.
                vRow.Item("DBType") = m_DataBaseType
                vRow.Item("DispName") = xFormat(vDataTable.Rows(iRow).Item(1))
                mDataTable.Rows.Add(vRow)
            End If
        Next

        Return mDataTable

err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return tmpTable

    End Function

    ''' <summary>
    ''' Uses the server box text as both database name and server, then asks DBExpand.xSQL_FindDB
    ''' with "zw_pzml". OnLoadTree reads item 0 as a table whose first column holds database names.
    ''' A blank server returns an empty list before any connection is made.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo err_Renamed
        Dim arr As New ArrayList
        Dim tmpAL As ArrayList

        tmpAL = arr
        If Me.cobServer.Text = "" Then
            Return tmpAL
        End If

        Dim m_sConn1 As String

        If bolConWithServer Then
            '获取连接数据库连接字符串
            m_sConn1 = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, Me.cobServer.Text, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn1 = xGetConntionString(ConfigData, Me.mFormInfo.eDataBaseType, Me.cobServer.Text, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn1

        arr = DBExpand.xSQL_FindDB(Me.mFormInfo.eDataBaseType, Me.mFormInfo.MyP8Client, "zw_pzml")

        If arr.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If

        Return arr

err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return tmpAL
    End Function

    ''' <summary>
    ''' Resets the base year range with 0, 0, then reads the distinct NF values on m_sConn in
    ''' ascending order. The first row gives the start year and the last row the end year; with
    ''' three rows, rows one and three are used. When no rows come back, both stay 0. Returns False
    ''' on every path.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        Dim iBegYear As Integer
        Dim eEndYear As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo err_Renamed

        Dim m_sSQL As String = ""
        '获取年度信息
        m_sSQL = "SELECT DISTINCT NF"
        m_sSQL = m_sSQL & " From " & fn_TBName("ZW_PZML")
        m_sSQL = m_sSQL & " order by 1"

        '获取已连接帐套数据表信息
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = m_sSQL
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If Not IsNothing(dt) AndAlso dt.Rows.Count <> 0 Then
            iBegYear = CInt(dt.Rows(0).Item(0))
            eEndYear = CInt(dt.Rows(dt.Rows.Count - 1).Item(0))
        Else
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        End If

        MyBase.OnLoadYear(iBegYear, eEndYear)

        Return False


err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return False

    End Function

    ''' <summary>
    ''' Uses the start year held in mFormInfo and returns False without querying when it is 0.
    ''' Otherwise the YF values of that year are passed to the base in ascending order. The success
    ''' path returns Nothing, which becomes False in a Boolean function.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo err_Renamed
        MyBase.OnLoadPeriod(Nothing)

        Dim alPeriod As New ArrayList

        Dim iYear As Integer = mFormInfo.iBegYear

        If iYear = 0 Then Return False

        Dim m_sSQL As String

        '获取年度下期间信息
        m_sSQL = "SELECT DISTINCT YF"
        m_sSQL = m_sSQL & " From " & fn_TBName("ZW_PZML")
        m_sSQL = m_sSQL & " where NF=" & iYear
        m_sSQL = m_sSQL & " order by 1"

        mFormInfo.MyP8Client.CommandText = m_sSQL
        '获取已连接帐套数据表信息
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Declared as Object, so the Rows accesses below are late-bound.
        Dim dt As Object = mFormInfo.MyP8Client.GetDataTable

        If Not IsNothing(dt) AndAlso dt.Rows.Count <> 0 Then

            For i As Integer = 0 To dt.Rows.Count - 1

                alPeriod.Add(dt.Rows(i).Item(0))

            Next
        Else
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        End If

        MyBase.OnLoadPeriod(alPeriod)

        Return Nothing

err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return False
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one node per database, whose Tag is the database name string, and one
    ''' child per account set, whose Tag is its DataRow. It then asks the base form to select the
    ''' first account.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData)

        On Error GoTo err_Renamed
        ' Must come before OnLoadAcct, because fn_TBName only adds the schema prefix once this
        ' holds the Oracle type.
        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()

        Dim dtAcct As DataTable
        Dim aryDBInfo As ArrayList = OnLoadDB() '数据库

        Dim dtDBInfo As DataTable = aryDBInfo(0)
        Dim thisNode, DBNode As TreeNode
        For j As Integer = 0 To dtDBInfo.Rows.Count - 1
            DBNode = TVItems.Nodes.Add(dtDBInfo.Rows(j)(0))
            DBNode.Tag = dtDBInfo.Rows(j)(0)
            ' mDBName must hold this database before OnLoadAcct runs, because both its connection
            ' string and fn_TBName use it. After the loop it holds the last database listed, and
            ' OnLoadTreeItem and iniTranPar set it again from the selected row's Database column.
            mDBName = dtDBInfo.Rows(j)(0)

            dtAcct = OnLoadAcct()
            ' A database with no account sets keeps its node but gets no children and is not
            ' expanded.
            If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then Continue For
            dtAcct.TableName = "AcctData"
            For i As Integer = 0 To dtAcct.Rows.Count - 1
                thisNode = DBNode.Nodes.Add(dtAcct.Rows(i).Item(5))
                thisNode.Tag = dtAcct.Rows(i)
            Next

            DBNode.Expand()
        Next


        OnSelectFristAcct(TVItems)

        Exit Sub
err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub

    ''' <summary>
    ''' Acts only on account-set nodes, since database nodes carry a string Tag. Years must load
    ''' before periods, because OnLoadPeriod reads the start year that the year load leaves in
    ''' mFormInfo.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sConn As String = ""

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = xFormat(vAcct.Item("Database"))
            txtCustName.Text = e.Text

            If bolConWithServer Then
                '获取连接数据库连接字符串
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            '!!!加载年度信息
            OnLoadYear(0, 0)

            '!!!加载期间信息
            OnLoadPeriod(Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Depth-first walk. Each checked leaf whose Tag is a DataRow is exported at once through
    ''' iniTranPar. Every other node is searched further, so a checked database node exports only
    ''' those children that are checked themselves. Results of the recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim aNode As TreeNode

        For Each aNode In e.Nodes
            If aNode.Checked AndAlso aNode.Nodes.Count = 0 AndAlso aNode.Tag.GetType Is GetType(DataRow) Then

                GetNode = True
                iniTranPar(aNode)

            Else

                GetNode(aNode)
            End If

        Next

    End Function


    ''' <summary>
    ''' Takes the company name from the text after the first bar, so "001|Main" gives "Main", and
    ''' text without a bar is used whole. It then points the client at this account set's schema
    ''' before the base batch runs.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = xFormat(vAcct.Item("Database"))

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If Me.bolConWithServer Then
            '获取连接数据库连接字符串
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()

    End Function

    '数据处理函数
    Public Overrides Function OnTranProc() As Boolean
        ' Stops when the base input check fails. Otherwise it sets up a one-bar progress whose
        ' step count comes from clsProStep, exports each checked account set, then signals the end
        ' of the batch.
        If Not MyBase.OnCheckInput Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim av As New clsProStep(Me)
        pAvi.xSetProgressStep(av.OnGetSetp)

        GetNode(Me.TVItems)


        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Writes the define file with a period count of EndPeriod - BegPeriod + 1, so periods 3 to 5
    ''' give 3. The sections then run in the order period, project type, project, account, balance,
    ''' voucher, each only when its file type was chosen. Any failure exits with False and skips
    ''' OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean

        Dim bln As Boolean = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        bln = False

        pAvi.xSetTipText("正在创建主文件...")

        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then

            Exit Function
        End If
        pAvi.xAddStep()

        Dim bolExport As Boolean

        bolExport = iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin)
        If bolExport Then '总帐
            bolExport = CheckExportFile(clsExportTran.eExportFileType.iExportPeriod)
            If bolExport AndAlso Not OnTranPeriod() Then Exit Function

            bolExport = CheckExportFile(clsExportTran.eExportFileType.iExportProjectType)
            If bolExport AndAlso Not OnTranProjectType() Then Exit Function

            bolExport = CheckExportFile(clsExportTran.eExportFileType.iExportProject)
            If bolExport AndAlso Not OnTranProject() Then Exit Function


            bolExport = CheckExportFile(clsExportTran.eExportFileType.iExportAccount)
            If bolExport AndAlso Not OnTranAccount() Then Exit Function

            bolExport = CheckExportFile(clsExportTran.eExportFileType.iExportGLBal)
            If bolExport AndAlso Not OnTranGLBal() Then Exit Function

            bolExport = CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher)
            If bolExport AndAlso Not OnTranGLVoucher() Then Exit Function

        End If


        mExportClass.OnExportOK()

        Return True

    End Function


    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""

        OnTranPeriod = False


        ' Passes the month period type with 12 and the current year; a stopped progress ends the
        ' section with False.
        If Not Me.mExportClass.xExportPeriod(Me.sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean

        Dim sSql As String = ""
        OnTranProjectType = False
        iMaxProjectCount = 0
        ' Passes an empty SQL string, so the query comes from the export class itself.
        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, pAvi, False) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    Private Function OnTranProject() As Boolean

        Dim sSql As String = ""
        OnTranProject = False

        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranProject = True
    End Function


    Private Function OnTranAccount() As Boolean

        Dim sSql As String = ""
        OnTranAccount = False


        ' Accounts of the current year and department '00'. Direction 'j' maps to 1 and 'd' to -1,
        ' and any other value also maps to 1.
        sSql = "SELECT KMNO"
        sSql = sSql & ",KMMC"
        sSql = sSql & ",KMXZ"
        sSql = sSql & ",CASE WHEN KMFX='j' THEN 1 WHEN KMFX='d' then -1 else 1 end"
        sSql = sSql & ",0"
        sSql = sSql & " from " & fn_TBName("xt_kmzd ")
        sSql = sSql & " where NF= " & CurYear
        sSql = sSql & " and   BMNO='00' "
        sSql = sSql & " Order By 1"

        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranAccount = True

    End Function


    ''' <summary>
    ''' Two modes. In the month-by-month mode there is one query per period, and each row carries
    ''' that period's number as its second column. Otherwise a single query reads the opening
    ''' balance QCYE of period '01'. A stop request leaves the section with False.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean

        Dim sSql As String = ""
        Dim I As Integer

        OnTranGLBal = False

        '判断是否是在途模式,如果是逐月的话,则需要连续抽数
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' The flag passed to xExport_ToFile is False only for the first period and True for
            ' the later ones. The progress step is added once, after all periods.
            For I = BegPeriod To EndPeriod


                sSql = "select KMNO,"
                sSql = sSql & I
                sSql = sSql & " ,QCYE "
                sSql = sSql & " ,0 "
                sSql = sSql & " ,JFFS "
                sSql = sSql & " ,DFFS "
                sSql = sSql & " ,0,0 "
                sSql = sSql & " from " & fn_TBName("xt_kmye")
                ' YF holds two-digit text, so period 3 is matched as '03' through Format(I, "00").
                sSql = sSql & " Where BMNO='00'and YF='" & Format(I, "00") & "'"
                sSql = sSql & " and NF=" & CurYear
                sSql = sSql & " ORDER BY 1,2 "

                If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, I > BegPeriod) Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            sSql = "select KMNO,QCYE,0"
            sSql = sSql & " from " & fn_TBName("xt_kmye")
            sSql = sSql & " Where YF='01'and BMNO='00'"
            sSql = sSql & " and NF=" & CurYear
            sSql = sSql & " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()

        End If


        OnTranGLBal = True

    End Function


    ''' <summary>
    ''' Joins voucher headers to their lines on year, month, voucher number, voucher type and book
    ''' code, limited to book '00' and the chosen months. The date column is built as NF-YF-dd. JE
    ''' goes to the debit column when JDBZ is 'j' and to the credit column when it is 'd'.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean

        Dim sSql As String = ""
        OnTranGLVoucher = False

        sSql = " SELECT null"
        sSql = sSql & " ,a.NF||'-'||a.YF||'-'||a.dd"
        sSql = sSql & " ,a.YF"
        sSql = sSql & " ,null"
        sSql = sSql & " ,a.PZNO"
        sSql = sSql & " ,a.FJ"
        sSql = sSql & " ,b.KMNO"
        sSql = sSql & " ,b.ZY"
        sSql = sSql & " ,case when b.JDBZ='j' then b.JE else 0 end"
        sSql = sSql & " ,case when b.JDBZ='d' then b.JE else 0 end"
        sSql = sSql & " ,0"
        sSql = sSql & " ,0"
        sSql = sSql & " ,null"
        sSql = sSql & " from " & fn_TBName("zw_pzml a")
        sSql = sSql & " ," & fn_TBName("zw_pzmx b")
        sSql = sSql & " Where a.NF=b.NF  and a.YF=b.YF and a.PZNO=b.PZNO and a.PZZLNO=b.PZZLNO and a.ZZBM=b.ZZBM "
        sSql = sSql & " and a.NF=" & CurYear
        ' YF is compared as two-digit text, as in the balance query.
        sSql = sSql & " and a.YF between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        sSql = sSql & " and a.ZZBM ='00'"
        sSql = sSql & " order by 3,4,5"

        If Not mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranGLVoucher = True

    End Function

    ''' <summary>
    ''' Tests whether the chosen export file types include the numeric value of i.
    ''' </summary>
    Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function


    ''' <summary>
    ''' Trims the name, then adds mDBName as the schema prefix for Oracle only. With mDBName ABC,
    ''' "xt_kmzd " becomes "ABC.xt_kmzd" and "zw_pzml a" becomes "ABC.zw_pzml a". MySQL, SQL Server
    ''' and Excel names pass through unchanged, and any other type gives an empty string before the
    ''' alias is added.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String

        sTableName = Trim(sTableName)
        Dim sTable As String = ""

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_MySQL Then
            sTable = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sTable = sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sTable = mDBName & "." & sTableName
        ElseIf m_DataBaseType = DBExpand.eDataBaseType.eDB_Excel Then
            sTable = sTableName
        End If

        If sAliasName <> "" Then
            sTable = sTable & " " & sAliasName
        End If

        Return sTable
    End Function
End Class
