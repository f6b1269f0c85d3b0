' Exports general-ledger data for companies stored in SQL Server databases. OnLoadTree connects to
' "master", lists each database that holds a LEDGERTABLE, and adds one child node per company read
' from COMPANYINFO. Selecting a company node loads its years and months. On transfer, GetNode
' walks the checked company nodes and runs OnTranBatch for each one. OnMyTranProc then writes the
' define file, periods, project types, projects, accounts, balances and vouchers through
' mExportClass. State moves between these methods only through form fields: vAcct, sDBName,
' m_sConn, CurYear, BegPeriod and EndPeriod.
Imports CommLib
Imports CommLib.clsExportTran
Imports CommLib.clsFormExpand
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports SysProg
Imports p8Form
Imports p8Form.clsForm
Imports p8Form.clsProStep
Imports System.Math


Public Class frmMSDynamicsAXSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the collection type, export info and database type set in OnP8Start, plus the shared
    ''' client whose ConnectionString and CommandText every query overwrites.
    ''' </summary>
    Dim mFormInfo As clsForm = New clsForm
    ''' <summary>
    ''' Row of the selected company from the "AcctData" table; column 0 is the company id that every
    ''' query filters on through dataareaid.
    ''' </summary>
    Dim vAcct As DataRow
    Dim m_sFile As String
    Dim pAvi As CommLib.clsProgress

    ''' <summary>
    ''' These three are copied from the globals when the form is built, and OnMyTranProc copies them
    ''' again before each export so the latest user selection is used.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim iExportInfo As ArrayList = mArrExportInfo

    Dim m_DataBaseType As eDataBaseType
    Dim m_sConn As String
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType and passed on to the account, balance and voucher exports.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    ''' <summary>
    ''' Database name of the current tree node; OnLoadAcct returns nothing while it is empty.
    ''' </summary>
    Dim sDBName As String

    Dim mAcct As String

    Dim colParent As String
    Dim strCATEGORY As String
    Dim dictData

    ''' <summary>
    ''' Sets the form to collect from a database, with financial export info only and SQL Server as
    ''' the only database type, then hands the filled form info to the base.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo err

        Dim array As ArrayList


        Exit Function
err:

    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Ignores the database list passed in and gives the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim mdiname As ArrayList = New ArrayList
        mdiname.Add(m_sFile)
        MyBase.OnTranTableProc(mdiname, v)
    End Sub

    ''' <summary>
    ''' Stops when input checks fail. Otherwise it builds a one-bar progress display, sizes its
    ''' steps from clsProStep, exports every checked company through GetNode, and then calls
    ''' OnTranBatchOK once at the end.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As clsProStep = New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        GetNode(TVItems)
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Depth-first walk over the tree. A node that is checked, has no children and is tagged with a
    ''' DataRow is a company, and it is exported at once through iniTranPar. Any other node is
    ''' searched further, so companies under every database node are reached in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim nNode As TreeNode
        For Each nNode In e.Nodes
            If nNode.Checked = True AndAlso nNode.Nodes.Count = 0 AndAlso nNode.Tag.GetType Is GetType(DataRow) = True Then
                GetNode = True
                iniTranPar(nNode)
            Else
                GetNode(nNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Rebuilds the per-company state that the export queries read: the company row, database name,
    ''' company id and connection string. It also takes the company name from the node text, then
    ''' runs the batch for this company.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        ' A company node's Tag is the DataRow from OnLoadAcct, and its parent's Tag is the
        ' database name string.
        vAcct = IIf(IsNothing(e.Tag) = True, "", e.Tag)
        sDBName = CType(e.Parent.Tag, String)
        mAcct = CType(vAcct(0), String)

        If bolConWithServer = True Then
            ' Connecting through a chosen server name leaves instance and port empty; otherwise
            ' the IP, instance and port fields are used.
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Node text is "id|name", built by the second column of OnLoadAcct, so element 1 after the
        ' split is the name. For example, "AB|Alpha Ltd" gives "Alpha Ltd".
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        OnTranBatch()

    End Function

    ''' <summary>
    ''' Builds a two-level tree. The top level holds databases, each tagged with its name; below
    ''' each sits one node per company, tagged with its DataRow. A database whose company query
    ''' returns no rows keeps its node but gets no children.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo err

        TVItems.Nodes.Clear()

        Dim dtacct As DataTable
        Dim myarr As ArrayList = OnLoadDB()
        If myarr.Count = 0 Then Exit Sub
        Dim dtDB As DataTable = myarr(0)
        If dtDB.Rows.Count = 0 Then Exit Sub

        Dim i As Integer
        Dim k As Integer
        For i = 0 To dtDB.Rows.Count - 1
            Dim DBguid As TreeNode = TVItems.Nodes.Add(dtDB.Rows(i)(0))
            DBguid.Tag = dtDB.Rows(i)(0)

            ' sDBName and m_sConn must point at this database before OnLoadAcct runs, because it
            ' reads both fields.
            sDBName = dtDB.Rows(i)(0)
            If bolConWithServer = True Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If

            dtacct = OnLoadAcct()
            If IsNothing(dtacct) = True OrElse dtacct.Rows.Count = 0 Then Continue For

            ' This table name tells OnLoadTreeItem that a node's DataRow is a company row.
            dtacct.TableName = "AcctData"
            For k = 0 To dtacct.Rows.Count - 1
                ' Column 1, "id|name", becomes the node text.
                Dim AcctGuid As TreeNode = DBguid.Nodes.Add(dtacct.Rows(k)(1))
                AcctGuid.Tag = dtacct.Rows(k)
            Next
            DBguid.Expand()

        Next
        ' Marks companies as sitting on the first level below the root before the first company is
        ' selected.
        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)
        Exit Sub
err:

    End Sub

    ''' <summary>
    ''' Runs only for company nodes (DataRow tags from the "AcctData" table). It points the shared
    ''' client at that company's database, then reloads years and periods. OnLoadYear must run
    ''' before OnLoadPeriod, since the period query uses the year in mFormInfo.iBegYear.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo err
        Dim mTreenode As TreeNode
        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) = True Then
            If CType(e.Tag, DataRow).Table.TableName = "AcctData" Then
                vAcct = IIf(IsNothing(e.Tag) = True, "", e.Tag)
                e.Nodes.Clear()
                sDBName = CType(e.Parent.Tag, String)
                mAcct = CType(vAcct(0), String)

                If InStr(e.Text, "|") > 0 Then
                    sCompanyName = Trim(Split(e.Text, "|")(1))
                Else
                    sCompanyName = Trim(e.Text)
                End If

                If bolConWithServer = True Then
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If

                mFormInfo.MyP8Client.ConnectionString = m_sConn

                OnLoadYear(0, 0)
                OnLoadPeriod(Nothing)


            End If
        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Connects to "master" and asks xSQL_FindDB for databases that contain LEDGERTABLE. When none
    ''' are found it shows a "database does not exist" error and still returns the empty list, which
    ''' OnLoadTree checks.
    ''' </summary>
    Private Function OnLoadDB() As ArrayList
        On Error GoTo err
        Dim arr As New ArrayList

        If bolConWithServer = True Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        arr = xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "LEDGERTABLE")
        If arr.Count = 0 Then
            MsgBox("数据库不存在!", MsgBoxStyle.Critical)
        End If
        Return arr
err:

        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    ''' <summary>
    ''' Returns companies with a non-blank name as three columns: the id, "id|name" for the node
    ''' text, and the name. It returns Nothing when no database is set or no rows come back. It uses
    ''' the m_sConn set by the caller.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo err
        Dim strSQL As String = ""
        Dim dtacct As DataTable = Nothing

        OnLoadAcct = dtacct
        If sDBName = "" Then Exit Function

        strSQL = strSQL & " select dataareaid"
        strSQL = strSQL & ",dataareaid+'|'+name"
        strSQL = strSQL & ",name"
        strSQL = strSQL & " from COMPANYINFO "
        strSQL = strSQL & " where rtrim(name)<>''"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL
        dtacct = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtacct) = True OrElse dtacct.Rows.Count = 0 Then
            Exit Function
        End If

        Return dtacct
err:

        MsgBox(Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function


    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        ' An aggregate without GROUP BY always returns one row. A company with no postings yields
        ' NULL years, which is treated the same as no year data.
        Dim strSQL As String = "select distinct  min(year(transdate)),max(year(transdate)) "
        strSQL = strSQL & "from LEDGERTRANS"
        ' Any single quote in the company id is doubled so the value stays inside the SQL string
        ' literal.
        strSQL = strSQL & " Where dataareaid = '" & Replace(CStr(vAcct(0)), "'", "''") & "'"
        mFormInfo.MyP8Client.CommandText = strSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim dtYear As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtYear) = True OrElse dtYear.Rows.Count = 0 OrElse IsDBNull(dtYear.Rows(0)(0)) = True Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
            Exit Function
        End If

        ' The first and last years with postings become the year range offered to the user.
        iStartYear = xFormat(dtYear.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing)
        iEndYear = xFormat(dtYear.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing)


        MyBase.OnLoadYear(iStartYear, iEndYear)

    End Function
    ''' <summary>
    ''' Offers the distinct months that have postings in the chosen year, in ascending order. For
    ''' example, postings only in months 1, 2 and 5 give the list 1, 2, 5. If there are no postings,
    ''' it shows an error and does not fill the list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim strSQL As String
        Dim dtPeriod As Object
        Dim arrTmp As New ArrayList

        CurYear = mFormInfo.iBegYear
        strSQL = "select distinct month(transdate) from LEDGERTRANS"
        strSQL = strSQL & " Where dataareaid='" & Replace(CStr(vAcct(0)), "'", "''") & "' " & ""
        strSQL = strSQL & " and year(transdate)=" & CurYear
        strSQL = strSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = strSQL
        dtPeriod = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dtPeriod) = True OrElse dtPeriod.Rows.Count = 0 Then
            MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If
        Dim i As Integer
        For i = 0 To dtPeriod.Rows.Count - 1
            arrTmp.Add(dtPeriod.Rows(i).Item(0))
        Next i
        MyBase.OnLoadPeriod(arrTmp)
    End Function

    ''' <summary>
    ''' Writes the period file as monthly periods for CurYear; the constants 12 and 0 are passed
    ''' through unchanged. A progress step is added only if the export succeeds and the user has not
    ''' stopped it.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim Strsql As String = ""

        OnTranPeriod = False

        Strsql = ""

        If mExportClass.xExportPeriod(sExportPath, CommLib.clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
        Exit Function
    End Function

    ''' <summary>
    ''' Empty SQL is passed, so the project-type file is written without data from the source
    ''' database.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim Strsql As String = ""

        OnTranProjectType = False
        iMaxProjectCount = 0
        Strsql = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, Strsql, pAvi) = False Then
            Exit Function
        End If

        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
        Exit Function
    End Function

    ''' <summary>
    ''' Like OnTranProjectType, the project file is written from empty SQL.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim Strsql As String = ""

        OnTranProject = False
        Strsql = ""

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, Strsql, pAvi) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
        Exit Function
    End Function


    ''' <summary>
    ''' Builds the chart of accounts with a parent, level and leaf flag worked out from
    ''' account-number prefixes. With accounts 1001, 100101 and 10010101, the row for 10010101 finds
    ''' 1001 and 100101 as shorter prefixes. MAX picks 100101 as its parent, the level is 2+1=3, and
    ''' the leaf flag is 1 because no longer account starts with it. The row for 1001 gets parent
    ''' '', level 1 and leaf flag 0.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim Strsql As String = ""

        OnTranAccount = False
        Strsql = ""
        Strsql = Strsql & "select t1.accountnum,t1.accountname,left(t1.accountnum,1)"
        ' Balance direction: accounts starting with '1' or '4' get 1, all others -1. The same rule
        ' signs the balances in OnTranGLBal.
        Strsql = Strsql & ",case when left(t1.accountnum,1)='1' or left(t1.accountnum,1)='4' then 1 else -1 end"
        Strsql = Strsql & ",0"
        Strsql = Strsql & ",(SELECT isnull(MAX(accountnum),'') FROM [LEDGERTABLE] WHERE dataareaid=t1.dataareaid and t1.accountnum LIKE accountnum + '%' and t1.accountnum>accountnum)"
        Strsql = Strsql & ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM [LEDGERTABLE] WHERE dataareaid=t1.dataareaid and t1.accountnum LIKE accountnum + '%' and t1.accountnum>accountnum)"
        Strsql = Strsql & ",(SELECT case when count(*)=0 then 1 else 0 end FROM [LEDGERTABLE] WHERE dataareaid=t1.dataareaid and accountnum LIKE t1.accountnum  + '%' and accountnum>t1.accountnum)"


        Strsql = Strsql & "from [LEDGERTABLE] t1 "

        Strsql = Strsql & "where t1.dataareaid='" & Replace(CStr(vAcct(0)), "'", "''") & "' "
        Strsql = Strsql & "order by 1"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, Strsql, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
        Exit Function
    End Function

    ''' <summary>
    ''' Exports account balances. In the per-period mode it writes one block per period from
    ''' BegPeriod to EndPeriod, passing True for every period after the first. In the other mode it
    ''' writes only the opening balance before BegPeriod.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim Strsql As String = ""
        Dim iPeriod As Integer
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For iPeriod = BegPeriod To EndPeriod
                ' The outer query right-joins every account onto the union of opening balances and
                ' period movements. The prefix LIKE then adds each posting into every account
                ' whose number starts the posted one. A posting on 100101 therefore counts for
                ' both 1001 and 100101, and accounts without postings still appear with zeros.
                Strsql = "select ta.accountnum," & iPeriod & ",sum(isnull(fbeg,0)),sum(isnull(fbegqty,0)),sum(isnull(fDR,0)),sum(isnull(fCR,0)),sum(isnull(fDRqty,0)),sum(isnull(fCRqty,0)) from " & Chr(13)
                Strsql = Strsql & " (" & Chr(13)
                Strsql = Strsql & "select t2.accountnum as facctno" & Chr(13)
                Strsql = Strsql & ",(sum(debit)-sum(credit))*(case when left(t2.accountnum,1)='1' or left(t2.accountnum,1)='4' then 1 else -1 end) as fbeg" & Chr(13)
                Strsql = Strsql & ",0 as fbegqty"
                Strsql = Strsql & ",0 as fDR"
                Strsql = Strsql & ",0 as fCR"
                Strsql = Strsql & ",0 as fDRqty"
                Strsql = Strsql & ",0 as fCRqty"
                Strsql = Strsql & " from" & Chr(13)
                ' Debit takes amountmst when crediting=0. Credit takes -amountmst when
                ' crediting=1, so a credit posted as -500 is reported as 500.
                Strsql = Strsql & " (select dataareaid,accountnum,case when crediting=0 then amountmst else 0 end as debit,case when crediting=1 then -amountmst else 0 end as credit" & Chr(13)
                Strsql = Strsql & " from [LEDGERTRANS]" & Chr(13)
                Strsql = Strsql & " where dataareaid='" & Replace(CStr(vAcct(0)), "'", "''") & "' " & Chr(13)
                ' Format(iPeriod,"00") makes period 3 into "03", so the opening balance covers
                ' postings before the first day of month 3 of CurYear.
                Strsql = Strsql & " and transdate<'" & CurYear & "-" & Format(iPeriod, "00") & "-01' ) t1" & Chr(13)
                Strsql = Strsql & " left join [LEDGERTABLE] t2 on t2.accountnum=t1.accountnum and t2.dataareaid=t1.dataareaid " & Chr(13)
                Strsql = Strsql & " group by t2.accountnum,t2.debcredproposal " & Chr(13)
                Strsql = Strsql & Chr(13) & " union all " & Chr(13)
                Strsql = Strsql & "select t2.accountnum as facctno" & Chr(13)
                Strsql = Strsql & ",0 as fbeg" & Chr(13)
                Strsql = Strsql & ",0 as fbegqty"
                Strsql = Strsql & ",sum(debit) as fDR"
                Strsql = Strsql & ",sum(credit) as fCR"
                Strsql = Strsql & ",0 as fDRqty"
                Strsql = Strsql & ",0 as fCRqty"
                Strsql = Strsql & " from" & Chr(13)
                Strsql = Strsql & " (select dataareaid,accountnum,case when crediting=0 then amountmst else 0 end as debit,case when crediting=1 then -amountmst else 0 end as credit" & Chr(13)
                Strsql = Strsql & " from [LEDGERTRANS]" & Chr(13)
                Strsql = Strsql & " where dataareaid='" & Replace(CStr(vAcct(0)), "'", "''") & "' " & Chr(13)
                ' Movements cover only postings in month iPeriod of CurYear, which keeps them
                ' apart from the opening part above.
                Strsql = Strsql & " and year(transdate)=" & CurYear & " and month(transdate)=" & iPeriod & " ) t1" & Chr(13)
                Strsql = Strsql & " left join [LEDGERTABLE] t2 on t2.accountnum=t1.accountnum and t2.dataareaid=t1.dataareaid " & Chr(13)
                Strsql = Strsql & " group by t2.accountnum,t2.debcredproposal " & Chr(13) & " ) b" & Chr(13)
                Strsql = Strsql & " right join [LEDGERTABLE] ta on rtrim(b.facctno) like rtrim(ta.accountnum)+'%'"
                Strsql = Strsql & " where ta.dataareaid='" & Replace(CStr(vAcct(0)), "'", "''") & "' " & Chr(13)
                Strsql = Strsql & " group by ta.accountnum" & Chr(13)
                Strsql = Strsql & " order by 1"

                If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Strsql, pAvi, iPeriod <> BegPeriod) = False Then
                    Exit Function
                End If
            Next iPeriod
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        Else
            ' Single opening balance per posted account, as of the first day of BegPeriod; the
            ' third column is a fixed 0.
            Strsql = "select t2.accountnum" & Chr(13)
            Strsql = Strsql & ",(sum(debit)-sum(credit))*(case when left(t2.accountnum,1)='1' or left(t2.accountnum,1)='4' then 1 else -1 end) as begbal" & Chr(13)
            Strsql = Strsql & ",0"

            Strsql = Strsql & " from" & Chr(13)
            Strsql = Strsql & " (select dataareaid,accountnum,case when crediting=0 then amountmst else 0 end as debit,case when crediting=1 then -amountmst else 0 end as credit" & Chr(13)

            Strsql = Strsql & " from [LEDGERTRANS]" & Chr(13)
            Strsql = Strsql & " where dataareaid='" & Replace(CStr(vAcct(0)), "'", "''") & "' " & Chr(13)
            Strsql = Strsql & " and transdate<'" & CurYear & "-" & Format(BegPeriod, "00") & "-01' ) t1" & Chr(13)
            Strsql = Strsql & " left join [LEDGERTABLE] t2 on t2.accountnum=t1.accountnum and t2.dataareaid=t1.dataareaid " & Chr(13)
            Strsql = Strsql & " group by t2.accountnum,t2.debcredproposal " & Chr(13)
            Strsql = Strsql & " order by 1"

            If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, Strsql, pAvi, , iMaxProjectCount) = False Then
                Exit Function
            End If

            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
        Exit Function
    End Function

    ''' <summary>
    ''' Exports one line per LEDGERTRANS posting of the company in CurYear whose month lies between
    ''' BegPeriod and EndPeriod inclusive. Each line carries a fixed voucher-type text, the voucher
    ''' number, the account, the text, and the debit and credit split by the same rule as the
    ''' balances. Ordering by month, type and voucher keeps each voucher's lines together.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim Strsql As String = ""

        OnTranGLVoucher = False
        Strsql = ""

        Strsql = Strsql & "select null"
        Strsql = Strsql & ",transdate"
        Strsql = Strsql & ",month(transdate)"
        Strsql = Strsql & ",'记账凭证'"
        Strsql = Strsql & ",voucher"
        Strsql = Strsql & ",0"
        Strsql = Strsql & ",t1.accountnum"
        Strsql = Strsql & ",txt"
        Strsql = Strsql & ",case when t1.crediting=0 then t1.amountmst else 0 end"
        Strsql = Strsql & ",case when t1.crediting=1 then -t1.amountmst else 0 end"
        Strsql = Strsql & ",0"
        Strsql = Strsql & ",0" ''qty
        Strsql = Strsql & ",''  " ''unit
        Strsql = Strsql & "from LEDGERTRANS t1 "
        Strsql = Strsql & "left join [LEDGERTABLE] t2 on t2.accountnum=t1.accountnum and t2.dataareaid=t1.dataareaid "
        Strsql = Strsql & "where t1.dataareaid='" & Replace(CStr(vAcct(0)), "'", "''") & "' "

        Strsql = Strsql & "and year(transdate)=" & CurYear & " "
        Strsql = Strsql & "and month(transdate) between " & BegPeriod & " and " & EndPeriod & " "
        Strsql = Strsql & "order by 3,4,5"

        If mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, Strsql, pAvi, , iMaxProjectCount) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
        Exit Function
    End Function

    ''' <summary>
    ''' Runs one company's export. It writes the define file first, then each financial file that
    ''' the user selected, in a fixed order. On success it calls OnExportOK. Any runtime error is
    ''' written to the log in the export folder and the method returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo err
        OnMyTranProc = False

        Dim strTmp As String
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")

        ' The period count passed is EndPeriod-BegPeriod+1, so for periods 3 to 5 it is 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        pAvi.xAddStep()

        ' A step that returns False stops the later ones, and the export is not finished.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) = True Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) = True Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) = True Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) = True Then
                If Not OnTranProject() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) = True Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) = True Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) = True Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If
        mExportClass.OnExportOK()
        Return True

err:
        xWriteLogs(sExportPath, "导出数据失败:" + Err.Description)
        Exit Function
    End Function

    ''' <summary>
    ''' The selected file types are kept in an ArrayList, so the enum is turned into a number with
    ''' Val before Contains compares it.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Trims trailing spaces from the table name, appends the company id held in mAcct, and adds
    ''' the alias after a space when one is given. For example, ("LEDGERTRANS ", "t") with mAcct
    ''' "AB" gives "LEDGERTRANSAB t".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName & mAcct
        If sAliasName <> "" Then
            fn_TBName = fn_TBName & " " & sAliasName
        End If
    End Function

End Class
