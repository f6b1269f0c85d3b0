' Builds a tree of ledgers and their balancing-segment values from Oracle general ledger tables,
' then exports periods, segment types, segment values, accounts, balances and journal lines for
' each checked leaf to files. OnLoadTree fills the tree. Selecting a leaf in OnLoadTreeItem fills
' the shared m_tBook, vAcct and m_sConn, then loads the ledger's years and periods. OnTranProc
' walks the checked leaves; for each one, iniTranPar loads the same state and hands a batch to the
' base form. OnMyTranProc creates a temporary code-combination view, runs the export queries in a
' fixed order and drops the view afterwards. Every export query reads m_tBook, vAcct, CurYear and
' the period range, so these must be set before any export runs.
Option Strict Off
Option Explicit On

Imports p8Form
Imports CommLib
Imports CommLib.clsFrmInExpand
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.clsFormExpand
Imports CommLib.ModPub

Partial Public Class frmORAERPR12
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Holds one ledger row in the column order of the OnLoadCorp query (0 id, 1 "id-name", 2
    ''' description, 3 currency, 4 chart id). CHART_OF_ACCOUNTS_ID links the ledger to the account
    ''' structure that the segment queries filter on.
    ''' </summary>
    Public Structure T_BOOK
        ''' <summary>
        ''' Ledger id; the year, period, balance and voucher queries filter on it with LEDGER_ID.
        ''' </summary>
        Dim ID As Long
        ''' <summary>
        ''' Column 1 of the ledger query, which is the text "LEDGER_ID-NAME", not the bare name.
        ''' </summary>
        Dim NAME As String
        Dim DESCRIPTION As String
        ''' <summary>
        ''' Compared as a quoted literal against GL_BALANCES.CURRENCY_CODE, so only balances in the
        ''' ledger's own currency are exported.
        ''' </summary>
        Dim CURRENCY_CODE As String
        ''' <summary>
        ''' Matched against id_flex_num (column 4 of the OnLoadAcct rows) to decide which balancing
        ''' values belong under a ledger. Also spliced into every segment and view query.
        ''' </summary>
        Dim CHART_OF_ACCOUNTS_ID As Long
    End Structure

    ''' <summary>
    ''' Configuration handed to the base form. Its MyP8Client is the single query client that the
    ''' tree loaders and the export calls share, so each query must set CommandText (and
    ''' ConnectionString where needed) just before it reads data.
    ''' </summary>
    Private mFormInfo As New clsForm
    ''' <summary>
    ''' Connection string for the chosen database, rebuilt on every tree selection and on every
    ''' batch. fn_Execute and OnLoadYear use it; OnLoadCorp also writes it.
    ''' </summary>
    Private m_sConn As String = ""

    ''' <summary>
    ''' Database or schema name, taken from the root node text. OnLoadCorp returns nothing while
    ''' this is empty.
    ''' </summary>
    Private mDBName As String = ""
    ''' <summary>
    ''' Language code for translated value descriptions. It is only assigned inside OnLoadAcct, so
    ''' OnTranProject and OnTranAccount depend on the tree having been loaded first.
    ''' </summary>
    Private m_SPRAS As String
    ''' <summary>
    ''' The DataRow behind the selected or batched leaf. Its column 3 is the balancing-segment value
    ''' that the balance and voucher queries compare with BALANCE_CODE.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress object created per OnTranProc run. Each export step advances it, and a stop request
    ''' on it makes the step return False.
    ''' </summary>
    Private pAvi As clsProgress
    Private m_dbArr() As Collections.ArrayList = Nothing
    ''' <summary>
    ''' Year of the export. OnLoadPeriod sets it from mFormInfo.iBegYear; OnMyTranProc overwrites it
    ''' with iCurYear.
    ''' </summary>
    Private CurYear As Integer
    ''' <summary>
    ''' First period of the export range. The balance export reads opening balances of this period
    ''' only when it is not in the per-period mode.
    ''' </summary>
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    ''' <summary>
    ''' Copied in OnLoadTree. fn_Execute builds its own client with this type, so it must be set
    ''' before any view is created or dropped.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType

    ''' <summary>
    ''' Export categories chosen for the run. Only the financial category triggers the ledger
    ''' exports in OnMyTranProc.
    ''' </summary>
    Private iExportInfo As Collections.ArrayList
    ''' <summary>
    ''' Number of non-account, non-balancing segment slots passed to the exporter for accounts,
    ''' balances and vouchers.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private i As Integer

    ' 临时科目视图
    Private sBD_Accsubj As String

    ''' <summary>
    ''' Current ledger. OnLoadTree overwrites it while building the tree; OnLoadTreeItem and
    ''' iniTranPar then load it from the parent of the selected or batched leaf.
    ''' </summary>
    Private m_tBook As T_BOOK

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Restricts the form to Oracle, database collection and the financial export category. The
    ''' base start routine runs first with Nothing and then again with the filled-in mFormInfo.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Always reports no auto search.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns an empty list; the database list comes from OnLoadDB instead.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Rebuilds the three-level tree: database, then ledgers, then the balancing values of each
    ''' ledger's chart of accounts. It selects the first leaf at the end. Any runtime error shows a
    ''' message box and leaves the tree partly built.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Err_Renamed
        m_DataBaseType = mFormInfo.eDataBaseType

        Dim sCorpTable As DataTable, sAcctTable As DataTable
        TVItems.Nodes.Clear()

        Dim tmpdbArr As Collections.ArrayList
        Dim dbName As String

        Dim dRet As String = ""
        Dim dDefault As String = ""

        ' Reads the configured link type for this database type. Only when no value is configured
        ' does the NLS_LANG character set decide it: "AMERICAN_AMERICA.WE8DEC" splits into two
        ' parts, part 1 is "WE8DEC", so the ODP link type is chosen.
        Call xReadSystemProFileWithComment(ConfigData, "数据链接", xGetDatabaseTypeName(m_DataBaseType), dRet, dDefault)
        If dRet = "" Then
            Dim arrNlsLang() As String = Split(System.Environment.GetEnvironmentVariable("nls_lang"), ".")
            ' A value without a dot gives UBound 0, so the index 1 is never read and the default
            ' link type stays.
            If UBound(arrNlsLang) >= 1 AndAlso arrNlsLang(1).ToUpper = "WE8DEC" Then
                Call xSetOracleLinkType(eOracleLinkType.ODP)
            End If
        End If

        ' A fresh client is created before OnLoadDB, because OnLoadDB assigns its connection
        ' string right away.
        mFormInfo.MyP8Client = New P8Client(mFormInfo.eDataBaseType)

        ' In the shown code the list holds the single name "APPS" unless an error occurs before it
        ' is added, so the tree has one root.
        tmpdbArr = OnLoadDB()

        If tmpdbArr.Count > 0 Then
            dbName = tmpdbArr(0)
        Else
            Exit Sub
        End If

        If dbName = "" Then Exit Sub
        ' The root node text is the database name. Leaf handlers later read it back through
        ' e.Parent.Parent.Text.
        Dim ChildNode As TreeNode = TVItems.Nodes.Add(dbName)
        Dim ItemNode As TreeNode
        Dim SubItemNode As TreeNode
        ChildNode.Tag = dbName
        ' Must be set before OnLoadCorp, which returns Nothing for an empty name and builds its
        ' connection string from this value.
        mDBName = dbName

        ' An empty or failed ledger query leaves only the root node in the tree.
        sCorpTable = OnLoadCorp()
        If IsNothing(sCorpTable) OrElse sCorpTable.Rows.Count = 0 Then Exit Sub

        ' OnLoadAcct does not set a connection string. It relies on the one OnLoadCorp has just
        ' put on the shared client, so this call must follow OnLoadCorp.
        sAcctTable = OnLoadAcct()
        If IsNothing(sAcctTable) OrElse sAcctTable.Rows.Count = 0 Then Exit Sub

        ' This table name marks leaf rows. OnLoadTreeItem, GetTranTable and GetNode test for it to
        ' tell account leaves from ledger rows, whose table has a different name.
        sAcctTable.TableName = "AcctData"

        Dim i As Integer, j As Integer
        For i = 0 To sCorpTable.Rows.Count - 1
            ' Ledger node text is column 1, for example "2021-Main"; the whole row goes into Tag
            ' for later reads of columns 0 to 4.
            ItemNode = ChildNode.Nodes.Add(sCorpTable.Rows(i)(1))
            ItemNode.Tag = sCorpTable.Rows(i)
            ItemNode.Text = sCorpTable.Rows(i)(1)

            ' The struct is filled here only so that the inner loop can compare chart ids. It is
            ' overwritten on each pass, so after the loop it holds the last ledger.
            m_tBook.ID = CLng(sCorpTable.Rows(i)(0))
            m_tBook.NAME = sCorpTable.Rows(i)(1)
            m_tBook.DESCRIPTION = xFormat(sCorpTable.Rows(i)(2), iDataFormat.iString)
            m_tBook.CURRENCY_CODE = xFormat(sCorpTable.Rows(i)(3), iDataFormat.iString)
            m_tBook.CHART_OF_ACCOUNTS_ID = CLng(xFormat(sCorpTable.Rows(i)(4), iDataFormat.iString))

            ' Each balancing value becomes a leaf under every ledger whose chart id equals the
            ' value's id_flex_num (column 4). For example, a value row with "50268" goes under
            ' every ledger whose chart id is 50268. The string-to-number comparison relies on
            ' Option Strict Off.
            For j = 0 To sAcctTable.Rows.Count - 1
                If xFormat(sAcctTable.Rows(j)(4), iDataFormat.iString) = m_tBook.CHART_OF_ACCOUNTS_ID Then
                    ' Leaf text is column 1, "value|description". OnLoadTreeItem splits it on "|".
                    SubItemNode = ItemNode.Nodes.Add(xFormat(sAcctTable.Rows(j)(1), iDataFormat.iString))
                    SubItemNode.Tag = sAcctTable.Rows(j)
                End If
            Next
        Next

        ChildNode.Expand()
        ' Tells the base form that companies sit at tree level 1, then selects the first account
        ' leaf.
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        Exit Sub
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Reacts only to leaf nodes whose Tag is a row of the "AcctData" table. It loads the parent
    ''' ledger into m_tBook, builds the company name and connection string, then loads years and
    ''' periods for that ledger.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err_Renamed
        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                ' Keeps the leaf row; its column 3 is the balancing value used by the balance and
                ' voucher filters.
                vAcct = e.Tag

                ' The parent node's Tag is the ledger row in OnLoadCorp column order, so index 0
                ' is the id and index 4 is the chart id.
                m_tBook.ID = CLng(CType(e.Parent.Tag, DataRow)(0))
                m_tBook.NAME = CType(e.Parent.Tag, DataRow)(1)
                m_tBook.DESCRIPTION = xFormat(CType(e.Parent.Tag, DataRow)(2), iDataFormat.iString)
                m_tBook.CURRENCY_CODE = xFormat(CType(e.Parent.Tag, DataRow)(3), iDataFormat.iString)
                m_tBook.CHART_OF_ACCOUNTS_ID = CLng(xFormat(CType(e.Parent.Tag, DataRow)(4), iDataFormat.iString))

                mDBName = e.Parent.Parent.Text
                ' The text after "|" is used when there is one. Ledger text "ID-NAME" normally has
                ' no "|", so the whole text is taken. For a ledger "2021-Main" and a leaf "01|Head
                ' Office", the name becomes "2021-Main-Head Office".
                If InStr(e.Parent.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Parent.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Parent.Text)
                End If
                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = sCompanyName + "-" + Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = sCompanyName + "-" + Trim(e.Text)
                End If

                ' bolConWithServer picks between the server combo box and the separate IP,
                ' instance and port fields. User id and password come from the text boxes in both
                ' cases.
                If bolConWithServer Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
                ' Years are loaded before periods, because OnLoadPeriod reads mFormInfo.iBegYear
                ' after the year range has been passed to the base form.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        Else

        End If
        Exit Sub
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    '加载数据库
    Private Function OnLoadDB() As Collections.ArrayList
        ' Sets the shared client's connection to the "master" database for the chosen server and
        ' returns the list of databases to show. The list is the fixed name "APPS".
        On Error GoTo Err_Renamed
        Dim alDataBase As New ArrayList
        Dim dbArr As Collections.ArrayList
        Dim sConn As String
        ' dbArr refers to the same list object, so the error path returns whatever was added
        ' before the failure.
        dbArr = alDataBase
        If bolConWithServer Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = sConn
        alDataBase.Add("APPS")

        ' Warns that the database does not exist when the list is empty.
        If alDataBase.Count = 0 Then MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        Return alDataBase
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return dbArr
    End Function

    ''' <summary>
    ''' Loads ledgers whose category is not 'NONE', ordered by ledger id. It returns Nothing when
    ''' mDBName is empty, the query returns no rows or an error occurs. The column positions must
    ''' stay in line with T_BOOK and with the index reads in the tree code.
    ''' </summary>
    Private Function OnLoadCorp() As System.Data.DataTable
        On Error GoTo Err_Renamed
        Dim sCorpTable As DataTable
        Dim mSql_Str As String
        sCorpTable = Nothing
        ' Setting the result to Nothing first means every Exit Function, and the error path's
        ' Return OnLoadCorp, hands back Nothing.
        OnLoadCorp = sCorpTable
        If mDBName = "" Then Exit Function

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        mSql_Str = "SELECT LEDGER_ID"
        ' Oracle concatenation gives node text such as "2021-Main", so ledgers with equal names
        ' stay distinct in the tree.
        mSql_Str = mSql_Str & ",LEDGER_ID || '-' || NAME"
        mSql_Str = mSql_Str & ",DESCRIPTION"
        mSql_Str = mSql_Str & ",CURRENCY_CODE"
        mSql_Str = mSql_Str & ",CHART_OF_ACCOUNTS_ID"
        mSql_Str = mSql_Str & " from " & fn_TBName("GL_LEDGERS")
        mSql_Str = mSql_Str & " WHERE LEDGER_CATEGORY_CODE <> 'NONE'"
        mSql_Str = mSql_Str & " order by 1 "
        ' This connection string stays on the shared client and is reused by OnLoadAcct and
        ' OnLoadPeriod, which do not set one.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = mSql_Str
        sCorpTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(sCorpTable) OrElse sCorpTable.Rows.Count = 0 Then Exit Function

        Return sCorpTable
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadCorp
    End Function

    ''' <summary>
    ''' Prefixes a table with the schema name, defaulting to "APPS". For example,
    ''' "GL_PERIOD_STATUSES GPS" becomes "APPS.GL_PERIOD_STATUSES GPS". Callers mostly pass the
    ''' alias inside the table string rather than through sAliasName.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If m_DBName = "" Then m_DBName = "APPS"
        fn_TBName = m_DBName & "." & sTableName
        If sAliasName <> "" Then fn_TBName = fn_TBName & " " & sAliasName
    End Function

    ''' <summary>
    ''' Lists the enabled detail values of the balancing segment for every chart of accounts at
    ''' once. Columns: 0 segment number, 1 "value|description", 2 value set id, 3 value, 4 chart id.
    ''' OnLoadTree then attaches each row to the ledgers with a matching chart id.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Err_Renamed
        Dim mSql_Str As String
        Dim lTrandRs As DataTable
        lTrandRs = Nothing
        OnLoadAcct = lTrandRs

        ' Sets the shared language code as a side effect. The project and account exports reuse it
        ' later.
        m_SPRAS = "ZHS"
        mSql_Str = " select fifs.segment_num,"
        mSql_Str = mSql_Str & " ffv.flex_value || '|' || ffvt.DESCRIPTION,"
        mSql_Str = mSql_Str & " fifs.flex_value_set_id,"
        mSql_Str = mSql_Str & " ffv.flex_value,fsav.id_flex_num"
        mSql_Str = mSql_Str & " from " & fn_TBName("fnd_flex_values ffv")
        mSql_Str = mSql_Str & " , " & fn_TBName("fnd_flex_values_tl ffvt")
        mSql_Str = mSql_Str & " , " & fn_TBName("fnd_id_flex_segments fifs")
        mSql_Str = mSql_Str & " , " & fn_TBName("fnd_segment_attribute_values fsav")
        mSql_Str = mSql_Str & " Where fifs.application_id = fsav.application_id"
        ' Joining on application, flexfield code, structure number and column name ties each
        ' segment definition to its own attribute flags.
        mSql_Str = mSql_Str & " and fifs.id_flex_code = fsav.id_flex_code"     ' GL Code
        mSql_Str = mSql_Str & " and fifs.id_flex_num = fsav.id_flex_num"       ' Accounting Flexfield
        mSql_Str = mSql_Str & " and fifs.application_column_name = fsav.application_column_name"
        mSql_Str = mSql_Str & " and ffv.flex_value_id = ffvt.flex_value_id"
        mSql_Str = mSql_Str & " and ffv.flex_value_set_id = fifs.flex_value_set_id"
        mSql_Str = mSql_Str & " AND ffvt.language = '" & m_SPRAS & "'"
        mSql_Str = mSql_Str & " and ffv.summary_flag = 'N'"                      ' Detail Account
        mSql_Str = mSql_Str & " and ffv.enabled_flag = 'Y'"                      ' Active Account Flag
        mSql_Str = mSql_Str & " and fsav.application_id = 101"
        mSql_Str = mSql_Str & " and fsav.id_flex_code = 'GL#'"
        ' Only the segment flagged GL_BALANCING contributes values, so leaves are balancing values
        ' rather than account codes.
        mSql_Str = mSql_Str & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        mSql_Str = mSql_Str & " and fsav.attribute_value = 'Y'"
        ' Sorts by the bare value (select column 4, ffv.flex_value), so leaves appear in code
        ' order under each ledger.
        mSql_Str = mSql_Str & " order by 4"
        mFormInfo.MyP8Client.CommandText = mSql_Str
        lTrandRs = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(lTrandRs) OrElse lTrandRs.Rows.Count = 0 Then
            Exit Function
        End If

        Return lTrandRs
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcct
    End Function

    ''' <summary>
    ''' Ignores its arguments. It clears the base year range, queries the lowest and highest
    ''' PERIOD_YEAR among the ledger's periods with status C, P or O, and passes that range to the
    ''' base form. With no rows it shows a message and leaves the range cleared.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim Rs As DataTable
        Dim SQLstr As String

        SQLstr = "SELECT DISTINCT min(GPS.PERIOD_YEAR),max(GPS.PERIOD_YEAR)"
        SQLstr = SQLstr & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        SQLstr = SQLstr & " ," & fn_TBName("FND_APPLICATION FA")
        SQLstr = SQLstr & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        SQLstr = SQLstr & " and FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        SQLstr = SQLstr & " and GPS.LEDGER_ID = " & m_tBook.ID
        SQLstr = SQLstr & " and GPS.CLOSING_STATUS in ('C','P','O') "
        SQLstr = SQLstr & " order by 1"

        mFormInfo.MyP8Client.CommandText = SQLstr
        ' The connection is set here because the selection has just rebuilt m_sConn for the chosen
        ' database.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Rs = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Rs) OrElse Rs.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' Row 0 holds MIN in column 0 and MAX in column 1; xFormat turns each into an integer.
        iStartYear = xFormat(Rs.Rows(0).Item(0), iDataFormat.iInteger)
        iEndYear = xFormat(Rs.Rows(0).Item(1), iDataFormat.iInteger)

        MyBase.OnLoadYear(iStartYear, iEndYear)

    End Function

    ''' <summary>
    ''' Ignores its argument. It clears the base period list, takes CurYear from mFormInfo.iBegYear,
    ''' and passes the ledger's period numbers for that year to the base form. It sets no connection
    ''' string and uses the one OnLoadYear left on the shared client.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim SQLstr As String
        Dim Rs As Object
        Dim arrPeriodName As New ArrayList
        Dim i As Integer

        MyBase.OnLoadPeriod(Nothing)
        CurYear = mFormInfo.iBegYear

        SQLstr = "SELECT DISTINCT GPS.PERIOD_NUM, PERIOD_NAME"
        SQLstr = SQLstr & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        SQLstr = SQLstr & " ," & fn_TBName("FND_APPLICATION FA")
        SQLstr = SQLstr & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        SQLstr = SQLstr & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        SQLstr = SQLstr & " and GPS.LEDGER_ID =  " & m_tBook.ID
        SQLstr = SQLstr & " and GPS.CLOSING_STATUS in ('C','P','O') "
        ' Periods are limited to a single year, so a year range wider than one year still lists
        ' only the first year's periods.
        SQLstr = SQLstr & " and GPS.PERIOD_YEAR = " & CurYear
        SQLstr = SQLstr & " order by 1"
        mFormInfo.MyP8Client.CommandText = SQLstr
        Rs = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Rs) OrElse Rs.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' Only column 0, PERIOD_NUM, is collected, so the base form receives period numbers such
        ' as 1..12, not the PERIOD_NAME values.
        For i = 0 To Rs.Rows.Count - 1
            arrPeriodName.Add(Rs.Rows(i).Item(0))
        Next
        MyBase.OnLoadPeriod(arrPeriodName)

    End Function

    ''' <summary>
    ''' Walks the tree depth first and adds the root text of every checked account leaf. Two checked
    ''' leaves under the same root therefore add the same name twice. e is late bound, so it accepts
    ''' both the TreeView and a TreeNode, since each has Nodes.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As Collections.ArrayList) As Boolean
        Dim Node As TreeNode

        For Each Node In e.Nodes
            ' A checked ledger without leaves fails the table-name test and is recursed into,
            ' which adds nothing.
            If Node.Checked = True And Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) AndAlso CType(Node.Tag, DataRow).Table.TableName = "AcctData" Then
                TmpdbArr.Add(Node.Parent.Parent.Text)
            Else
                GetTranTable(Node, TmpdbArr)
            End If
        Next
    End Function

    ''' <summary>
    ''' Replaces the incoming database list with the roots of the checked account leaves before the
    ''' base form processes the tables.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim tmpDir As New Collections.ArrayList

        Call GetTranTable(TVItems, tmpDir)
        MyBase.OnTranTableProc(tmpDir, v)
    End Sub

    ''' <summary>
    ''' Same depth-first walk as GetTranTable, but each checked account leaf starts its own export
    ''' batch through iniTranPar, in tree order. The True set here reflects only this level; results
    ''' of recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim Node As TreeNode

        For Each Node In e.Nodes
            If Node.Checked = True And Node.Nodes.Count = 0 AndAlso Node.Tag.GetType Is GetType(DataRow) AndAlso CType(Node.Tag, DataRow).Table.TableName = "AcctData" Then
                GetNode = True

                Call iniTranPar(Node)
            Else
                GetNode(Node)
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads the leaf's ledger, balancing row, company name and connection string exactly as
    ''' OnLoadTreeItem does, without reloading years and periods, then starts a base batch. This
    ''' state has to be set before the batch, because the export queries read vAcct, m_tBook and
    ''' m_sConn.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag

        m_tBook.ID = CLng(CType(e.Parent.Tag, DataRow)(0))
        m_tBook.NAME = CType(e.Parent.Tag, DataRow)(1)
        m_tBook.DESCRIPTION = xFormat(CType(e.Parent.Tag, DataRow)(2), iDataFormat.iString)
        m_tBook.CURRENCY_CODE = xFormat(CType(e.Parent.Tag, DataRow)(3), iDataFormat.iString)
        m_tBook.CHART_OF_ACCOUNTS_ID = CLng(xFormat(CType(e.Parent.Tag, DataRow)(4), iDataFormat.iString))

        mDBName = e.Parent.Parent.Text
        If InStr(e.Parent.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Parent.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Parent.Text)
        End If
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = sCompanyName + "-" + Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = sCompanyName + "-" + Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' Starts the base batch for this leaf. The export steps that follow read the fields set
        ' above.
        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Validates the inputs, sets up a single-bar progress object with the step count from
    ''' clsProStep, and runs one batch per checked account leaf. It then lets the base form finish
    ''' the batch run.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        ' The same progress object is stored on the form and on mFormInfo, so the base form and
        ' the export steps advance one bar.
        mFormInfo.TranPgr = pAvi

        Dim vProStep As New clsProStep(Me)
        pAvi.xSetProgressStep(vProStep.OnGetSetp)

        ' Checked leaves are processed in tree order; leaves of different ledgers each reload
        ' m_tBook before their batch.
        Call GetNode(TVItems)

        '总帐
        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Reports whether the given export file type is among those selected in mclsExportFileType.
    ''' The enum is compared by its numeric value.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Runs one export batch for the current leaf. It copies the year, period range, export path
    ''' and categories from the base form, writes the definition file, then for the financial
    ''' category creates the temporary view, runs the selected steps and drops the view. It returns
    ''' True only when the definition file and all selected steps succeed; errors are written to the
    ''' export log.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err_handle
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 6
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count passed here is EndPeriod - BegPeriod + 1; for periods 3 to 5 it is 3.
        ' If the definition file fails, nothing else is exported and no view is created.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            ' The balance and voucher queries join this view by name, so it must exist before any
            ' step runs. An empty name means creation failed: the batch stops with False and there
            ' is nothing to drop.
            sBD_Accsubj = fn_create_gl_code()
            If sBD_Accsubj = "" Then Exit Function

            ' Run order matters: OnTranPeriod sets iMaxProjectCount (also set above), which the
            ' account, balance and voucher exports use.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True AndAlso Not OnTranPeriod() Then GoTo L1                       '期间信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True AndAlso Not OnTranProjectType() Then GoTo L1                  '项目类别信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True AndAlso Not OnTranProject() Then GoTo L1                      '项目信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True AndAlso Not OnTranAccount() Then GoTo L1                       '科目信息
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True AndAlso Not OnTranGLBal() Then GoTo L1                               '科目余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True AndAlso Not OnTranGLVoucher() Then GoTo L1                    '会计凭证信息

            OnMyTranProc = True
L1:
            ' Reached both after success and after any failed step, so the view created for this
            ' batch is removed in both cases.
            Call fn_Execute("drop view " & sBD_Accsubj)
            sBD_Accsubj = ""
            ' A step that returned False skipped the later ones; the view is still dropped.
            If Not OnMyTranProc Then Exit Function
        End If
        ' Only reached when all selected financial steps succeeded or the financial category was
        ' not chosen.
        mExportClass.OnExportOK()
        OnMyTranProc = True
        Exit Function
' Logs the error to the export path and drops the view if its name is still set, so a failure
' mid-run does not leave the view behind.
err_handle:
        xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        If sBD_Accsubj <> "" Then Call fn_Execute("drop view " & sBD_Accsubj)
        sBD_Accsubj = ""
    End Function

    ''' <summary>
    ''' Exports the period number with its start and end dates for the ledger's periods of CurYear
    ''' with status C, P or O. As in every step, a stop request after a successful write jumps past
    ''' the True assignment, so the step returns False and OnMyTranProc skips the remaining steps.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim SQLstr As String
        OnTranPeriod = False
        ' Six matches the six segment columns of the account, balance and voucher queries, which
        ' pass this value on. OnMyTranProc also sets it, for runs without the period file.
        iMaxProjectCount = 6

        SQLstr = "SELECT DISTINCT GPS.PERIOD_NUM, START_DATE,END_DATE"
        SQLstr = SQLstr & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        SQLstr = SQLstr & " ," & fn_TBName("FND_APPLICATION FA")
        SQLstr = SQLstr & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        SQLstr = SQLstr & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        SQLstr = SQLstr & " and GPS.LEDGER_ID =  " & m_tBook.ID
        SQLstr = SQLstr & " and GPS.CLOSING_STATUS in ('C','P','O') "
        SQLstr = SQLstr & " and GPS.PERIOD_YEAR = " & CurYear
        SQLstr = SQLstr & " order by 1"

        ' False as the last argument appears in every export call; a failed write returns False
        ' here without advancing the progress bar.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, SQLstr, Me.pAvi, False) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Err_Renamed
        pAvi.xAddStep()

        OnTranPeriod = True
        Exit Function
Err_Renamed:
    End Function

    ''' <summary>
    ''' Exports the segments of the ledger's chart that are neither the balancing nor the account
    ''' segment, as segment number and value set name. These are the extra dimensions whose values
    ''' OnTranProject exports.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim SQLstr As String
        OnTranProjectType = False

        SQLstr = " SELECT FIFS.SEGMENT_NUM, FFVS.FLEX_VALUE_SET_NAME"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")
        SQLstr = SQLstr & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        SQLstr = SQLstr & " Where FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        ' The NOT IN subquery removes any segment whose column carries a 'Y' flag for GL_BALANCING
        ' or GL_ACCOUNT in the same structure.
        SQLstr = SQLstr & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        SQLstr = SQLstr & " (SELECT APPLICATION_COLUMN_NAME"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        SQLstr = SQLstr & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        SQLstr = SQLstr & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        SQLstr = SQLstr & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        SQLstr = SQLstr & " AND FIFS.ENABLED_FLAG = 'Y'"
        SQLstr = SQLstr & " AND FIFS.APPLICATION_ID = 101"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        SQLstr = SQLstr & " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, SQLstr, Me.pAvi, False) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Err_Renamed
        pAvi.xAddStep()

        OnTranProjectType = True
        Exit Function
Err_Renamed:
    End Function

    ''' <summary>
    ''' Exports the enabled values of the extra segments, using the same segment selection as
    ''' OnTranProjectType. Columns: segment number, value, description in m_SPRAS, an empty parent,
    ''' level 1 and a detail flag.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim SQLstr As String
        OnTranProject = False


        SQLstr = " SELECT FIFS.SEGMENT_NUM,"
        SQLstr = SQLstr & " FFV.FLEX_VALUE,"
        SQLstr = SQLstr & "FFVT.DESCRIPTION,"
        SQLstr = SQLstr & "'',"
        SQLstr = SQLstr & "1,"
        ' Because the WHERE clause keeps only SUMMARY_FLAG 'N', this CASE yields 1 on every
        ' exported row.
        SQLstr = SQLstr & " (CASE"
        SQLstr = SQLstr & " WHEN FFV.SUMMARY_FLAG = 'N' THEN 1"
        SQLstr = SQLstr & " Else 0 END) DETAIL_FLAG "
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_FLEX_VALUE_SETS  FFVS")
        SQLstr = SQLstr & " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")
        SQLstr = SQLstr & " , " & fn_TBName("FND_FLEX_VALUES  FFV")
        SQLstr = SQLstr & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        SQLstr = SQLstr & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        SQLstr = SQLstr & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        SQLstr = SQLstr & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        SQLstr = SQLstr & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        SQLstr = SQLstr & " (SELECT APPLICATION_COLUMN_NAME"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        SQLstr = SQLstr & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        SQLstr = SQLstr & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        SQLstr = SQLstr & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        SQLstr = SQLstr & " AND FFV.ENABLED_FLAG = 'Y'"
        SQLstr = SQLstr & " AND FFV.SUMMARY_FLAG = 'N'"
        SQLstr = SQLstr & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_NUM =" & m_tBook.CHART_OF_ACCOUNTS_ID
        ' Rows come out grouped by segment number and then by value, so each dimension's values
        ' are contiguous in the file.
        SQLstr = SQLstr & " ORDER BY 1, 2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, SQLstr, Me.pAvi, False) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Err_Renamed
        pAvi.xAddStep()

        OnTranProject = True
        Exit Function
Err_Renamed:
    End Function

    ''' <summary>
    ''' Exports the values of the account segment of the ledger's chart. For each it gives:
    ''' description, account type, debit/credit sign, count of extra segments, the segment numbers
    ''' of up to six extra segments, parent value, level and detail flag. The exporter is given
    ''' iMaxProjectCount to lay out the six segment columns.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim SQLstr As String
        OnTranAccount = False

        SQLstr = "SELECT FFV.FLEX_VALUE,"
        SQLstr = SQLstr & " FFVT.DESCRIPTION,"
        ' The type comes from the third character of COMPILED_VALUE_ATTRIBUTES after newlines and
        ' spaces are removed. For example, "Y" newline "Y" newline "A" becomes "YYA", so the
        ' character is 'A' and the type is 1. 'L' gives 2, 'O' gives 3, 'E' gives 4, 'R' gives 5,
        ' and anything else gives 6.
        SQLstr = SQLstr & " (CASE SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        SQLstr = SQLstr & " CHR(32),"
        SQLstr = SQLstr & " ''),"
        SQLstr = SQLstr & " 3,"
        SQLstr = SQLstr & " 1)"
        SQLstr = SQLstr & " WHEN 'A' THEN"
        SQLstr = SQLstr & " 1"
        SQLstr = SQLstr & " WHEN 'L' THEN"
        SQLstr = SQLstr & " 2"
        SQLstr = SQLstr & " WHEN 'O' THEN"
        SQLstr = SQLstr & " 3"
        SQLstr = SQLstr & " WHEN 'E' THEN"
        SQLstr = SQLstr & " 4"
        SQLstr = SQLstr & " WHEN 'R' THEN"
        SQLstr = SQLstr & " 5"
        SQLstr = SQLstr & " Else"
        SQLstr = SQLstr & " 6"
        SQLstr = SQLstr & " END) ACCOUNT_TYPE, "
        ' Uses the same third character: 'A', 'D' or 'E' gives 1, everything else -1. The view's
        ' drcr column uses the same rule on account_type.
        SQLstr = SQLstr & " (CASE"
        SQLstr = SQLstr & " WHEN SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        SQLstr = SQLstr & " CHR(32),"
        SQLstr = SQLstr & " ''),"
        SQLstr = SQLstr & " 3,"
        SQLstr = SQLstr & " 1) IN ('A', 'D', 'E') THEN"
        SQLstr = SQLstr & " 1"
        SQLstr = SQLstr & " Else"
        SQLstr = SQLstr & " -1"
        SQLstr = SQLstr & " END) DRCR, "
        ' CNT counts the enabled extra segments of the same structure, using the same exclusion as
        ' the segment queries. Every account row carries the same number.
        SQLstr = SQLstr & " (SELECT COUNT(FIFSC.SEGMENT_NUM)"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        SQLstr = SQLstr & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        SQLstr = SQLstr & " (SELECT APPLICATION_COLUMN_NAME"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        SQLstr = SQLstr & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        SQLstr = SQLstr & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        SQLstr = SQLstr & " ('GL_BALANCING', 'GL_ACCOUNT')"
        SQLstr = SQLstr & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        SQLstr = SQLstr & " AND FIFSC.ENABLED_FLAG = 'Y'"
        SQLstr = SQLstr & " AND FIFSC.APPLICATION_ID = FIFS.APPLICATION_ID"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_CODE = FIFS.ID_FLEX_CODE"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_NUM = FIFS.ID_FLEX_NUM) CNT,"
        SQLstr = SQLstr & " P.SEGMENT_NUM1,"
        SQLstr = SQLstr & " P.SEGMENT_NUM2,"
        SQLstr = SQLstr & " P.SEGMENT_NUM3,"
        SQLstr = SQLstr & " P.SEGMENT_NUM4,"
        SQLstr = SQLstr & " P.SEGMENT_NUM5,"
        SQLstr = SQLstr & " P.SEGMENT_NUM6,"
        ' The parent is the largest value in the same set that is a proper prefix of this value.
        ' With values "10", "1001" and "100101", the parent of "100101" is "1001".
        SQLstr = SQLstr & " (SELECT MAX(FFVP.FLEX_VALUE)"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        SQLstr = SQLstr & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        SQLstr = SQLstr & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%'"
        SQLstr = SQLstr & " AND FFVP.FLEX_VALUE <> FFV.FLEX_VALUE) PARENT_FLEX_VALUE,"
        ' The level counts the values in the set that are prefixes of this value, the value itself
        ' included. In the example above, "100101" has level 3 and "10" has level 1.
        SQLstr = SQLstr & " (SELECT COUNT(*)"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        SQLstr = SQLstr & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        SQLstr = SQLstr & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%') LEV,"
        SQLstr = SQLstr & " (CASE"
        SQLstr = SQLstr & " WHEN FFV.SUMMARY_FLAG = 'N' THEN"
        SQLstr = SQLstr & " 1"
        SQLstr = SQLstr & " Else"
        SQLstr = SQLstr & " 0"
        SQLstr = SQLstr & " END) DETAIL_FLAG "
        ' Pivots the extra segments into six columns by their rank in segment-number order.
        ' Segments 3 and 5 become SEGMENT_NUM1 = 3 and SEGMENT_NUM2 = 5, with the rest NULL. A
        ' seventh extra segment has no column.
        SQLstr = SQLstr & " FROM (SELECT MIN(DECODE(SEQ_NUM, 1, SEGMENT_NUM, NULL)) SEGMENT_NUM1,"
        SQLstr = SQLstr & " MIN(DECODE(SEQ_NUM, 2, SEGMENT_NUM, NULL)) SEGMENT_NUM2,"
        SQLstr = SQLstr & " MIN(DECODE(SEQ_NUM, 3, SEGMENT_NUM, NULL)) SEGMENT_NUM3,"
        SQLstr = SQLstr & " MIN(DECODE(SEQ_NUM, 4, SEGMENT_NUM, NULL)) SEGMENT_NUM4,"
        SQLstr = SQLstr & " MIN(DECODE(SEQ_NUM, 5, SEGMENT_NUM, NULL)) SEGMENT_NUM5,"
        SQLstr = SQLstr & " MIN(DECODE(SEQ_NUM, 6, SEGMENT_NUM, NULL)) SEGMENT_NUM6"
        SQLstr = SQLstr & " FROM (SELECT FIFSC.SEGMENT_NUM,"
        SQLstr = SQLstr & " ROW_NUMBER() OVER(ORDER BY FIFSC.SEGMENT_NUM) AS SEQ_NUM"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        SQLstr = SQLstr & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        SQLstr = SQLstr & " (SELECT APPLICATION_COLUMN_NAME"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        SQLstr = SQLstr & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        SQLstr = SQLstr & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        SQLstr = SQLstr & " ('GL_BALANCING', 'GL_ACCOUNT')"
        SQLstr = SQLstr & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        SQLstr = SQLstr & " AND FIFSC.ENABLED_FLAG = 'Y'"
        SQLstr = SQLstr & " AND FIFSC.APPLICATION_ID = 101"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_CODE = 'GL#'"
        SQLstr = SQLstr & " AND FIFSC.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        ' The added NULL row carries a NULL SEQ_NUM, which matches no DECODE branch, so it does
        ' not change any of the six columns.
        SQLstr = SQLstr & " Union All"
        SQLstr = SQLstr & " SELECT NULL SEGMENT_NUM, NULL SEQ_NUM"
        SQLstr = SQLstr & " FROM DUAL"
        SQLstr = SQLstr & " )) P "
        SQLstr = SQLstr & " , " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")
        SQLstr = SQLstr & " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")
        SQLstr = SQLstr & " , " & fn_TBName("FND_FLEX_VALUES FFV")
        SQLstr = SQLstr & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        SQLstr = SQLstr & " , " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        SQLstr = SQLstr & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        SQLstr = SQLstr & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        SQLstr = SQLstr & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        SQLstr = SQLstr & " AND FIFS.APPLICATION_COLUMN_NAME = FSAV.APPLICATION_COLUMN_NAME"
        SQLstr = SQLstr & " AND FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        ' Joining FSAV on the GL_ACCOUNT flag limits the rows to values of the account segment
        ' only.
        SQLstr = SQLstr & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE = 'GL_ACCOUNT'"
        SQLstr = SQLstr & " AND FSAV.ATTRIBUTE_VALUE = 'Y'"
        SQLstr = SQLstr & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        SQLstr = SQLstr & " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        SQLstr = SQLstr & " ORDER BY 1 "

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, SQLstr, Me.pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Err_Renamed
        pAvi.xAddStep()

        OnTranAccount = True
        Exit Function
Err_Renamed:
    End Function

    ' 科目余额
    Private Function OnTranGLBal() As Boolean
        ' Exports balances for the selected balancing value, ledger, currency and year, with
        ' actual amounts only, in one of two layouts chosen by OnIsZZGLBal. In each layout,
        ' amounts are rolled up to every parent value that is a proper prefix of an account, and
        ' account totals are added with UNION ALL. Balances are signed by the view's drcr. For
        ' example, a debit-side account with 500 debit and 200 credit gives 300, and a credit-side
        ' account with 100 debit and 400 credit also gives 300.
        Dim SQLstr As String
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            SQLstr = " SELECT FFV.FLEX_VALUE"
            SQLstr = SQLstr & " ,GB.PERIOD_NUM"
            ' First layout: per-period rows for the whole year with opening balance, period net
            ' debit and net credit. Quantity and the last two columns are fixed at 0.
            SQLstr = SQLstr & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            SQLstr = SQLstr & " ,0  QTY_BALANCE"
            SQLstr = SQLstr & " ,sum(GB.period_net_dr)"
            SQLstr = SQLstr & " ,sum(GB.period_net_cr)"
            SQLstr = SQLstr & " ,0"
            SQLstr = SQLstr & " ,0"
            SQLstr = SQLstr & " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            SQLstr = SQLstr & " , " & fn_TBName("GL_BALANCES GB")
            SQLstr = SQLstr & " , " & sBD_Accsubj & " GCC"
            SQLstr = SQLstr & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            SQLstr = SQLstr & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
            SQLstr = SQLstr & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            ' An account "100101" adds its amounts to every value in its set that is a proper
            ' prefix, such as "1001" and "10". The <> test keeps the account from adding to itself
            ' here, since the second query already lists it.
            SQLstr = SQLstr & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            SQLstr = SQLstr & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            SQLstr = SQLstr & " AND GCC.SUMMARY_FLAG = 'N'"
            ' Single quotes in the balancing value are doubled so that the literal stays valid.
            SQLstr = SQLstr & " AND GCC.BALANCE_CODE = '" & Replace(vAcct(3).ToString, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.ACTUAL_FLAG = 'A'"
            SQLstr = SQLstr & " AND GB.LEDGER_ID =" & m_tBook.ID
            SQLstr = SQLstr & " AND GB.CURRENCY_CODE = '" & Replace(m_tBook.CURRENCY_CODE, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.PERIOD_YEAR = " & CurYear
            SQLstr = SQLstr & " GROUP BY FFV.FLEX_VALUE,GB.PERIOD_NUM,GCC.DRCR"
            SQLstr = SQLstr & " Union All"
            SQLstr = SQLstr & " SELECT GCC.ACCOUNT_CODE"
            SQLstr = SQLstr & " ,GB.PERIOD_NUM"
            SQLstr = SQLstr & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            SQLstr = SQLstr & " ,0  QTY_BALANCE"
            SQLstr = SQLstr & " ,sum(GB.period_net_dr)"
            SQLstr = SQLstr & " ,sum(GB.period_net_cr)"
            SQLstr = SQLstr & " ,0"
            SQLstr = SQLstr & " ,0"
            SQLstr = SQLstr & " FROM " & fn_TBName("GL_BALANCES GB")
            SQLstr = SQLstr & " , " & sBD_Accsubj & " GCC"
            SQLstr = SQLstr & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            SQLstr = SQLstr & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            SQLstr = SQLstr & " AND GCC.SUMMARY_FLAG = 'N'"
            SQLstr = SQLstr & " AND GCC.BALANCE_CODE = '" & Replace(vAcct(3).ToString, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.ACTUAL_FLAG = 'A'"
            SQLstr = SQLstr & " AND GB.LEDGER_ID = " & m_tBook.ID
            SQLstr = SQLstr & " AND GB.CURRENCY_CODE = '" & Replace(m_tBook.CURRENCY_CODE, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.PERIOD_YEAR = " & CurYear
            SQLstr = SQLstr & " GROUP BY GCC.ACCOUNT_CODE ,GB.PERIOD_NUM,GCC.DRCR"
            SQLstr = SQLstr & " Order BY 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQLstr, Me.pAvi, False) Then
                Exit Function
            End If
            If pAvi.xStoped() Then GoTo Err_Renamed
            pAvi.xAddStep()

        Else
            ' Second layout: only the opening balances of BegPeriod. Parent rollups and account
            ' totals carry NULL segment codes; the third query lists each code combination with
            ' its six extra segment values.
            SQLstr = " SELECT FFV.FLEX_VALUE,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE1,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE2,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE3,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE4,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE5,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE6,"
            SQLstr = SQLstr & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            SQLstr = SQLstr & " 0  QTY_BALANCE"
            SQLstr = SQLstr & " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            SQLstr = SQLstr & " , " & fn_TBName("GL_BALANCES GB")
            SQLstr = SQLstr & " , " & sBD_Accsubj & " GCC"
            SQLstr = SQLstr & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            SQLstr = SQLstr & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
            SQLstr = SQLstr & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            SQLstr = SQLstr & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            SQLstr = SQLstr & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            SQLstr = SQLstr & " AND GCC.SUMMARY_FLAG = 'N'"
            SQLstr = SQLstr & " AND GCC.BALANCE_CODE = '" & Replace(vAcct(3).ToString, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.ACTUAL_FLAG = 'A'"
            SQLstr = SQLstr & " AND GB.LEDGER_ID =" & m_tBook.ID
            SQLstr = SQLstr & " AND GB.CURRENCY_CODE = '" & Replace(m_tBook.CURRENCY_CODE, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.PERIOD_NUM = " & BegPeriod
            SQLstr = SQLstr & " AND GB.PERIOD_YEAR = " & CurYear
            SQLstr = SQLstr & " GROUP BY FFV.FLEX_VALUE,GCC.DRCR"
            SQLstr = SQLstr & " Union All"
            SQLstr = SQLstr & " SELECT GCC.ACCOUNT_CODE,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE1,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE2,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE3,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE4,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE5,"
            SQLstr = SQLstr & " NULL SEGMENT_CODE6,"
            SQLstr = SQLstr & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            SQLstr = SQLstr & " 0 QTY_BALANCE"
            SQLstr = SQLstr & " FROM " & fn_TBName("GL_BALANCES GB")
            SQLstr = SQLstr & " , " & sBD_Accsubj & " GCC"
            SQLstr = SQLstr & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            SQLstr = SQLstr & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            SQLstr = SQLstr & " AND GCC.SUMMARY_FLAG = 'N'"
            SQLstr = SQLstr & " AND GCC.BALANCE_CODE = '" & Replace(vAcct(3).ToString, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.ACTUAL_FLAG = 'A'"
            SQLstr = SQLstr & " AND GB.LEDGER_ID = " & m_tBook.ID
            SQLstr = SQLstr & " AND GB.CURRENCY_CODE = '" & Replace(m_tBook.CURRENCY_CODE, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.PERIOD_NUM = " & BegPeriod
            SQLstr = SQLstr & " AND GB.PERIOD_YEAR = " & CurYear
            SQLstr = SQLstr & " GROUP BY GCC.ACCOUNT_CODE ,GCC.DRCR"
            SQLstr = SQLstr & " Union All"
            SQLstr = SQLstr & " SELECT GCC.ACCOUNT_CODE,"
            SQLstr = SQLstr & " GCC.SEGMENT_CODE1,"
            SQLstr = SQLstr & " GCC.SEGMENT_CODE2,"
            SQLstr = SQLstr & " GCC.SEGMENT_CODE3,"
            SQLstr = SQLstr & " GCC.SEGMENT_CODE4,"
            SQLstr = SQLstr & " GCC.SEGMENT_CODE5,"
            SQLstr = SQLstr & " GCC.SEGMENT_CODE6,"
            ' No SUM here: each GL_BALANCES row of a combination is listed on its own with its six
            ' segment values.
            SQLstr = SQLstr & " GCC.DRCR * (NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            SQLstr = SQLstr & " 0 QTY_BALANCE"
            SQLstr = SQLstr & " FROM " & fn_TBName("GL_BALANCES GB")
            SQLstr = SQLstr & " , " & sBD_Accsubj & " GCC"
            SQLstr = SQLstr & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            SQLstr = SQLstr & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            SQLstr = SQLstr & " AND GCC.SUMMARY_FLAG = 'N'"
            SQLstr = SQLstr & " AND GCC.BALANCE_CODE = '" & Replace(vAcct(3).ToString, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.ACTUAL_FLAG = 'A'"
            SQLstr = SQLstr & " AND GB.LEDGER_ID = " & m_tBook.ID
            SQLstr = SQLstr & " AND GB.CURRENCY_CODE = '" & Replace(m_tBook.CURRENCY_CODE, "'", "''") & "'"
            SQLstr = SQLstr & " AND GB.PERIOD_NUM = " & BegPeriod
            SQLstr = SQLstr & " AND GB.PERIOD_YEAR = " & CurYear
            ' Sorting by account and then the six segment columns puts each parent or account
            ' total, whose segment codes are NULL, next to its combination rows. Oracle sorts
            ' NULLs last in ascending order.
            SQLstr = SQLstr & " ORDER BY 1, 2, 3, 4, 5, 6, 7"

            ' The seven leading columns line up with iMaxProjectCount segment slots, which is 6.
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, SQLstr, Me.pAvi, False, iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped() Then GoTo Err_Renamed
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
        Exit Function
Err_Renamed:
    End Function

    ''' <summary>
    ''' Exports posted actual journal lines of the ledger for the selected balancing value and the
    ''' periods BegPeriod to EndPeriod of CurYear. Each line carries its header data, account and
    ''' six extra segment values, description, accounted debit and credit, and the creator's user
    ''' name. The code combination comes from the temporary view, so this must run before
    ''' OnMyTranProc drops it.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim SQLstr As String
        OnTranGLVoucher = False


        SQLstr = " SELECT GH.JE_HEADER_ID,"
        SQLstr = SQLstr & " GH.DEFAULT_EFFECTIVE_DATE,"
        SQLstr = SQLstr & " GPS.PERIOD_NUM,"
        SQLstr = SQLstr & " GH.JE_CATEGORY,"
        ' Voucher number: DOC_SEQUENCE_VALUE when it is set; otherwise text cut from the header
        ' name, starting after the first '<'. For the name "<123>abc", '<' is at 1 and '>' at 5,
        ' so SUBSTR starts at 2 with length 3 and gives "123".
        SQLstr = SQLstr & " decode(GH.DOC_SEQUENCE_VALUE,null,substr(GH.name,instr(GH.name,'<')+1,instr(GH.name,'>')-2),'',substr(GH.name,instr(GH.name,'<')+1,instr(GH.name,'>')-2),GH.DOC_SEQUENCE_VALUE),"
        SQLstr = SQLstr & " 0,"
        SQLstr = SQLstr & " GCC.ACCOUNT_CODE,"
        SQLstr = SQLstr & " GCC.SEGMENT_CODE1,"
        SQLstr = SQLstr & " GCC.SEGMENT_CODE2,"
        SQLstr = SQLstr & " GCC.SEGMENT_CODE3,"
        SQLstr = SQLstr & " GCC.SEGMENT_CODE4,"
        SQLstr = SQLstr & " GCC.SEGMENT_CODE5,"
        SQLstr = SQLstr & " GCC.SEGMENT_CODE6,"
        SQLstr = SQLstr & " GL.DESCRIPTION,"
        ' A missing debit or credit becomes 0, so each line has both amounts.
        SQLstr = SQLstr & " NVL(GL.ACCOUNTED_DR, 0),"
        SQLstr = SQLstr & " NVL(GL.ACCOUNTED_CR, 0),"
        SQLstr = SQLstr & " 0,"
        SQLstr = SQLstr & " 0,"
        SQLstr = SQLstr & " FU.USER_NAME"
        SQLstr = SQLstr & " FROM " & fn_TBName("FND_USER FU")
        SQLstr = SQLstr & " , " & fn_TBName("GL_PERIOD_STATUSES  GPS")
        SQLstr = SQLstr & " , " & sBD_Accsubj & " GCC"
        SQLstr = SQLstr & " , " & fn_TBName("GL_JE_LINES GL")
        SQLstr = SQLstr & " , " & fn_TBName("GL_JE_HEADERS GH")
        SQLstr = SQLstr & " , " & fn_TBName("GL_JE_BATCHES GB")
        SQLstr = SQLstr & " Where GB.JE_BATCH_ID = GH.JE_BATCH_ID"
        SQLstr = SQLstr & " AND GH.JE_HEADER_ID = GL.JE_HEADER_ID"
        SQLstr = SQLstr & " AND GCC.CODE_COMBINATION_ID = GL.CODE_COMBINATION_ID"
        SQLstr = SQLstr & " AND FU.USER_ID = GH.CREATED_BY"
        ' Headers are tied to their period through PERIOD_NAME and LEDGER_ID, and the period's
        ' number then limits the range.
        SQLstr = SQLstr & " AND GH.PERIOD_NAME = GPS.PERIOD_NAME"
        SQLstr = SQLstr & " AND GH.LEDGER_ID = GPS.LEDGER_ID"
        SQLstr = SQLstr & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
        SQLstr = SQLstr & " AND GCC.BALANCE_CODE = '" & Replace(vAcct(3).ToString, "'", "''") & "'"
        SQLstr = SQLstr & " AND GPS.APPLICATION_ID = 101"
        SQLstr = SQLstr & " AND GPS.PERIOD_YEAR = " & CurYear
        ' The range is inclusive; for BegPeriod 3 and EndPeriod 5, periods 3, 4 and 5 are
        ' exported.
        SQLstr = SQLstr & " AND GPS.PERIOD_NUM between " & BegPeriod & " And " & EndPeriod
        SQLstr = SQLstr & " AND GH.STATUS = 'P'"
        SQLstr = SQLstr & " AND GH.ACTUAL_FLAG = 'A'"
        SQLstr = SQLstr & " AND GH.LEDGER_ID = " & m_tBook.ID
        ' Lines are written period by period, then header by header in line-number order, so all
        ' lines of a voucher are adjacent.
        SQLstr = SQLstr & " ORDER BY GPS.PERIOD_NUM, GH.JE_HEADER_ID, GL.JE_LINE_NUM"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, SQLstr, Me.pAvi, False, iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped() Then GoTo Err_Renamed
        pAvi.xAddStep()

        OnTranGLVoucher = True
        Exit Function
Err_Renamed:
    End Function

    ''' <summary>
    ''' Creates a view over the ledger's code combinations and returns its name, or "" when the
    ''' statement fails. The view's columns are: id, summary flag, chart id, account type,
    ''' debit/credit sign, balancing value, account value set id, account value, and the values of
    ''' up to six extra segments. Each value is picked from gcc.segment1 to gcc.segment30 by the
    ''' column name that the flexfield definition gives for that segment.
    ''' </summary>
    Private Function fn_create_gl_code() As String
        Dim view_name As String
        Dim sql_str As String
        fn_create_gl_code = ""
        ' The suffix comes from the current time, so each run gets its own view name; "create or
        ' replace" overwrites a view that already has the same name.
        view_name = "SS_mm_gl_code" & Format(Now(), "yyyymmddhhmmss")

        sql_str = " create or replace view " & view_name & " as"
        sql_str = sql_str & " select gcc.code_combination_id,gcc.SUMMARY_FLAG ,gcc.chart_of_accounts_id,"
        sql_str = sql_str & " gcc.account_type,"
        sql_str = sql_str & " (CASE"
        sql_str = sql_str & " WHEN gcc.account_type IN ('A', 'D', 'E') THEN"
        sql_str = sql_str & " 1"
        sql_str = sql_str & " Else"
        sql_str = sql_str & " -1"
        sql_str = sql_str & " END) drcr,"
        ' Maps the balancing segment's column name to its value. If the balancing segment is
        ' stored in SEGMENT1, balance_code is gcc.segment1. A name outside SEGMENT1 to SEGMENT30
        ' gives NULL.
        sql_str = sql_str & " (case balance_seg.application_column_name"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) balance_code,"
        sql_str = sql_str & " acc_seg.flex_value_set_id,"
        ' The same mapping applied to the account segment's column gives account_code. The balance
        ' queries compare it against account values for parent rollups.
        sql_str = sql_str & " (case acc_seg.application_column_name"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) account_code,"
        ' The six p_code columns hold column names, not values; each CASE turns the name into that
        ' segment's value for the combination. Slots without an extra segment give NULL.
        sql_str = sql_str & " (case p_code.segment_code1"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) segment_code1, "
        sql_str = sql_str & " (case p_code.segment_code2"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) segment_code2,"
        sql_str = sql_str & " (case p_code.segment_code3"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) segment_code3,"
        sql_str = sql_str & " (case p_code.segment_code4"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) segment_code4,"
        sql_str = sql_str & " (case p_code.segment_code5"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) segment_code5,"
        sql_str = sql_str & " (case p_code.segment_code6"
        sql_str = sql_str & " when 'SEGMENT1' then"
        sql_str = sql_str & " gcc.segment1"
        sql_str = sql_str & " when 'SEGMENT2' then"
        sql_str = sql_str & " gcc.segment2"
        sql_str = sql_str & " when 'SEGMENT3' then"
        sql_str = sql_str & " gcc.segment3"
        sql_str = sql_str & " when 'SEGMENT4' then"
        sql_str = sql_str & " gcc.segment4"
        sql_str = sql_str & " when 'SEGMENT5' then"
        sql_str = sql_str & " gcc.segment5"
        sql_str = sql_str & " when 'SEGMENT6' then"
        sql_str = sql_str & " gcc.segment6"
        sql_str = sql_str & " when 'SEGMENT7' then"
        sql_str = sql_str & " gcc.segment7"
        sql_str = sql_str & " when 'SEGMENT8' then"
        sql_str = sql_str & " gcc.segment8"
        sql_str = sql_str & " when 'SEGMENT9' then"
        sql_str = sql_str & " gcc.segment9"
        sql_str = sql_str & " when 'SEGMENT10' then"
        sql_str = sql_str & " gcc.segment10"
        sql_str = sql_str & " when 'SEGMENT11' then"
        sql_str = sql_str & " gcc.segment11"
        sql_str = sql_str & " when 'SEGMENT12' then"
        sql_str = sql_str & " gcc.segment12"
        sql_str = sql_str & " when 'SEGMENT13' then"
        sql_str = sql_str & " gcc.segment13"
        sql_str = sql_str & " when 'SEGMENT14' then"
        sql_str = sql_str & " gcc.segment14"
        sql_str = sql_str & " when 'SEGMENT15' then"
        sql_str = sql_str & " gcc.segment15"
        sql_str = sql_str & " when 'SEGMENT16' then"
        sql_str = sql_str & " gcc.segment16"
        sql_str = sql_str & " when 'SEGMENT17' then"
        sql_str = sql_str & " gcc.segment17"
        sql_str = sql_str & " when 'SEGMENT18' then"
        sql_str = sql_str & " gcc.segment18"
        sql_str = sql_str & " when 'SEGMENT19' then"
        sql_str = sql_str & " gcc.segment19"
        sql_str = sql_str & " when 'SEGMENT20' then"
        sql_str = sql_str & " gcc.segment20"
        sql_str = sql_str & " when 'SEGMENT21' then"
        sql_str = sql_str & " gcc.segment21"
        sql_str = sql_str & " when 'SEGMENT22' then"
        sql_str = sql_str & " gcc.segment22"
        sql_str = sql_str & " when 'SEGMENT23' then"
        sql_str = sql_str & " gcc.segment23"
        sql_str = sql_str & " when 'SEGMENT24' then"
        sql_str = sql_str & " gcc.segment24"
        sql_str = sql_str & " when 'SEGMENT25' then"
        sql_str = sql_str & " gcc.segment25"
        sql_str = sql_str & " when 'SEGMENT26' then"
        sql_str = sql_str & " gcc.segment26"
        sql_str = sql_str & " when 'SEGMENT27' then"
        sql_str = sql_str & " gcc.segment27"
        sql_str = sql_str & " when 'SEGMENT28' then"
        sql_str = sql_str & " gcc.segment28"
        sql_str = sql_str & " when 'SEGMENT29' then"
        sql_str = sql_str & " gcc.segment29"
        sql_str = sql_str & " when 'SEGMENT30' then"
        sql_str = sql_str & " gcc.segment30"
        sql_str = sql_str & " end) segment_code6"
        ' The MIN aggregates return exactly one row, the account segment's column name and value
        ' set id, so this subquery cross joins one row onto every combination.
        sql_str = sql_str & " from (select min(fifsc.application_column_name) application_column_name,"
        sql_str = sql_str & " min(flex_value_set_id) flex_value_set_id"
        sql_str = sql_str & " from " & fn_TBName("fnd_id_flex_segments fifsc") & "," & fn_TBName("fnd_segment_attribute_values fsav")
        sql_str = sql_str & " Where fifsc.application_column_name = fsav.application_column_name"
        sql_str = sql_str & " and fifsc.application_id = fsav.application_id"
        sql_str = sql_str & " and fifsc.id_flex_code = fsav.id_flex_code"
        sql_str = sql_str & " and fifsc.id_flex_num = fsav.id_flex_num"
        sql_str = sql_str & " and fsav.segment_attribute_type = 'GL_ACCOUNT'"
        sql_str = sql_str & " and fsav.attribute_value = 'Y'"
        sql_str = sql_str & " and fifsc.enabled_flag = 'Y'"
        sql_str = sql_str & " and fifsc.application_id = 101"
        sql_str = sql_str & " and fifsc.id_flex_code = 'GL#'"
        sql_str = sql_str & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sql_str = sql_str & " ) acc_seg,"

        ' Same one-row lookup for the balancing segment, which provides the column that
        ' balance_code reads.
        sql_str = sql_str & "(select min(fifsc.application_column_name) application_column_name,"
        sql_str = sql_str & " min(flex_value_set_id) flex_value_set_id"
        sql_str = sql_str & " from " & fn_TBName("fnd_id_flex_segments fifsc") & ", " & fn_TBName("fnd_segment_attribute_values fsav")
        sql_str = sql_str & " Where fifsc.application_column_name = fsav.application_column_name"
        sql_str = sql_str & " and fifsc.application_id = fsav.application_id"
        sql_str = sql_str & " and fifsc.id_flex_code = fsav.id_flex_code"
        sql_str = sql_str & " and fifsc.id_flex_num = fsav.id_flex_num"
        sql_str = sql_str & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        sql_str = sql_str & " and fsav.attribute_value = 'Y'"
        sql_str = sql_str & " and fifsc.enabled_flag = 'Y'"
        sql_str = sql_str & " and fifsc.application_id = 101"
        sql_str = sql_str & " and fifsc.id_flex_code = 'GL#'"
        sql_str = sql_str & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sql_str = sql_str & " ) balance_seg,"

        ' Ranks the extra segments by segment number and pivots their column names into six slots.
        ' Extra segments in SEGMENT4 and SEGMENT6 would give segment_code1 = 'SEGMENT4' and
        ' segment_code2 = 'SEGMENT6'.
        sql_str = sql_str & " (select min(decode(seq_num, 1, segment_code, null)) segment_code1,"
        sql_str = sql_str & " min(decode(seq_num, 2, segment_code, null)) segment_code2,"
        sql_str = sql_str & " min(decode(seq_num, 3, segment_code, null)) segment_code3,"
        sql_str = sql_str & " min(decode(seq_num, 4, segment_code, null)) segment_code4,"
        sql_str = sql_str & " min(decode(seq_num, 5, segment_code, null)) segment_code5,"
        sql_str = sql_str & " min(decode(seq_num, 6, segment_code, null)) segment_code6"
        sql_str = sql_str & " from (select fifsc.application_column_name segment_code,"
        sql_str = sql_str & " row_number() over(order by fifsc.segment_num) as seq_num"
        sql_str = sql_str & " from " & fn_TBName("fnd_id_flex_segments fifsc")
        sql_str = sql_str & " where fifsc.application_column_name not in"
        sql_str = sql_str & " (select application_column_name"
        sql_str = sql_str & " from " & fn_TBName("fnd_segment_attribute_values fsav")
        sql_str = sql_str & " Where fifsc.application_id = fsav.application_id"
        sql_str = sql_str & " and fifsc.id_flex_code = fsav.id_flex_code"
        sql_str = sql_str & " and fifsc.id_flex_num = fsav.id_flex_num"
        sql_str = sql_str & " and fsav.segment_attribute_type in"
        sql_str = sql_str & " ('GL_BALANCING', 'GL_ACCOUNT')"
        sql_str = sql_str & " and fsav.attribute_value = 'Y')"
        sql_str = sql_str & " and fifsc.enabled_flag = 'Y'"
        sql_str = sql_str & " and fifsc.application_id = 101"
        sql_str = sql_str & " and fifsc.id_flex_code = 'GL#'"
        sql_str = sql_str & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sql_str = sql_str & " Union All"
        sql_str = sql_str & " select null application_column_name, null seq_num"
        sql_str = sql_str & " from dual"
        sql_str = sql_str & " )) p_code,"
        sql_str = sql_str & fn_TBName("gl_code_combinations gcc")
        ' Only combinations of the current ledger's chart go into the view, so m_tBook must be set
        ' before the view is created.
        sql_str = sql_str & " where gcc.chart_of_accounts_id = " & m_tBook.CHART_OF_ACCOUNTS_ID
        ' The name is returned only when the statement succeeds. OnMyTranProc treats "" as failure
        ' and skips every financial step.
        If fn_Execute(sql_str) Then fn_create_gl_code = view_name
    End Function

    ''' <summary>
    ''' Runs one statement through a new client on m_sConn, separate from the shared query client.
    ''' It returns True when Exec returns an empty string; a runtime error shows a message box and
    ''' returns False.
    ''' </summary>
    Private Function fn_Execute(ByVal sql As String) As Boolean
        On Error GoTo Err_Renamed
        Dim SSDB As New P8Client(m_DataBaseType)
        fn_Execute = False
        SSDB.ConnectionString = m_sConn
        SSDB.CommandText = sql
        fn_Execute = (SSDB.Exec = "")
        Exit Function
Err_Renamed:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

End Class
