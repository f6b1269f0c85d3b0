' Exports general-ledger data from an Oracle APPS schema into files written by mExportClass.
' OnLoadTree builds a tree of the database, its sets of books and, under each book, the enabled
' detail values of the balancing segment of that book's chart of accounts. Selecting a leaf
' (OnLoadTreeItem) or walking the checked leaves at export time (GetNode, iniTranPar) fills shared
' state (m_tBook, vAcct, mDBName, m_sConn, sCompanyName) that every query then reads. OnMyTranProc
' writes the define file, creates a code-combination view, runs the selected exports in a fixed
' order and drops the view. OnLoadAcct must run before the segment and account exports because it
' sets m_SPRAS.
Imports CommLib
Imports SysProg
Imports p8Form
Partial Public Class frmORAERPRZennoNor_GS
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start; its MyP8Client runs every query in this class
    ''' except the view statements, and its iBegYear feeds OnLoadPeriod.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Connection string for the selected book's database, rebuilt in OnLoadCorp, OnLoadTreeItem
    ''' and iniTranPar; OnLoadYear copies it into MyP8Client, and fn_Execute opens its own client
    ''' with it.
    ''' </summary>
    Private m_sConn As String = ""
    ''' <summary>
    ''' Database name shown as the tree root; for a leaf it is taken from the node two levels above
    ''' it.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Language code for the translated value descriptions; it is set to "ZHS" only in OnLoadAcct,
    ''' so the project and account exports depend on OnLoadAcct having run first.
    ''' </summary>
    Private m_SPRAS As String
    ''' <summary>
    ''' Row of the selected balancing-value leaf as returned by OnLoadAcct; its column 3 is the raw
    ''' segment value used as the BALANCE_CODE filter in the balance and voucher exports.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress window created in OnTranProc; every export step checks xStoped on it and advances
    ''' it with xAddStep, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress
    Private m_dbArr() As ArrayList = Nothing
    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod hold the fiscal year and period range copied from the base
    ''' form at the start of OnMyTranProc; OnLoadPeriod also sets CurYear from mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private m_DataBaseType As DBExpand.eDataBaseType
    ''' <summary>
    ''' Export-info kinds chosen on the base form; OnMyTranProc runs the finance exports only when
    ''' this list contains iExportInfo_Fin.
    ''' </summary>
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of extra segment columns passed to the account, balance and voucher writers; it
    ''' matches the six SEGMENT_NUMn and SEGMENT_CODEn columns those queries produce.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private i As Integer
    ''' <summary>
    ''' Name of the code-combination view created by fn_create_gl_code for the current export run;
    ''' it is empty when creating the view failed.
    ''' </summary>
    Private sBD_Accsubj As String

    ''' <summary>
    ''' Book currently shown or exported, filled from a row of OnLoadCorp: column 0 is the ID, 1 the
    ''' text "ID|NAME" (so NAME holds both), 2 the description, 3 the currency and 4 the chart of
    ''' accounts ID.
    ''' </summary>
    Public Structure T_BOOK
        Public ID As Long
        Public NAME As String
        Public DESCRIPTION As String
        Public CURRENCY_CODE As String
        Public CHART_OF_ACCOUNTS_ID As Long
    End Structure
    ''' <summary>
    ''' Overwritten for every book while OnLoadTree builds the tree, so after loading it holds the
    ''' last book listed until a leaf is selected or exported.
    ''' </summary>
    Private m_tBook As T_BOOK

    ''' <summary>
    ''' 功能：启动插件时的初始化信息
    ''' </summary>
    ''' <param name="vClsForm">主界面传入的类对象</param>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called twice: first with Nothing, then, after mFormInfo is limited to
        ' the Oracle type, database collection and the finance export info, with the filled
        ' object.
        MyBase.OnP8Start(Nothing)   '基类的初始化方法
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' 功能：自动搜索功能对应客户化程序
    ''' </summary>
    ''' <param name="StartPara">[in]启动参数</param>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' 功能：客户化程序列表
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        ' No customized programs are offered; the returned list is always empty.
        Return New ArrayList
    End Function

    '链接数据库
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Any runtime error jumps to the empty handler at the end, so a failed load leaves the
        ' tree partly built and shows no message.
        On Error GoTo ErrorHandle
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim iniDB As String
        Dim rootDB As String
        Dim DB As ArrayList
        Dim PROCESS_FLAG As String = ""
        Dim DB_NAME As String = ""
        ' Reads the link settings for the Oracle type from ModPub.ConfigData; only when the
        ' process flag comes back empty does the client locale decide the link type.
        DBExpand.xReadSystemProFileWithComment(ModPub.ConfigData, "数据链接", DBExpand.xGetDatabaseTypeName(m_DataBaseType), PROCESS_FLAG, DB_NAME)
        If PROCESS_FLAG = "" Then
            ' NLS_LANG has the form language_territory.charset, so the part after the dot is the
            ' character set; for example "AMERICAN_AMERICA.WE8DEC" gives "WE8DEC" and switches
            ' Oracle access to ODP, while a value without a dot leaves the link type unchanged.
            Dim sNlsLang() As String = Split(Environment.GetEnvironmentVariable("nls_lang"), ".")
            If UBound(sNlsLang) >= 1 AndAlso sNlsLang(1).ToUpper() = "WE8DEC" Then
                DBExpand.xSetOracleLinkType(DBExpand.eOracleLinkType.ODP)
            End If
        End If

        '连接数据库
        mFormInfo.MyP8Client = New P8Client(mFormInfo.eDataBaseType)
        rootDB = "帐套列表"

        '获取CRP_ERP下所适用的数据库
        DB = OnLoadDB()
        If DB.Count > 0 Then
            iniDB = CStr(DB.Item(0))
        Else
            Exit Sub
        End If

        If iniDB = "" Then Exit Sub
        '加载数据到树
        Dim rootnode As TreeNode = _
              TVItems.Nodes.Add(iniDB)
        rootnode.Tag = iniDB
        mDBName = iniDB

        ' OnLoadCorp needs mDBName set just above, and it also sets MyP8Client's connection
        ' string, which OnLoadAcct then reuses without setting its own, so these two calls must
        ' stay in this order.
        Dim datacorp As DataTable = OnLoadCorp()
        ' A database without sets of books, or without balancing values, leaves only the root node
        ' in the tree.
        If IsNothing(datacorp) OrElse datacorp.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim dataacct As DataTable = OnLoadAcct()
        '帐套科目表
        If IsNothing(dataacct) OrElse dataacct.Rows.Count = 0 Then
            Exit Sub
        End If
        ' The table name marks leaf rows: OnLoadTreeItem reacts only to nodes whose DataRow
        ' belongs to a table named AcctData, and book rows keep their own table name.
        dataacct.TableName = "AcctData"

        Dim subnode As TreeNode   '子节点
        Dim subnode1 As TreeNode   '子节点
        Dim i As Integer, j As Integer

        '遍历账套信息
        For i = 0 To datacorp.Rows.Count - 1
            subnode = rootnode.Nodes.Add(datacorp.Rows(i)(1))
            subnode.Tag = datacorp.Rows(i)
            subnode.Text = CStr(datacorp.Rows(i)(1))
            ' m_tBook is filled here mainly to give the inner loop the book's chart of accounts ID
            ' to compare against.
            m_tBook.ID = CLng(datacorp.Rows(i)(0))
            m_tBook.NAME = CStr(datacorp.Rows(i)(1))
            m_tBook.DESCRIPTION = clsComm.xFormat(datacorp.Rows(i)(2))
            m_tBook.CURRENCY_CODE = clsComm.xFormat(datacorp.Rows(i)(3))
            m_tBook.CHART_OF_ACCOUNTS_ID = clsComm.xFormat(datacorp.Rows(i)(4))

            '根据账套科目表，分解子程序，加载到树的第三层
            For j = 0 To dataacct.Rows.Count - 1
                If clsComm.xFormat(dataacct.Rows(j)(4)) = m_tBook.CHART_OF_ACCOUNTS_ID Then
                    subnode1 = subnode.Nodes.Add(clsComm.xFormat(dataacct.Rows(j)(1)))
                    subnode1.Tag = dataacct.Rows(j)
                End If
            Next

        Next
        rootnode.Expand()

        iCompanyLevel = 1 '导航栏级别为2
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrorHandle:
    End Sub

    '左键单击触发事件
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        ' Unlike OnLoadTree, errors here are reported to the user in a message box.
        On Error GoTo ErrorHandle
        '获取TAG属性判断是否需要加载数据
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then

                ' The book is read back from the parent node's row rather than from m_tBook,
                ' because m_tBook still holds the last book seen by OnLoadTree.
                vAcct = CType(e.Tag, DataRow)
                '根据账套科目表显示帐套信息
                m_tBook.ID = CLng(CType(e.Parent.Tag, DataRow).Item(0))
                m_tBook.NAME = CStr(CType(e.Parent.Tag, DataRow).Item(1))
                m_tBook.DESCRIPTION = clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(2))
                m_tBook.CURRENCY_CODE = clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(3))
                m_tBook.CHART_OF_ACCOUNTS_ID = clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(4))
                mDBName = e.Parent.Parent.Text

                ' sCompanyName joins the text after the first "|" of the book node and of the
                ' leaf. Example: book "1|Main Book" and leaf "01|Head Office" give "Main Book-Head
                ' Office"; text without "|" is used whole.
                If InStr(e.Parent.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Parent.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Parent.Text)
                End If
                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = sCompanyName & "-" & Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = sCompanyName & "-" & Trim(e.Text)
                End If
                ' bolConWithServer chooses the server-name form (cobServer) over the IP, instance
                ' and port fields; both forms use the same user and password boxes.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                                          cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                                          txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If

                ' OnLoadYear must run first: it points MyP8Client at the m_sConn just built and
                ' reports the year range to the base, and OnLoadPeriod then reuses that connection
                ' and the base form's start year.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)   '如果是判断客户化，则是加载期间
                Exit Sub
            End If
        End If
        Exit Sub
ErrorHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Points MyP8Client at the server's "master" database and returns the list used for the tree
    ''' root, which on success is the single fixed entry "APPS". If building the connection string
    ''' raises an error, a message is shown and an empty list comes back, which makes OnLoadTree
    ''' stop.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ErrorHandle
        Dim db As New ArrayList
        Dim ConStr As String
        If bolConWithServer Then
            ConStr = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", _
                                                 cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            ConStr = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", _
                                                 txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = ConStr
        db.Add("APPS")
        If db.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return db
ErrorHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return db
    End Function

    '加载帐套到树的第二层
    Private Function OnLoadCorp() As DataTable
        ' Returns the sets of books ordered by ID, or Nothing when mDBName is empty, when the
        ' query returns no rows, or after an error message.
        On Error GoTo ErrorHandle
        Dim dt As DataTable = Nothing
        If mDBName = "" Then
            Return dt
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        Dim Sqlexp As String
        Sqlexp = " SELECT SET_OF_BOOKS_ID,"
        ' Column 1 is "ID|NAME" so the tree shows both; OnLoadTreeItem and iniTranPar later split
        ' it on "|" to get the name alone.
        Sqlexp = Sqlexp & "SET_OF_BOOKS_ID || '|' || NAME,"
        Sqlexp = Sqlexp & "DESCRIPTION,"
        Sqlexp = Sqlexp & "CURRENCY_CODE,"
        Sqlexp = Sqlexp & "CHART_OF_ACCOUNTS_ID"
        Sqlexp = Sqlexp & " from " & fn_TBName("GL_SETS_OF_BOOKS")
        Sqlexp = Sqlexp & " order by 1"

        ' Setting the connection string here also prepares MyP8Client for OnLoadAcct, which runs
        ' next without setting one.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = Sqlexp
        dt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            Return Nothing
        End If
        Return dt
ErrorHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function

    ''' <summary>
    ''' Qualifies a table with the schema held in m_DBName (not mDBName), falling back to APPS when
    ''' it is empty, and appends an optional alias. Example: fn_TBName("GL_BALANCES", "GB") gives
    ''' "APPS.GL_BALANCES GB"; callers here pass the alias inside the table string, which yields the
    ''' same text.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sTmp As String
        If m_DBName = "" Then m_DBName = "APPS"
        sTmp = m_DBName & "." & sTableName
        If sAliasName <> "" Then sTmp = sTmp & " " & sAliasName
        Return sTmp
    End Function

    '转义SQL字符串中的单引号
    Private Function fn_SqlStr(ByVal vValue As Object) As String
        ' Concatenating with "" turns Nothing into an empty string before single quotes are
        ' doubled, so O'Neil becomes O''Neil and can sit inside a quoted SQL literal.
        Return Replace("" & vValue, "'", "''")
    End Function

    '加载帐套科目表所涉及的科目类型
    Public Function OnLoadAcct() As DataTable
        ' Lists, across all charts of accounts, the enabled detail values of the segment flagged
        ' GL_BALANCING in the GL# flexfield of application 101. Columns: 0 segment number, 1
        ' "value|description", 2 value set ID, 3 raw value, 4 chart of accounts (id_flex_num);
        ' OnLoadTree matches column 4 to each book and the exports filter on column 3.
        On Error GoTo ErrorHandle
        Dim dt As DataTable = Nothing
        ' This is the only place m_SPRAS is set; OnTranProject and OnTranAccount filter
        ' descriptions with it.
        m_SPRAS = "ZHS"
        Dim Sqlexp As String
        Sqlexp = " select fifs.segment_num,"
        Sqlexp = Sqlexp & " ffv.flex_value || '|' || ffvt.DESCRIPTION,"
        Sqlexp = Sqlexp & " fifs.flex_value_set_id,"
        Sqlexp = Sqlexp & " ffv.flex_value,fsav.id_flex_num"
        Sqlexp = Sqlexp & " from " & fn_TBName("fnd_flex_values ffv")
        Sqlexp = Sqlexp & " , " & fn_TBName("fnd_flex_values_tl ffvt")
        Sqlexp = Sqlexp & " , " & fn_TBName("fnd_id_flex_segments fifs")
        Sqlexp = Sqlexp & " , " & fn_TBName("fnd_segment_attribute_values fsav")
        Sqlexp = Sqlexp & " Where fifs.application_id = fsav.application_id"
        Sqlexp = Sqlexp & " and fifs.id_flex_code = fsav.id_flex_code"
        Sqlexp = Sqlexp & " and fifs.id_flex_num = fsav.id_flex_num"
        Sqlexp = Sqlexp & " and fifs.application_column_name = fsav.application_column_name"
        Sqlexp = Sqlexp & " and ffv.flex_value_id = ffvt.flex_value_id"
        Sqlexp = Sqlexp & " and ffv.flex_value_set_id = fifs.flex_value_set_id"
        ' Only descriptions in that language are joined, so a value without such a translation
        ' does not appear in the tree.
        Sqlexp = Sqlexp & " AND ffvt.language = '" & m_SPRAS & "'"
        Sqlexp = Sqlexp & " and ffv.summary_flag = 'N'"
        Sqlexp = Sqlexp & " and ffv.enabled_flag = 'Y'"
        Sqlexp = Sqlexp & " and fsav.application_id = 101"
        Sqlexp = Sqlexp & " and fsav.id_flex_code = 'GL#'"
        Sqlexp = Sqlexp & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        Sqlexp = Sqlexp & " and fsav.attribute_value = 'Y'"
        ' Sorted on the raw value (the fourth select column), so leaves appear under each book in
        ' value order.
        Sqlexp = Sqlexp & " order by 4"
        mFormInfo.MyP8Client.CommandText = Sqlexp
        dt = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            Return Nothing
        End If
        Return dt
ErrorHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return Nothing
    End Function

    '加载帐套的起止年
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is called with 0, 0 before querying and again with the real range only when a
        ' row comes back.
        Call MyBase.OnLoadYear(0, 0)

        Dim Sqlexp As String
        ' Takes the lowest and highest fiscal year among GL periods of this book whose closing
        ' status is C, P or O; the aggregate yields one row, so row 0 holds both years.
        Sqlexp = "SELECT DISTINCT min(GPS.PERIOD_YEAR),max(GPS.PERIOD_YEAR)"
        Sqlexp = Sqlexp & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        Sqlexp = Sqlexp & " ," & fn_TBName("FND_APPLICATION FA")
        Sqlexp = Sqlexp & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        Sqlexp = Sqlexp & " and FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        ' m_tBook.ID must be the selected book, which OnLoadTreeItem sets just before calling
        ' this.
        Sqlexp = Sqlexp & " and GPS.SET_OF_BOOKS_ID = " & m_tBook.ID
        Sqlexp = Sqlexp & " and GPS.CLOSING_STATUS in ('C','P','O') "
        Sqlexp = Sqlexp & " order by 1"
        mFormInfo.MyP8Client.CommandText = Sqlexp
        ' This is where MyP8Client is switched to the selected book's connection; OnLoadPeriod and
        ' the export queries run on it afterwards.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim dt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            iStartYear = clsComm.xFormat(dt.Rows(0)(0), clsComm.iDataFormat.iInteger)
            iEndYear = clsComm.xFormat(dt.Rows(0)(1), clsComm.iDataFormat.iInteger)
            Call MyBase.OnLoadYear(iStartYear, iEndYear)
        End If

    End Function

    '加载帐套的期间信息
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Call MyBase.OnLoadPeriod(Nothing)

        Dim arrData As New ArrayList
        Dim i As Integer
        ' The period list is for the base form's start year, read from mFormInfo.iBegYear; the
        ' arrPeriod argument is not used.
        CurYear = mFormInfo.iBegYear
        Dim Sqlexp As String
        ' Distinct period numbers of that year with closing status C, P or O, in ascending order;
        ' only the numbers in column 0 are passed to the base, not the names.
        Sqlexp = "SELECT DISTINCT GPS.PERIOD_NUM, PERIOD_NAME"
        Sqlexp = Sqlexp & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        Sqlexp = Sqlexp & " ," & fn_TBName("FND_APPLICATION FA")
        Sqlexp = Sqlexp & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        Sqlexp = Sqlexp & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        Sqlexp = Sqlexp & " and GPS.SET_OF_BOOKS_ID =  " & m_tBook.ID
        Sqlexp = Sqlexp & " and GPS.CLOSING_STATUS in ('C','P','O') "
        Sqlexp = Sqlexp & " and GPS.PERIOD_YEAR = " & CurYear
        Sqlexp = Sqlexp & " order by 1"
        mFormInfo.MyP8Client.CommandText = Sqlexp
        Dim dt As Object = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(dt) OrElse dt.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            For i = 0 To dt.Rows.Count - 1
                arrData.Add(dt.Rows(i).Item(0))
            Next

            Call MyBase.OnLoadPeriod(arrData)
        End If
    End Function

    ''' <summary>
    ''' Walks the tree recursively; e is late bound so it can be the TreeView or a TreeNode, both of
    ''' which expose Nodes. Each checked node without children whose tag is a DataRow adds its
    ''' grandparent's text, the database name, so three checked leaves add "APPS" three times.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        For Each tvn As TreeNode In e.Nodes
            ' AndAlso keeps Tag from being read on unchecked nodes or nodes with children; those
            ' nodes are searched further instead.
            If tvn.Checked AndAlso tvn.Nodes.Count = 0 AndAlso tvn.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(tvn.Parent.Parent.Text)
            Else
                GetTranTable(tvn, TmpdbArr)
            End If
        Next
    End Function

    '加载数据库下的导出表表名
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        ' The dbname argument is not used; the list given to the base is rebuilt from the checked
        ' leaves of TVItems.
        Dim tbdb As New ArrayList
        GetTranTable(TVItems, tbdb)
        MyBase.OnTranTableProc(tbdb, v)
    End Sub

    ''' <summary>
    ''' Recursively finds the checked leaves in tree order and runs a full export batch for each
    ''' through iniTranPar before moving on to the next.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each tvn As TreeNode In e.Nodes
            If tvn.Checked AndAlso tvn.Nodes.Count = 0 AndAlso tvn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True

                ' Each call overwrites the shared book state, so the batch for one leaf must
                ' finish inside iniTranPar before the loop reaches the next leaf.
                iniTranPar(tvn)
            Else
                GetNode(tvn)
            End If
        Next
    End Function


    ''' <summary>
    ''' Repeats the state setup of OnLoadTreeItem for one leaf (book from the parent row, balancing
    ''' row, database name, company name and m_sConn) and then starts the batch. It does not call
    ''' OnLoadYear or OnLoadPeriod and does not change MyP8Client's connection string.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        '根据账套科目表显示帐套信息
        m_tBook.ID = CLng(CType(e.Parent.Tag, DataRow).Item(0))
        m_tBook.NAME = CStr(CType(e.Parent.Tag, DataRow).Item(1))
        m_tBook.DESCRIPTION = clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(2))
        m_tBook.CURRENCY_CODE = clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(3))
        m_tBook.CHART_OF_ACCOUNTS_ID = clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(4))
        mDBName = e.Parent.Parent.Text

        If InStr(e.Parent.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Parent.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Parent.Text)
        End If
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = sCompanyName & "-" & Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = sCompanyName & "-" & Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                                  cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, _
                                                  txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' Starts the base batch for this leaf with the state set above.
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Entry point of an export run: it validates the form input, creates the single-bar progress
    ''' window shared by all steps, sizes it, runs one batch per checked leaf and finishes with
    ''' OnTranBatchOK. When OnCheckInput fails nothing is exported and the function returns False.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        ' pAvi is also stored in mFormInfo.TranPgr, and the export steps use pAvi directly, so it
        ' must be created before GetNode runs.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vProStep As New clsProStep(Me)
        ' The step count comes from clsProStep.OnGetSetp; the define file and each export step
        ' advance the bar by one with xAddStep.
        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)
        '遍历子结点，执行导出
        GetNode(TVItems)
        OnTranBatchOK()

    End Function

    '判断导出文件
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Tells whether the given file type is among the types selected in mclsExportFileType;
        ' OnMyTranProc skips each export whose type is missing there.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        ' A runtime error lands in the handler, which logs it in the export folder and returns
        ' vOK: False unless every export step had already succeeded.
        On Error GoTo ErrorHandle
        Dim vOK As Boolean = False


        Dim BPCS_DB As String = "APPS"
        m_dbArr = Nothing
        ' Copies the year, period range, export folder and chosen export kinds from the base form
        ' into fields, so every export function reads the same values for this run.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 6
        vOK = False

        pAvi.xSetTipText("正在创建主文件...")

        ' The define file is told how many periods the range holds: periods 3 to 5 give 5 - 3 + 1
        ' = 3. If it cannot be written the function leaves with False before any view is created.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, _
        iExportInfo, EndPeriod - BegPeriod + 1, _
        CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then Exit Function

        '创建主文件
        pAvi.xAddStep()

        ' Only finance exports exist here; without iExportInfo_Fin all steps are skipped and only
        ' OnExportOK runs.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' The view must exist before the balance and voucher exports, which join it as GCC; it
            ' is dropped at L1 after the last step.
            sBD_Accsubj = fn_create_gl_code()

            ' Steps run in this fixed order, and the first one that returns False (write failure
            ' or user stop) jumps to L1, so later files are not written.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then GoTo L1
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then GoTo L1    '导出项目类型信息

            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then GoTo L1   '导出具体的项目信息
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then GoTo L1
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then GoTo L1
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then GoTo L1
            End If

            vOK = True
L1:
            ' The view is dropped only after the last query that joins it, also when a step
            ' returned False and skipped the later ones.
            Call fn_Execute("drop view " & sBD_Accsubj)
            ' A failed or stopped step leaves with False without calling OnExportOK.
            If Not vOK Then Exit Function
        End If
        '导出数据
        mExportClass.OnExportOK()
        Return True
ErrorHandle:
        Call CommLib.clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Return vOK
    End Function

    '导出会计期间信息,ACCPER
    Private Function OnTranPeriod() As Boolean
        Dim sqlexp As String = ""
        Dim vOK As Boolean

        vOK = False

        ' Later exports pass iMaxProjectCount as the number of segment columns, six as in the
        ' queries. OnMyTranProc also sets it, for runs without the period file.
        iMaxProjectCount = 6
        ' Exports every period of CurYear with its start and end dates, not only the chosen range,
        ' limited to the SQLGL application and closing status C, P or O.
        sqlexp = "SELECT DISTINCT GPS.PERIOD_NUM, START_DATE,END_DATE"
        sqlexp = sqlexp & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        sqlexp = sqlexp & " ," & fn_TBName("FND_APPLICATION FA")
        sqlexp = sqlexp & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        sqlexp = sqlexp & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        sqlexp = sqlexp & " and GPS.SET_OF_BOOKS_ID =  " & m_tBook.ID
        sqlexp = sqlexp & " and GPS.CLOSING_STATUS in ('C','P','O') "
        sqlexp = sqlexp & " and GPS.PERIOD_YEAR = " & CurYear
        sqlexp = sqlexp & " order by 1"

        ' MyP8Client runs the query with the connection string it holds; in this class only
        ' OnLoadDB, OnLoadCorp and OnLoadYear set it.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, _
                                       mFormInfo.MyP8Client, sqlexp, pAvi) = False Then Exit Function

        ' A stop requested on the progress window returns False, so OnMyTranProc skips the
        ' remaining steps; otherwise the bar advances one step.
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        vOK = True

        Return vOK
    End Function

    '导出项目类型表INDEFINEINFO
    Private Function OnTranProjectType() As Boolean
        Dim sqlexp As String = ""
        Dim vOK As Boolean

        vOK = False

        ' Lists the enabled segments of the book's chart that are neither the balancing nor the
        ' account segment, with their value set names; these extra segments form the project-type
        ' file. Example: a chart with segments company (balancing), cost centre, account and
        ' product gives rows for cost centre and product only.
        sqlexp = " SELECT FIFS.SEGMENT_NUM, FFVS.FLEX_VALUE_SET_NAME"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")
        sqlexp = sqlexp & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        sqlexp = sqlexp & " Where FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        ' The NOT IN subquery is correlated on application, flexfield code and structure, so it
        ' removes only columns flagged GL_BALANCING or GL_ACCOUNT in this same structure.
        sqlexp = sqlexp & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sqlexp = sqlexp & " (SELECT APPLICATION_COLUMN_NAME"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sqlexp = sqlexp & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sqlexp = sqlexp & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sqlexp = sqlexp & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sqlexp = sqlexp & " AND FIFS.ENABLED_FLAG = 'Y'"
        sqlexp = sqlexp & " AND FIFS.APPLICATION_ID = 101"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sqlexp = sqlexp & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, _
                                       mFormInfo.MyP8Client, sqlexp, pAvi) = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        vOK = True

        Return vOK
    End Function

    '导出项目表
    Private Function OnTranProject() As Boolean
        Dim sqlexp As String = ""
        Dim vOK As Boolean

        vOK = False

        ' Exports each enabled detail value of those extra segments: segment number, value,
        ' description in m_SPRAS, an empty column, a constant 1 and the detail flag. Because
        ' summary values are filtered out, DETAIL_FLAG is 1 on every row.
        sqlexp = " SELECT FIFS.SEGMENT_NUM,"
        sqlexp = sqlexp & " FFV.FLEX_VALUE,"
        sqlexp = sqlexp & "FFVT.DESCRIPTION,"
        sqlexp = sqlexp & "'',"
        sqlexp = sqlexp & "1,"
        sqlexp = sqlexp & " (CASE"
        sqlexp = sqlexp & " WHEN FFV.SUMMARY_FLAG = 'N' THEN 1"
        sqlexp = sqlexp & " Else 0 END) DETAIL_FLAG "
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_FLEX_VALUE_SETS  FFVS")
        sqlexp = sqlexp & " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")
        sqlexp = sqlexp & " , " & fn_TBName("FND_FLEX_VALUES  FFV")
        sqlexp = sqlexp & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        sqlexp = sqlexp & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sqlexp = sqlexp & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sqlexp = sqlexp & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        sqlexp = sqlexp & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sqlexp = sqlexp & " (SELECT APPLICATION_COLUMN_NAME"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sqlexp = sqlexp & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sqlexp = sqlexp & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sqlexp = sqlexp & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sqlexp = sqlexp & " AND FFV.ENABLED_FLAG = 'Y'"
        sqlexp = sqlexp & " AND FFV.SUMMARY_FLAG = 'N'"
        sqlexp = sqlexp & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_NUM =" & m_tBook.CHART_OF_ACCOUNTS_ID
        ' Sorted by segment number and then value, so each segment's values are grouped together.
        sqlexp = sqlexp & " ORDER BY 1, 2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, _
                                   mFormInfo.MyP8Client, sqlexp, pAvi) = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        vOK = True

        Return vOK

    End Function

    '导出科目表ACC
    Private Function OnTranAccount() As Boolean
        Dim sqlexp As String = ""
        Dim vOK As Boolean

        vOK = False

        ' Exports the values of the segment flagged GL_ACCOUNT in the book's chart, one row per
        ' value, with type, debit/credit sign, extra-segment layout and hierarchy columns.
        sqlexp = "SELECT FFV.FLEX_VALUE,"
        sqlexp = sqlexp & " FFVT.DESCRIPTION,"
        ' Account type is the third character of COMPILED_VALUE_ATTRIBUTES after line feeds and
        ' spaces are removed: A gives 1, L 2, O 3, E 4, R 5, anything else 6. Example: "Y", line
        ' feed, "N", line feed, "E" becomes "YNE", so the type is 4 and DRCR is 1.
        sqlexp = sqlexp & " (CASE SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        sqlexp = sqlexp & " CHR(32),"
        sqlexp = sqlexp & " ''),"
        sqlexp = sqlexp & " 3,"
        sqlexp = sqlexp & " 1)"
        sqlexp = sqlexp & " WHEN 'A' THEN"
        sqlexp = sqlexp & " 1"
        sqlexp = sqlexp & " WHEN 'L' THEN"
        sqlexp = sqlexp & " 2"
        sqlexp = sqlexp & " WHEN 'O' THEN"
        sqlexp = sqlexp & " 3"
        sqlexp = sqlexp & " WHEN 'E' THEN"
        sqlexp = sqlexp & " 4"
        sqlexp = sqlexp & " WHEN 'R' THEN"
        sqlexp = sqlexp & " 5"
        sqlexp = sqlexp & " Else"
        sqlexp = sqlexp & " 6"
        sqlexp = sqlexp & " END) ACCOUNT_TYPE, "
        ' DRCR is 1 for types A, D and E and -1 otherwise; the view built by fn_create_gl_code
        ' applies the same rule to the combination's account type.
        sqlexp = sqlexp & " (CASE"
        sqlexp = sqlexp & " WHEN SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        sqlexp = sqlexp & " CHR(32),"
        sqlexp = sqlexp & " ''),"
        sqlexp = sqlexp & " 3,"
        sqlexp = sqlexp & " 1) IN ('A', 'D', 'E') THEN"
        sqlexp = sqlexp & " 1"
        sqlexp = sqlexp & " Else"
        sqlexp = sqlexp & " -1"
        sqlexp = sqlexp & " END) DRCR, "

        ' CNT counts the enabled extra segments of the same structure, using the same NOT IN test
        ' as OnTranProjectType.
        sqlexp = sqlexp & " (SELECT COUNT(FIFSC.SEGMENT_NUM)"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        sqlexp = sqlexp & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sqlexp = sqlexp & " (SELECT APPLICATION_COLUMN_NAME"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sqlexp = sqlexp & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sqlexp = sqlexp & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sqlexp = sqlexp & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sqlexp = sqlexp & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sqlexp = sqlexp & " AND FIFSC.ENABLED_FLAG = 'Y'"
        sqlexp = sqlexp & " AND FIFSC.APPLICATION_ID = FIFS.APPLICATION_ID"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_CODE = FIFS.ID_FLEX_CODE"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_NUM = FIFS.ID_FLEX_NUM) CNT,"

        ' SEGMENT_NUM1 to SEGMENT_NUM6 come from the single-row subquery P, so joining it does not
        ' multiply the account rows.
        sqlexp = sqlexp & " P.SEGMENT_NUM1,"
        sqlexp = sqlexp & " P.SEGMENT_NUM2,"
        sqlexp = sqlexp & " P.SEGMENT_NUM3,"
        sqlexp = sqlexp & " P.SEGMENT_NUM4,"
        sqlexp = sqlexp & " P.SEGMENT_NUM5,"
        sqlexp = sqlexp & " P.SEGMENT_NUM6,"

        ' The parent is the longest other value in the same value set that is a prefix of this
        ' one: among prefixes of one string the longest sorts highest, so MAX picks it. Example:
        ' with values 10, 100 and 1001, the parent of 1001 is 100 and LEV, the count of prefixes
        ' including itself, is 3; a value with no prefix gets a null parent and LEV 1.
        sqlexp = sqlexp & " (SELECT MAX(FFVP.FLEX_VALUE)"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        sqlexp = sqlexp & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sqlexp = sqlexp & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%'"
        sqlexp = sqlexp & " AND FFVP.FLEX_VALUE <> FFV.FLEX_VALUE) PARENT_FLEX_VALUE,"

        sqlexp = sqlexp & " (SELECT COUNT(*)"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        sqlexp = sqlexp & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sqlexp = sqlexp & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%') LEV,"

        sqlexp = sqlexp & " (CASE"
        sqlexp = sqlexp & " WHEN FFV.SUMMARY_FLAG = 'N' THEN"
        sqlexp = sqlexp & " 1"
        sqlexp = sqlexp & " Else"
        sqlexp = sqlexp & " 0"
        sqlexp = sqlexp & " END) DETAIL_FLAG "

        ' Pivots the numbers of up to six extra segments, in segment order, into one row:
        ' ROW_NUMBER gives 1 to n and each MIN(DECODE) picks the number at one position. Example:
        ' extra segments 2 and 4 give SEGMENT_NUM1 = 2, SEGMENT_NUM2 = 4 and nulls for 3 to 6; a
        ' seventh segment is not shown.
        sqlexp = sqlexp & " FROM (SELECT MIN(DECODE(SEQ_NUM, 1, SEGMENT_NUM, NULL)) SEGMENT_NUM1,"
        sqlexp = sqlexp & " MIN(DECODE(SEQ_NUM, 2, SEGMENT_NUM, NULL)) SEGMENT_NUM2,"
        sqlexp = sqlexp & " MIN(DECODE(SEQ_NUM, 3, SEGMENT_NUM, NULL)) SEGMENT_NUM3,"
        sqlexp = sqlexp & " MIN(DECODE(SEQ_NUM, 4, SEGMENT_NUM, NULL)) SEGMENT_NUM4,"
        sqlexp = sqlexp & " MIN(DECODE(SEQ_NUM, 5, SEGMENT_NUM, NULL)) SEGMENT_NUM5,"
        sqlexp = sqlexp & " MIN(DECODE(SEQ_NUM, 6, SEGMENT_NUM, NULL)) SEGMENT_NUM6"
        sqlexp = sqlexp & " FROM (SELECT FIFSC.SEGMENT_NUM,"
        sqlexp = sqlexp & " ROW_NUMBER() OVER(ORDER BY FIFSC.SEGMENT_NUM) AS SEQ_NUM"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        sqlexp = sqlexp & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sqlexp = sqlexp & " (SELECT APPLICATION_COLUMN_NAME"
        sqlexp = sqlexp & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sqlexp = sqlexp & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sqlexp = sqlexp & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sqlexp = sqlexp & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sqlexp = sqlexp & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sqlexp = sqlexp & " AND FIFSC.ENABLED_FLAG = 'Y'"
        sqlexp = sqlexp & " AND FIFSC.APPLICATION_ID = 101"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_CODE = 'GL#'"
        sqlexp = sqlexp & " AND FIFSC.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID

        ' The added DUAL row has a null sequence number, so DECODE maps it to null and MIN ignores
        ' it; the pivoted values are unchanged by it.
        sqlexp = sqlexp & " Union All"
        sqlexp = sqlexp & " SELECT NULL SEGMENT_NUM, NULL SEQ_NUM"
        sqlexp = sqlexp & " FROM DUAL"
        sqlexp = sqlexp & " )) P "

        sqlexp = sqlexp & " , " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")

        sqlexp = sqlexp & " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")

        sqlexp = sqlexp & " , " & fn_TBName("FND_FLEX_VALUES FFV")

        sqlexp = sqlexp & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")

        sqlexp = sqlexp & " , " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")

        sqlexp = sqlexp & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sqlexp = sqlexp & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sqlexp = sqlexp & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        sqlexp = sqlexp & " AND FIFS.APPLICATION_COLUMN_NAME = FSAV.APPLICATION_COLUMN_NAME"
        sqlexp = sqlexp & " AND FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sqlexp = sqlexp & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE = 'GL_ACCOUNT'"
        sqlexp = sqlexp & " AND FSAV.ATTRIBUTE_VALUE = 'Y'"
        ' Disabled values are still exported when the first four characters of END_DATE_ACTIVE
        ' compare, as text, at or above the export year.
        sqlexp = sqlexp & " AND (FFV.ENABLED_FLAG = 'Y' or SubStr(FFV.END_DATE_ACTIVE,1,4)>='" & CurYear & "')"
        sqlexp = sqlexp & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sqlexp = sqlexp & " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sqlexp = sqlexp & " ORDER BY 1 "

        ' Selected through iExportAccount in OnMyTranProc but written in the iExportAccount2
        ' layout, with iMaxProjectCount segment columns.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, _
                                      mFormInfo.MyP8Client, sqlexp, pAvi _
                                      , , iMaxProjectCount, "") = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        vOK = True

        Return vOK
    End Function

    '导出科目余额表
    Private Function OnTranGLBal() As Boolean
        Dim sqlexp As String = ""
        Dim vOK As Boolean

        vOK = False

        ' OnIsZZGLBal picks one of two layouts. This branch writes, for every period of CurYear,
        ' the opening balance and period debit and credit per account without segments; the other
        ' writes only the BegPeriod opening balance, broken down by the six extra segments.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            sqlexp = " SELECT FFV.FLEX_VALUE"
            sqlexp = sqlexp & " ,GB.PERIOD_NUM"
            ' The opening balance is signed by the view's DRCR: an asset with opening debit 500
            ' and credit 200 gives 1 × 300 = 300, a liability with debit 100 and credit 400 gives
            ' -1 × -300 = 300. NVL treats missing amounts as 0.
            sqlexp = sqlexp & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            sqlexp = sqlexp & " ,0  QTY_BALANCE"
            sqlexp = sqlexp & " ,sum(GB.period_net_dr)"
            sqlexp = sqlexp & " ,sum(GB.period_net_cr)"
            sqlexp = sqlexp & " ,0"
            sqlexp = sqlexp & " ,0"

            ' This first part rolls balances up to every account value that is a proper prefix of
            ' a combination's account code; for example code 100101 adds to 1001 and 100 when
            ' those values exist in the account value set.
            sqlexp = sqlexp & " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            sqlexp = sqlexp & " , " & fn_TBName("GL_BALANCES GB")
            sqlexp = sqlexp & " , " & sBD_Accsubj & " GCC"
            sqlexp = sqlexp & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sqlexp = sqlexp & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"

            sqlexp = sqlexp & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sqlexp = sqlexp & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            sqlexp = sqlexp & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            sqlexp = sqlexp & " AND GCC.SUMMARY_FLAG = 'N'"
            ' Rows are limited to the chosen balancing value (vAcct column 3), the book's
            ' currency, actual balances (ACTUAL_FLAG A) and the export year.
            sqlexp = sqlexp & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct(3)) & "'"

            sqlexp = sqlexp & " AND GB.ACTUAL_FLAG = 'A'"
            sqlexp = sqlexp & " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            sqlexp = sqlexp & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            sqlexp = sqlexp & " AND GB.PERIOD_YEAR = " & CurYear
            sqlexp = sqlexp & " GROUP BY FFV.FLEX_VALUE,GB.PERIOD_NUM,GCC.DRCR"

            ' The second part gives each detail account's own total, grouped by account code and
            ' period; UNION ALL keeps both parts, and sorting by account and period interleaves
            ' them in code order.
            sqlexp = sqlexp & " Union All"
            sqlexp = sqlexp & " SELECT GCC.ACCOUNT_CODE"
            sqlexp = sqlexp & " ,GB.PERIOD_NUM"
            sqlexp = sqlexp & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            sqlexp = sqlexp & " ,0  QTY_BALANCE"
            sqlexp = sqlexp & " ,sum(GB.period_net_dr)"
            sqlexp = sqlexp & " ,sum(GB.period_net_cr)"
            sqlexp = sqlexp & " ,0"
            sqlexp = sqlexp & " ,0"

            sqlexp = sqlexp & " FROM " & fn_TBName("GL_BALANCES GB")
            sqlexp = sqlexp & " , " & sBD_Accsubj & " GCC"
            sqlexp = sqlexp & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sqlexp = sqlexp & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sqlexp = sqlexp & " AND GCC.SUMMARY_FLAG = 'N'"
            sqlexp = sqlexp & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct(3)) & "'"

            sqlexp = sqlexp & " AND GB.ACTUAL_FLAG = 'A'"
            sqlexp = sqlexp & " AND GB.SET_OF_BOOKS_ID = " & m_tBook.ID
            sqlexp = sqlexp & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            sqlexp = sqlexp & " AND GB.PERIOD_YEAR = " & CurYear
            sqlexp = sqlexp & " GROUP BY GCC.ACCOUNT_CODE ,GB.PERIOD_NUM,GCC.DRCR"
            sqlexp = sqlexp & " Order BY 1,2"
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                   mFormInfo.MyP8Client, sqlexp, pAvi) = False Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        Else


            ' Wraps three parts so zero balances can be dropped in the outer WHERE, then sorts by
            ' account and the six segment columns.
            sqlexp = "Select * From"

            ' Part one: rolled-up opening balances of prefix (parent) accounts for BegPeriod, with
            ' null segment columns so the shape matches the segmented rows.
            sqlexp = sqlexp & " ( SELECT FFV.FLEX_VALUE,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE1,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE2,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE3,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE4,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE5,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE6,"

            sqlexp = sqlexp & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            sqlexp = sqlexp & " 0  QTY_BALANCE"

            sqlexp = sqlexp & " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            sqlexp = sqlexp & " , " & fn_TBName("GL_BALANCES GB")
            sqlexp = sqlexp & " , " & sBD_Accsubj & " GCC"
            sqlexp = sqlexp & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sqlexp = sqlexp & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"

            sqlexp = sqlexp & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sqlexp = sqlexp & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            sqlexp = sqlexp & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            sqlexp = sqlexp & " AND GCC.SUMMARY_FLAG = 'N'"
            sqlexp = sqlexp & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct(3)) & "'"

            sqlexp = sqlexp & " AND GB.ACTUAL_FLAG = 'A'"
            sqlexp = sqlexp & " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            sqlexp = sqlexp & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            sqlexp = sqlexp & " AND GB.PERIOD_NUM = " & BegPeriod
            sqlexp = sqlexp & " AND GB.PERIOD_YEAR = " & CurYear
            sqlexp = sqlexp & " GROUP BY FFV.FLEX_VALUE,GCC.DRCR"

            sqlexp = sqlexp & " Union All"
            ' Part two: each detail account's total for BegPeriod, again with null segment
            ' columns.
            sqlexp = sqlexp & " SELECT GCC.ACCOUNT_CODE,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE1,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE2,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE3,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE4,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE5,"
            sqlexp = sqlexp & " NULL SEGMENT_CODE6,"

            sqlexp = sqlexp & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            sqlexp = sqlexp & " 0 QTY_BALANCE"

            sqlexp = sqlexp & " FROM " & fn_TBName("GL_BALANCES GB")
            sqlexp = sqlexp & " , " & sBD_Accsubj & " GCC"
            sqlexp = sqlexp & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"

            sqlexp = sqlexp & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sqlexp = sqlexp & " AND GCC.SUMMARY_FLAG = 'N'"
            sqlexp = sqlexp & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct(3)) & "'"

            sqlexp = sqlexp & " AND GB.ACTUAL_FLAG = 'A'"
            sqlexp = sqlexp & " AND GB.SET_OF_BOOKS_ID = " & m_tBook.ID
            sqlexp = sqlexp & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            sqlexp = sqlexp & " AND GB.PERIOD_NUM = " & BegPeriod
            sqlexp = sqlexp & " AND GB.PERIOD_YEAR = " & CurYear

            sqlexp = sqlexp & " GROUP BY GCC.ACCOUNT_CODE ,GCC.DRCR"

            sqlexp = sqlexp & " Union All"
            ' Part three: one row per balance record with the six extra segment values from the
            ' view; it is not grouped, so the account's segment breakdown sits beside its total
            ' from part two.
            sqlexp = sqlexp & " SELECT GCC.ACCOUNT_CODE,"
            sqlexp = sqlexp & " GCC.SEGMENT_CODE1,"
            sqlexp = sqlexp & " GCC.SEGMENT_CODE2,"
            sqlexp = sqlexp & " GCC.SEGMENT_CODE3,"
            sqlexp = sqlexp & " GCC.SEGMENT_CODE4,"
            sqlexp = sqlexp & " GCC.SEGMENT_CODE5,"
            sqlexp = sqlexp & " GCC.SEGMENT_CODE6,"
            sqlexp = sqlexp & " GCC.DRCR * (NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            sqlexp = sqlexp & " 0 QTY_BALANCE"
            sqlexp = sqlexp & " FROM " & fn_TBName("GL_BALANCES GB")
            sqlexp = sqlexp & " , " & sBD_Accsubj & " GCC"
            sqlexp = sqlexp & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sqlexp = sqlexp & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sqlexp = sqlexp & " AND GCC.SUMMARY_FLAG = 'N'"
            sqlexp = sqlexp & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct(3)) & "'"
            sqlexp = sqlexp & " AND GB.ACTUAL_FLAG = 'A'"
            sqlexp = sqlexp & " AND GB.SET_OF_BOOKS_ID = " & m_tBook.ID
            sqlexp = sqlexp & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            sqlexp = sqlexp & " AND GB.PERIOD_NUM = " & BegPeriod
            sqlexp = sqlexp & " AND GB.PERIOD_YEAR = " & CurYear
            sqlexp = sqlexp & ") m Where m.BALANCE<>0"
            ' Oracle sorts nulls last in ascending order, so for each account the segmented rows
            ' come before its total row with null segments.
            sqlexp = sqlexp & " ORDER BY 1, 2, 3, 4, 5, 6, 7"

            ' iMaxProjectCount is passed here because this layout carries the six segment columns;
            ' the per-period branch above passes none.
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, _
                                   mFormInfo.MyP8Client, sqlexp, pAvi _
                                   , , iMaxProjectCount) = False Then Exit Function

            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        ' Reached only when the export and stop checks of the chosen branch passed; a failure in
        ' either branch leaves with False.
        Return True

    End Function

    '导出凭证
    Private Function OnTranGLVoucher() As Boolean
        Dim sqlexp As String = ""
        Dim vOK As Boolean

        vOK = False

        ' Exports posted (status P) actual journal lines of the book for periods BegPeriod to
        ' EndPeriod of CurYear and the selected balancing value, with the account, six extra
        ' segment values, accounted amounts and the creator's user name.
        sqlexp = " SELECT GH.JE_HEADER_ID,"
        sqlexp = sqlexp & " GH.DEFAULT_EFFECTIVE_DATE,"
        sqlexp = sqlexp & " GPS.PERIOD_NUM,"
        sqlexp = sqlexp & " GH.JE_CATEGORY,"
        ' The voucher column joins characters 2 to 16 of the journal name, taken only when the
        ' name contains "<" or "[", with "|" and the subledger sequence value. Example: name
        ' "<A123>" with sequence 5001 gives "A123>|5001"; Oracle treats the empty literal as null,
        ' which adds nothing when concatenated, so other names give "|5001".
        sqlexp = sqlexp & " " & " Case when GH.name like '%<%' or GH.name like '%[%' then substr(GH.name,2,15) else '' end ||'|'|| GL.SUBLEDGER_DOC_SEQUENCE_VALUE,"
        sqlexp = sqlexp & " 0,"
        sqlexp = sqlexp & " GCC.ACCOUNT_CODE,"
        sqlexp = sqlexp & " GCC.SEGMENT_CODE1,"
        sqlexp = sqlexp & " GCC.SEGMENT_CODE2,"
        sqlexp = sqlexp & " GCC.SEGMENT_CODE3,"
        sqlexp = sqlexp & " GCC.SEGMENT_CODE4,"
        sqlexp = sqlexp & " GCC.SEGMENT_CODE5,"
        sqlexp = sqlexp & " GCC.SEGMENT_CODE6,"
        sqlexp = sqlexp & " GL.DESCRIPTION,"
        ' A missing debit or credit becomes 0, so each line carries both sides as numbers.
        sqlexp = sqlexp & " NVL(GL.ACCOUNTED_DR, 0),"
        sqlexp = sqlexp & " NVL(GL.ACCOUNTED_CR, 0),"
        sqlexp = sqlexp & " 0,"
        sqlexp = sqlexp & " 0,"
        sqlexp = sqlexp & " FU.USER_NAME"

        sqlexp = sqlexp & " FROM " & fn_TBName("FND_USER FU")
        sqlexp = sqlexp & " , " & fn_TBName("GL_PERIOD_STATUSES  GPS")
        sqlexp = sqlexp & " , " & sBD_Accsubj & " GCC"
        sqlexp = sqlexp & " , " & fn_TBName("GL_JE_LINES GL")
        sqlexp = sqlexp & " , " & fn_TBName("GL_JE_HEADERS GH")
        sqlexp = sqlexp & " , " & fn_TBName("GL_JE_BATCHES GB")
        sqlexp = sqlexp & " Where GB.JE_BATCH_ID = GH.JE_BATCH_ID"
        sqlexp = sqlexp & " AND GH.JE_HEADER_ID = GL.JE_HEADER_ID"
        sqlexp = sqlexp & " AND GCC.CODE_COMBINATION_ID = GL.CODE_COMBINATION_ID"
        sqlexp = sqlexp & " AND FU.USER_ID = GH.CREATED_BY"
        ' Period rows are matched on period name and book and filtered to application 101, the
        ' same ID the flexfield queries use.
        sqlexp = sqlexp & " AND GH.PERIOD_NAME = GPS.PERIOD_NAME"
        sqlexp = sqlexp & " AND GH.SET_OF_BOOKS_ID = GPS.SET_OF_BOOKS_ID"
        sqlexp = sqlexp & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sqlexp = sqlexp & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct(3)) & "'"
        sqlexp = sqlexp & " AND GPS.APPLICATION_ID = 101"
        sqlexp = sqlexp & " AND GPS.PERIOD_YEAR = " & CurYear
        sqlexp = sqlexp & " AND GPS.PERIOD_NUM between " & _
            BegPeriod & " And " & EndPeriod
        sqlexp = sqlexp & " AND GH.STATUS = 'P'"
        sqlexp = sqlexp & " AND GH.ACTUAL_FLAG = 'A'"
        sqlexp = sqlexp & " AND GH.SET_OF_BOOKS_ID = " & m_tBook.ID
        ' Lines are ordered by period number, category, voucher string and date, so lines of one
        ' voucher stay together.
        sqlexp = sqlexp & " ORDER BY 3,4,5,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, _
                                   mFormInfo.MyP8Client, sqlexp, pAvi, , iMaxProjectCount) = False Then Exit Function

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        vOK = True

        Return vOK
    End Function

    ''' <summary>
    ''' Creates a view with one row per code combination of the book's chart, translating the
    ''' SEGMENTn columns into roles: the balancing value, the account value and its value set, the
    ''' values of up to six extra segments, plus the DRCR sign. Returns the view name, or an empty
    ''' string when the statement failed.
    ''' </summary>
    Private Function fn_create_gl_code() As String
        Dim rtn As String = ""
        Dim sql As String

        ' The name carries a suffix formatted from the current time; CREATE OR REPLACE overwrites
        ' any view already holding that name.
        Dim theview = "SS_mm_gl_code" & Format(Now, "yyyymmddhhmmss")
        sql = " create or replace view " & theview & " as"
        sql = sql & " select gcc.code_combination_id,gcc.SUMMARY_FLAG ,gcc.chart_of_accounts_id,"
        sql = sql & " gcc.account_type,"
        sql = sql & " (CASE"
        ' Same sign rule as in OnTranAccount: types A, D and E give 1, all others -1.
        sql = sql & " WHEN gcc.account_type IN ('A', 'D', 'E') THEN"
        sql = sql & " 1"
        sql = sql & " Else"
        sql = sql & " -1"
        sql = sql & " END) drcr,"

        ' Each CASE reads the gcc column named by the segment's APPLICATION_COLUMN_NAME; if the
        ' balancing segment is stored in SEGMENT1 and the account in SEGMENT3, a combination with
        ' segment1 = 01 and segment3 = 6601 gets balance_code 01 and account_code 6601. Names
        ' outside SEGMENT1 to SEGMENT30 give null.
        sql = sql & " (case balance_seg.application_column_name"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) balance_code,"

        sql = sql & " acc_seg.flex_value_set_id,"
        sql = sql & " (case acc_seg.application_column_name"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) account_code,"

        ' segment_code1 to segment_code6 follow the order of p_code, so they line up with
        ' SEGMENT_NUM1 to SEGMENT_NUM6 in the account export and with the segment order of
        ' OnTranProjectType.
        sql = sql & " (case p_code.segment_code1"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) segment_code1, "


        sql = sql & " (case p_code.segment_code2"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) segment_code2,"

        sql = sql & " (case p_code.segment_code3"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) segment_code3,"

        sql = sql & " (case p_code.segment_code4"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) segment_code4,"

        sql = sql & " (case p_code.segment_code5"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) segment_code5,"

        sql = sql & " (case p_code.segment_code6"
        sql = sql & " when 'SEGMENT1' then"
        sql = sql & " gcc.segment1"
        sql = sql & " when 'SEGMENT2' then"
        sql = sql & " gcc.segment2"
        sql = sql & " when 'SEGMENT3' then"
        sql = sql & " gcc.segment3"
        sql = sql & " when 'SEGMENT4' then"
        sql = sql & " gcc.segment4"
        sql = sql & " when 'SEGMENT5' then"
        sql = sql & " gcc.segment5"
        sql = sql & " when 'SEGMENT6' then"
        sql = sql & " gcc.segment6"
        sql = sql & " when 'SEGMENT7' then"
        sql = sql & " gcc.segment7"
        sql = sql & " when 'SEGMENT8' then"
        sql = sql & " gcc.segment8"
        sql = sql & " when 'SEGMENT9' then"
        sql = sql & " gcc.segment9"
        sql = sql & " when 'SEGMENT10' then"
        sql = sql & " gcc.segment10"
        sql = sql & " when 'SEGMENT11' then"
        sql = sql & " gcc.segment11"
        sql = sql & " when 'SEGMENT12' then"
        sql = sql & " gcc.segment12"
        sql = sql & " when 'SEGMENT13' then"
        sql = sql & " gcc.segment13"
        sql = sql & " when 'SEGMENT14' then"
        sql = sql & " gcc.segment14"
        sql = sql & " when 'SEGMENT15' then"
        sql = sql & " gcc.segment15"
        sql = sql & " when 'SEGMENT16' then"
        sql = sql & " gcc.segment16"
        sql = sql & " when 'SEGMENT17' then"
        sql = sql & " gcc.segment17"
        sql = sql & " when 'SEGMENT18' then"
        sql = sql & " gcc.segment18"
        sql = sql & " when 'SEGMENT19' then"
        sql = sql & " gcc.segment19"
        sql = sql & " when 'SEGMENT20' then"
        sql = sql & " gcc.segment20"
        sql = sql & " when 'SEGMENT21' then"
        sql = sql & " gcc.segment21"
        sql = sql & " when 'SEGMENT22' then"
        sql = sql & " gcc.segment22"
        sql = sql & " when 'SEGMENT23' then"
        sql = sql & " gcc.segment23"
        sql = sql & " when 'SEGMENT24' then"
        sql = sql & " gcc.segment24"
        sql = sql & " when 'SEGMENT25' then"
        sql = sql & " gcc.segment25"
        sql = sql & " when 'SEGMENT26' then"
        sql = sql & " gcc.segment26"
        sql = sql & " when 'SEGMENT27' then"
        sql = sql & " gcc.segment27"
        sql = sql & " when 'SEGMENT28' then"
        sql = sql & " gcc.segment28"
        sql = sql & " when 'SEGMENT29' then"
        sql = sql & " gcc.segment29"
        sql = sql & " when 'SEGMENT30' then"
        sql = sql & " gcc.segment30"
        sql = sql & " end) segment_code6"

        ' acc_seg and balance_seg are aggregates without GROUP BY, so each yields exactly one row
        ' and the cross join keeps one view row per combination; MIN picks one segment if several
        ' carry the flag.
        sql = sql & " from (select min(fifsc.application_column_name) application_column_name,"
        sql = sql & " min(flex_value_set_id) flex_value_set_id"
        sql = sql & " from " & fn_TBName("fnd_id_flex_segments fifsc") & "," & fn_TBName("fnd_segment_attribute_values fsav")
        sql = sql & " Where fifsc.application_column_name = fsav.application_column_name"
        sql = sql & " and fifsc.application_id = fsav.application_id"
        sql = sql & " and fifsc.id_flex_code = fsav.id_flex_code"
        sql = sql & " and fifsc.id_flex_num = fsav.id_flex_num"
        sql = sql & " and fsav.segment_attribute_type = 'GL_ACCOUNT'"
        sql = sql & " and fsav.attribute_value = 'Y'"
        sql = sql & " and fifsc.enabled_flag = 'Y'"
        sql = sql & " and fifsc.application_id = 101"
        sql = sql & " and fifsc.id_flex_code = 'GL#'"
        sql = sql & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sql = sql & " ) acc_seg,"

        sql = sql & "(select min(fifsc.application_column_name) application_column_name,"
        sql = sql & " min(flex_value_set_id) flex_value_set_id"
        sql = sql & " from " & fn_TBName("fnd_id_flex_segments fifsc") & ", " & fn_TBName("fnd_segment_attribute_values fsav")
        sql = sql & " Where fifsc.application_column_name = fsav.application_column_name"
        sql = sql & " and fifsc.application_id = fsav.application_id"
        sql = sql & " and fifsc.id_flex_code = fsav.id_flex_code"
        sql = sql & " and fifsc.id_flex_num = fsav.id_flex_num"
        sql = sql & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        sql = sql & " and fsav.attribute_value = 'Y'"
        sql = sql & " and fifsc.enabled_flag = 'Y'"
        sql = sql & " and fifsc.application_id = 101"
        sql = sql & " and fifsc.id_flex_code = 'GL#'"
        sql = sql & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sql = sql & " ) balance_seg,"

        ' p_code pivots the column names of the extra segments in segment order, the same way
        ' OnTranAccount pivots their numbers.
        sql = sql & " (select min(decode(seq_num, 1, segment_code, null)) segment_code1,"
        sql = sql & " min(decode(seq_num, 2, segment_code, null)) segment_code2,"
        sql = sql & " min(decode(seq_num, 3, segment_code, null)) segment_code3,"
        sql = sql & " min(decode(seq_num, 4, segment_code, null)) segment_code4,"
        sql = sql & " min(decode(seq_num, 5, segment_code, null)) segment_code5,"
        sql = sql & " min(decode(seq_num, 6, segment_code, null)) segment_code6"
        sql = sql & " from (select fifsc.application_column_name segment_code,"
        sql = sql & " row_number() over(order by fifsc.segment_num) as seq_num"
        sql = sql & " from " & fn_TBName("fnd_id_flex_segments fifsc")
        sql = sql & " where fifsc.application_column_name not in"
        sql = sql & " (select application_column_name"
        sql = sql & " from " & fn_TBName("fnd_segment_attribute_values fsav")
        sql = sql & " Where fifsc.application_id = fsav.application_id"
        sql = sql & " and fifsc.id_flex_code = fsav.id_flex_code"
        sql = sql & " and fifsc.id_flex_num = fsav.id_flex_num"
        sql = sql & " and fsav.segment_attribute_type in"
        sql = sql & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sql = sql & " and fsav.attribute_value = 'Y')"
        sql = sql & " and fifsc.enabled_flag = 'Y'"
        sql = sql & " and fifsc.application_id = 101"
        sql = sql & " and fifsc.id_flex_code = 'GL#'"
        sql = sql & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sql = sql & " Union All"
        sql = sql & " select null application_column_name, null seq_num"
        sql = sql & " from dual"
        sql = sql & " )) p_code,"

        sql = sql & fn_TBName("gl_code_combinations gcc")

        ' Only combinations of the current book's chart are included, so m_tBook must be set
        ' before this runs.
        sql = sql & " where gcc.chart_of_accounts_id = " & m_tBook.CHART_OF_ACCOUNTS_ID

        ' The statement runs through fn_Execute on m_sConn, the connection of the leaf being
        ' exported.
        If fn_Execute(sql) Then
            rtn = theview
        End If
        Return rtn
    End Function

    ''' <summary>
    ''' Runs one statement on a new P8Client bound to m_sConn and returns True when Exec returns an
    ''' empty string. An error shows a message and returns False, because the result was set to
    ''' False before the call.
    ''' </summary>
    Private Function fn_Execute(ByVal sql As String) As Boolean
        On Error GoTo ErrorHandle
        Dim conn As New P8Client(m_DataBaseType)
        fn_Execute = False
        conn.ConnectionString = m_sConn
        conn.CommandText = sql
        fn_Execute = (conn.Exec = "")
        Exit Function
ErrorHandle:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

End Class
