''' <summary>
''' Exports general ledger data from Oracle GL tables into the files of the inherited export
''' framework, running one export batch per checked balancing segment value. OnLoadTree builds a
''' three-level tree of database, set of books and balancing segment value. Selecting a leaf
''' (OnLoadTreeItem) or exporting it (iniTranPar) copies that leaf's book, segment row, database
''' name and connection string into shared fields. OnTranProc walks the checked leaves and hands
''' each one to the inherited OnTranBatch. OnMyTranProc reads those fields, creates a temporary view
''' over the code combinations, runs the period, segment, account, balance and voucher exports in
''' that order, and then drops the view. Every query is built as text, and fn_TBName prefixes each
''' table with the current database name, so mDBName, m_tBook, vAcct and m_sConn must be set before
''' any query runs.
''' </summary>
Public Class frmORAERPRZennoNor

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start. Its MyP8Client is the one shared query
    ''' client, and OnLoadDB, OnLoadCorp and OnLoadYear reassign its ConnectionString. OnLoadAcct,
    ''' OnLoadPeriod and the export queries never set it themselves, so they run against whichever
    ''' database was assigned last.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Connection string for the selected database, rebuilt from the login fields by OnLoadCorp,
    ''' OnLoadTreeItem and iniTranPar. OnLoadYear copies it into the shared client, and fn_Execute
    ''' opens its own client with it.
    ''' </summary>
    Dim m_sConn As String = ""
    ''' <summary>
    ''' Database name used both as the connection target and as the schema prefix in fn_TBName. It
    ''' is taken from the top tree node, and fn_TBName sets it to APPS when it is empty.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' Language code matched against the translated value descriptions. It is assigned only in
    ''' OnLoadAcct, so OnTranProject and OnTranAccount depend on the tree having been loaded first.
    ''' </summary>
    Dim m_SPRAS As String '会话语言
    ''' <summary>
    ''' Row of the balancing segment value under the chosen leaf, with the columns OnLoadAcct
    ''' selects. Column 3, the plain flex value, becomes the BALANCE_CODE filter in the balance and
    ''' voucher queries.
    ''' </summary>
    Dim vAcct As DataRow '科目
    ''' <summary>
    ''' Progress object created anew by OnTranProc. Each export method adds a step after writing its
    ''' file and returns False when xStoped returns True.
    ''' </summary>
    Dim pAvi As CommLib.clsProgress
    Dim m_dbArr As System.Collections.ArrayList() = Nothing
    ''' <summary>
    ''' Year and period range are copied from the inherited iCurYear, iBegPeriod and iEndPeriod at
    ''' the start of OnMyTranProc. OnLoadPeriod also sets CurYear, from mFormInfo.iBegYear, to list
    ''' that year's periods.
    ''' </summary>
    Dim CurYear As Integer
    Dim BegPeriod As Integer
    Dim EndPeriod As Integer
    ''' <summary>
    ''' Set from mFormInfo in OnLoadTree and used by fn_Execute to build its client, so fn_Execute
    ''' needs OnLoadTree to have run.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Copy of mArrExportInfo taken in OnMyTranProc. It is passed to the definition file and
    ''' checked for the financial export.
    ''' </summary>
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Extra column count passed to xExport_ToFile by the account, voucher and detailed balance
    ''' exports. It is set to 6 on each run.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim i As Integer
    ''' <summary>
    ''' Name of the view that fn_create_gl_code creates for the current run. Queries join it as GCC
    ''' without a schema prefix, and OnMyTranProc drops it after the exports.
    ''' </summary>
    Dim sBD_Accsubj As String
    ''' <summary>
    ''' Set of books for the node being loaded or exported. OnLoadTree fills it per book while
    ''' building the tree, and OnLoadTreeItem and iniTranPar refill it from the leaf's parent row.
    ''' </summary>
    Dim m_tBook As T_BOOK

    ''' <summary>
    ''' Holds the five columns of one OnLoadCorp row, in the order id, id and name joined by a bar,
    ''' description, currency, and chart of accounts id. NAME therefore keeps the id prefix, as in
    ''' 1001|Ledger A. ID and CHART_OF_ACCOUNTS_ID are concatenated straight into the SQL text of
    ''' later queries.
    ''' </summary>
    Structure T_BOOK
        Dim ID As Long '帐套id
        Dim NAME As String '帐套名称
        Dim DESCRIPTION As String '帐套描述
        Dim CURRENCY_CODE As String '帐套默认币种
        Dim CHART_OF_ACCOUNTS_ID As Long '科目表结构
    End Structure

    ''' <summary>
    ''' 获取程序启动必需的信息
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs once with Nothing before the settings are filled and again with
        ' mFormInfo afterwards. The second call passes the single Oracle database type, the
        ' database collection type and the financial export choice.
        MyBase.OnP8Start(Nothing)
        mFormInfo.IntArrDataBaseType = {CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    Public Overrides Function OnP8Search() As ArrayList
        Return New ArrayList
    End Function


    ''' <summary>
    ''' 得到ORACLE客户端的语言和客户端字符编码转换体系代码(供程序设置客户端语言字符集时的依据)
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim dtMain As DataTable = Nothing
        Dim dtChildOne As DataTable = Nothing
        Dim dtChildTwo As DataTable = Nothing
        Dim CurItem As TreeNode = Nothing
        Dim ChildItem As TreeNode = Nothing
        Dim ThirdItem As TreeNode = Nothing
        ' Any runtime error jumps to err, which ends the sub without a message and keeps whatever
        ' nodes were already added.
        On Error GoTo err

        ' Copied here because fn_Execute builds its own client from m_DataBaseType rather than
        ' from mFormInfo.
        m_DataBaseType = mFormInfo.eDataBaseType

        ' Clears the tree so that a reload never mixes nodes from a previous connection with the
        ' new ones.
        TVItems.Nodes.Clear()

        Dim servername As String = ""
        Dim Character As String = ""

        '读取配置表中的连接字符串
        Call CommLib.DBExpand.xReadSystemProFileWithComment(CommLib.ModPub.ConfigData, "数据链接", _
                                                             CommLib.DBExpand.xGetDatabaseTypeName(m_DataBaseType), servername, Character)


        ' With no configured server name, the NLS_LANG environment variable decides the link type.
        ' A character set of WE8DEC switches the Oracle link to ODP before the client is created
        ' below.
        If servername = "" Then

            ' For NLS_LANG set to AMERICAN_AMERICA.WE8DEC, Split gives two parts and tmpStr(1) is
            ' WE8DEC. The comparison is made in upper case, so we8dec matches too.
            Dim tmpStr As String() = Split(System.Environment.GetEnvironmentVariable("nls_lang"), ".")
            If tmpStr(1).ToUpper() = "WE8DEC" Then
                CommLib.DBExpand.xSetOracleLinkType(CommLib.DBExpand.eOracleLinkType.ODP)
            End If
        End If
        ' The client is created only after the link type is chosen, and every later query method
        ' reuses it through mFormInfo.MyP8Client.
        mFormInfo.MyP8Client = New CommLib.P8Client(mFormInfo.eDataBaseType)

        '获取主数据集
        Dim mArrList As ArrayList = OnLoadDB()
        ' OnLoadDB returns a list whose first element is used as a DataTable of database names in
        ' column 0. An empty list ends the load with an empty tree.
        If mArrList.Count > 0 Then
            dtMain = mArrList(0)
        Else
            Exit Sub
        End If

        If dtMain.Rows.Count = 0 Then Exit Sub

        ' Builds one top node per database. Its Text is the database name that OnLoadTreeItem,
        ' iniTranPar and GetTranTable read back through Parent.Parent.Text.
        For i As Integer = 0 To dtMain.Rows.Count - 1
            ThirdItem = New TreeNode
            ThirdItem.Text = dtMain.Rows(i).Item(0)
            ThirdItem.Tag = dtMain.Rows(i).Item(0)
            TVItems.Nodes.Add(ThirdItem)
            ' mDBName must be set before OnLoadCorp and OnLoadAcct, because both the connection
            ' string and the table prefix in fn_TBName come from it.
            mDBName = dtMain.Rows(i).Item(0)

            '获取二级工厂信息
            dtChildOne = OnLoadCorp()
            ' An empty book list here, or an empty segment list below, leaves the sub at once.
            ' Later databases are then not added and OnSelectFristAcct is not called.
            If IsNothing(dtChildOne) = True OrElse dtChildOne.Rows.Count = 0 Then Exit Sub

            '获程序支持的科目表结构
            dtChildTwo = OnLoadAcct()
            If IsNothing(dtChildTwo) = True OrElse dtChildTwo.Rows.Count = 0 Then Exit Sub
            ' This table name marks segment rows. OnLoadTreeItem acts on a node only when its
            ' DataRow tag comes from a table named AcctData.
            dtChildTwo.TableName = "AcctData"

            '将二级工厂,科目表结构的结构信息加到GL相关数据为一个节点上
            For j As Integer = 0 To dtChildOne.Rows.Count - 1
                ' Book node: the text is id|name from column 1, and the Tag is the whole book row.
                ' OnLoadTreeItem and iniTranPar later read that row as the leaf's parent.
                CurItem = ThirdItem.Nodes.Add(dtChildOne.Rows(j).Item(1))
                CurItem.Tag = dtChildOne.Rows(j)
                CurItem.Text = dtChildOne.Rows(j).Item(1)
                ' m_tBook is filled here so the chart of accounts id is at hand for the matching
                ' loop below. It is overwritten again when a leaf is selected or exported.
                m_tBook.ID = dtChildOne.Rows(j).Item(0)
                m_tBook.NAME = dtChildOne.Rows(j).Item(1)
                m_tBook.DESCRIPTION = CommLib.clsComm.xFormat(dtChildOne.Rows(j).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                m_tBook.CURRENCY_CODE = CommLib.clsComm.xFormat(dtChildOne.Rows(j).Item(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                m_tBook.CHART_OF_ACCOUNTS_ID = CommLib.clsComm.xFormat(dtChildOne.Rows(j).Item(4), CommLib.clsComm.iDataFormat.iString, Nothing, 0)

                For k As Integer = 0 To dtChildTwo.Rows.Count - 1
                    ' OnLoadAcct returns balancing values for every chart, so each book keeps only
                    ' the rows whose column 4 (id_flex_num) equals its chart id. The row value is
                    ' formatted as text and compared with the Long chart id. For a book with chart
                    ' id 50348, only rows with id_flex_num 50348 become its children.
                    If CommLib.clsComm.xFormat(dtChildTwo.Rows(k).Item(4), CommLib.clsComm.iDataFormat.iString, Nothing, 0) = m_tBook.CHART_OF_ACCOUNTS_ID Then
                        ChildItem = CurItem.Nodes.Add(CommLib.clsComm.xFormat(dtChildTwo.Rows(k).Item(1), CommLib.clsComm.iDataFormat.iString, Nothing, 0))
                        ' Leaf node: the text is value|description, and the Tag is the AcctData
                        ' row that later becomes vAcct.
                        ChildItem.Tag = dtChildTwo.Rows(k)
                    End If
                Next
            Next
            ThirdItem.Expand()
        Next

        ' Reached only when no early Exit Sub fired above, so the first account is selected only
        ' after a complete load.
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)

        Exit Sub
err:
    End Sub

    ''' <summary>
    ''' 获取二线树状的第三层信息
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err


        ' Only segment leaves are acted on. The database node's tag is a String, and book rows
        ' come from the table OnLoadCorp returns, which this code never names AcctData.
        If e.Tag.GetType() Is GetType(System.Data.DataRow) Then
            If CType(e.Tag, System.Data.DataRow).Table.TableName = "AcctData" Then

                vAcct = CType(e.Tag, DataRow)
                ' The leaf's parent is the book node, so its row gives the set of books id, name,
                ' description, currency and chart. The grandparent's text gives the database name.
                m_tBook.ID = CType(e.Parent.Tag, DataRow).Item(0)
                m_tBook.NAME = CType(e.Parent.Tag, DataRow).Item(1)
                m_tBook.DESCRIPTION = CommLib.clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                m_tBook.CURRENCY_CODE = CommLib.clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                m_tBook.CHART_OF_ACCOUNTS_ID = CommLib.clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(4), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
                mDBName = e.Parent.Parent.Text


                ' Builds the company label from the parts after the bar. A parent of 1001|Ledger A
                ' and a leaf of 01|Head Office give Ledger A-Head Office. A text without a bar is
                ' used as it is, trimmed.
                sCompanyName = If(InStr(e.Parent.Text, "|") > 0, Trim(Split(e.Parent.Text, "|")(1)), Trim(e.Parent.Text))
                sCompanyName = sCompanyName & If(InStr(e.Text, "|") > 0, "-" & Trim(Split(e.Text, "|")(1)), "-" & Trim(e.Text))


                ' bolConWithServer chooses between the server list entry and the IP, instance and
                ' port fields. Either way the target database is mDBName, and the result replaces
                ' m_sConn.
                If bolConWithServer = True Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If

                ' The order matters: OnLoadYear points the shared client at m_sConn and fills the
                ' year range, and OnLoadPeriod then reuses that client and reads the start year
                ' from mFormInfo.iBegYear.
                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)
            End If
        End If
        Exit Sub
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")


    End Sub

#Region "主界面取值"
    ''' <summary>
    ''' Lists the databases on the server that hold GL_SETS_OF_BOOKS. It connects with the database
    ''' name master and passes the table name to xSQL_FindDB.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        '得到主数据集
        On Error GoTo err
        Dim mArrList As New ArrayList

        Dim sConn As String
        '获取master库的连接
        If bolConWithServer = True Then
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        ' Sets the shared client's connection. OnLoadCorp later replaces it with a per-database
        ' connection.
        mFormInfo.MyP8Client.ConnectionString = sConn
        '获取所有实例中的数据库
        mArrList = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "GL_SETS_OF_BOOKS", 0)
        ' An empty list shows the not-found message, and OnLoadTree then stops with an empty tree.
        If mArrList.Count = 0 Then
            CommLib.ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If

        ' Returning here keeps the success path out of the err handler below.
        Return mArrList
err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        ' On an error the caller still receives a list, possibly empty, so the Count test in
        ' OnLoadTree covers both cases.
        Return mArrList
    End Function

    ''' <summary>
    ''' 得到数据库中的工厂信息取代ZZGLCorp
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function OnLoadCorp() As DataTable
        '获取数据集
        On Error GoTo err
        Dim dtCorp As DataTable = Nothing
        ' With no database name the function returns Nothing, which OnLoadTree treats as an empty
        ' book list.
        If mDBName = "" Then Exit Function


        '获取mDBName库的连接(帐套为DB的一方正帐套一想法)
        If bolConWithServer = True Then
            ' m_sConn is overwritten here for each database while the tree loads. After OnLoadTree
            ' it therefore points at the last database listed until a leaf is selected.
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If


        ' Columns by position: 0 is the set of books id, 1 is the id and name joined by a bar (the
        ' node text), 2 is the description, 3 is the currency, and 4 is the chart of accounts id.
        ' OnLoadTree, OnLoadTreeItem and iniTranPar read them by these indexes, so the order must
        ' not change. Rows are sorted by id.
        Dim strsql As String = " SELECT SET_OF_BOOKS_ID,"
        strsql &= "SET_OF_BOOKS_ID || '|' || NAME,"
        strsql &= "DESCRIPTION,"
        strsql &= "CURRENCY_CODE,"
        strsql &= "CHART_OF_ACCOUNTS_ID"
        strsql &= " from " & fn_TBName("GL_SETS_OF_BOOKS")
        strsql &= " order by 1"
        ' The shared client switches to this database here. OnLoadAcct, called right after in
        ' OnLoadTree, runs on this connection without setting it again.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = strsql
        dtCorp = mFormInfo.MyP8Client.GetDataTable()
        ' A missing or empty result returns Nothing rather than an empty table, and callers test
        ' for both.
        If IsNothing(dtCorp) = True OrElse dtCorp.Rows.Count = 0 Then Exit Function

        Return dtCorp
err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        Return dtCorp
    End Function

    ''' <summary>
    ''' 获取表名
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sStr As String
        ' Side effect: an empty mDBName is replaced by APPS and stays that way until it is
        ' reassigned.
        If mDBName = "" Then mDBName = "APPS"
        ' For example, mDBName APPS with "GL_BALANCES GB" gives APPS.GL_BALANCES GB. Callers put
        ' the alias inside sTableName, which works because the text is only concatenated.
        sStr = mDBName & "." & sTableName
        If sAliasName <> "" Then sStr &= " " & sAliasName
        Return sStr

    End Function

    ''' <summary>
    ''' 获取二线树状的第二层信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnLoadAcct() As DataTable
        '获取数据集
        On Error GoTo err
        Dim dtAcct As DataTable = Nothing
        '查询科目段的信息
        m_SPRAS = "ZHS"
        ' Columns by position: 0 is the segment number, 1 is the value and description joined by a
        ' bar (the leaf text), 2 is the value set id, 3 is the plain value (later vAcct(3), the
        ' balancing code), and 4 is id_flex_num, which OnLoadTree matches to each book's chart id.
        Dim strSql As String = " select fifs.segment_num,"
        strSql &= " ffv.flex_value || '|' || ffvt.DESCRIPTION,"
        strSql &= " fifs.flex_value_set_id,"
        strSql &= " ffv.flex_value,fsav.id_flex_num"
        strSql &= " from " & fn_TBName("fnd_flex_values ffv")
        strSql &= " , " & fn_TBName("fnd_flex_values_tl ffvt")
        strSql &= " , " & fn_TBName("fnd_id_flex_segments fifs")
        strSql &= " , " & fn_TBName("fnd_segment_attribute_values fsav")
        ' Keeps the enabled, non-summary values of the segment flagged GL_BALANCING in the GL#
        ' flexfield of application 101, across all charts. The chart filter happens in OnLoadTree.
        strSql &= " Where fifs.application_id = fsav.application_id"
        strSql &= " and fifs.id_flex_code = fsav.id_flex_code"
        strSql &= " and fifs.id_flex_num = fsav.id_flex_num"
        strSql &= " and fifs.application_column_name = fsav.application_column_name"
        strSql &= " and ffv.flex_value_id = ffvt.flex_value_id"
        strSql &= " and ffv.flex_value_set_id = fifs.flex_value_set_id"
        strSql &= " AND ffvt.language = '" & m_SPRAS & "'"
        strSql &= " and ffv.summary_flag = 'N'"
        strSql &= " and ffv.enabled_flag = 'Y'"
        strSql &= " and fsav.application_id = 101"
        strSql &= " and fsav.id_flex_code = 'GL#'"
        strSql &= " and fsav.segment_attribute_type = 'GL_BALANCING'"
        strSql &= " and fsav.attribute_value = 'Y'"
        strSql &= " order by 4"

        ' No connection is set here, so the query runs on whatever OnLoadCorp last assigned to the
        ' shared client.
        mFormInfo.MyP8Client.CommandText = strSql

        dtAcct = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dtAcct) = True OrElse dtAcct.Rows.Count = 0 Then Exit Function

        Return dtAcct
err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        Return dtAcct
    End Function


    ''' <summary>
    ''' 获取年的信息
    ''' </summary>
    ''' <param name="iStartYear"></param>
    ''' <param name="iEndYear"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is called with 0, 0 before the query, and with the real range only when the
        ' query returns a row.
        MyBase.OnLoadYear(0, 0)

        Dim strSql As String
        Dim dtMain As DataTable

        ' Finds the first and last year of this book's GL periods (application SQLGL) with closing
        ' status C, P or O. As an aggregate with no GROUP BY it returns one row, which holds nulls
        ' when nothing matches.
        strSql = "SELECT DISTINCT min(GPS.PERIOD_YEAR),max(GPS.PERIOD_YEAR)"
        strSql &= " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        strSql &= " ," & fn_TBName("FND_APPLICATION FA")
        strSql &= " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        strSql &= " and FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        strSql &= " and GPS.SET_OF_BOOKS_ID = " & m_tBook.ID
        strSql &= " and GPS.CLOSING_STATUS in ('C','P','O') "
        strSql &= " order by 1"

        mFormInfo.MyP8Client.CommandText = strSql
        ' From here on the shared client points at the selected book's database, and OnLoadPeriod
        ' relies on that.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        dtMain = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dtMain) = True OrElse dtMain.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            ' For example, years 2009 to 2011 on file give iStartYear 2009 and iEndYear 2011,
            ' which are passed to the base for the year choices.
            iStartYear = CommLib.clsComm.xFormat(dtMain.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            iEndYear = CommLib.clsComm.xFormat(dtMain.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            MyBase.OnLoadYear(iStartYear, iEndYear)
        End If
    End Function

    ''' <summary>
    ''' 获取期间的信息20100720
    ''' </summary>
    ''' <param name="arrPeriod"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        ' Resets the base period list before the query, in the same way as OnLoadYear.
        MyBase.OnLoadPeriod(Nothing)
        Dim strSql As String
        Dim dtMain As Object
        Dim arrpe As New ArrayList
        ' CurYear is taken from the start year in mFormInfo, not from the transfer year.
        ' OnMyTranProc sets it again from iCurYear before exporting.
        CurYear = mFormInfo.iBegYear
        ' Lists the period numbers of CurYear for this book with status C, P or O, sorted. Only
        ' column 0 (PERIOD_NUM) is used; PERIOD_NAME only takes part in the DISTINCT.
        strSql = "SELECT DISTINCT GPS.PERIOD_NUM, PERIOD_NAME"
        strSql &= " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        strSql &= " ," & fn_TBName("FND_APPLICATION FA")
        strSql &= " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        strSql &= " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        strSql &= " and GPS.SET_OF_BOOKS_ID = " & " " & m_tBook.ID
        strSql &= " and GPS.CLOSING_STATUS in ('C','P','O') "
        strSql &= " and GPS.PERIOD_YEAR = " & CurYear
        strSql &= " order by 1"
        mFormInfo.MyP8Client.CommandText = strSql
        dtMain = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(dtMain) = True OrElse dtMain.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            ' For example, rows with periods 1, 2 and 3 give an ArrayList of 1, 2, 3, which is
            ' handed to the base.
            For i As Integer = 0 To dtMain.Rows.Count - 1
                arrpe.Add(dtMain.Rows(i).Item(0))
            Next
            MyBase.OnLoadPeriod(arrpe)
        End If
    End Function

#End Region


#Region "传送表"
    ''' <summary>
    ''' Walks the tree depth first. For each checked leaf whose Tag is a DataRow, it adds the
    ''' grandparent's text, which is the database name, and it searches every other node
    ''' recursively. The name is added once per checked leaf, so two checked leaves in one database
    ''' add it twice.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        Dim vData As TreeNode
        For Each vData In e.Nodes
            If vData.Checked = True AndAlso vData.Nodes.Count = 0 AndAlso vData.Tag.GetType() Is GetType(System.Data.DataRow) Then
                TmpdbArr.Add(vData.Parent.Parent.Text)
            Else
                GetTranTable(vData, TmpdbArr)
            End If
        Next
    End Function

    ''' <summary>
    ''' The dbname argument is not read. The list passed to the base is rebuilt from the checked
    ''' tree nodes.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim arr As New ArrayList()
        GetTranTable(TVItems, arr)
        MyBase.OnTranTableProc(arr, v)
    End Sub

#End Region

#Region "传送数据"
    ''' <summary>
    ''' Walks the tree the same way as GetTranTable, but exports each checked leaf with a DataRow
    ''' tag at once through iniTranPar. Leaves are handled in tree order, so one export batch runs
    ''' per checked balancing value. The result is True only when a leaf at the current level was
    ''' exported; results from deeper calls are ignored.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean

        For Each vdata As TreeNode In e.Nodes
            If vdata.Checked = True AndAlso vdata.Nodes.Count = 0 AndAlso vdata.Tag.GetType() Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(vdata)
            Else
                GetNode(vdata)
            End If
            '将所有选择的工厂在传送语句拼出来
        Next

    End Function

    ''' <summary>
    ''' Restores the shared state for one leaf just as OnLoadTreeItem does: segment row, book,
    ''' database name, company label and connection string. It then calls the inherited OnTranBatch.
    ''' Unlike OnLoadTreeItem, it does not reload years or periods.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean

        vAcct = CType(e.Tag, DataRow)
        m_tBook.ID = CType(e.Parent.Tag, DataRow).Item(0)
        m_tBook.NAME = CType(e.Parent.Tag, DataRow).Item(1)
        m_tBook.DESCRIPTION = CommLib.clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(2), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        m_tBook.CURRENCY_CODE = CommLib.clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(3), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        m_tBook.CHART_OF_ACCOUNTS_ID = CommLib.clsComm.xFormat(CType(e.Parent.Tag, DataRow).Item(4), CommLib.clsComm.iDataFormat.iString, Nothing, 0)
        mDBName = e.Parent.Parent.Text
        sCompanyName = If(InStr(e.Parent.Text, "|") > 0, Trim(Split(e.Parent.Text, "|")(1)), Trim(e.Parent.Text))
        sCompanyName = sCompanyName & If(InStr(e.Text, "|") > 0, "-" & Trim(Split(e.Text, "|")(1)), "-" & Trim(e.Text))


        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' Called only after every field above has been set for this leaf.
        OnTranBatch()

    End Function
    ''' <summary>
    ''' 开始导出数据
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnTranProc() As Boolean
        '导出数据
        If OnCheckInput() = False Then
            Exit Function
        End If

        ' A new single-bar progress object is created for each transfer and shared through
        ' mFormInfo.TranPgr. Its step count comes from clsProStep.OnGetSetp before any leaf is
        ' exported.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim pt As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pt.OnGetSetp, 0)

        ' Exports every checked leaf first, then runs OnTranBatchOK once for the whole transfer.
        GetNode(TVItems)
        OnTranBatchOK()

    End Function
#End Region

    ''' <summary>
    ''' Tells whether the user chose a given export file type by looking up the enum's numeric
    ''' value, converted with Val, in mclsExportFileType.mArrExportFileType.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' 具体实现数据导出的接口
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function OnMyTranProc() As Boolean
        '导出数据

        On Error GoTo err

        ' bSuccess becomes True only after every chosen export step has succeeded. The L1 block
        ' reads it after dropping the view.
        Dim bSuccess As Boolean = False
        Dim sResult As String = ""
        Dim dtMain As DataTable = Nothing
        Dim Ar As New System.Collections.ArrayList
        m_dbArr = Nothing

        ' The year and period range come from the inherited transfer fields and replace the
        ' CurYear that OnLoadPeriod set from the start year.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        ' Output goes to the temporary export path, and the err handler writes its log there too.
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 6
        bSuccess = False


        '创建主文件
        pAvi.xSetTipText("正在创建主文件...")


        ' The definition file is written first, with a period count of EndPeriod - BegPeriod + 1,
        ' so periods 3 to 5 give 3. A False result returns False before any view is created.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Every data export belongs to the financial export; without it, only the definition file
        ' is written before OnExportOK. The view is created first because the balance and voucher
        ' queries join it as GCC.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            '创建所需的结果集
            sBD_Accsubj = fn_create_gl_code()


            ' Each export runs only when its file type was chosen, in a fixed order: periods,
            ' segment types, segment values, accounts, balances, vouchers.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then GoTo L1
            End If
            '成本中心

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then GoTo L1
            End If

            '成本中心具体信息
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then GoTo L1
            End If

            '科目

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) = True Then
                ' OnTranAccount writes the iExportAccount2 file type, while the check here tests
                ' iExportAccount.
                If Not OnTranAccount() Then GoTo L1
            End If

            '科目余额
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then GoTo L1
            End If

            '凭证
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then GoTo L1
            End If
            bSuccess = True
L1:
            ' A step that returned False skipped the later ones; the view is still dropped.
            fn_Execute("drop view " & sBD_Accsubj)
            ' After the drop, a failed step returns False without calling OnExportOK.
            If Not bSuccess Then Exit Function
        End If


        ' Reached after every chosen step succeeds, or directly when the financial export was not
        ' chosen.
        mExportClass.OnExportOK()
        Return True
err:
        ' Errors are written to the log in the export folder instead of being shown, and the
        ' function returns False.
        CommLib.clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Return False
    End Function

    '导出期间  
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        Dim bolReturn As Boolean = False

        ' OnMyTranProc also gives iMaxProjectCount this value. The account, balance and
        ' voucher exports pass it as their segment column count, matching the six segment columns
        ' they select.
        iMaxProjectCount = 6

        ' Exports each period number of CurYear for this book with its start and end date, for
        ' status C, P or O, sorted by number. The extra count argument is 1.
        sSql = "SELECT DISTINCT GPS.PERIOD_NUM, START_DATE,END_DATE"

        sSql &= " from " & fn_TBName("GL_PERIOD_STATUSES GPS")
        sSql &= " ," & fn_TBName("FND_APPLICATION FA")
        sSql &= " Where FA.APPLICATION_ID = GPS.APPLICATION_ID"
        sSql &= " AND FA.APPLICATION_SHORT_NAME = 'SQLGL'"
        sSql &= " and GPS.SET_OF_BOOKS_ID = " & " " & m_tBook.ID
        sSql &= " and GPS.CLOSING_STATUS in ('C','P','O') "
        sSql &= " and GPS.PERIOD_YEAR = " & CurYear
        sSql &= " order by 1"


        With mExportClass
            If .xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, _
                               mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function
            ' A stopped progress returns False, which makes OnMyTranProc skip the remaining steps
            ' and go on to drop the view.
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()
            bolReturn = True
        End With
        Return bolReturn
    End Function

    '导出成本中心Project_Type
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        Dim bolReturn As Boolean = False
        ' Lists the chart's enabled segments that are neither the balancing nor the account
        ' segment, with their value set names. For example, a chart with balancing segment 1,
        ' account segment 3 and other segments 2 and 4 yields rows for 2 and 4.
        sSql = " SELECT FIFS.SEGMENT_NUM, FFVS.FLEX_VALUE_SET_NAME"
        sSql &= " FROM " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")
        sSql &= " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        sSql &= " Where FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        sSql &= " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sSql &= " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql &= " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql &= " AND FIFS.ENABLED_FLAG = 'Y'"
        sSql &= " AND FIFS.APPLICATION_ID = 101"
        sSql &= " AND FIFS.ID_FLEX_CODE = 'GL#'"
        ' The chart id is concatenated as a number, so m_tBook must have been filled from a leaf
        ' first.
        sSql &= " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " ORDER BY 1"


        With mExportClass
            If .xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
                               mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()
            bolReturn = True
        End With
        Return bolReturn
    End Function

    '导出成本中心具体信息 Project

    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        Dim bolReturn As Boolean = False
        ' Exports the enabled, non-summary values of those same other segments: segment number,
        ' value, description, an empty text, the constant 1, and a detail flag. The WHERE keeps
        ' only SUMMARY_FLAG N, so the flag is always 1. Rows are sorted by segment, then by value.
        sSql = " SELECT FIFS.SEGMENT_NUM,"
        sSql &= " FFV.FLEX_VALUE,"
        sSql &= "FFVT.DESCRIPTION,"
        sSql &= "'',"
        sSql &= "1,"
        sSql &= " (CASE"
        sSql &= " WHEN FFV.SUMMARY_FLAG = 'N' THEN 1"
        sSql &= " Else 0 END) DETAIL_FLAG "
        sSql &= " FROM " & fn_TBName("FND_FLEX_VALUE_SETS  FFVS")
        sSql &= " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")
        sSql &= " , " & fn_TBName("FND_FLEX_VALUES  FFV")
        sSql &= " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        sSql &= " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sSql &= " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        sSql &= " AND FIFS.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sSql &= " Where FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql &= " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql &= " AND FFV.ENABLED_FLAG = 'Y'"
        sSql &= " AND FFV.SUMMARY_FLAG = 'N'"
        ' Descriptions are taken in the language set by OnLoadAcct.
        sSql &= " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        sSql &= " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sSql &= " AND FIFS.ID_FLEX_NUM =" & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " ORDER BY 1, 2"

        With mExportClass
            If .xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
                               mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()
            bolReturn = True
        End With
        Return bolReturn
    End Function

    '2.1.5.	导出科目表Account(共用)
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""
        Dim bolReturn As Boolean = False

        ' Exports the values of the account (GL_ACCOUNT) segment, summary values included. Each
        ' row holds the value, description, type, direction, segment layout, parent and level.
        sSql = "SELECT FFV.FLEX_VALUE,"
        sSql &= " FFVT.DESCRIPTION,"
        ' The account type is the third character of COMPILED_VALUE_ATTRIBUTES after line feeds
        ' (deleted by the two-argument REPLACE) and spaces are removed. For example, Y, line feed,
        ' Y, line feed, E becomes YYE, whose third letter E maps to 4. The letters A, L, O, E and
        ' R map to 1 to 5, and anything else maps to 6.
        sSql &= " (CASE SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        sSql &= " CHR(32),"
        sSql &= " ''),"
        sSql &= " 3,"
        sSql &= " 1)"
        sSql &= " WHEN 'A' THEN"
        sSql &= " 1"
        sSql &= " WHEN 'L' THEN"
        sSql &= " 2"
        sSql &= " WHEN 'O' THEN"
        sSql &= " 3"
        sSql &= " WHEN 'E' THEN"
        sSql &= " 4"
        sSql &= " WHEN 'R' THEN"
        sSql &= " 5"
        sSql &= " Else"
        sSql &= " 6"
        sSql &= " END) ACCOUNT_TYPE, "
        sSql &= " (CASE"
        ' DRCR is 1 when that letter is A, D or E and -1 otherwise, so an E account gets 1 and an
        ' L account gets -1.
        sSql &= " WHEN SUBSTR(REPLACE(REPLACE(COMPILED_VALUE_ATTRIBUTES, CHR(10)),"
        sSql &= " CHR(32),"
        sSql &= " ''),"
        sSql &= " 3,"
        sSql &= " 1) IN ('A', 'D', 'E') THEN"
        sSql &= " 1"
        sSql &= " Else"
        sSql &= " -1"
        sSql &= " END) DRCR, "
        ' CNT counts the enabled segments of the same structure that are neither balancing nor
        ' account segments.
        sSql &= " (SELECT COUNT(FIFSC.SEGMENT_NUM)"
        sSql &= " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        sSql &= " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sSql &= " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql &= " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sSql &= " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql &= " AND FIFSC.ENABLED_FLAG = 'Y'"
        sSql &= " AND FIFSC.APPLICATION_ID = FIFS.APPLICATION_ID"
        sSql &= " AND FIFSC.ID_FLEX_CODE = FIFS.ID_FLEX_CODE"
        sSql &= " AND FIFSC.ID_FLEX_NUM = FIFS.ID_FLEX_NUM) CNT,"
        ' SEGMENT_NUM1 to 6 come from the one-row subquery P below and repeat on every row.
        sSql &= " P.SEGMENT_NUM1,"
        sSql &= " P.SEGMENT_NUM2,"
        sSql &= " P.SEGMENT_NUM3,"
        sSql &= " P.SEGMENT_NUM4,"
        sSql &= " P.SEGMENT_NUM5,"
        sSql &= " P.SEGMENT_NUM6,"
        ' The parent is the largest value in the same set that is a proper prefix of this one.
        ' Every candidate is a prefix of the same string, so the largest is the longest. For
        ' 100201, with 10 and 1002 present, the parent is 1002; with no prefix present it is null.
        sSql &= " (SELECT MAX(FFVP.FLEX_VALUE)"
        sSql &= " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        sSql &= " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%'"
        sSql &= " AND FFVP.FLEX_VALUE <> FFV.FLEX_VALUE) PARENT_FLEX_VALUE,"
        ' The level counts the prefixes including the value itself. For 100201, with 10 and 1002
        ' present, it is 3; a value with no prefix gets 1.
        sSql &= " (SELECT COUNT(*)"
        sSql &= " FROM " & fn_TBName("FND_FLEX_VALUES FFVP")
        sSql &= " Where FFVP.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= " AND FFV.FLEX_VALUE LIKE FFVP.FLEX_VALUE || '%') LEV,"
        sSql &= " (CASE"
        sSql &= " WHEN FFV.SUMMARY_FLAG = 'N' THEN"
        sSql &= " 1"
        sSql &= " Else"
        sSql &= " 0"
        sSql &= " END) DETAIL_FLAG "
        ' P numbers the other segments by segment number and spreads the first six into columns.
        ' Segments 2 and 4 give SEGMENT_NUM1 = 2 and SEGMENT_NUM2 = 4, with nulls after them; a
        ' seventh segment is dropped. The DUAL row has a null SEQ_NUM, so it matches no DECODE
        ' branch and leaves every MIN unchanged.
        sSql &= " FROM (SELECT MIN(DECODE(SEQ_NUM, 1, SEGMENT_NUM, NULL)) SEGMENT_NUM1,"
        sSql &= " MIN(DECODE(SEQ_NUM, 2, SEGMENT_NUM, NULL)) SEGMENT_NUM2,"
        sSql &= " MIN(DECODE(SEQ_NUM, 3, SEGMENT_NUM, NULL)) SEGMENT_NUM3,"
        sSql &= " MIN(DECODE(SEQ_NUM, 4, SEGMENT_NUM, NULL)) SEGMENT_NUM4,"
        sSql &= " MIN(DECODE(SEQ_NUM, 5, SEGMENT_NUM, NULL)) SEGMENT_NUM5,"
        sSql &= " MIN(DECODE(SEQ_NUM, 6, SEGMENT_NUM, NULL)) SEGMENT_NUM6"
        sSql &= " FROM (SELECT FIFSC.SEGMENT_NUM,"
        sSql &= " ROW_NUMBER() OVER(ORDER BY FIFSC.SEGMENT_NUM) AS SEQ_NUM"
        sSql &= " FROM " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFSC")
        sSql &= " WHERE FIFSC.APPLICATION_COLUMN_NAME NOT IN"
        sSql &= " (SELECT APPLICATION_COLUMN_NAME"
        sSql &= " FROM " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sSql &= " Where FIFSC.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= " AND FIFSC.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= " AND FIFSC.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql &= " AND FSAV.SEGMENT_ATTRIBUTE_TYPE IN"
        sSql &= " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= " AND FSAV.ATTRIBUTE_VALUE = 'Y')"
        sSql &= " AND FIFSC.ENABLED_FLAG = 'Y'"
        sSql &= " AND FIFSC.APPLICATION_ID = 101"
        sSql &= " AND FIFSC.ID_FLEX_CODE = 'GL#'"
        sSql &= " AND FIFSC.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " Union All"
        sSql &= " SELECT NULL SEGMENT_NUM, NULL SEQ_NUM"
        sSql &= " FROM DUAL"
        sSql &= " )) P "
        sSql &= " , " & fn_TBName("FND_FLEX_VALUE_SETS FFVS")
        sSql &= " , " & fn_TBName("FND_FLEX_VALUES_TL FFVT")
        sSql &= " , " & fn_TBName("FND_FLEX_VALUES FFV")
        sSql &= " , " & fn_TBName("FND_ID_FLEX_SEGMENTS FIFS")
        sSql &= " , " & fn_TBName("FND_SEGMENT_ATTRIBUTE_VALUES FSAV")
        sSql &= " Where FIFS.FLEX_VALUE_SET_ID = FFV.FLEX_VALUE_SET_ID"
        sSql &= " AND FFV.FLEX_VALUE_ID = FFVT.FLEX_VALUE_ID"
        sSql &= " AND FIFS.FLEX_VALUE_SET_ID = FFVS.FLEX_VALUE_SET_ID"
        ' The join to FSAV on GL_ACCOUNT limits FFV to the value set of this chart's account
        ' segment.
        sSql &= " AND FIFS.APPLICATION_COLUMN_NAME = FSAV.APPLICATION_COLUMN_NAME"
        sSql &= " AND FIFS.APPLICATION_ID = FSAV.APPLICATION_ID"
        sSql &= " AND FIFS.ID_FLEX_CODE = FSAV.ID_FLEX_CODE"
        sSql &= " AND FIFS.ID_FLEX_NUM = FSAV.ID_FLEX_NUM"
        sSql &= " AND FSAV.SEGMENT_ATTRIBUTE_TYPE = 'GL_ACCOUNT'"
        sSql &= " AND FSAV.ATTRIBUTE_VALUE = 'Y'"
        sSql &= " AND FFV.ENABLED_FLAG = 'Y'"
        sSql &= " AND FFVT.LANGUAGE = '" & m_SPRAS & "'"
        sSql &= " AND FIFS.ID_FLEX_CODE = 'GL#'"
        sSql &= " AND FIFS.ID_FLEX_NUM = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " ORDER BY 1 "


        With mExportClass
            ' iMaxProjectCount is passed as the extra count so the writer knows about the six
            ' segment columns.
            If .xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount2, _
                               mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()
            bolReturn = True
        End With
        Return bolReturn
    End Function

    Private Function OnTranGLBal() As Boolean

        Dim sSql As String = ""
        Dim bolReturn As Boolean = False


        ' Chooses between two layouts. The ZZGLBal layout gives one row per account and period for
        ' the whole year, with the begin balance and period debits and credits. The other layout
        ' gives the begin balance of BegPeriod only, down to the segment combinations.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            sSql = " SELECT FFV.FLEX_VALUE"
            sSql &= " ,GB.PERIOD_NUM"
            ' The begin balance is debit minus credit, times the view's DRCR. An asset with DR 500
            ' and CR 200 gives 300, and a liability with the same figures gives -300.
            sSql &= " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            sSql &= " ,0  QTY_BALANCE"
            ' Period net debits and credits are summed without the sign.
            sSql &= " ,sum(GB.period_net_dr)"
            sSql &= " ,sum(GB.period_net_cr)"
            sSql &= " ,0"
            sSql &= " ,0"
            sSql &= " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            sSql &= " , " & fn_TBName("GL_BALANCES GB")
            ' GCC is the view from fn_create_gl_code. Its account_code and balance_code hold each
            ' combination's account and balancing segment values.
            sSql &= " , " & sBD_Accsubj & " GCC"
            sSql &= " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sSql &= " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
            sSql &= " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            ' Rolls each combination up into every proper prefix value of its account in the same
            ' value set, so 100201 also adds to 1002 and 10 when those values exist.
            sSql &= " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            sSql &= " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            sSql &= " AND GCC.SUMMARY_FLAG = 'N'"
            ' Keeps only the combinations whose balancing segment equals the chosen leaf's value.
            ' The book, currency and actual flag A filters keep other books and currencies out.
            sSql &= " AND GCC.BALANCE_CODE = '" & vAcct(3) & "'"
            sSql &= " AND GB.ACTUAL_FLAG = 'A'"
            sSql &= " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            sSql &= " AND GB.CURRENCY_CODE = '" & m_tBook.CURRENCY_CODE & "'"
            sSql &= " AND GB.PERIOD_YEAR = " & CurYear
            sSql &= " GROUP BY FFV.FLEX_VALUE,GB.PERIOD_NUM,GCC.DRCR"
            sSql &= " Union All"
            '父科目
            sSql &= " SELECT GCC.ACCOUNT_CODE"
            ' This branch groups by each combination's own account code, so a leaf account appears
            ' alongside the prefix totals of the first branch, each row with its period number.
            sSql &= " ,GB.PERIOD_NUM"
            sSql &= " ,GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE"
            sSql &= " ,0  QTY_BALANCE"
            sSql &= " ,sum(GB.period_net_dr)"
            sSql &= " ,sum(GB.period_net_cr)"
            sSql &= " ,0"
            sSql &= " ,0"
            sSql &= " FROM " & fn_TBName("GL_BALANCES GB")
            sSql &= " , " & sBD_Accsubj & " GCC"
            sSql &= " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sSql &= " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sSql &= " AND GCC.SUMMARY_FLAG = 'N'"
            sSql &= " AND GCC.BALANCE_CODE = '" & vAcct(3) & "'"
            sSql &= " AND GB.ACTUAL_FLAG = 'A'"
            sSql &= " AND GB.SET_OF_BOOKS_ID = " & m_tBook.ID
            sSql &= " AND GB.CURRENCY_CODE = '" & m_tBook.CURRENCY_CODE & "'"
            sSql &= " AND GB.PERIOD_YEAR = " & CurYear
            sSql &= " GROUP BY GCC.ACCOUNT_CODE ,GB.PERIOD_NUM,GCC.DRCR"
            sSql &= " Order BY 1,2"


            With mExportClass
                ' This layout passes 1 as the count because it has no segment columns.
                If .xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                   mFormInfo.MyP8Client, sSql, pAvi, False, 1, "") = False Then Exit Function
                If pAvi.xStoped() = True Then Exit Function
                pAvi.xAddStep()
            End With
        Else
            ' Uses the same roll-up as above but only for the period BegPeriod. Six null segment
            ' columns give all three branches the same shape.
            sSql = " SELECT FFV.FLEX_VALUE,"
            sSql &= " NULL SEGMENT_CODE1,"
            sSql &= " NULL SEGMENT_CODE2,"
            sSql &= " NULL SEGMENT_CODE3,"
            sSql &= " NULL SEGMENT_CODE4,"
            sSql &= " NULL SEGMENT_CODE5,"
            sSql &= " NULL SEGMENT_CODE6,"
            sSql &= " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            sSql &= " 0  QTY_BALANCE"
            sSql &= " FROM " & fn_TBName("FND_FLEX_VALUES FFV")
            sSql &= " , " & fn_TBName("GL_BALANCES GB")
            sSql &= " , " & sBD_Accsubj & " GCC"
            sSql &= " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sSql &= " AND FFV.FLEX_VALUE_SET_ID = GCC.FLEX_VALUE_SET_ID"
            sSql &= " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sSql &= " AND GCC.ACCOUNT_CODE LIKE FFV.FLEX_VALUE || '%'"
            sSql &= " AND GCC.ACCOUNT_CODE <> FFV.FLEX_VALUE"
            sSql &= " AND GCC.SUMMARY_FLAG = 'N'"
            sSql &= " AND GCC.BALANCE_CODE = '" & vAcct(3) & "'"
            sSql &= " AND GB.ACTUAL_FLAG = 'A'"
            sSql &= " AND GB.SET_OF_BOOKS_ID =" & m_tBook.ID
            sSql &= " AND GB.CURRENCY_CODE = '" & m_tBook.CURRENCY_CODE & "'"
            sSql &= " AND GB.PERIOD_NUM = " & BegPeriod
            sSql &= " AND GB.PERIOD_YEAR = " & CurYear
            sSql &= " GROUP BY FFV.FLEX_VALUE,GCC.DRCR"
            sSql &= " Union All"
            '父科目
            sSql &= " SELECT GCC.ACCOUNT_CODE,"
            sSql &= " NULL SEGMENT_CODE1,"
            sSql &= " NULL SEGMENT_CODE2,"
            sSql &= " NULL SEGMENT_CODE3,"
            sSql &= " NULL SEGMENT_CODE4,"
            sSql &= " NULL SEGMENT_CODE5,"
            sSql &= " NULL SEGMENT_CODE6,"
            sSql &= " GCC.DRCR * SUM(NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            sSql &= " 0 QTY_BALANCE"
            sSql &= " FROM " & fn_TBName("GL_BALANCES GB")
            sSql &= " , " & sBD_Accsubj & " GCC"
            sSql &= " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sSql &= " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sSql &= " AND GCC.SUMMARY_FLAG = 'N'"
            sSql &= " AND GCC.BALANCE_CODE = '" & vAcct(3) & "'"
            sSql &= " AND GB.ACTUAL_FLAG = 'A'"
            sSql &= " AND GB.SET_OF_BOOKS_ID = " & m_tBook.ID
            sSql &= " AND GB.CURRENCY_CODE = '" & m_tBook.CURRENCY_CODE & "'"
            sSql &= " AND GB.PERIOD_NUM = " & BegPeriod
            sSql &= " AND GB.PERIOD_YEAR = " & CurYear
            sSql &= " GROUP BY GCC.ACCOUNT_CODE ,GCC.DRCR"
            sSql &= " Union All"
            '核算项目
            sSql &= " SELECT GCC.ACCOUNT_CODE,"
            sSql &= " GCC.SEGMENT_CODE1,"
            sSql &= " GCC.SEGMENT_CODE2,"
            sSql &= " GCC.SEGMENT_CODE3,"
            sSql &= " GCC.SEGMENT_CODE4,"
            sSql &= " GCC.SEGMENT_CODE5,"
            sSql &= " GCC.SEGMENT_CODE6,"
            ' There is no SUM here: each GL_BALANCES row is signed and exported as it is.
            sSql &= " GCC.DRCR * (NVL(GB.BEGIN_BALANCE_DR, 0) - NVL(GB.BEGIN_BALANCE_CR, 0)) BALANCE,"
            sSql &= " 0 QTY_BALANCE"
            sSql &= " FROM " & fn_TBName("GL_BALANCES GB")
            sSql &= " , " & sBD_Accsubj & " GCC"
            sSql &= " Where GCC.CODE_COMBINATION_ID = GB.CODE_COMBINATION_ID"
            sSql &= " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
            sSql &= " AND GCC.SUMMARY_FLAG = 'N'"
            sSql &= " AND GCC.BALANCE_CODE = '" & vAcct(3) & "'"
            sSql &= " AND GB.ACTUAL_FLAG = 'A'"
            sSql &= " AND GB.SET_OF_BOOKS_ID = " & m_tBook.ID
            sSql &= " AND GB.CURRENCY_CODE = '" & m_tBook.CURRENCY_CODE & "'"
            sSql &= " AND GB.PERIOD_NUM = " & BegPeriod
            sSql &= " AND GB.PERIOD_YEAR = " & CurYear
            ' Oracle sorts nulls last in ascending order by default, so each account's total row
            ' with null segments follows its detail rows.
            sSql &= " ORDER BY 1, 2, 3, 4, 5, 6, 7"


            With mExportClass
                If .xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                                   mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
                If pAvi.xStoped() = True Then Exit Function
                pAvi.xAddStep()
            End With
        End If

        ' Reached only when the file was written and the progress was not stopped; the Exit
        ' Function paths above return False.
        bolReturn = True

        Return bolReturn
    End Function

    Private Function OnTranGLVoucher() As Boolean

        Dim sSql As String = ""
        Dim bolReturn As Boolean = False


        ' Exports posted actual journal lines of this book and balancing value for periods
        ' BegPeriod to EndPeriod of CurYear. Each row holds the header id, date, period, category,
        ' number, a zero, the account, six segment values, the description, the accounted debit
        ' and credit, two zeros, and the creator's user name.
        sSql = " SELECT GH.JE_HEADER_ID,"
        sSql &= " GH.DEFAULT_EFFECTIVE_DATE,"
        sSql &= " GPS.PERIOD_NUM,"
        sSql &= " GH.JE_CATEGORY,"
        '因为库要求查询的单号不一样
        If fn_Execute("Select SUBLEDGER_DOC_SEQUENCE_VALUE from " & fn_TBName("GL_JE_LINES")) = True Then
            ' The number is DOC_SEQUENCE_VALUE or, when that is null, the part of the header name
            ' after '[' with a length of the ']' position minus 2. For example, [123] Payroll has
            ' '[' at 1 and ']' at 5, giving SUBSTR(name, 2, 3) = 123.
            sSql &= " decode(GH.DOC_SEQUENCE_VALUE,null,substr(GH.name,instr(GH.name,'[')+1,instr(GH.name,']')-2),'',substr(GH.name,instr(GH.name,'[')+1,instr(GH.name,']')-2),GH.DOC_SEQUENCE_VALUE)||'|'|| GL.SUBLEDGER_DOC_SEQUENCE_VALUE,"
        Else
            sSql &= " decode(GH.DOC_SEQUENCE_VALUE,null,substr(GH.name,instr(GH.name,'[')+1,instr(GH.name,']')-2),'',substr(GH.name,instr(GH.name,'[')+1,instr(GH.name,']')-2),GH.DOC_SEQUENCE_VALUE),"
        End If
        sSql &= " 0,"
        sSql &= " GCC.ACCOUNT_CODE,"
        sSql &= " GCC.SEGMENT_CODE1,"
        sSql &= " GCC.SEGMENT_CODE2,"
        sSql &= " GCC.SEGMENT_CODE3,"
        sSql &= " GCC.SEGMENT_CODE4,"
        sSql &= " GCC.SEGMENT_CODE5,"
        sSql &= " GCC.SEGMENT_CODE6,"
        sSql &= " GL.DESCRIPTION,"
        sSql &= " NVL(GL.ACCOUNTED_DR, 0),"
        sSql &= " NVL(GL.ACCOUNTED_CR, 0),"
        sSql &= " 0,"
        sSql &= " 0,"
        sSql &= " FU.USER_NAME"
        sSql &= " FROM " & fn_TBName("FND_USER FU")
        sSql &= " , " & fn_TBName("GL_PERIOD_STATUSES  GPS")
        sSql &= " , " & sBD_Accsubj & " GCC"
        sSql &= " , " & fn_TBName("GL_JE_LINES GL")
        sSql &= " , " & fn_TBName("GL_JE_HEADERS GH")
        sSql &= " , " & fn_TBName("GL_JE_BATCHES GB")
        sSql &= " Where GB.JE_BATCH_ID = GH.JE_BATCH_ID"
        sSql &= " AND GH.JE_HEADER_ID = GL.JE_HEADER_ID"
        sSql &= " AND GCC.CODE_COMBINATION_ID = GL.CODE_COMBINATION_ID"
        sSql &= " AND FU.USER_ID = GH.CREATED_BY"
        sSql &= " AND GH.PERIOD_NAME = GPS.PERIOD_NAME"
        sSql &= " AND GH.SET_OF_BOOKS_ID = GPS.SET_OF_BOOKS_ID"
        sSql &= " AND GCC.CHART_OF_ACCOUNTS_ID = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " AND GCC.BALANCE_CODE = '" & vAcct(3) & "'"
        sSql &= " AND GPS.APPLICATION_ID = 101"
        sSql &= " AND GPS.PERIOD_YEAR = " & CurYear
        sSql &= " AND GPS.PERIOD_NUM between " & BegPeriod & " And " & EndPeriod
        ' Status P and actual flag A keep only posted actual journals.
        sSql &= " AND GH.STATUS = 'P'"
        sSql &= " AND GH.ACTUAL_FLAG = 'A'"
        sSql &= " AND GH.SET_OF_BOOKS_ID = " & m_tBook.ID
        ' Rows are sorted by period, category, voucher number, then date.
        sSql &= " ORDER BY 3,4,5,2"


        With mExportClass
            If .xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
                               mFormInfo.MyP8Client, sSql, pAvi, False, iMaxProjectCount, "") = False Then Exit Function
            If pAvi.xStoped() = True Then Exit Function
            pAvi.xAddStep()
            bolReturn = True
        End With
        Return bolReturn
    End Function

    ''' <summary>
    ''' 在ZZGLBAL6存中间结果集
    ''' </summary>
    ''' <remarks></remarks>
    Private Function fn_create_gl_code() As String
        '创建中间结果集
        fn_create_gl_code = ""
        Dim sSql As String
        ' The view name is SS_mm_gl_code plus Now formatted with this pattern. Create or replace
        ' overwrites an existing view of the same name instead of failing. The name has no schema
        ' prefix, so the view is created in the schema of the m_sConn user, and the queries refer
        ' to it the same way.
        Dim sV_name As String = "SS_mm_gl_code" & Format(Now, "yyyymmddhhmmss")
        sSql = " create or replace view " & sV_name & " as"
        ' Each code combination of the chart becomes one view row with its id, summary flag, chart
        ' id and account type, plus drcr, which is 1 for types A, D and E and -1 otherwise.
        sSql &= " select gcc.code_combination_id,gcc.SUMMARY_FLAG ,gcc.chart_of_accounts_id,"
        sSql &= " gcc.account_type,"
        sSql &= " (CASE"
        sSql &= " WHEN gcc.account_type IN ('A', 'D', 'E') THEN"
        sSql &= " 1"
        sSql &= " Else"
        sSql &= " -1"
        sSql &= " END) drcr,"
        ' balance_code takes the gcc.segmentN column named by balance_seg, and a name outside
        ' SEGMENT1 to SEGMENT30 gives null. For example, a balancing segment stored in SEGMENT1
        ' makes balance_code equal to gcc.segment1.
        sSql &= " (case balance_seg.application_column_name"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) balance_code,"
        ' flex_value_set_id is the account segment's value set, which the balance query joins to
        ' FND_FLEX_VALUES to find prefix parents.
        sSql &= " acc_seg.flex_value_set_id,"
        ' account_code is read in the same way, from the column named by acc_seg.
        sSql &= " (case acc_seg.application_column_name"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) account_code,"
        ' segment_code1 to 6 read the columns named by p_code, in segment-number order. With the
        ' other segments stored in SEGMENT2 and SEGMENT4, segment_code1 is gcc.segment2,
        ' segment_code2 is gcc.segment4, and the rest are null.
        sSql &= " (case p_code.segment_code1"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) segment_code1, "
        sSql &= " (case p_code.segment_code2"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) segment_code2,"
        sSql &= " (case p_code.segment_code3"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) segment_code3,"
        sSql &= " (case p_code.segment_code4"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) segment_code4,"
        sSql &= " (case p_code.segment_code5"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) segment_code5,"
        sSql &= " (case p_code.segment_code6"
        sSql &= " when 'SEGMENT1' then"
        sSql &= " gcc.segment1"
        sSql &= " when 'SEGMENT2' then"
        sSql &= " gcc.segment2"
        sSql &= " when 'SEGMENT3' then"
        sSql &= " gcc.segment3"
        sSql &= " when 'SEGMENT4' then"
        sSql &= " gcc.segment4"
        sSql &= " when 'SEGMENT5' then"
        sSql &= " gcc.segment5"
        sSql &= " when 'SEGMENT6' then"
        sSql &= " gcc.segment6"
        sSql &= " when 'SEGMENT7' then"
        sSql &= " gcc.segment7"
        sSql &= " when 'SEGMENT8' then"
        sSql &= " gcc.segment8"
        sSql &= " when 'SEGMENT9' then"
        sSql &= " gcc.segment9"
        sSql &= " when 'SEGMENT10' then"
        sSql &= " gcc.segment10"
        sSql &= " when 'SEGMENT11' then"
        sSql &= " gcc.segment11"
        sSql &= " when 'SEGMENT12' then"
        sSql &= " gcc.segment12"
        sSql &= " when 'SEGMENT13' then"
        sSql &= " gcc.segment13"
        sSql &= " when 'SEGMENT14' then"
        sSql &= " gcc.segment14"
        sSql &= " when 'SEGMENT15' then"
        sSql &= " gcc.segment15"
        sSql &= " when 'SEGMENT16' then"
        sSql &= " gcc.segment16"
        sSql &= " when 'SEGMENT17' then"
        sSql &= " gcc.segment17"
        sSql &= " when 'SEGMENT18' then"
        sSql &= " gcc.segment18"
        sSql &= " when 'SEGMENT19' then"
        sSql &= " gcc.segment19"
        sSql &= " when 'SEGMENT20' then"
        sSql &= " gcc.segment20"
        sSql &= " when 'SEGMENT21' then"
        sSql &= " gcc.segment21"
        sSql &= " when 'SEGMENT22' then"
        sSql &= " gcc.segment22"
        sSql &= " when 'SEGMENT23' then"
        sSql &= " gcc.segment23"
        sSql &= " when 'SEGMENT24' then"
        sSql &= " gcc.segment24"
        sSql &= " when 'SEGMENT25' then"
        sSql &= " gcc.segment25"
        sSql &= " when 'SEGMENT26' then"
        sSql &= " gcc.segment26"
        sSql &= " when 'SEGMENT27' then"
        sSql &= " gcc.segment27"
        sSql &= " when 'SEGMENT28' then"
        sSql &= " gcc.segment28"
        sSql &= " when 'SEGMENT29' then"
        sSql &= " gcc.segment29"
        sSql &= " when 'SEGMENT30' then"
        sSql &= " gcc.segment30"
        sSql &= " end) segment_code6"
        ' acc_seg reduces the chart's account segment to one row with MIN. Names compare as text,
        ' so if several rows qualified, SEGMENT10 would sort before SEGMENT2.
        sSql &= " from (select min(fifsc.application_column_name) application_column_name,"
        sSql &= " min(flex_value_set_id) flex_value_set_id"
        sSql &= " from " & fn_TBName("fnd_id_flex_segments fifsc") & ","
        sSql &= fn_TBName("fnd_segment_attribute_values fsav")
        sSql &= " Where fifsc.application_column_name = fsav.application_column_name"
        sSql &= " and fifsc.application_id = fsav.application_id"
        sSql &= " and fifsc.id_flex_code = fsav.id_flex_code"
        sSql &= " and fifsc.id_flex_num = fsav.id_flex_num"
        sSql &= " and fsav.segment_attribute_type = 'GL_ACCOUNT'"
        sSql &= " and fsav.attribute_value = 'Y'"
        sSql &= " and fifsc.enabled_flag = 'Y'"
        sSql &= " and fifsc.application_id = 101"
        sSql &= " and fifsc.id_flex_code = 'GL#'"
        sSql &= " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " ) acc_seg,"
        ' balance_seg does the same for the GL_BALANCING segment.
        sSql &= "(select min(fifsc.application_column_name) application_column_name,"
        sSql &= " min(flex_value_set_id) flex_value_set_id"
        sSql &= " from " & fn_TBName("fnd_id_flex_segments fifsc") & ", "
        sSql &= fn_TBName("fnd_segment_attribute_values fsav")
        sSql &= " Where fifsc.application_column_name = fsav.application_column_name"
        sSql &= " and fifsc.application_id = fsav.application_id"
        sSql &= " and fifsc.id_flex_code = fsav.id_flex_code"
        sSql &= " and fifsc.id_flex_num = fsav.id_flex_num"
        sSql &= " and fsav.segment_attribute_type = 'GL_BALANCING'"
        sSql &= " and fsav.attribute_value = 'Y'"
        sSql &= " and fifsc.enabled_flag = 'Y'"
        sSql &= " and fifsc.application_id = 101"
        sSql &= " and fifsc.id_flex_code = 'GL#'"
        sSql &= " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " ) balance_seg,"
        ' p_code pivots up to six other segments by ROW_NUMBER over segment_num, like P in
        ' OnTranAccount. The DUAL row has a null seq_num and leaves each MIN unchanged.
        sSql &= " (select min(decode(seq_num, 1, segment_code, null)) segment_code1,"
        sSql &= " min(decode(seq_num, 2, segment_code, null)) segment_code2,"
        sSql &= " min(decode(seq_num, 3, segment_code, null)) segment_code3,"
        sSql &= " min(decode(seq_num, 4, segment_code, null)) segment_code4,"
        sSql &= " min(decode(seq_num, 5, segment_code, null)) segment_code5,"
        sSql &= " min(decode(seq_num, 6, segment_code, null)) segment_code6"
        sSql &= " from (select fifsc.application_column_name segment_code,"
        sSql &= " row_number() over(order by fifsc.segment_num) as seq_num"
        sSql &= " from " & fn_TBName("fnd_id_flex_segments fifsc")
        sSql &= " where fifsc.application_column_name not in"
        sSql &= " (select application_column_name"
        sSql &= " from " & fn_TBName("fnd_segment_attribute_values fsav")
        sSql &= " Where fifsc.application_id = fsav.application_id"
        sSql &= " and fifsc.id_flex_code = fsav.id_flex_code"
        sSql &= " and fifsc.id_flex_num = fsav.id_flex_num"
        sSql &= " and fsav.segment_attribute_type in"
        sSql &= " ('GL_BALANCING', 'GL_ACCOUNT')"
        sSql &= " and fsav.attribute_value = 'Y')"
        sSql &= " and fifsc.enabled_flag = 'Y'"
        sSql &= " and fifsc.application_id = 101"
        sSql &= " and fifsc.id_flex_code = 'GL#'"
        sSql &= " and fifsc.id_flex_num = " & m_tBook.CHART_OF_ACCOUNTS_ID
        sSql &= " Union All"
        sSql &= " select null application_column_name, null seq_num"
        sSql &= " from dual"
        sSql &= " )) p_code,"
        ' Each of the three subqueries is an aggregate with no GROUP BY and so yields one row.
        ' Cross joining them with the chart's combinations gives one view row per combination.
        sSql &= fn_TBName("gl_code_combinations gcc")
        sSql &= " where gcc.chart_of_accounts_id = " & m_tBook.CHART_OF_ACCOUNTS_ID

        ' The view name is returned only when the statement ran; otherwise the result stays empty
        ' text.
        If fn_Execute(sSql) = True Then fn_create_gl_code = sV_name

    End Function
    ''' <summary>
    ''' Runs one statement on a new client built from m_DataBaseType and m_sConn, leaving the shared
    ''' query client untouched. It returns True only when Exec returns empty text. It returns False
    ''' silently for any other text, and False with a message box when an error is raised.
    ''' </summary>
    Private Function fn_Execute(ByVal sql As String) As Boolean
        On Error GoTo err
        Dim msqlc As CommLib.P8Client = New CommLib.P8Client(m_DataBaseType)

        fn_Execute = False

        msqlc.ConnectionString = m_sConn
        msqlc.CommandText = sql

        If msqlc.Exec = "" Then
            Return True
        End If

        Exit Function
err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

        Return False
    End Function

End Class
