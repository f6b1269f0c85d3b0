' Lets the user pick accounting books from one or more databases in a tree, then exports each
' checked book's periods, project types, projects, accounts, balances and vouchers through the
' shared export class. OnLoadTree lists the databases found through a master connection and reads
' each one's accounting books as child nodes whose Tag holds the book's DataRow. Selecting a book
' copies that row's keys into form fields and reloads years and periods. The export runs on a
' background worker: GetNode visits the checked books one at a time, and iniTranPar rebuilds the
' connection and key fields before starting the base batch. Every export query is built from these
' shared fields and fn_TBName, so mDBName, m_DataBaseType and the m_PK_ keys must be set before
' any query is built.
Option Explicit On
Imports System.Data.OleDb
Imports SysProg
Imports CommLib
Public Class frmNC6x
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Form settings handed to the base class in OnP8Start. Its MyP8Client is the one database
    ''' client used here, and the methods below overwrite its ConnectionString before querying, so
    ''' the last connection set is the one in force.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start first runs with Nothing, then again at the end of this method with
        ' mFormInfo filled in; the second call sees the fields set in between.
        MyBase.OnP8Start(Nothing)
        ' Database types offered to the base. eDataBaseType below starts as Oracle, and OnLoadTree
        ' copies it into m_DataBaseType, which picks the table-name prefixes and the SQL syntax.
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Oracle,
         CommLib.DBExpand.eDataBaseType.eDB_SQLServer,
         CommLib.DBExpand.eDataBaseType.eDB_Sybase,
         CommLib.DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        ' OnMyTranProc checks iExportInfo for this same value before it runs any file export.
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Automatic search is not supported: this reports False, and OnP8Search returns an empty list.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        Return False
    End Function

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Return New ArrayList
    End Function

    ''' <summary>
    ''' Rebuilds the tree with one root node per database returned by OnLoadDB. Under each root it
    ''' adds one child per accounting book, with Text 'CODE|NAME' and the book's DataRow as Tag.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' Any error jumps to the empty handler, so loading stops silently and keeps the nodes
        ' added so far. This includes the error raised when OnLoadDB returns an empty list and
        ' Item(0) is read.
        On Error GoTo ErrProctree
        ' Copied first because fn_TBName and the concatenation choice in OnLoadAcct both read
        ' m_DataBaseType.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim i As Integer, j As Integer
        Dim rParnode As New TreeNode
        Dim rchildnode As TreeNode
        Dim tmpdt As DataTable
        Dim arrDBdata As ArrayList

        arrDBdata = OnLoadDB()
        Dim dbdata As DataTable = arrDBdata.Item(0)
        ' A found-database table with no rows leaves the tree empty and skips OnSelectFristAcct.
        If dbdata.Rows.Count = 0 Then Return
        For i = 0 To dbdata.Rows.Count - 1
            rParnode = New TreeNode
            rParnode.Text = dbdata.Rows(i).Item(0)
            rParnode.Tag = IIf(TypeOf dbdata.Rows(i).Item(0) Is DBNull, "", dbdata.Rows(i).Item(0))
            TVItems.Nodes.Add(rParnode)
            ' mDBName must hold the current database before OnLoadAcct runs, because on Oracle
            ' fn_TBName prefixes each table with it.
            mDBName = dbdata.Rows(i).Item(0)
            ' OnLoadAcct uses whatever connection is already on MyP8Client, so it is set to this
            ' database first.
            If bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn
            tmpdt = OnLoadAcct()

            ' A database without books stays in the tree as a root node with no children.
            If IsNothing(tmpdt) = True OrElse tmpdt.Rows.Count = 0 Then
                Continue For
            End If
            tmpdt.TableName = "AcctData"
            For j = 0 To tmpdt.Rows.Count - 1
                rchildnode = New TreeNode
                ' Child text joins the first two columns of the book row, code and name, with '|'.
                ' OnLoadTreeItem and iniTranPar split on that bar to get the company name.
                rchildnode.Text = tmpdt.Rows(j).Item(0) & "|" & tmpdt.Rows(j).Item(1)
                ' Keeping the whole row lets OnLoadTreeItem and iniTranPar read the book's keys
                ' without another query.
                rchildnode.Tag = tmpdt.Rows(j)
                rParnode.Nodes.Add(rchildnode)
            Next

        Next
        ' Runs only after every database has been processed.
        OnSelectFristAcct(TVItems)
        Exit Sub
ErrProctree:
    End Sub
    ''' <summary>
    ''' Only book nodes (Tag is a DataRow) change state; a database node does nothing. The order
    ''' matters: vAcct, mDBName and sCompanyName must be set before OnLoadYear, which reads keys
    ''' from vAcct and stores the period scheme that OnLoadPeriod then queries by.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrProc
        If e.Tag.GetType Is GetType(DataRow) Then
            '单选
            vAcct = e.Tag
            mDBName = e.Parent.Text
            sCompanyName = e.Text
            If InStr(sCompanyName, "|") > 0 Then
                ' Keeps the text between the first and second bar, trimmed: 'A01|Main Books' gives
                ' 'Main Books', and 'A01|X|Y' gives 'X'.
                sCompanyName = Trim(Split(sCompanyName, "|")(1))
            Else
                sCompanyName = Trim(sCompanyName)
            End If
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else

        End If
        Exit Sub
ErrProc:
        MsgBox(Err.Description, 16, "")
    End Sub
#Region "NC6.x"
    Dim m_vBegDate() As Date
    ''' <summary>
    ''' Connection string last built for mDBName. Each loader and iniTranPar rebuild it the same
    ''' way, from either the server name or the IP, instance and port fields.
    ''' </summary>
    Dim m_sConn As String = ""
    ''' <summary>
    ''' Database whose tables are queried. It is also the Oracle table prefix in fn_TBName and the
    ''' parent node text of each book.
    ''' </summary>
    Dim mDBName As String = ""
    ''' <summary>
    ''' The m_PK_ keys are copied out of vAcct by OnLoadYear and iniTranPar, then quoted into the
    ''' WHERE clauses of the queries below.
    ''' </summary>
    Dim m_PK_Group As String = ""
    ''' <summary>
    ''' Filled from column 7 of the book row (pk_relorg), not from pk_org. It is the PK_ORG or
    ''' PK_CORP filter in the project, balance and voucher queries.
    ''' </summary>
    Dim m_PK_Corp As String = ""
    Dim m_Corp_Code As String = ""
    Dim sCompanyCode As String = ""
    Dim m_PK_AccChart As String = ""
    Dim m_PK_Acct As String = ""
    Dim m_PK_Org_AccountingBook As String = ""
    Dim m_PK_Standardcurr As String
    Dim m_PK_AccPeriodScheme As String
    Dim m_PK_SetofBook As String
    ''' <summary>
    ''' The selected book's row from OnLoadAcct. It is read by column position, so the select list
    ''' order in OnLoadAcct has to stay as it is.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Progress and worker helper, created for each export in OnTranProc. The export methods call
    ''' AddStep after each file and return False once Stoped is set.
    ''' </summary>
    Dim TranPgr As AsyncHelper
    Dim m_dbArr As ArrayList() = Nothing
    ''' <summary>
    ''' Year and period range of the current export, copied from the base selection at the start of
    ''' OnMyTranProc.
    ''' </summary>
    Dim CurYear As Integer, BegPeriod As Integer, EndPeriod As Integer
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Dim iExportInfo As ArrayList
    ''' <summary>
    ''' Number of item columns in the account, balance and voucher rows. It is set to 5, which
    ''' matches the five item tables joined in each of those queries.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' Class-level counter. The loops in OnTranAccount and OnTranGLBal use this field, so its value
    ''' changes while those queries are built.
    ''' </summary>
    Dim i As Integer, s As String
    Dim sBegPeriod As String
    Dim TmpData As DataTable
    Dim sql As String = ""
    Dim iAcctCount As Integer = 0
    Dim m_PK_StartAccPeriod As String
    Dim m_StartAccYear As String
    Dim sBD_Accsubj As String

    ''' <summary>
    ''' Connects to the 'master' database with the user's server settings and asks xSQL_FindDB for
    ''' databases, passing ORG_CORP. OnLoadTree reads the first item as a DataTable of database
    ''' names.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo ErrProc
        Dim arrDB As New ArrayList
        Dim sConn As String
        ' The return value is bound to the empty list first, so the early exit and the error path
        ' both hand back that empty list, not Nothing.
        OnLoadDB = arrDB
        ' With neither a server name nor an IP there is nothing to connect to.
        If cobServer.Text = "" And txtIP.Text = "" Then Exit Function
        If bolConWithServer = True Then
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' This replaces the shared client's connection, so each later query has to set its own.
        mFormInfo.MyP8Client.ConnectionString = sConn
        arrDB = CommLib.DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "ORG_CORP", 0)
        If arrDB.Count = 0 Then
            MsgBox("数据库不存在!", 16, "")
        End If
        Return arrDB
ErrProc:
        MsgBox(Err.Description, 16, "")
    End Function

    ''' <summary>
    ''' Returns the groups of mDBName (code, name, key and 'code|name'). It returns Nothing when no
    ''' database is chosen, when the query yields no rows, or after an error.
    ''' </summary>
    Private Function OnLoadGroup() As DataTable
        On Error GoTo ErrProc
        Dim Tmpdt As DataTable = Nothing
        Dim sc As String
        If mDBName = "" Then Exit Function
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        ' Joins the connection string and the database name with '||'; a connection string S and
        ' database FINDB give 'S||FINDB'.
        m_GetTableConn = m_sConn & "||" & mDBName
        sc = "select CODE"
        sc = sc & " ,NAME"
        sc = sc & " ,PK_GROUP"
        ' Oracle joins strings with '||'; the other engines use '+'.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sc = sc & " ,CODE || '|' || NAME"
        Else
            sc = sc & " ,CODE + '|' + NAME"
        End If
        sc = sc & " from " & fn_TBName("ORG_GROUP")
        sc = sc & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sc
        Tmpdt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Tmpdt) = True OrElse Tmpdt.Rows.Count = 0 Then Exit Function
        Return Tmpdt
ErrProc:
        MsgBox(Err.Description, 16, "")
    End Function

    ''' <summary>
    ''' Same steps as OnLoadGroup, but limited to the companies of m_PK_Group, so the group key must
    ''' be set before the call.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo ErrProc
        Dim Tmpdt As DataTable = Nothing
        Dim sc As String
        If mDBName = "" Then Exit Function
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        m_GetTableConn = m_sConn & "||" & mDBName
        sc = "select CODE"
        sc = sc & " ,NAME"
        sc = sc & " ,PK_CORP"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sc = sc & " ,CODE || '|' || NAME"
        Else
            sc = sc & " ,CODE + '|' + NAME"
        End If
        sc = sc & " from " & fn_TBName("org_corp")
        sc = sc & " where PK_GROUP = '" & fn_SQLText(m_PK_Group) & "'"
        sc = sc & " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sc
        Tmpdt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(Tmpdt) = True OrElse Tmpdt.Rows.Count = 0 Then Exit Function
        Return Tmpdt
ErrProc:
        MsgBox(Err.Description, 16, "")
    End Function

    ''' <summary>
    ''' Builds a table reference for the current engine. SQL Server and Sybase use the bare name;
    ''' Oracle adds mDBName as a schema prefix, so mDBName 'FINDB' with ('org_accountingbook', 'A')
    ''' gives 'FINDB.org_accountingbook A'. Any other engine yields only the alias part.
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        Dim sReturn As String
        sTableName = Trim(sTableName)
        sReturn = ""

        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sReturn = sTableName
        Else
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Sybase Then
                sReturn = sTableName
            Else
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                    sReturn = mDBName & "." & sTableName
                Else
                    If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                        sReturn = sTableName
                    End If
                End If
            End If
        End If

        If sAliasName <> "" Then
            sReturn = sReturn & " " & sAliasName
        End If
        Return sReturn
    End Function

    ''' <summary>
    ''' Doubles each single quote so a key can sit inside a quoted SQL literal: a'b becomes a''b.
    ''' </summary>
    Private Function fn_SQLText(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function

    ''' <summary>
    ''' Lists every accounting book joined to its set of books, on whatever connection MyP8Client
    ''' already holds. OnLoadYear and iniTranPar read the resulting columns by position, so new
    ''' columns belong at the end.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo ErrProc

        Dim Tmpdt As DataTable = Nothing

        Dim sc As String = "select A.CODE"
        sc = sc & " ,A.NAME"
        sc = sc & " ,A.pk_accountingbook"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Or m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sc = sc & " ,A.CODE || '|' || A.NAME "
        Else
            sc = sc & " ,A.CODE  + '|' +  A.NAME "
        End If
        sc = sc & " ,a.pk_curraccchart"
        sc = sc & " ,A.pk_group"
        sc = sc & " ,A.pk_org"
        sc = sc & " ,A.pk_relorg"
        sc = sc & " ,B.pk_standardcurr "
        sc = sc & " ,A.pk_setofbook "
        sc = sc & " ,B.pk_accperiodscheme "
        sc = sc & " from " & fn_TBName("org_accountingbook", "A")
        sc = sc & " , " & fn_TBName("org_setofbook", "B")
        ' This inner join leaves out books that have no matching set of books.
        sc = sc & " WHERE A.pk_setofbook=B.pk_setofbook "
        sc = sc & " ORDER BY 1"
        mFormInfo.MyP8Client.CommandText = sc
        Tmpdt = mFormInfo.MyP8Client.GetDataTable
        ' A missing or empty result goes back as it is, and OnLoadTree skips it. After an error
        ' the message is shown and Nothing is returned.
        If IsNothing(Tmpdt) = True OrElse Tmpdt.Rows.Count = 0 Then Return Tmpdt

        OnLoadAcct = Tmpdt

        Exit Function
ErrProc:
        MsgBox(Err.Description, 16, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Ignores its arguments. It clears the base year list, reconnects to mDBName, stores the
    ''' selected book's keys, and loads the first and last year of the book's period scheme into the
    ''' base. The value returned is that of the first base call.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrProc

        OnLoadYear = MyBase.OnLoadYear(0, 0)
        Dim sc As String = "", iBegYear As Integer, iEndYear2 As Integer
        Dim tmpdt As DataTable = Nothing

        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.sCompanyName = sCompanyName

        ' Column positions from OnLoadAcct: 5 pk_group, 7 pk_relorg, 2 pk_accountingbook, 4
        ' pk_curraccchart; 8, 9 and 10 are the standard currency, the set of books and the period
        ' scheme.
        m_PK_Group = vAcct.Item(5).ToString()
        m_PK_Corp = vAcct.Item(7).ToString()
        m_PK_Org_AccountingBook = vAcct.Item(2).ToString()
        m_PK_AccChart = vAcct.Item(4).ToString()
        m_PK_Standardcurr = vAcct.Item(8).ToString
        m_PK_SetofBook = vAcct.Item(9).ToString
        m_PK_AccPeriodScheme = vAcct.Item(10).ToString
        ' Without GROUP BY this returns one row. When the scheme has no periods, that row holds
        ' nulls, CInt raises, and the handler reports the error and returns False.
        sc = "select distinct min(periodyear),max(periodyear) "
        sc = sc & " from " & fn_TBName("bd_accperiod")
        sc = sc & " where pk_accperiodscheme='" & fn_SQLText(m_PK_AccPeriodScheme) & "'"
        sc = sc & " Order by 1"
        mFormInfo.MyP8Client.CommandText = sc
        tmpdt = mFormInfo.MyP8Client.GetDataTable
        ' Reached only when the client returns no table or no rows. Both years then stay 0, and
        ' the base gets (0, 0).
        If IsNothing(tmpdt) = True OrElse tmpdt.Rows.Count = 0 Then
            MsgBox("该帐套年度信息已经丢失!", 16, "")
        Else
            ' The begin year comes from the first row and the end year from the last, which here
            ' is the same single row.
            iBegYear = CInt(tmpdt.Rows(0)(0))
            iEndYear2 = CInt(tmpdt.Rows(tmpdt.Rows.Count - 1)(1))
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear2)
        Exit Function
ErrProc:
        MsgBox(Err.Description, 16, "")
        Return False
    End Function

    ''' <summary>
    ''' Reloads the month list for mFormInfo.iBegYear. The base list is cleared with Nothing, then
    ''' filled with that year's distinct months in the book's period scheme.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo ErrProc

        OnLoadPeriod = MyBase.OnLoadPeriod(Nothing)

        Dim sc As String
        Dim tmpdt As DataTable = Nothing
        Dim AA As New ArrayList
        CurYear = mFormInfo.iBegYear

        sc = "select distinct accperiodmth "
        sc = sc & " from " & fn_TBName("bd_accperiodmonth")
        sc = sc & " where pk_accperiodscheme='" & fn_SQLText(m_PK_AccPeriodScheme) & "' "
        ' YEARMTH is matched on a four-digit year prefix: a year of 987 gives '0987%'.
        sc = sc & " and YEARMTH like '" & Format(CurYear, "0000") & "%'"
        sc = sc & " order by 1"
        mFormInfo.MyP8Client.CommandText = sc
        tmpdt = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmpdt) = True OrElse tmpdt.Rows.Count = 0 Then
            ' When there are no months the base gets Nothing, not an empty list.
            AA = Nothing
        Else
            For i As Integer = 0 To tmpdt.Rows.Count - 1
                AA.Add(tmpdt.Rows(i)(0))
            Next
        End If
        OnLoadPeriod = MyBase.OnLoadPeriod(AA)

        Exit Function
ErrProc:
        MsgBox(Err.Description, 16, "")
        Return False

    End Function

    ''' <summary>
    ''' Walks the tree depth first. Because e is Object, the same code takes both the TreeView and
    ''' its TreeNodes through late binding. Each checked book leaf adds its parent's text, the
    ''' database name, so a database appears once per checked book; every other node is descended
    ''' into.
    ''' </summary>
    Private Function GetTranTable(ByVal e As Object, ByVal TmpdbArr As ArrayList) As Boolean
        For Each OneNode As TreeNode In e.Nodes
            If OneNode.Checked = True AndAlso OneNode.Nodes.Count = 0 AndAlso OneNode.Tag.GetType Is GetType(DataRow) Then
                TmpdbArr.Add(OneNode.Parent.Text)
            Else
                GetTranTable(OneNode, TmpdbArr)
            End If
        Next
    End Function

    ''' <summary>
    ''' The list passed to the base is built from the checked books in TVItems.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim TmpdbArr As New ArrayList
        GetTranTable(TVItems, TmpdbArr)
        MyBase.OnTranTableProc(TmpdbArr, v)
    End Sub

    ''' <summary>
    ''' Same walk as GetTranTable, but each checked book is exported as soon as it is reached,
    ''' through iniTranPar, in tree order on the worker thread. All books share the form fields, so
    ''' each call overwrites the previous book's keys and connection.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        For Each OneNode As TreeNode In e.Nodes
            If OneNode.Checked = True AndAlso OneNode.Nodes.Count = 0 AndAlso OneNode.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(OneNode)
            Else
                GetNode(OneNode)
            End If
        Next
    End Function
    ''' <summary>
    ''' Loads one book's row into the shared fields, builds its connection, then starts the base
    ''' batch. OnTranBatch must come last because the export queries read vAcct, mDBName, the m_PK_
    ''' keys and the client connection set here.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = e.Parent.Text
        ' The base company name is set from the name column here; sCompanyName is then set again
        ' below from the node text after the bar.
        MyBase.sCompanyName = vAcct.Item(1).ToString()
        m_PK_Group = vAcct.Item(5).ToString()
        m_PK_Corp = vAcct.Item(7).ToString()
        m_PK_Org_AccountingBook = vAcct.Item(2).ToString()
        m_PK_AccChart = vAcct.Item(4).ToString()
        m_PK_Standardcurr = vAcct.Item(8).ToString
        m_PK_SetofBook = vAcct.Item(9).ToString
        m_PK_AccPeriodScheme = vAcct.Item(10).ToString
        sCompanyName = e.Text
        If InStr(sCompanyName, "|") > 0 Then
            sCompanyName = Trim(Split(sCompanyName, "|")(1))
        Else
            sCompanyName = Trim(sCompanyName)
        End If
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function
    ''' <summary>
    ''' Checks the input, disables the controls, and starts the export on a background worker with a
    ''' progress window whose step count comes from ProgStepManage. WorkProc and CompleteProc are
    ''' attached before RunWorkerAsync, so both handlers are in place when the worker runs.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Return False
        EnableTranStatus(False)
        ' The style flags are combined with Or into one bit set for the progress form.
        TranPgr = New AsyncHelper(Me, SysProgress.FormStyle.iLeft_Right Or SysProgress.FormStyle.iShowTime Or SysProgress.FormStyle.iShowProg Or SysProgress.FormStyle.iShowStop Or SysProgress.FormStyle.iShowStep, SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me))
        mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()
    End Function
    ''' <summary>
    ''' An exception ends the walk over the books and its message becomes the worker result. The
    ''' progress window is disposed either way.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        '分帐套处理数据
        Try
            GetNode(TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' Runs after the worker, and re-enables the controls first. A result that is not Nothing is
    ''' the error message from WorkProc; it is shown, and OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub
    ''' <summary>
    ''' True when the given file type is among the selected export file types. Val turns the enum
    ''' into a Double before the Contains check.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Exports one book. It copies the base year, periods, path and export info into fields, writes
    ''' the definition file, then runs the selected exports in a fixed order: periods, project
    ''' types, projects, accounts, balances, vouchers. The first export that returns False ends the
    ''' method with False and skips OnExportOK. Errors go to a log at the temporary export path
    ''' instead of a message box.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrProc
        OnMyTranProc = False
        m_dbArr = Nothing
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 5
        OnMyTranProc = False
        TranPgr.SetTipText("正在创建主文件...")
        ' The period count passed is EndPeriod - BegPeriod + 1; for example, periods 3 to 5 give
        ' 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
        CurYear, BegPeriod, EndPeriod, s, 0, 0) = False Then Exit Function
        TranPgr.AddStep()
        ' Without the financial export info, only the definition file is written before
        ' OnExportOK.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then
                If OnTranPeriod() = False Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If OnTranProjectType() = False Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If OnTranProject() = False Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If OnTranAccount() = False Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If OnTranGLBal() = False Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If OnTranGLVoucher() = False Then Exit Function
            End If
        End If
        mExportClass.OnExportOK()
        Return True
ErrProc:
        clsFile.xWriteLogs(sTmpExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function

    ''' <summary>
    ''' Writes the period file for CurYear through the export class. Every export method here works
    ''' the same way: a failed write or a stop request returns False, which ends OnMyTranProc, and
    ''' only a finished file advances the progress step.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sc As String = ""
        OnTranPeriod = False
        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function

    ''' <summary>
    ''' Produces five fixed rows of type code and caption, sorted by code.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sc As String
        OnTranProjectType = False
        sc = ""
        ' Oracle needs a FROM clause, hence dual. The final else branch selects literals without
        ' one, which SQL Server and Sybase allow.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
            sc = "select 'Dept','部门' from dual"
            sc = sc & " Union select 'WBKS','外部客商' from dual "
            sc = sc & " Union select 'NBKS','内部客商' from dual "
            sc = sc & " Union select 'KH','客户' from dual "
            sc = sc & " Union select 'GYS','供应商' from dual "
        Else
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                sc = "select distinct 'Dept','部门' from " & fn_TBName("ORG_DEPT")
                sc = sc & " Union select distinct 'WBKS','外部客商' from " & fn_TBName("BD_CUST_SUPPLIER")
                sc = sc & " Union select distinct 'NBKS','内部客商' from " & fn_TBName("BD_CUST_SUPPLIER")
                sc = sc & " Union select distinct 'KH','客户' from " & fn_TBName("BD_CUSTOMER")
                sc = sc & " Union select distinct 'GYS','供应商' from " & fn_TBName("BD_SUPPLIER")
            Else
                sc = "select 'Dept','部门' "
                sc = sc & " Union select 'WBKS','外部客商' "
                sc = sc & " Union select 'NBKS','内部客商' "
                sc = sc & " Union select 'KH','客户' "
                sc = sc & " Union select 'GYS','供应商' "
            End If
        End If
        sc = sc & " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, _
        mFormInfo.MyP8Client, sc, TranPgr) = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Lists the items of each type under the same codes as OnTranProjectType, with constant
    ''' columns '', 1 and 1 after code and name. Each source keeps only rows whose PK_ORG is either
    ''' the fixed key in the query or m_PK_Corp. UNION drops duplicate rows, and the result is
    ''' ordered by type, then code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sc As String
        OnTranProject = False
        ' iMaxProjectCount is also assigned in OnMyTranProc, and the account, balance and voucher
        ' exports size their item columns with it, so they have 5 even when this export is not
        ' selected.
        iMaxProjectCount = 5
        sc = ""
        sc = "Select 'Dept' as xType,CODE As Xmdm,NAME As Xmmc,'' as sjdm,1 as jc,1 as sfmx "
        sc = sc & " From " & fn_TBName("ORG_DEPT")
        sc = sc & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & fn_SQLText(m_PK_Corp) & "'))"
        sc = sc & " union "
        sc = sc & " Select 'WBKS',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sc = sc & " From " & fn_TBName("BD_CUST_SUPPLIER")
        sc = sc & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & fn_SQLText(m_PK_Corp) & "'))"
        sc = sc & " union "
        ' WBKS and NBKS read the same table with the same filter, so the same rows are listed
        ' under both codes.
        sc = sc & " Select 'NBKS',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sc = sc & " From " & fn_TBName("BD_CUST_SUPPLIER")
        sc = sc & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & fn_SQLText(m_PK_Corp) & "'))"
        sc = sc & " union "
        sc = sc & " Select 'KH',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sc = sc & " From " & fn_TBName("BD_CUSTOMER")
        sc = sc & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & fn_SQLText(m_PK_Corp) & "'))"
        sc = sc & " union "
        sc = sc & " Select 'GYS',CODE As Xmdm,NAME As Xmmc,'',1,1"
        sc = sc & " From " & fn_TBName("BD_SUPPLIER")
        sc = sc & " Where ((PK_ORG='GLOBLE00000000000000') Or (PK_ORG='" & fn_SQLText(m_PK_Corp) & "'))"

        sc = sc & " order by 1,2"
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, _
        mFormInfo.MyP8Client, sc, TranPgr) = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranProject = True
    End Function

    ''' <summary>
    ''' Builds one row per account in the book's chart m_PK_AccChart: code, name, first character of
    ''' the code, direction, the number of item columns set, then one column per item type. The name
    ''' falls back to A.NAME when B.NAME is null, empty or '~'.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sc As String
        OnTranAccount = False
        sc = ""
        Dim xzType As String = ""
        Dim xmCode As String = ""
        sc = "Select B.CODE As Kmdm "
        sc = sc & "," & CommLib.DBExpand.xSQL_Case(m_DataBaseType, {CommLib.DBExpand.xSQL_IsNull(m_DataBaseType, "B.NAME", "''") & "='' or B.NAME='~'", "A.NAME", "B.NAME"}) & " As Kmmc"
        sc = sc & " ," & CommLib.DBExpand.xSQL_SubString(m_DataBaseType, "B.Code", 1, 1) & " as Kmxz"
        ' Direction is -1 when balanorient is '1' and 1 otherwise.
        sc = sc & " ,case when B.balanorient = '1' then -1 else 1 end as Kmfx"
        ' The E01 term is written here so the loop can prefix each later term with '+'. With five
        ' items the column is E01 + E02 + ... + E05, where each term is 1 when that join found a
        ' code.
        sc = sc & " ,case when E01.Code is null or E01.Code='' then 0 else 1 end "
        For i = 2 To iMaxProjectCount
            sc = sc & " + case when E" & Format(i, "00") & ".Code is null Or E" & Format(i, "00") & ".Code ='' then 0 else 1 end "
        Next
        ' Each output column holds the type code when its join matched and '' otherwise; a match
        ' only on E01 gives count 1, then 'Dept', '', '', '', ''.
        For i = 1 To iMaxProjectCount
            Select Case i
                Case 1
                    xmCode = "Dept"
                Case 2
                    xmCode = "WBKS"
                Case 3
                    xmCode = "NBKS"
                Case 4
                    xmCode = "KH"
                Case 5
                    xmCode = "GYS"
            End Select
            sc = sc & " ,case when E" & Format(i, "00") & ".code is null or E" & Format(i, "00") & ".Code='' then '' else '" & xmCode & "' end"
        Next

        sc = sc & " From " & fn_TBName("BD_ACCASOA", "A")
        sc = sc & " Left Join " & fn_TBName("BD_ACCOUNT", "B")
        sc = sc & " On A.PK_ACCOUNT=B.PK_ACCOUNT "
        sc = sc & " Left Join " & fn_TBName("BD_MEASDOC", "C")
        sc = sc & " On B.UNIT=C.PK_MEASDOC "
        sc = sc & " Left Join " & fn_TBName("Bd_ACCASS", "D")
        ' Only the assist entry with Id 1 is joined, so every E join looks at that single entry.
        sc = sc & " on A.PK_ACCASOA = D.pk_accasoa AND D.Id=1"
        ' Each alias E01 to E05 joins the same entity with a fixed item code. For i = 1 the code
        ' is Format(1, '0000') = '0001'; i = 2 to 5 use '0004', '0005', '0012' and '0013'. The
        ' types follow the same order as the Select Case above, so each output column stays paired
        ' with its join.
        For i = 1 To iMaxProjectCount
            Select Case i
                Case 1
                    xzType = Format(i, "0000")
                    xmCode = "Dept"
                Case 2
                    xzType = "0004"
                    xmCode = "WBKS"
                Case 3
                    xzType = "0005"
                    xmCode = "NBKS"
                Case 4
                    xzType = "0012"
                    xmCode = "KH"
                Case 5
                    xzType = "0013"
                    xmCode = "GYS"
            End Select
            sc = sc & " Left Join " & fn_TBName("BD_ACCASSITEM", "E" & Format(i, "00"))
            sc = sc & " on D.Pk_Entity = E" & Format(i, "00") & ".pk_accassitem "
            sc = sc & " and E" & Format(i, "00") & ".Code = '" & xzType & "'"
        Next
        sc = sc & " Where A.PK_ACCCHART='" & fn_SQLText(m_PK_AccChart) & "'"
        sc = sc & " Order By B.CODE"
        ' iMaxProjectCount is passed along with the query, matching the five item columns it
        ' contains.
        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, _
        mFormInfo.MyP8Client, sc, TranPgr, , iMaxProjectCount) = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Writes balances in one of two shapes, chosen by clsFormExpand.OnIsZZGLBal. One shape queries
    ''' bd_accsubj and gl_balance by company, once per period. The other reads the book's opening
    ''' balances by account and item combination in a single statement.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sc As String
        OnTranGLBal = False
        sc = ""

        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' The loop counter is the class field i; each pass builds a complete statement for
            ' period i.
            For i = BegPeriod To EndPeriod
                sc = "SELECT subjcode"
                sc = sc & ",qj "
                sc = sc & " ,sum(qcje)"
                sc = sc & " ,sum(qcsl)"
                sc = sc & " ,sum(jf)"
                sc = sc & " ,sum(df)"
                sc = sc & " ,sum(jfsl)"
                sc = sc & " ,sum(dfsl)"
                sc = sc & " from ("
                ' Inner part one gives the signed net amount and quantity for each parent subject
                ' p over every subject a whose code starts with p's code; p '1001' gathers '1001'
                ' and '100101'. The sign is +1 when balanorient is 1 and -1 otherwise.
                sc = sc & "SELECT p.subjcode"
                sc = sc & "," & i & " qj "
                sc = sc & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.localdebitamount - b.localcreditamount) qcje"
                sc = sc & " ,(case when p.balanorient = 1 then 1 else -1 end) * sum(b.debitquantity - b.creditquantity) qcsl"
                sc = sc & " ,0 jf"
                sc = sc & " ,0 df"
                sc = sc & " ,0 jfsl"
                sc = sc & " ,0 dfsl"
                sc = sc & " FROM " & fn_TBName("gl_balance", "b")
                sc = sc & " ," & fn_TBName("bd_accsubj", "a")
                sc = sc & " ," & fn_TBName("bd_accsubj", "p")
                sc = sc & " where a.PK_CORP = '" & fn_SQLText(m_PK_Corp) & "'"
                sc = sc & " and p.PK_CORP = a.PK_CORP"
                sc = sc & " and b.PK_CORP = a.PK_CORP"
                sc = sc & " and a.pk_accsubj = b.pk_accsubj"
                ' The prefix match is written with '+' for SQL Server and '||' for Oracle.
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                    sc = sc & " and a.subjcode Like p.subjcode + '%'"
                ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                    sc = sc & " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                    sc = sc & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                End If
                sc = sc & " and b.year = '" & Format(CurYear, "0000") & "'"
                sc = sc & " and b.period = '" & Format(i, "00") & "'"
                ' Only rows whose dr flag is 0 or null are counted.
                sc = sc & " and (b.dr = 0 or b.dr is null)"
                sc = sc & " group by p.pk_accsubj,p.subjcode,p.balanorient"
                sc = sc & vbCrLf & " UNION ALL " & vbCrLf
                ' Part two gives the raw debit and credit amounts and quantities of the same rows,
                ' with zero opening columns. The outer query then sums both parts per subject and
                ' period.
                sc = sc & " SELECT p.subjcode"
                sc = sc & "," & i & " qj "
                sc = sc & " ,0 qcje"
                sc = sc & " ,0 qcsl"
                sc = sc & " ,b.localdebitamount jf"
                sc = sc & " ,b.localcreditamount df"
                sc = sc & " ,b.debitquantity jfsl"
                sc = sc & " ,b.creditquantity dfsl"
                sc = sc & " FROM " & fn_TBName("gl_balance", "b")
                sc = sc & " ," & fn_TBName("bd_accsubj", "a")
                sc = sc & " ," & fn_TBName("bd_accsubj", "p")
                sc = sc & " where a.PK_CORP = '" & fn_SQLText(m_PK_Corp) & "'"
                sc = sc & " and p.PK_CORP = a.PK_CORP"
                sc = sc & " and b.PK_CORP = a.PK_CORP"
                sc = sc & " and a.pk_accsubj = b.pk_accsubj"
                If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
                    sc = sc & " and a.subjcode Like p.subjcode + '%'"
                ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                    sc = sc & " and a.subjcode Like p.subjcode || '%'"
                ElseIf m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Oracle Then
                    sc = sc & " and p.subjcode = substr(a.subjcode,1,length(p.subjcode)) "
                End If
                sc = sc & " and b.year = '" & Format(CurYear, "0000") & "'"
                sc = sc & " and b.period = '" & Format(i, "00") & "'"
                sc = sc & " and (b.dr = 0 or b.dr is null)"
                sc = sc & " ) a"
                sc = sc & " group by subjcode,qj"
                sc = sc & " order by 1,2"
                ' The first period calls the export with its default arguments; each later period
                ' passes True in the next argument.
                If i = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, sc, TranPgr) = False Then Exit Function
                    If TranPgr.Stoped = True Then Exit Function
                    TranPgr.AddStep()
                Else
                    If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, sc, TranPgr, True) = False Then Exit Function
                    If TranPgr.Stoped = True Then Exit Function
                    TranPgr.AddStep()
                End If
            Next i
        Else
            sc = ""
            ' Both parts of the UNION ALL need the same columns: code, five item columns, amount
            ' and quantity. That is why the first part adds one NULL per item, up to
            ' iMaxProjectCount.
            If BegPeriod = 1 Then
                sc = "Select C.CODE"
                For i = 1 To iMaxProjectCount
                    sc = sc & ",NULL"
                Next
                ' Part one gives the opening amount and quantity per account from period '00' of
                ' CurYear, signed -1 when balanorient is '1'.
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"
                sc = sc & " From " & fn_TBName("GL_BALANCE", "A")
                sc = sc & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sc = sc & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
                sc = sc & " Where (A.PK_ACCOUNTINGBOOK='" & fn_SQLText(m_PK_Org_AccountingBook) & "')" & " And (A.YEAR='" & CurYear & "') And (A.PERIOD='00')"
                sc = sc & " GROUP BY C.CODE,C.balanorient"
                sc = sc & " union all "
                ' Part two gives the same totals split by the item codes linked through
                ' GL_DOCFREE1. f1 joins ORG_DEPT, f4 and f5 join BD_CUST_SUPPLIER, f12 joins
                ' BD_CUSTOMER and f13 joins BD_SUPPLIER, and only rows with at least one item code
                ' are kept.
                sc = sc & " Select C.CODE"
                sc = sc & " ,E.CODE"
                sc = sc & " ,G.CODE"
                sc = sc & " ,H.CODE"
                sc = sc & " ,J.CODE"
                sc = sc & " ,K.CODE"
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"
                sc = sc & " From " & fn_TBName("GL_BALANCE", "A")
                sc = sc & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sc = sc & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
                sc = sc & " Left Join " & fn_TBName("GL_DOCFREE1", "D") & " On A.ASSID=D.ASSID"
                sc = sc & " left join " & fn_TBName("ORG_DEPT", "E") & " On D.f1 = E.Pk_Dept "
                sc = sc & " left join " & fn_TBName("BD_CUST_SUPPLIER", "G") & " on D.f4 = G.Pk_Cust_Sup"
                sc = sc & " left join " & fn_TBName("BD_CUST_SUPPLIER", "H") & " on D.F5 = h.pk_cust_sup"
                sc = sc & " left join " & fn_TBName("BD_CUSTOMER", "J") & " on d.f12 = j.pk_customer"
                sc = sc & " left join " & fn_TBName("BD_SUPPLIER", "K") & " on d.f13= K.Pk_Supplier"
                sc = sc & " Where (A.PK_ACCOUNTINGBOOK='" & fn_SQLText(m_PK_Org_AccountingBook) & "')"
                sc = sc & " And (A.YEAR='" & CurYear & "')"
                sc = sc & " And (A.PERIOD='00')"
                sc = sc & " And (E.CODE is not null "
                sc = sc & " or G.CODE is not null "
                sc = sc & " or H.CODE is not null "
                sc = sc & " or J.CODE is not null "
                sc = sc & " or K.CODE is not null )"
                sc = sc & " group by C.CODE,C.balanorient,E.Code,G.CODE,H.CODE,J.CODE,K.CODE"
                sc = sc & " order by 1,2,3,4,5,6,7"

            Else
                ' For a later start period, the account totals still come from period '00', while
                ' the item part takes every period below BegPeriod.
                sc = "Select C.CODE"
                For i = 1 To iMaxProjectCount
                    sc = sc & ",NULL"
                Next
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"
                sc = sc & " From " & fn_TBName("GL_BALANCE", "A")
                sc = sc & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sc = sc & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
                sc = sc & " Where (A.PK_ACCOUNTINGBOOK='" & fn_SQLText(m_PK_Org_AccountingBook) & "')" & " And (A.YEAR='" & CurYear & "') And (A.PERIOD='00')"
                sc = sc & " GROUP BY C.CODE,C.balanorient"
                sc = sc & " union all "
                sc = sc & " Select C.CODE"
                sc = sc & " ,E.CODE"
                sc = sc & " ,G.CODE"
                sc = sc & " ,H.CODE"
                sc = sc & " ,J.CODE"
                sc = sc & " ,K.CODE"
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.LOCALDEBITAMOUNT - A.LOCALCREDITAMOUNT)) as QCJE"
                sc = sc & " ,(case when C.balanorient = '1' then -1 else 1 end)*sum((A.DEBITQUANTITY - A.CREDITQUANTITY)) as QCSL"
                sc = sc & " From " & fn_TBName("GL_BALANCE", "A")
                sc = sc & " Left Join " & fn_TBName("BD_ACCASOA", "B") & " On A.PK_ACCASOA=B.PK_ACCASOA"
                sc = sc & " Left Join " & fn_TBName("BD_ACCOUNT", "C") & " On B.PK_ACCOUNT=C.PK_ACCOUNT"
                sc = sc & " Left Join " & fn_TBName("GL_DOCFREE1", "D") & " On A.ASSID=D.ASSID"
                sc = sc & " left join " & fn_TBName("ORG_DEPT", "E") & " On D.f1 = E.Pk_Dept "
                sc = sc & " left join " & fn_TBName("BD_CUST_SUPPLIER", "G") & " on D.f4 = G.Pk_Cust_Sup"
                sc = sc & " left join " & fn_TBName("BD_CUST_SUPPLIER", "H") & " on D.F5 = h.pk_cust_sup"
                sc = sc & " left join " & fn_TBName("BD_CUSTOMER", "J") & " on d.f12 = j.pk_customer"
                sc = sc & " left join " & fn_TBName("BD_SUPPLIER", "K") & " on d.f13= K.Pk_Supplier"
                sc = sc & " Where (A.PK_ACCOUNTINGBOOK='" & fn_SQLText(m_PK_Org_AccountingBook) & "')"
                sc = sc & " And (A.YEAR='" & CurYear & "')"
                ' Periods compare as two-digit strings: BegPeriod 4 gives '04', so '00' through
                ' '03' are included.
                sc = sc & " And (A.PERIOD < '" & Format(BegPeriod, "00") & "')"
                sc = sc & " And (E.CODE is not null "
                sc = sc & " or G.CODE is not null "
                sc = sc & " or H.CODE is not null "
                sc = sc & " or J.CODE is not null "
                sc = sc & " or K.CODE is not null )"
                sc = sc & " group by C.CODE,C.balanorient,E.Code,G.CODE,H.CODE,J.CODE,K.CODE"
                sc = sc & " order by 1,2,3,4,5,6,7"

            End If
            ' iMaxProjectCount is passed along with the query, matching its five item columns.
            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, sc, TranPgr, , iMaxProjectCount) = False Then Exit Function
            If TranPgr.Stoped = True Then Exit Function
            TranPgr.AddStep()
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Lists the book's voucher lines for CurYear and periods BegPeriod to EndPeriod. The five item
    ''' codes come in the same order as in the balance export, and the first column is a NULL
    ''' placeholder.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sc As String
        OnTranGLVoucher = False
        sc = ""
        sc = "SELECT NULL"
        sc = sc & " ,voucher.prepareddate"
        sc = sc & " ,voucher.period"
        sc = sc & " ,vouType.Name as vouType"
        sc = sc & " ,voucher.NUM"
        sc = sc & " ,voucher.attachment"
        sc = sc & " ,detail.ACCOUNTCODE"
        sc = sc & " ,E.CODE"
        sc = sc & " ,G.CODE"
        sc = sc & " ,H.CODE"
        sc = sc & " ,J.CODE"
        sc = sc & " ,K.CODE"
        sc = sc & " ,detail.explanation"
        sc = sc & " ,detail.localdebitamount"
        sc = sc & " ,detail.localcreditamount"
        sc = sc & " ,detail.debitquantity"
        sc = sc & " ,detail.creditquantity"
        sc = sc & " ,voucher.billmaker"
        sc = sc & " From " & fn_TBName("gl_voucher", "voucher")
        sc = sc & " Left Join " & fn_TBName("gl_detail", "detail") & " On voucher.pk_voucher=detail.pk_voucher"
        sc = sc & " Left Join " & fn_TBName("GL_DOCFREE1", "Free") & " On detail.Assid=Free.Assid"
        sc = sc & " Left Join " & fn_TBName("bd_vouchertype", "vouType") & " on voucher.pk_vouchertype = vouType.Pk_Vouchertype"
        ' The voucher-type filter sits in the join, so a voucher whose type belongs to another org
        ' keeps its lines with a null type name.
        sc = sc & " and ((vouType.PK_ORG='GLOBLE00000000000000') Or (vouType.PK_ORG='" & fn_SQLText(m_PK_Corp) & "'))"
        sc = sc & " left join " & fn_TBName("ORG_DEPT", "E") & " On Free.f1 = E.Pk_Dept "
        sc = sc & " left join " & fn_TBName("BD_CUST_SUPPLIER", "G") & " on Free.f4 = G.Pk_Cust_Sup"
        sc = sc & " left join " & fn_TBName("BD_CUST_SUPPLIER", "H") & " on Free.F5 = h.pk_cust_sup"
        sc = sc & " left join " & fn_TBName("BD_CUSTOMER", "J") & " on Free.f12 = j.pk_customer"
        sc = sc & " left join " & fn_TBName("BD_SUPPLIER", "K") & " on Free.f13= K.Pk_Supplier"
        sc = sc & " Where (voucher.PK_ACCOUNTINGBOOK='" & fn_SQLText(m_PK_Org_AccountingBook) & "')"
        sc = sc & " And (voucher.year='" & CurYear & "')"
        ' Discarded vouchers and rows with a non-zero dr flag are left out.
        sc = sc & " And (voucher.discardflag <> 'Y' )"
        sc = sc & " And (voucher.dr = 0 )"
        ' Periods compare as two-digit strings; periods 1 to 12 give between '01' and '12'.
        sc = sc & " And (voucher.period between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "' )"
        ' Testing detail.dr in WHERE also drops vouchers that have no detail rows, because their
        ' detail columns are null.
        sc = sc & " And (detail.dr = 0 )"
        ' Rows are ordered by period, type name and number, then prepared date.
        sc = sc & " Order By 3,4,5,2"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, _
        mFormInfo.MyP8Client, sc, TranPgr, , iMaxProjectCount) = False Then Exit Function
        If TranPgr.Stoped = True Then Exit Function
        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function

#End Region

End Class
