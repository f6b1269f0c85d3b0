' Exports general-ledger data from Oracle tables under the APPS schema into the export files
' written by mExportClass. OnLoadTree builds a three-level tree of schema, set of books and
' balancing-segment value. Choosing a leaf in OnLoadTreeItem, or walking the checked leaves with
' GetNode and iniTranPar, fills the shared state that the later queries read: m_tBook, vAcct,
' mDBName, sCompanyName and m_sConn. OnMyTranProc then writes the define file, creates a
' time-stamped view over gl_code_combinations with fn_create_gl_code, runs the chosen exports in a
' fixed order and drops the view. Every statement is built as a string, with table names prefixed
' by fn_TBName.
Imports CommLib
Imports CommLib.clsComm

Public Class frmORAERP
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Afterwards it also carries the shared
    ''' P8Client (MyP8Client) that the tree and export queries run through, and the iBegYear that
    ''' OnLoadPeriod reads.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Connection string for the selected schema. OnLoadCorp, OnLoadTreeItem and iniTranPar rebuild
    ''' it from the login controls, and OnLoadYear and fn_Execute read it.
    ''' </summary>
    Dim m_sConn As String = ""             'Connection String
    ''' <summary>
    ''' Schema name taken from the tree: the root node text on load and the grandparent text of the
    ''' chosen leaf later. OnLoadCorp returns Nothing while it is empty.
    ''' </summary>
    Dim mDBName As String = ""             '数据库名称
    ''' <summary>
    ''' Language filter on the translated description tables. It is assigned only in OnLoadAcct, so
    ''' OnTranProject and OnTranAccount depend on the tree having been loaded first.
    ''' </summary>
    Dim m_SPRAS As String                  'Language Code
    ''' <summary>
    ''' Row of the "AcctData" table behind the chosen leaf. Column 3 holds the balancing-segment
    ''' value, which the balance and journal queries compare with the view's balance_code; column 1
    ''' is the "value|description" text shown on the node.
    ''' </summary>
    Dim vAcct As DataRow                   '科目

    ''' <summary>
    ''' Progress object created in OnTranProc and also stored in mFormInfo.TranPgr. Every export
    ''' step reports to it and checks xStoped through it, so OnMyTranProc falls into its error log
    ''' if it runs before OnTranProc has created it.
    ''' </summary>
    Dim pAvi As clsProgress

    ''' <summary>
    ''' One row of GL_SETS_OF_BOOKS as read by OnLoadCorp, with the fields in the same order as that
    ''' query's columns 0 to 4.
    ''' </summary>
    Structure T_BOOK
        Dim ID As Long                '帐套代码
        Dim NAME As String            '帐套名称
        Dim DESCRIPTION As String     '帐套说明
        Dim CURRENCY_CODE As String   '帐套本位币
        Dim CHART_OF_ACCOUNTS_ID As Long '科目模版代码
    End Structure

    Dim m_dbArr As ArrayList() = Nothing             '记录要导入的dsn

    ''' <summary>
    ''' Year and period range of the current export, copied from the base form's iCurYear,
    ''' iBegPeriod and iEndPeriod at the start of OnMyTranProc. OnLoadPeriod also sets CurYear, from
    ''' mFormInfo.iBegYear.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    ''' <summary>
    ''' Database type set in OnLoadTree from mFormInfo; fn_Execute builds its own P8Client from it.
    ''' </summary>
    Dim m_DataBaseType As DBExpand.eDataBaseType        '数据库类型
    Dim iExportInfo As ArrayList
    Dim iMaxProjectCount As Integer
    Dim i As Integer
    ''' <summary>
    ''' Name of the view made by fn_create_gl_code for the current run. The balance and journal
    ''' queries alias it as GCC.
    ''' </summary>
    Dim sBD_Accsubj As String
    ''' <summary>
    ''' Book of the current leaf. OnLoadTree overwrites it once per book while filling the tree, so
    ''' after loading it describes the last book until a leaf is selected or iniTranPar runs.
    ''' </summary>
    Dim m_tBook As T_BOOK
    ''' <summary>
    ''' True when a plain select of SET_OF_BOOKS_ID from GL_BALANCES succeeds in OnMyTranProc. The
    ''' balance and journal queries then filter on SET_OF_BOOKS_ID, and otherwise on LEDGER_ID.
    ''' </summary>
    Dim m_Flg As Boolean = True

    ''' <summary>
    ''' Calls the base start twice: first with Nothing, then with mFormInfo once it is limited to
    ''' Oracle, database collection and the financial export group.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)
        With mFormInfo
            .IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Oracle}
            .eCollectType = clsComm.eCollectType.DataBase            '数据采集方式
            .IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
            .eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle      '数据库类型
        End With
        Call MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Returns the default False without searching.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Returns an empty list; the schema list is built in OnLoadDB.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Fills TVItems with the schema node, one child per set of books and, under each book, one
    ''' grandchild per balancing value whose chart of accounts matches the book. Any error jumps to
    ''' L1 and leaves silently, so a failed load leaves a partly built tree.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L1

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim tn As TreeNode
        Dim ttn As TreeNode
        Dim ttn1 As TreeNode
        Dim dtCorp As DataTable     '帐套
        Dim dtAcct As DataTable     '科目
        Dim dsn As String
        Dim arDB As ArrayList
        Dim oraType As String
        Dim orapath As String

        oraType = ""
        orapath = ""
        ' Reads the Oracle link type stored under the "数据链接" section of ConfigData for this
        ' database type. When nothing is stored there, the client's NLS_LANG character set decides
        ' it.
        Call DBExpand.xReadSystemProFileWithComment(ConfigData, "数据链接", DBExpand.xGetDatabaseTypeName(m_DataBaseType), oraType, orapath)
        If oraType = "" Then
            ' NLS_LANG has the form language_territory.charset, so element 1 after splitting on
            ' the dot is the character set. For "AMERICAN_AMERICA.WE8DEC" it is WE8DEC and the ODP
            ' link type is set. Without a dot UBound is 0 and WinNLSLang stays empty.
            Dim arrNLSLang() As String = Split(Environment.GetEnvironmentVariable("nls_lang"), ".")
            Dim WinNLSLang As String = ""
            If UBound(arrNLSLang) >= 1 Then WinNLSLang = arrNLSLang(1)
            If WinNLSLang.ToUpper = "WE8DEC" Then
                Call DBExpand.xSetOracleLinkType(DBExpand.eOracleLinkType.ODP)
            End If
        End If
        ' The shared client is created after the link-type step, and every tree query below goes
        ' through it.
        mFormInfo.MyP8Client = New P8Client(mFormInfo.eDataBaseType)

        ' OnLoadDB returns a list holding the single fixed entry APPS and points the shared client
        ' at the "master" database. An empty list or an empty first name stops the load.
        arDB = OnLoadDB()                   '获取数据库
        If arDB.Count > 0 Then
            dsn = arDB(0)
        Else
            Exit Sub
        End If

        If dsn = "" Then
            Exit Sub
        End If

        ' The root node's text and tag are the schema name. Later code reads it back as the leaf's
        ' grandparent text.
        tn = TVItems.Nodes.Add(dsn)    '将输入的数据库名称加入树节点
        tn.Tag = dsn
        mDBName = dsn
        ' OnLoadCorp rebuilds m_sConn for mDBName and points the shared client at it. OnLoadAcct
        ' below reuses that connection without setting it again, so these two calls must stay in
        ' this order.
        dtCorp = OnLoadCorp()               '获取帐套

        ' With no books, or with no balancing values, the tree keeps only the schema node and no
        ' leaf is selected.
        If IsNothing(dtCorp) OrElse dtCorp.Rows.Count = 0 Then Exit Sub

        dtAcct = OnLoadAcct()               '读取科目

        If IsNothing(dtAcct) OrElse dtAcct.Rows.Count = 0 Then Exit Sub
        ' The table name marks the balancing-value rows. OnLoadTreeItem checks it to tell leaves
        ' from book nodes, whose tags are also DataRows.
        dtAcct.TableName = "AcctData"

        Dim I As Integer, I1 As Integer

        '将获取到的帐套加入树节点
        For I = 0 To dtCorp.Rows.Count - 1
            ' The book node text is column 1, "ID|NAME"; the part after the bar later becomes the
            ' first half of sCompanyName.
            ttn = tn.Nodes.Add(dtCorp.Rows(I)(1))
            ttn.Tag = dtCorp.Rows(I)
            ttn.Text = dtCorp.Rows(I)(1)

            ' m_tBook is filled from the book row here so that the chart ID can be compared below.
            ' The values stay in the field after the loop ends.
            m_tBook.ID = CLng(dtCorp.Rows(I).Item(0))
            m_tBook.NAME = dtCorp.Rows(I).Item(1)
            m_tBook.DESCRIPTION = xFormat(dtCorp.Rows(I).Item(2), iDataFormat.iString, Nothing, 0)
            m_tBook.CURRENCY_CODE = xFormat(dtCorp.Rows(I).Item(3), iDataFormat.iString, Nothing, 0)
            m_tBook.CHART_OF_ACCOUNTS_ID = CLng(xFormat(dtCorp.Rows(I).Item(4), iDataFormat.iString, Nothing, 0))

            For I1 = 0 To dtAcct.Rows.Count - 1
                ' Column 4 of a balancing-value row is its flex structure number, compared with
                ' the book's chart of accounts ID. OnLoadAcct returns values for every chart, so
                ' this match is what puts each value under the right book; a book with chart 50105
                ' gets only rows whose id_flex_num is 50105.
                If xFormat(dtAcct.Rows(I1).Item(4), iDataFormat.iString, Nothing, 0) = m_tBook.CHART_OF_ACCOUNTS_ID Then
                    ttn1 = ttn.Nodes.Add(xFormat(dtAcct.Rows(I1).Item(1), iDataFormat.iString, Nothing, 0))

                    ttn1.Tag = dtAcct.Rows(I1)
                End If
            Next
        Next

        tn.Expand()
        iCompanyLevel = 1
        Call OnSelectFristAcct(TVItems)
L0:
        Exit Sub
L1:
        GoTo L0
    End Sub

    ''' <summary>
    ''' Runs when a node is chosen, and acts only on leaves tagged with an "AcctData" row. The book
    ''' and schema come from the parent and grandparent nodes, sCompanyName is built from both
    ''' labels, the connection string is rebuilt from the login controls, and the year and period
    ''' lists are reloaded for that book. Errors show a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)

        On Error GoTo L0

        If e.Tag.GetType Is GetType(DataRow) Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = e.Tag
                ' The parent node's tag is the book row, in the column order of OnLoadCorp's
                ' query.
                m_tBook.ID = CLng(CType(e.Parent.Tag, DataRow).Item(0))
                m_tBook.NAME = CType(e.Parent.Tag, DataRow).Item(1)
                m_tBook.DESCRIPTION = xFormat(CType(e.Parent.Tag, DataRow).Item(2), iDataFormat.iString, Nothing, 0)
                m_tBook.CURRENCY_CODE = xFormat(CType(e.Parent.Tag, DataRow).Item(3), iDataFormat.iString, Nothing, 0)
                m_tBook.CHART_OF_ACCOUNTS_ID = CLng(xFormat(CType(e.Parent.Tag, DataRow).Item(4), iDataFormat.iString, Nothing, 0))
                mDBName = e.Parent.Parent.Text
                ' Takes the text after the first bar of each label and joins the two with a dash,
                ' so a book "1|BookA" and a leaf "01|Head Office" give "BookA-Head Office". A
                ' label with a second bar keeps only the part between the first two bars.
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
                ' bolConWithServer picks between the server name in cobServer and the separate IP,
                ' instance and port fields. The schema name, user ID and password are passed in
                ' both cases.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                ' OnLoadYear reads m_tBook.ID and m_sConn, so both must be set first. OnLoadPeriod
                ' then reads mFormInfo.iBegYear for its year.
                Call OnLoadYear(0, 0)
                Call OnLoadPeriod(Nothing)
            End If
        Else
        End If

        Exit Sub
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Returns the schemas to show, as a list holding the single fixed entry APPS. The connection
    ''' string built here names "master" and only sets it on the shared client; no query runs. On an
    ''' error a message box appears and the list comes back empty.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo L0
        Dim ArList As New ArrayList
        OnLoadDB = ArList
        Dim sConn As String

        If bolConWithServer Then
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn
        ArList.Add("APPS")

        If ArList.Count = 0 Then
            Call MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Return ArList
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Reads all sets of books into a table with the columns ID, "ID|NAME", description, currency
    ''' and chart of accounts ID, ordered by ID. It returns Nothing when mDBName is empty, when the
    ''' query yields no rows, or after an error has shown a message box.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo L0
        Dim Result As DataTable = Nothing
        ' Assigning Nothing first makes every early exit and the error path return Nothing.
        OnLoadCorp = Result

        If mDBName = "" Then Exit Function

        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Dim Sql As String

        Sql = " SELECT SET_OF_BOOKS_ID,"
        ' The concatenation gives the node label: ID 1 with the name BookA gives "1|BookA".
        Sql = Sql & "SET_OF_BOOKS_ID || '|' || NAME,"
        Sql = Sql & "DESCRIPTION,"
        Sql = Sql & "CURRENCY_CODE,"
        Sql = Sql & "CHART_OF_ACCOUNTS_ID"
        Sql = Sql & " from " & fn_TBName("GL_SETS_OF_BOOKS")
        Sql = Sql & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = Sql
        Result = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(Result) OrElse Result.Rows.Count = 0 Then
            Exit Function
        Else
            Return Result
        End If
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Puts the schema prefix before a table name, which may already carry its alias: "GL_BALANCES
    ''' GB" becomes "APPS.GL_BALANCES GB" when m_DBName is empty or APPS. The optional alias
    ''' argument is appended after a space.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim Result As String
        ' Writes APPS back into m_DBName, which is a different member from mDBName.
        If m_DBName = "" Then m_DBName = "APPS"
        Result = m_DBName & "." & sTableName
        If sAliasName <> "" Then Result = Result & " " & sAliasName
        Return Result
    End Function

    ''' <summary>
    ''' Escapes a value for a quoted SQL literal by doubling each apostrophe, so A'B becomes A''B.
    ''' Concatenating with "" first turns Nothing into a string before the replace.
    ''' </summary>
    Private Function fn_SqlStr(ByVal vValue As Object) As String
        Return CStr(vValue & "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reads the enabled, non-summary values of the balancing segment (GL_BALANCING) for every
    ''' chart of accounts, with ZHS descriptions. The columns are segment number,
    ''' "value|description", value set ID, value and structure number, and the rows are ordered by
    ''' value. It uses the connection that OnLoadCorp set on the shared client, and returns Nothing
    ''' when there are no rows or after an error.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo L0
        Dim Result As DataTable = Nothing
        OnLoadAcct = Result

        Dim Sql As String
        m_SPRAS = "ZHS"
        Sql = " select fifs.segment_num,"
        Sql = Sql & " ffv.flex_value || '|' || ffvt.DESCRIPTION,"
        Sql = Sql & " fifs.flex_value_set_id,"
        Sql = Sql & " ffv.flex_value,fsav.id_flex_num"
        Sql = Sql & " from " & fn_TBName("fnd_flex_values ffv")
        Sql = Sql & " , " & fn_TBName("fnd_flex_values_tl ffvt")
        Sql = Sql & " , " & fn_TBName("fnd_id_flex_segments fifs")
        Sql = Sql & " , " & fn_TBName("fnd_segment_attribute_values fsav")
        ' The join to the segment attributes keeps only the segment column flagged as balancing
        ' within the same application, flex code and structure.
        Sql = Sql & " Where fifs.application_id = fsav.application_id"
        Sql = Sql & " and fifs.id_flex_code = fsav.id_flex_code"
        Sql = Sql & " and fifs.id_flex_num = fsav.id_flex_num"
        Sql = Sql & " and fifs.application_column_name = fsav.application_column_name"
        Sql = Sql & " and ffv.flex_value_id = ffvt.flex_value_id"
        Sql = Sql & " and ffv.flex_value_set_id = fifs.flex_value_set_id"
        Sql = Sql & " AND ffvt.language = '" & m_SPRAS & "'"
        Sql = Sql & " and ffv.summary_flag = 'N'"
        Sql = Sql & " and ffv.enabled_flag = 'Y'"
        ' Application 101 with flex code GL# pins the segments to one flexfield; the other segment
        ' queries in this form use the same pair.
        Sql = Sql & " and fsav.application_id = 101"
        Sql = Sql & " and fsav.id_flex_code = 'GL#'"
        Sql = Sql & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        Sql = Sql & " and fsav.attribute_value = 'Y'"
        Sql = Sql & " order by 4"

        mFormInfo.MyP8Client.CommandText = Sql
        Result = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(Result) OrElse Result.Rows.Count = 0 Then
            Exit Function
        Else
            Return Result
        End If
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Finds the earliest and latest PERIOD_YEAR of the book's period statuses for the SQLGL
    ''' application with status C, P or O, and passes them to the base form after first calling it
    ''' with 0 and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean  'Load year
        Call MyBase.OnLoadYear(0, 0)

        Dim Sql As String
        Dim Result As DataTable
        ' MIN and MAX without GROUP BY return one row even when the book has no matching periods,
        ' with both columns NULL. The message below is therefore reached only when no table comes
        ' back.
        Sql = "SELECT DISTINCT min(GPS.PERIOD_YEAR),max(GPS.PERIOD_YEAR)"
        Sql = Sql & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        Sql = Sql & " ," & fn_TBName("FND_APPLICATION FA")
        Sql = Sql & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        Sql = Sql & " and FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        Sql = Sql & " and GPS.SET_OF_BOOKS_ID = " & m_tBook.ID
        Sql = Sql & " and GPS.CLOSING_STATUS in ('C','P','O') "
        Sql = Sql & " order by 1"
        mFormInfo.MyP8Client.CommandText = Sql
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Result = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(Result) OrElse Result.Rows.Count = 0 Then
            Call MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' Both years go through xFormat as integers before the range is handed to the base form.
        iStartYear = xFormat(Result.Rows(0)(0), iDataFormat.iInteger, Nothing, 0)
        iEndYear = xFormat(Result.Rows(0)(1), iDataFormat.iInteger, Nothing, 0)
        Call MyBase.OnLoadYear(iStartYear, iEndYear)

    End Function

    ''' <summary>
    ''' Lists the period numbers of the year in mFormInfo.iBegYear for the current book, using the
    ''' same application and status filters as OnLoadYear, and passes them to the base form in
    ''' ascending order. An empty result shows a message, and the base form has then received only
    ''' the call made with Nothing.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean  'Load period
        Call MyBase.OnLoadPeriod(Nothing)

        Dim Sql As String
        Dim Result As Object
        Dim arr As New ArrayList
        Dim I As Integer

        ' The year comes from mFormInfo.iBegYear, not from iCurYear, which OnMyTranProc reads at
        ' export time.
        CurYear = mFormInfo.iBegYear

        Sql = "SELECT DISTINCT GPS.PERIOD_NUM, PERIOD_NAME"
        Sql = Sql & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        Sql = Sql & " ," & fn_TBName("FND_APPLICATION FA")
        Sql = Sql & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        Sql = Sql & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        Sql = Sql & " and GPS.SET_OF_BOOKS_ID =  " & m_tBook.ID
        Sql = Sql & " and GPS.CLOSING_STATUS in ('C','P','O') "
        Sql = Sql & " and GPS.PERIOD_YEAR = " & CurYear
        Sql = Sql & " order by 1"
        mFormInfo.MyP8Client.CommandText = Sql
        Result = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(Result) OrElse Result.Rows.Count = 0 Then
            Call MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' Only column 0, the period number, goes into the list; the period names are not used.
        For I = 0 To Result.Rows.Count - 1
            arr.Add(Result.Rows(I).Item(0))
        Next

        Call MyBase.OnLoadPeriod(arr)
    End Function

    ''' <summary>
    ''' Walks the tree recursively and adds the grandparent text (the schema name) of every checked
    ''' leaf whose tag is a DataRow. The list gets one entry per checked leaf, so three checked
    ''' leaves under APPS give APPS three times. Nodes that fail the test, unchecked ones included,
    ''' are searched through their children.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim t As TreeNode

        For Each t In e.Nodes
            ' The DataRow test excludes the schema root, whose tag is a string. Book nodes have
            ' children and fail the leaf test.
            If t.Checked AndAlso t.Nodes.Count = 0 AndAlso t.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(t.Parent.Parent.Text)
            Else
                Call GetTranTable(t, TmpdbArr)
            End If
        Next
    End Function

    ''' <summary>
    ''' The dbname argument is ignored; the list passed to the base form is built from the checked
    ''' leaves in TVItems.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList
        Call GetTranTable(TVItems, TmpdbArr)
        Call MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub


    ''' <summary>
    ''' Same walk as GetTranTable, but each checked leaf is handled at once through iniTranPar, so
    ''' OnTranBatch is called once per checked leaf in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim t As TreeNode

        For Each t In e.Nodes
            If t.Checked AndAlso t.Nodes.Count = 0 AndAlso t.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(t)
            Else
                Call GetNode(t)
            End If
        Next
    End Function

    ''' <summary>
    ''' Loads the same state as OnLoadTreeItem from a leaf (vAcct, m_tBook, mDBName, sCompanyName,
    ''' m_sConn) and then calls OnTranBatch. The two bodies must be kept alike, since the export
    ''' queries read this state. Errors are not caught here.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        m_tBook.ID = CLng(CType(e.Parent.Tag, DataRow).Item(0))
        m_tBook.NAME = CType(e.Parent.Tag, DataRow).Item(1)
        m_tBook.DESCRIPTION = xFormat(CType(e.Parent.Tag, DataRow).Item(2), iDataFormat.iString, Nothing, 0)
        m_tBook.CURRENCY_CODE = xFormat(CType(e.Parent.Tag, DataRow).Item(3), iDataFormat.iString, Nothing, 0)
        m_tBook.CHART_OF_ACCOUNTS_ID = CLng(xFormat(CType(e.Parent.Tag, DataRow).Item(4), iDataFormat.iString, Nothing, 0))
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
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' When OnTranBatch is called, every field set above describes this leaf.
        Call OnTranBatch()
    End Function

    ''' <summary>
    ''' Starts an export run. It validates the input, creates the one-bar progress object that the
    ''' export steps share, sizes its steps from clsProStep, runs one batch per checked leaf and
    ''' ends with OnTranBatchOK. When OnCheckInput fails, nothing else happens and False is
    ''' returned.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean       '处理数据
        If Not OnCheckInput() Then Exit Function
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim vSetp As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(vSetp.OnGetSetp, 0)

        Call GetNode(TVItems)

        ' OnTranBatchOK runs after the walk even when GetNode found no checked leaf.
        Call OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Tests whether the given file type is among the types chosen for export. The enum value goes
    ''' through Val before the lookup in mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Exports one book and balancing value, using the state set by iniTranPar. It copies the
    ''' chosen year and periods, probes GL_BALANCES for its book column, and writes the define file.
    ''' Then, when the financial group is selected, it runs each chosen file export against a fresh
    ''' view. Errors are logged to the export path and give False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean       '处理数据
        On Error GoTo L0

        OnMyTranProc = False

        m_dbArr = Nothing

        ' These base members hold the year and period range chosen on the form. They are copied
        ' into the fields that the query builders read.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        iMaxProjectCount = 6

        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")

        Dim Sql As String

        ' The probe runs this select through fn_Execute. If GL_BALANCES lacks SET_OF_BOOKS_ID, the
        ' statement fails: fn_Execute shows the database error in a message box and returns False,
        ' and m_Flg then makes the later queries use LEDGER_ID. The define file that follows is
        ' told EndPeriod - BegPeriod + 1 periods, for example 12 for periods 1 to 12.
        Sql = "select SET_OF_BOOKS_ID from  " & fn_TBName("GL_BALANCES GB") & ""

        '判断帐套是否包含SET_OF_BOOKS_ID字段
        m_Flg = fn_Execute(Sql)
        '创建主文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then Exit Function
        ' The define file counts as one progress step.
        Call pAvi.xAddStep()

        ' Every export below reads sBD_Accsubj, so the view is created first. The drop at the end
        ' runs only when no step raises an error. A step that returns False skips the later ones,
        ' and after the drop False is returned without OnExportOK.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            '创建科目组合视图
            sBD_Accsubj = fn_create_gl_code()
            '期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then GoTo L1
            '项目大类
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then GoTo L1
            '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then GoTo L1
            '会计科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then GoTo L1

            '年初余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                ' Wrapped in its own If, unlike the other steps, but it acts the same way: False
                ' jumps to L1 and skips the journal export.
                If Not OnTranGLBal() Then GoTo L1
            End If
            '金额式账
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then GoTo L1
            ' Set only when every chosen export returned True; the check after the drop reads it.
            OnMyTranProc = True
L1:
            '删除创建的view
            Call fn_Execute("drop view " & sBD_Accsubj)
            If Not OnMyTranProc Then Exit Function
        End If

        ' OnExportOK also runs when the financial group is not selected, in which case only the
        ' define file was written.
        Call mExportClass.OnExportOK()
        Return True
L0:
        ' The error text is written through clsFile.xWriteLogs under the temporary export path,
        ' and the function keeps its False result.
        Call clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function

    ''' <summary>
    ''' Writes the period file: the number, start date and end date of each period of CurYear for
    ''' the book, with the same status filter as OnLoadPeriod. Like the other export methods here,
    ''' it returns True only when xExport_ToFile succeeds and the progress has not been stopped; a
    ''' stop also skips the step count.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim Sql As String = ""
        Dim Result As Boolean = False

        ' iMaxProjectCount is set only here, and the account, balance and journal exports pass it
        ' on as the number of extra segment columns; 6 matches SEGMENT_NUM1..6 and
        ' SEGMENT_CODE1..6 in those queries. OnMyTranProc also sets it, for runs without the
        ' period file.
        iMaxProjectCount = 6

        Sql = "SELECT DISTINCT GPS.PERIOD_NUM, START_DATE,END_DATE"
        Sql = Sql & " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        Sql = Sql & " ," & fn_TBName("FND_APPLICATION FA")
        Sql = Sql & " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        Sql = Sql & " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        Sql = Sql & " and GPS.SET_OF_BOOKS_ID =  " & m_tBook.ID
        Sql = Sql & " and GPS.CLOSING_STATUS in ('C','P','O') "
        Sql = Sql & " and GPS.PERIOD_YEAR = " & CurYear
        Sql = Sql & " order by 1"

        '导出期间文件
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, Sql, pAvi, False, 1, "") Then
        Else
            If pAvi.xStoped Then GoTo L0
            Call pAvi.xAddStep()
            Result = True
        End If
L0:
        Return Result
    End Function

    ''' <summary>
    ''' Writes one row per extra segment of the book's chart: its segment number and value set name.
    ''' The NOT IN subquery leaves out the balancing and account segments, and disabled segments are
    ''' dropped. A chart with one balancing, one account and two other enabled segments gives two
    ''' rows.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim Sql As String = ""
        Dim Result As Boolean = False

        Sql = " SELECT FIFS.SEGMENT_NUM, FFVS.FLEX_VALUE_SET_NAME"
        Sql = Sql & " FROM " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")
        Sql = Sql & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        Sql = Sql & " Where FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        ' The subquery is correlated on application, flex code and structure, so the exclusion
        ' applies within each chart and not across charts.
        Sql = Sql & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        Sql = Sql & " (SELECT APPLICATION_COLUMN_NAME"
        Sql = Sql & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        Sql = Sql & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        Sql = Sql & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        Sql = Sql & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        Sql = Sql & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        Sql = Sql & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        Sql = Sql & " AND FIFS.ENABLED_FLAG = 'Y'"
        Sql = Sql & " AND FIFS.APPLICATION_ID = 101"
        Sql = Sql & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        ' Unlike the balancing values in OnLoadAcct, these rows are limited to the book's own
        ' chart.
        Sql = Sql & " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        Sql = Sql & " ORDER BY 1"

        '导出项目大类文件
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, Sql, pAvi, False, 1, "") Then
        Else
            If pAvi.xStoped Then GoTo L0
            Call pAvi.xAddStep()
            Result = True
        End If
L0:
        Return Result
    End Function

    ''' <summary>
    ''' Writes the values of the extra segments: segment number, value, ZHS description, an empty
    ''' type, a level of 1 and a detail flag. Only enabled, non-summary values pass the filter, so
    ''' DETAIL_FLAG comes out as 1 on every row. Rows are ordered by segment and then by value.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim Sql As String = ""
        Dim Result As Boolean = False

        Sql = " SELECT FIFS.SEGMENT_NUM,"
        Sql = Sql & " FFV.FLEX_VALUE,"
        Sql = Sql & "FFVT.DESCRIPTION,"                                      '客商名称
        Sql = Sql & "'',"                                                    '客商类型
        Sql = Sql & "1,"                                                     '明细级
        Sql = Sql & " (CASE"
        Sql = Sql & " WHEN FFV.SUMMARY_FLAG = 'N' THEN 1"
        Sql = Sql & " Else 0 END) DETAIL_FLAG "

        Sql = Sql & " FROM " & fn_TBName("FND_FLEX_VALUE_SETS  FFVS")
        Sql = Sql & " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")
        Sql = Sql & " , " & fn_TBName("FND_FLEX_VALUES  FFV")
        Sql = Sql & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        Sql = Sql & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        Sql = Sql & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        Sql = Sql & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        Sql = Sql & " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        Sql = Sql & " (SELECT APPLICATION_COLUMN_NAME"
        Sql = Sql & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        Sql = Sql & " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        Sql = Sql & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        Sql = Sql & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        Sql = Sql & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        Sql = Sql & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        Sql = Sql & " AND FFV.ENABLED_FLAG = 'Y'"
        Sql = Sql & " AND FFV.SUMMARY_FLAG = 'N'"
        Sql = Sql & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        Sql = Sql & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        Sql = Sql & " AND FIFS.ID_FLEX_NUM =" & m_tBook.CHART_OF_ACCOUNTS_ID

        Sql = Sql & " ORDER BY 1, 2"

        '导出项目文件
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, Sql, pAvi, False, 1, "") Then
        Else
            If pAvi.xStoped Then GoTo L0
            Call pAvi.xAddStep()
            Result = True
        End If

L0:
        Return Result
    End Function

    ''' <summary>
    ''' Writes the account segment's values with their type, balance direction, the extra-segment
    ''' count and numbers, parent value, level and detail flag. CNT and the SEGMENT_NUM columns come
    ''' from subqueries on the chart's structure, so they repeat on every row. The file uses the
    ''' iExportAccount2 layout with iMaxProjectCount extra columns.
    ''' </summary>
    Private Function OnTranAccount() As Boolean     'Account
        Dim Sql As String = ""
        Dim Result As Boolean = False

        Sql = "SELECT FFV.FLEX_VALUE,"
        Sql = Sql & " FFVT.DESCRIPTION,"
        ' The account type is the third character of COMPILED_VALUE_ATTRIBUTES after line feeds
        ' and spaces are removed: A gives 1, L 2, O 3, E 4, R 5 and anything else 6. For a stored
        ' value of Y, line feed, Y, line feed, L, the cleaned text is YYL and the type is 2.
        Sql = Sql & " (CASE SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        Sql = Sql & " CHR(32),"
        Sql = Sql & " ''),"
        Sql = Sql & " 3,"
        Sql = Sql & " 1)"
        Sql = Sql & " WHEN 'A' THEN"
        Sql = Sql & " 1"
        Sql = Sql & " WHEN 'L' THEN"
        Sql = Sql & " 2"
        Sql = Sql & " WHEN 'O' THEN"
        Sql = Sql & " 3"
        Sql = Sql & " WHEN 'E' THEN"
        Sql = Sql & " 4"
        Sql = Sql & " WHEN 'R' THEN"
        Sql = Sql & " 5"
        Sql = Sql & " Else"
        Sql = Sql & " 6"
        Sql = Sql & " END) ACCOUNT_TYPE, "
        ' The direction is 1 for types A, D and E and -1 otherwise. The view from
        ' fn_create_gl_code uses the same rule for its drcr column.
        Sql = Sql & " (CASE"
        Sql = Sql & " WHEN SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        Sql = Sql & " CHR(32),"
        Sql = Sql & " ''),"
        Sql = Sql & " 3,"
        Sql = Sql & " 1) IN ('A', 'D', 'E') THEN"
        Sql = Sql & " 1"
        Sql = Sql & " Else"
        Sql = Sql & " -1"
        Sql = Sql & " END) DRCR, "
        ' CNT counts the enabled segments of the same structure that are neither balancing nor
        ' account, for example 2 for a four-segment chart with one of each.
        Sql = Sql & " (SELECT COUNT(FIFSC.SEGMENT_NUM)"
        Sql = Sql & " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        Sql = Sql & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        Sql = Sql & " (SELECT APPLICATION_COLUMN_NAME"
        Sql = Sql & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        Sql = Sql & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        Sql = Sql & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        Sql = Sql & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        Sql = Sql & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        Sql = Sql & " ('GL_BALANCING', 'GL_ACCOUNT')"
        Sql = Sql & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        Sql = Sql & " AND FIFSC.ENABLED_FLAG = 'Y'"
        Sql = Sql & " AND FIFSC.APPLICATION_ID = FIFS.APPLICATION_ID"
        Sql = Sql & " AND FIFSC.ID_FLEX_CODE = FIFS.ID_FLEX_CODE"
        Sql = Sql & " AND FIFSC.ID_FLEX_NUM = FIFS.ID_FLEX_NUM) CNT,"
        Sql = Sql & " P.SEGMENT_NUM1,"
        Sql = Sql & " P.SEGMENT_NUM2,"
        Sql = Sql & " P.SEGMENT_NUM3,"
        Sql = Sql & " P.SEGMENT_NUM4,"
        Sql = Sql & " P.SEGMENT_NUM5,"
        Sql = Sql & " P.SEGMENT_NUM6,"
        ' The parent is the highest value in the same set that is a proper prefix of this one.
        ' Among the prefixes of one string the longer sorts higher, so MAX picks the nearest: with
        ' the values 10, 1001 and 100101, the parent of 100101 is 1001.
        Sql = Sql & " (SELECT MAX(FFVP.FLEX_VALUE)"
        Sql = Sql & " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        Sql = Sql & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        Sql = Sql & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%'"
        Sql = Sql & " AND FFVP.FLEX_VALUE <> FFV.FLEX_VALUE) PARENT_FLEX_VALUE,"
        ' LEV counts the prefixes including the value itself, so in the example above 100101 has
        ' level 3 and 10 has level 1.
        Sql = Sql & " (SELECT COUNT(*)"
        Sql = Sql & " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        Sql = Sql & " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        Sql = Sql & " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%') LEV,"
        Sql = Sql & " (CASE"
        Sql = Sql & " WHEN FFV.SUMMARY_FLAG = 'N' THEN"
        Sql = Sql & " 1"
        Sql = Sql & " Else"
        Sql = Sql & " 0"
        Sql = Sql & " END) DETAIL_FLAG "
        ' P pivots the extra segments into six columns. ROW_NUMBER numbers them by segment number,
        ' and MIN(DECODE(...)) picks the segment at each position. With extra segments 3 and 4,
        ' SEGMENT_NUM1 is 3, SEGMENT_NUM2 is 4 and the rest are NULL; segments past the sixth are
        ' dropped.
        Sql = Sql & " FROM (SELECT MIN(DECODE(SEQ_NUM, 1, SEGMENT_NUM, NULL)) SEGMENT_NUM1,"
        Sql = Sql & " MIN(DECODE(SEQ_NUM, 2, SEGMENT_NUM, NULL)) SEGMENT_NUM2,"
        Sql = Sql & " MIN(DECODE(SEQ_NUM, 3, SEGMENT_NUM, NULL)) SEGMENT_NUM3,"
        Sql = Sql & " MIN(DECODE(SEQ_NUM, 4, SEGMENT_NUM, NULL)) SEGMENT_NUM4,"
        Sql = Sql & " MIN(DECODE(SEQ_NUM, 5, SEGMENT_NUM, NULL)) SEGMENT_NUM5,"
        Sql = Sql & " MIN(DECODE(SEQ_NUM, 6, SEGMENT_NUM, NULL)) SEGMENT_NUM6"
        Sql = Sql & " FROM (SELECT FIFSC.SEGMENT_NUM,"
        Sql = Sql & " ROW_NUMBER() OVER(ORDER BY FIFSC.SEGMENT_NUM) AS SEQ_NUM"
        Sql = Sql & " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        Sql = Sql & " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        Sql = Sql & " (SELECT APPLICATION_COLUMN_NAME"
        Sql = Sql & " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        Sql = Sql & " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        Sql = Sql & " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        Sql = Sql & " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        Sql = Sql & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        Sql = Sql & " ('GL_BALANCING', 'GL_ACCOUNT')"
        Sql = Sql & " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        Sql = Sql & " AND FIFSC.ENABLED_FLAG = 'Y'"
        Sql = Sql & " AND FIFSC.APPLICATION_ID = 101"
        Sql = Sql & " AND FIFSC.ID_FLEX_CODE = 'GL#'"
        Sql = Sql & " AND FIFSC.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        ' MIN ignores the NULL row from DUAL, so it leaves the pivoted values unchanged.
        Sql = Sql & " Union All"
        Sql = Sql & " SELECT NULL SEGMENT_NUM, NULL SEQ_NUM"
        Sql = Sql & " FROM DUAL"
        Sql = Sql & " )) P "
        Sql = Sql & " , " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")
        Sql = Sql & " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")
        Sql = Sql & " , " & fn_TBName("FND_FLEX_VALUES FFV")
        Sql = Sql & " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        Sql = Sql & " , " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        Sql = Sql & " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        Sql = Sql & " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        Sql = Sql & " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        Sql = Sql & " AND FIFS.APPLICATION_COLUMN_NAME = FSAV.APPLICATION_COLUMN_NAME"
        Sql = Sql & " AND FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        Sql = Sql & " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        Sql = Sql & " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        ' Joining the attribute row flagged GL_ACCOUNT limits FIFS to the account segment, so only
        ' that segment's value set is listed.
        Sql = Sql & " AND FSAV.SEGMENT_ATTRIBUTE_TYPE = 'GL_ACCOUNT'"
        Sql = Sql & " AND FSAV.ATTRIBUTE_VALUE = 'Y'"
        Sql = Sql & " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        Sql = Sql & " AND FIFS.ID_FLEX_CODE = 'GL#'"
        Sql = Sql & " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        Sql = Sql & " ORDER BY 1 "

        '导出科目文件
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") Then
        Else
            If pAvi.xStoped Then GoTo L0
            Call pAvi.xAddStep()
            Result = True
        End If
L0:
        Return Result
    End Function

    ''' <summary>
    ''' Writes the balance file for the chosen balancing value, book and functional currency,
    ''' picking one of two layouts by OnIsZZGLBal. Both layouts sign amounts by the view's drcr and
    ''' add rows for parent values found by prefix. True is returned only when the export succeeds
    ''' and the progress was not stopped.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim Sql As String = ""
        Dim Result As Boolean = False

        '年初金额
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' First layout: for each account and every period of CurYear, the signed opening
            ' balance and the period debit and credit totals. The first part of the union rolls
            ' each combination up into every parent value that is a proper prefix of its account
            ' code, and the second part gives the account's own totals. A liability with drcr -1,
            ' opening debit 0 and credit 500 yields -1 * (0 - 500) = 500.
            Sql = " SELECT FFV.FLEX_VALUE"
            Sql = Sql & " ,GB.PERIOD_NUM"
            Sql = Sql & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            Sql = Sql & " ,0  QTY_BALANCE"
            Sql = Sql & " ,sum(GB.period_net_dr)"
            Sql = Sql & " ,sum(GB.period_net_cr)"
            Sql = Sql & " ,0"
            Sql = Sql & " ,0"
            Sql = Sql & " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            Sql = Sql & " , " & fn_TBName("GL_BALANCES GB")
            ' GCC is the view named by sBD_Accsubj. It must exist when this runs, and OnMyTranProc
            ' creates it before calling any export.
            Sql = Sql & " , " & sBD_Accsubj & " GCC"
            Sql = Sql & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            Sql = Sql & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
            Sql = Sql & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            ' The prefix match adds the balances of account 100101 into each parent, for example
            ' 10 and 1001. The <> keeps the account out of its own code here, and the second part
            ' of the union adds the account itself.
            Sql = Sql & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            Sql = Sql & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            Sql = Sql & " AND GCC.SUMMARY_FLAG = 'N'"
            ' Column 3 of vAcct is the balancing value of the chosen leaf, compared here with the
            ' view's balance_code.
            Sql = Sql & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct.Item(3)) & "'"
            Sql = Sql & " AND GB.ACTUAL_FLAG = 'A'"

            ' m_Flg, set by the probe in OnMyTranProc, chooses between SET_OF_BOOKS_ID and
            ' LEDGER_ID on GL_BALANCES. The same test repeats in each part of the union and in the
            ' journal query.
            If m_Flg Then
                Sql = Sql & " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            Else
                Sql = Sql & " AND GB.LEDGER_ID =" & m_tBook.ID
            End If
            Sql = Sql & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            Sql = Sql & " AND GB.PERIOD_YEAR = " & CurYear

            Sql = Sql & " GROUP BY FFV.FLEX_VALUE,GB.PERIOD_NUM,GCC.DRCR"
            Sql = Sql & " Union All"
            Sql = Sql & " SELECT GCC.ACCOUNT_CODE"
            Sql = Sql & " ,GB.PERIOD_NUM"
            Sql = Sql & " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            Sql = Sql & " ,0  QTY_BALANCE"
            Sql = Sql & " ,sum(GB.period_net_dr)"
            Sql = Sql & " ,sum(GB.period_net_cr)"
            Sql = Sql & " ,0"
            Sql = Sql & " ,0"
            Sql = Sql & " FROM " & fn_TBName("GL_BALANCES GB")
            Sql = Sql & " , " & sBD_Accsubj & " GCC"
            Sql = Sql & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            Sql = Sql & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            Sql = Sql & " AND GCC.SUMMARY_FLAG = 'N'"
            Sql = Sql & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct.Item(3)) & "'"
            Sql = Sql & " AND GB.ACTUAL_FLAG = 'A'"
            If m_Flg Then
                Sql = Sql & " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            Else
                Sql = Sql & " AND GB.LEDGER_ID =" & m_tBook.ID
            End If
            Sql = Sql & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            Sql = Sql & " AND GB.PERIOD_YEAR = " & CurYear

            Sql = Sql & " GROUP BY GCC.ACCOUNT_CODE ,GB.PERIOD_NUM,GCC.DRCR"
            Sql = Sql & " Order BY 1,2"


            ' This layout passes 1 as the extra-column count, where the second layout passes
            ' iMaxProjectCount.
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, False, 1, "") Then
                GoTo L0
            Else
                If pAvi.xStoped Then GoTo L0
                Call pAvi.xAddStep()

            End If
        Else

            ' Second layout: the opening balances of BegPeriod in three parts with six segment
            ' columns. Parent rollups and account totals carry NULL segment codes, and then one
            ' row per balance row carries the segment values from the view. Oracle sorts NULLs
            ' last in ascending order, so a code's NULL-coded totals follow its detail rows.
            Sql = " SELECT FFV.FLEX_VALUE,"
            Sql = Sql & " NULL SEGMENT_CODE1,"
            Sql = Sql & " NULL SEGMENT_CODE2,"
            Sql = Sql & " NULL SEGMENT_CODE3,"
            Sql = Sql & " NULL SEGMENT_CODE4,"
            Sql = Sql & " NULL SEGMENT_CODE5,"
            Sql = Sql & " NULL SEGMENT_CODE6,"
            Sql = Sql & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            Sql = Sql & " 0  QTY_BALANCE"
            Sql = Sql & " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            Sql = Sql & " , " & fn_TBName("GL_BALANCES GB")
            Sql = Sql & " , " & sBD_Accsubj & " GCC"
            Sql = Sql & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            Sql = Sql & " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
            Sql = Sql & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            Sql = Sql & " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            Sql = Sql & " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            Sql = Sql & " AND GCC.SUMMARY_FLAG = 'N'"
            Sql = Sql & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct.Item(3)) & "'"
            Sql = Sql & " AND GB.ACTUAL_FLAG = 'A'"
            If m_Flg Then
                Sql = Sql & " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            Else
                Sql = Sql & " AND GB.LEDGER_ID =" & m_tBook.ID
            End If
            Sql = Sql & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            ' Only the opening balance of BegPeriod is read, so the later periods of the range add
            ' nothing to this layout.
            Sql = Sql & " AND GB.PERIOD_NUM = " & BegPeriod
            Sql = Sql & " AND GB.PERIOD_YEAR = " & CurYear
            Sql = Sql & " GROUP BY FFV.FLEX_VALUE,GCC.DRCR"

            Sql = Sql & " Union All"
            Sql = Sql & " SELECT GCC.ACCOUNT_CODE,"
            Sql = Sql & " NULL SEGMENT_CODE1,"
            Sql = Sql & " NULL SEGMENT_CODE2,"
            Sql = Sql & " NULL SEGMENT_CODE3,"
            Sql = Sql & " NULL SEGMENT_CODE4,"
            Sql = Sql & " NULL SEGMENT_CODE5,"
            Sql = Sql & " NULL SEGMENT_CODE6,"
            Sql = Sql & " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            Sql = Sql & " 0 QTY_BALANCE"
            Sql = Sql & " FROM " & fn_TBName("GL_BALANCES GB")
            Sql = Sql & " , " & sBD_Accsubj & " GCC"
            Sql = Sql & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            Sql = Sql & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            Sql = Sql & " AND GCC.SUMMARY_FLAG = 'N'"
            Sql = Sql & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct.Item(3)) & "'"
            Sql = Sql & " AND GB.ACTUAL_FLAG = 'A'"
            If m_Flg Then
                Sql = Sql & " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            Else
                Sql = Sql & " AND GB.LEDGER_ID =" & m_tBook.ID
            End If
            Sql = Sql & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            Sql = Sql & " AND GB.PERIOD_NUM = " & BegPeriod
            Sql = Sql & " AND GB.PERIOD_YEAR = " & CurYear
            Sql = Sql & " GROUP BY GCC.ACCOUNT_CODE ,GCC.DRCR"

            Sql = Sql & " Union All"
            Sql = Sql & " SELECT GCC.ACCOUNT_CODE,"
            Sql = Sql & " GCC.SEGMENT_CODE1,"
            Sql = Sql & " GCC.SEGMENT_CODE2,"
            Sql = Sql & " GCC.SEGMENT_CODE3,"
            Sql = Sql & " GCC.SEGMENT_CODE4,"
            Sql = Sql & " GCC.SEGMENT_CODE5,"
            Sql = Sql & " GCC.SEGMENT_CODE6,"
            ' No SUM here: each matching GL_BALANCES row gives its own row, signed by drcr.
            Sql = Sql & " GCC.DRCR * (NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            Sql = Sql & " 0 QTY_BALANCE"
            Sql = Sql & " FROM " & fn_TBName("GL_BALANCES GB")
            Sql = Sql & " , " & sBD_Accsubj & " GCC"
            Sql = Sql & " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            Sql = Sql & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            Sql = Sql & " AND GCC.SUMMARY_FLAG = 'N'"
            Sql = Sql & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct.Item(3)) & "'"
            Sql = Sql & " AND GB.ACTUAL_FLAG = 'A'"
            If m_Flg Then
                Sql = Sql & " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            Else
                Sql = Sql & " AND GB.LEDGER_ID =" & m_tBook.ID
            End If
            Sql = Sql & " AND GB.CURRENCY_CODE = '" & fn_SqlStr(m_tBook.CURRENCY_CODE) & "'"
            Sql = Sql & " AND GB.PERIOD_NUM = " & BegPeriod
            Sql = Sql & " AND GB.PERIOD_YEAR = " & CurYear
            Sql = Sql & " ORDER BY 1, 2, 3, 4, 5, 6, 7"

            ' Exported with iMaxProjectCount extra columns, which carry SEGMENT_CODE1 to
            ' SEGMENT_CODE6.
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") Then
                GoTo L0
            Else
                If pAvi.xStoped Then GoTo L0
                Call pAvi.xAddStep()

            End If
        End If

        ' Reached only after a successful export in either layout. A failure or a stop jumps past
        ' it with Result still False.
        Result = True
L0:
        Return Result
    End Function

    ''' <summary>
    ''' Writes the journal lines of periods BegPeriod to EndPeriod of CurYear for the book and the
    ''' chosen balancing value. Each row holds one line with its header data, account and six
    ''' segment codes, amounts and the creating user, ordered by period, header and line number.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim Sql As String = ""
        Dim Result As Boolean = False

        Sql = " SELECT GH.JE_HEADER_ID,"
        Sql = Sql & " GH.DEFAULT_EFFECTIVE_DATE,"
        Sql = Sql & " GPS.PERIOD_NUM,"
        Sql = Sql & " GH.JE_CATEGORY,"
        ' The voucher number is the document sequence value, or the header ID when that is NULL.
        ' Oracle treats '' as NULL, so both DECODE branches fall back to the header ID: a header
        ' 5123 without a sequence value is numbered 5123.
        Sql = Sql & " decode(GH.DOC_SEQUENCE_VALUE,null,GH.JE_HEADER_ID,'',GH.JE_HEADER_ID,GH.DOC_SEQUENCE_VALUE),"
        Sql = Sql & " 0,"
        Sql = Sql & " GCC.ACCOUNT_CODE,"
        Sql = Sql & " GCC.SEGMENT_CODE1,"
        Sql = Sql & " GCC.SEGMENT_CODE2,"
        Sql = Sql & " GCC.SEGMENT_CODE3,"
        Sql = Sql & " GCC.SEGMENT_CODE4,"
        Sql = Sql & " GCC.SEGMENT_CODE5,"
        Sql = Sql & " GCC.SEGMENT_CODE6,"
        Sql = Sql & " GL.DESCRIPTION,"                      '行摘要
        Sql = Sql & " NVL(GL.ACCOUNTED_DR, 0),"                '金额借
        Sql = Sql & " NVL(GL.ACCOUNTED_CR, 0),"                '金额贷
        Sql = Sql & " 0,"                                   '数量
        Sql = Sql & " 0,"                                   '单价
        Sql = Sql & " FU.USER_NAME"                         '制单人

        Sql = Sql & " FROM " & fn_TBName("FND_USER FU")
        Sql = Sql & " , " & fn_TBName("GL_PERIOD_STATUSES  GPS")
        ' In this query GB is GL_JE_BATCHES, not GL_BALANCES as in OnTranGLBal. GCC is again the
        ' view from fn_create_gl_code.
        Sql = Sql & " , " & sBD_Accsubj & " GCC"
        Sql = Sql & " , " & fn_TBName("GL_JE_LINES GL")
        Sql = Sql & " , " & fn_TBName("GL_JE_HEADERS GH")
        Sql = Sql & " , " & fn_TBName("GL_JE_BATCHES GB")
        Sql = Sql & " Where GB.JE_BATCH_ID = GH.JE_BATCH_ID"
        Sql = Sql & " AND GH.JE_HEADER_ID = GL.JE_HEADER_ID"
        Sql = Sql & " AND GCC.CODE_COMBINATION_ID = GL.CODE_COMBINATION_ID"
        Sql = Sql & " AND FU.USER_ID = GH.CREATED_BY"
        ' Headers link to period statuses by period name and book. APPLICATION_ID 101 below
        ' narrows the status rows, and the year and period range are applied to the status row's
        ' period number.
        Sql = Sql & " AND GH.PERIOD_NAME = GPS.PERIOD_NAME"
        If m_Flg Then
            Sql = Sql & " AND GH.SET_OF_BOOKS_ID = GPS.SET_OF_BOOKS_ID"
        Else
            Sql = Sql & " AND GH.LEDGER_ID = GPS.SET_OF_BOOKS_ID"
        End If
        Sql = Sql & " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
        Sql = Sql & " AND GCC.BALANCE_CODE = '" & fn_SqlStr(vAcct.Item(3)) & "'"
        Sql = Sql & " AND GPS.APPLICATION_ID = 101"
        Sql = Sql & " AND GPS.PERIOD_YEAR = " & CurYear
        Sql = Sql & " AND GPS.PERIOD_NUM between " & BegPeriod & " And " & EndPeriod
        ' Status P and actual flag A limit the export to those journal headers.
        Sql = Sql & " AND GH.STATUS = 'P'"
        Sql = Sql & " AND GH.ACTUAL_FLAG = 'A'"
        If m_Flg Then
            Sql = Sql & " AND GH.SET_OF_BOOKS_ID = " & m_tBook.ID
        Else
            Sql = Sql & " AND GH.LEDGER_ID = " & m_tBook.ID
        End If

        Sql = Sql & " ORDER BY GPS.PERIOD_NUM, GH.JE_HEADER_ID, GL.JE_LINE_NUM"

        ' Passed with iMaxProjectCount for the six segment code columns.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, Sql, pAvi, False, iMaxProjectCount, "") Then
        Else
            If pAvi.xStoped Then GoTo L0
            Call pAvi.xAddStep()
            Result = True
        End If
L0:
        Return Result
    End Function

    ''' <summary>
    ''' Creates a view over gl_code_combinations for the book's chart and returns its name when the
    ''' create statement succeeds; otherwise Result keeps its initial value. Each row carries the
    ''' combination ID, summary flag, chart, account type with its drcr sign, the balancing value,
    ''' the account value with its value set, and the values of up to six extra segments. Later
    ''' queries can therefore join by combination ID without knowing which SEGMENTn column holds
    ''' what.
    ''' </summary>
    Private Function fn_create_gl_code() As String
        Dim Result As String = ""
        Dim Sql As String
        ' The name is the prefix followed by the current time as formatted by Format. The caller
        ' stores it in sBD_Accsubj and reuses it for the joins and the drop.
        Dim pubV As String = "SS_mm_gl_code" + Format(Now, "yyyymmddhhmmss")


        ' CREATE OR REPLACE overwrites any view that already has this name.
        Sql = " create or replace view " & pubV & " as"
        Sql = Sql & " select gcc.code_combination_id,gcc.SUMMARY_FLAG ,gcc.chart_of_accounts_id,"
        Sql = Sql & " gcc.account_type,"
        Sql = Sql & " (CASE"
        ' drcr is 1 for account types A, D and E and -1 for the rest, and it is the factor the
        ' balance queries multiply by.
        Sql = Sql & " WHEN gcc.account_type IN ('A', 'D', 'E') THEN"
        Sql = Sql & " 1"
        Sql = Sql & " Else"
        Sql = Sql & " -1"
        Sql = Sql & " END) drcr,"
        ' Each CASE maps a column name from the flexfield definition to the matching column of
        ' gl_code_combinations, from SEGMENT1 to SEGMENT30; a name outside that range gives NULL.
        ' If the balancing segment is SEGMENT1, balance_code is gcc.segment1.
        Sql = Sql & " (case balance_seg.application_column_name"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) balance_code,"
        ' The account segment's value set ID lets the balance queries join FND_FLEX_VALUES to find
        ' parent values.
        Sql = Sql & " acc_seg.flex_value_set_id,"
        Sql = Sql & " (case acc_seg.application_column_name"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) account_code,"
        ' segment_code1 to segment_code6 apply the same mapping to the column names pivoted in
        ' p_code. With extra segments SEGMENT3 and SEGMENT4, segment_code1 is gcc.segment3,
        ' segment_code2 is gcc.segment4 and the rest are NULL.
        Sql = Sql & " (case p_code.segment_code1"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) segment_code1, "
        Sql = Sql & " (case p_code.segment_code2"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) segment_code2,"
        Sql = Sql & " (case p_code.segment_code3"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) segment_code3,"
        Sql = Sql & " (case p_code.segment_code4"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) segment_code4,"
        Sql = Sql & " (case p_code.segment_code5"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) segment_code5,"
        Sql = Sql & " (case p_code.segment_code6"
        Sql = Sql & " when 'SEGMENT1' then"
        Sql = Sql & " gcc.segment1"
        Sql = Sql & " when 'SEGMENT2' then"
        Sql = Sql & " gcc.segment2"
        Sql = Sql & " when 'SEGMENT3' then"
        Sql = Sql & " gcc.segment3"
        Sql = Sql & " when 'SEGMENT4' then"
        Sql = Sql & " gcc.segment4"
        Sql = Sql & " when 'SEGMENT5' then"
        Sql = Sql & " gcc.segment5"
        Sql = Sql & " when 'SEGMENT6' then"
        Sql = Sql & " gcc.segment6"
        Sql = Sql & " when 'SEGMENT7' then"
        Sql = Sql & " gcc.segment7"
        Sql = Sql & " when 'SEGMENT8' then"
        Sql = Sql & " gcc.segment8"
        Sql = Sql & " when 'SEGMENT9' then"
        Sql = Sql & " gcc.segment9"
        Sql = Sql & " when 'SEGMENT10' then"
        Sql = Sql & " gcc.segment10"
        Sql = Sql & " when 'SEGMENT11' then"
        Sql = Sql & " gcc.segment11"
        Sql = Sql & " when 'SEGMENT12' then"
        Sql = Sql & " gcc.segment12"
        Sql = Sql & " when 'SEGMENT13' then"
        Sql = Sql & " gcc.segment13"
        Sql = Sql & " when 'SEGMENT14' then"
        Sql = Sql & " gcc.segment14"
        Sql = Sql & " when 'SEGMENT15' then"
        Sql = Sql & " gcc.segment15"
        Sql = Sql & " when 'SEGMENT16' then"
        Sql = Sql & " gcc.segment16"
        Sql = Sql & " when 'SEGMENT17' then"
        Sql = Sql & " gcc.segment17"
        Sql = Sql & " when 'SEGMENT18' then"
        Sql = Sql & " gcc.segment18"
        Sql = Sql & " when 'SEGMENT19' then"
        Sql = Sql & " gcc.segment19"
        Sql = Sql & " when 'SEGMENT20' then"
        Sql = Sql & " gcc.segment20"
        Sql = Sql & " when 'SEGMENT21' then"
        Sql = Sql & " gcc.segment21"
        Sql = Sql & " when 'SEGMENT22' then"
        Sql = Sql & " gcc.segment22"
        Sql = Sql & " when 'SEGMENT23' then"
        Sql = Sql & " gcc.segment23"
        Sql = Sql & " when 'SEGMENT24' then"
        Sql = Sql & " gcc.segment24"
        Sql = Sql & " when 'SEGMENT25' then"
        Sql = Sql & " gcc.segment25"
        Sql = Sql & " when 'SEGMENT26' then"
        Sql = Sql & " gcc.segment26"
        Sql = Sql & " when 'SEGMENT27' then"
        Sql = Sql & " gcc.segment27"
        Sql = Sql & " when 'SEGMENT28' then"
        Sql = Sql & " gcc.segment28"
        Sql = Sql & " when 'SEGMENT29' then"
        Sql = Sql & " gcc.segment29"
        Sql = Sql & " when 'SEGMENT30' then"
        Sql = Sql & " gcc.segment30"
        Sql = Sql & " end) segment_code6"
        ' acc_seg and balance_seg are aggregates without GROUP BY, so each yields exactly one row,
        ' and MIN picks a single column if more than one is flagged. The three one-row subqueries
        ' are cross-joined with gl_code_combinations, which gives one view row per combination.
        Sql = Sql & " from (select min(fifsc.application_column_name) application_column_name,"
        Sql = Sql & " min(flex_value_set_id) flex_value_set_id"
        Sql = Sql & " from " & fn_TBName("fnd_id_flex_segments fifsc") & "," & fn_TBName("fnd_segment_attribute_values fsav")
        Sql = Sql & " Where fifsc.application_column_name = fsav.application_column_name"
        Sql = Sql & " and fifsc.application_id = fsav.application_id"
        Sql = Sql & " and fifsc.id_flex_code = fsav.id_flex_code"
        Sql = Sql & " and fifsc.id_flex_num = fsav.id_flex_num"
        Sql = Sql & " and fsav.segment_attribute_type = 'GL_ACCOUNT'"
        Sql = Sql & " and fsav.attribute_value = 'Y'"
        Sql = Sql & " and fifsc.enabled_flag = 'Y'"
        Sql = Sql & " and fifsc.application_id = 101"
        Sql = Sql & " and fifsc.id_flex_code = 'GL#'"
        Sql = Sql & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        Sql = Sql & " ) acc_seg,"

        Sql = Sql & "(select min(fifsc.application_column_name) application_column_name,"
        Sql = Sql & " min(flex_value_set_id) flex_value_set_id"
        Sql = Sql & " from " & fn_TBName("fnd_id_flex_segments fifsc") & ", " & fn_TBName("fnd_segment_attribute_values fsav")
        Sql = Sql & " Where fifsc.application_column_name = fsav.application_column_name"
        Sql = Sql & " and fifsc.application_id = fsav.application_id"
        Sql = Sql & " and fifsc.id_flex_code = fsav.id_flex_code"
        Sql = Sql & " and fifsc.id_flex_num = fsav.id_flex_num"
        Sql = Sql & " and fsav.segment_attribute_type = 'GL_BALANCING'"
        Sql = Sql & " and fsav.attribute_value = 'Y'"
        Sql = Sql & " and fifsc.enabled_flag = 'Y'"
        Sql = Sql & " and fifsc.application_id = 101"
        Sql = Sql & " and fifsc.id_flex_code = 'GL#'"
        Sql = Sql & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        Sql = Sql & " ) balance_seg,"
        ' p_code numbers the extra segments by segment number and pivots the first six into
        ' segment_code1 to segment_code6, the same way P does in OnTranAccount.
        Sql = Sql & " (select min(decode(seq_num, 1, segment_code, null)) segment_code1,"
        Sql = Sql & " min(decode(seq_num, 2, segment_code, null)) segment_code2,"
        Sql = Sql & " min(decode(seq_num, 3, segment_code, null)) segment_code3,"
        Sql = Sql & " min(decode(seq_num, 4, segment_code, null)) segment_code4,"
        Sql = Sql & " min(decode(seq_num, 5, segment_code, null)) segment_code5,"
        Sql = Sql & " min(decode(seq_num, 6, segment_code, null)) segment_code6"
        Sql = Sql & " from (select fifsc.application_column_name segment_code,"
        Sql = Sql & " row_number() over(order by fifsc.segment_num) as seq_num"
        Sql = Sql & " from " & fn_TBName("fnd_id_flex_segments fifsc")
        Sql = Sql & " where fifsc.application_column_name not in"
        Sql = Sql & " (select application_column_name"
        Sql = Sql & " from " & fn_TBName("fnd_segment_attribute_values fsav")
        Sql = Sql & " Where fifsc.application_id = fsav.application_id"
        Sql = Sql & " and fifsc.id_flex_code = fsav.id_flex_code"
        Sql = Sql & " and fifsc.id_flex_num = fsav.id_flex_num"
        Sql = Sql & " and fsav.segment_attribute_type in"
        Sql = Sql & " ('GL_BALANCING', 'GL_ACCOUNT')"
        Sql = Sql & " and fsav.attribute_value = 'Y')"
        Sql = Sql & " and fifsc.enabled_flag = 'Y'"
        Sql = Sql & " and fifsc.application_id = 101"
        Sql = Sql & " and fifsc.id_flex_code = 'GL#'"
        Sql = Sql & " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        Sql = Sql & " Union All"
        Sql = Sql & " select null application_column_name, null seq_num"
        Sql = Sql & " from dual"
        Sql = Sql & " )) p_code,"
        ' Only combinations of the book's chart enter the view; the later queries filter on
        ' chart_of_accounts_id again.
        Sql = Sql & fn_TBName("gl_code_combinations gcc")
        Sql = Sql & " where gcc.chart_of_accounts_id = " & m_tBook.CHART_OF_ACCOUNTS_ID
        ' The name is returned only when the statement succeeded. On failure fn_Execute has
        ' already shown the error.
        If fn_Execute(Sql) Then
            Result = pubV
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Runs one statement on a new P8Client built from m_DataBaseType and m_sConn, apart from the
    ''' shared client in mFormInfo. It returns True exactly when Exec returns "", and False when
    ''' Exec returns other text. An error raised by the call shows a message box and returns False,
    ''' which OnMyTranProc uses to test whether a column exists.
    ''' </summary>
    Private Function fn_Execute(ByVal sql As String) As Boolean
        On Error GoTo L0
        Dim oP8Client As New P8Client(m_DataBaseType)
        fn_Execute = False

        oP8Client.ConnectionString = m_sConn
        oP8Client.CommandText = sql
        Return oP8Client.Exec = ""
L0:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
End Class
