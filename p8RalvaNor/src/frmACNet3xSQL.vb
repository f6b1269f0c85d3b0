' Lists accounting sets kept in SQL Server databases and exports the chosen ones' periods,
' accounts, balances and vouchers to files. GetAcctTable finds every database holding a ZTXX table
' and builds one row per account set, and OnLoadTree shows these rows as checkable nodes.
' Selecting a node stores its row in vAcct, whose first five columns (prefix, name, database,
' start year, start month) drive every later query. OnTranProc runs OnTranBatch once for each
' checked node, which leads to OnMyTranProc. OnMyTranProc runs the export steps in a fixed order
' and stops at the first one that fails or is cancelled.
Imports CommLib.DBExpand
Imports CommLib.clsComm
Imports p8Form.frmP8Form.eLoadType
Imports CommLib.clsExportTran.eExportFileType
Imports CommLib.clsFormExpand
Imports p8Form.clsProStep
Imports CommLib.ModPub
Imports CommLib.clsFileExpand
Imports CommLib.clsProgress
Imports p8Form.clsP8Sql
Imports p8Form
Public Class frmACNet3xSQL
    Inherits frmP8Form
    Private mFormInfo As New clsForm

    ''' <summary>
    ''' Only SQL Server is offered in OnP8Start, so this always holds eDB_SQLServer when passed to
    ''' the connection-string and export helpers.
    ''' </summary>
    Private m_DataBaseType As eDataBaseType
    Private m_CollectType As eCollectType
    Public m_LoadType As eLoadType = Acct

    ''' <summary>
    ''' Row from GetAcctTable: index 0 is the table prefix (ZTID), 1 the name, 2 the database, 3 the
    ''' start year, 4 the start month.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As clsProgress
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Reset to 0 by OnTranPeriod and then passed to the account, opening-balance and voucher
    ''' exports.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private m_sConn As String

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base is started once with no settings and again at the end with the filled
        ' mFormInfo, so it sees SQL Server collection and financial export only.
        MyBase.OnP8Start(Nothing)
        'NOTE:中成/PLUS SQL数据库
        mFormInfo.eCollectType = eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer

        m_DataBaseType = mFormInfo.eDataBaseType
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Search is not offered here: this returns Nothing, and the handler only shows a message if an
    ''' error is raised.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo OnError
        Return Nothing
'------------------------------------------------------------------------------
OnError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo OnError
        Return False
'------------------------------------------------------------------------------
OnError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)
        ' Only nodes tagged with an account row react; the row becomes vAcct before OnLoadYear,
        ' because OnLoadYear reads its prefix and database.
        If vTreeNode.Tag.GetType Is GetType(DataRow) Then
            Dim tDataRowRow As DataRow = vTreeNode.Tag

            vAcct = tDataRowRow
            OnLoadYear(0, 0)
            txtCustName.Text = tDataRowRow(1)
        End If
    End Sub
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim tDataTable As DataTable
        Dim tTNode As TreeNode
        Dim iRow As Integer

        ' Acct and AcctMore both end in GetAcctTable("ZTXX"); any other load type leaves the tree
        ' empty.
        If m_LoadType = Acct Then
            tDataTable = OnLoadAcct()
        ElseIf m_LoadType = AcctMore Then
            tDataTable = OnLoadAcctMore()
        Else
            tDataTable = Nothing
        End If

        Me.TVItems.Nodes.Clear()
        If tDataTable Is Nothing Then Exit Sub
        For iRow = 0 To tDataTable.Rows.Count - 1
            ' Node text is "prefix|name", and the row itself is kept in Tag for OnLoadTreeItem and
            ' OnTranProc.
            tTNode = TVItems.Nodes.Add(tDataTable.Rows(iRow)(0) & "|" & tDataTable.Rows(iRow)(1))
            tTNode.Tag = tDataTable.Rows(iRow)
        Next

        ' The first account is checked and loaded by default, so years are shown without a click.
        If TVItems.Nodes.Count > 0 Then
            TVItems.Nodes(0).Checked = True
            vAcct = tDataTable.Rows(0)
            OnLoadYear(0, 0)
            txtCustName.Text = vAcct(1)
        End If
        TVItems.ExpandAll()
    End Sub
    Private Function OnLoadAcct() As DataTable
        On Error GoTo OnError
        Return OnLoadAcctMore()
'------------------------------------------------------------------------------
OnError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    Private Function OnLoadAcctMore() As DataTable
        On Error GoTo OnError
        Return GetAcctTable("ZTXX")
'------------------------------------------------------------------------------
OnError:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function
    ''' <summary>
    ''' Points the client at the account's own database and reads the oldest and newest KJN from its
    ''' "_Ye" table. For example, if the table holds years 3 to 5, the base is given (3, 5).
    ''' </summary>
    Public Overloads Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim tDataTable As New DataTable
        Dim strSql, m_sConn As String
        strSql = "SELECT MAX(KJN),MIN(KJN) " & _
                 "FROM " & vAcct(0) & "_Ye"
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, vAcct(2), cobServer.Text, , , txtUID.Text, txtPWD.Text)
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = strSql
        tDataTable = mFormInfo.MyP8Client.GetDataTable()

        Dim iEnd, iBeg As Integer
        ' Column 0 is MAX and column 1 is MIN, so iEnd is read before iBeg.
        iEnd = tDataTable.Rows(0)(0)
        iBeg = tDataTable.Rows(0)(1)
        MyBase.OnLoadYear(iBeg, iEnd)
    End Function
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim arrResult As New ArrayList()
        ' Periods are always months 1 to 12, whatever the year.
        CurYear = mFormInfo.iBegYear

        For i As Integer = 1 To 12
            arrResult.Add(i)
        Next

        MyBase.OnLoadPeriod(arrResult)
    End Function
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If

        pAvi = New clsProgress(iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim p8Step As New clsProStep(Me)

        pAvi.xSetProgressStep(p8Step.OnGetSetp)
        ' The connection and sCompanyName are set again for each checked account, so every
        ' OnTranBatch call reads that account's database.
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked Then
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, m_DataBaseType, vAcct(2), cobServer.Text, , , txtUID.Text, txtPWD.Text)
                '入数据库
                sCompanyName = vAcct(1)
                OnTranBatch()
            End If
        Next
        ' Runs once, after all checked accounts have been processed.
        OnTranBatchOK()
    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Copies the period and path settings from the base into fields, which the step functions
        ' below read instead of the base values.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; exporting periods 4 to 6 gives 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, _
                                               CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep()
        ' Steps run in this order, and each adds one progress step on success; if any step returns
        ' False, the rest and OnExportOK are skipped.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        Return True
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into its number so it can match the list of selected file types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    Private Function OnTranPeriod() As Boolean
        OnTranPeriod = False
        ' Exports 12 monthly periods of CurYear, whatever range was chosen.
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        iMaxProjectCount = 0
        Return True
    End Function
    Private Function OnTranProjectType() As Boolean
        OnTranProjectType = False
        ' Project types and projects are exported as empty files; nothing is read from the
        ' database.
        If Not mExportClass.xExportZeroFile(sExportPath, iExportProjectType, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True

    End Function
    Private Function OnTranProject() As Boolean
        OnTranProject = False
        If Not mExportClass.xExportZeroFile(sExportPath, iExportProject, pAvi) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranAccount() As Boolean
        OnTranAccount = False

        Dim strSql As String

        ' LEFT(KMDM,1) takes the first code character as the class, so code 1001 gives class 1.
        ' JDFX 0 maps to direction 1 and any other value to -1.
        strSql = "SELECT DISTINCT KMDM,"
        strSql &= "KMMC,"
        strSql &= "LEFT(KMDM,1),"
        strSql &= "(CASE WHEN JDFX=0 THEN 1 ELSE -1 END),"
        strSql &= "YC_S "
        strSql = strSql & "FROM " & vAcct(0) & "_Ye "
        strSql = strSql & "WHERE KJN=" & xFormat(CurYear)
        strSql &= " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, iExportAccount, mFormInfo.MyP8Client, strSql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If

        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function
    Private Function OnTranGLBal() As Boolean
        OnTranGLBal = False
        Dim strSql As String = ""


        ' The first branch exports one opening balance (YC_J) per account code. The second branch
        ' exports period-by-period figures that include YJ_J and YD_J.
        If Not OnIsZZGLBal(mFormInfo) Then
            strSql = "SELECT KMDM,"
            strSql &= "YC_J,"
            strSql &= "0 "
            strSql = strSql & "FROM " & xFormat(vAcct(0)) & "_Ye "
            strSql = strSql & "WHERE KJN=" & xFormat(CurYear)
            ' In the account's start year, balances are read from its start month (vAcct(4)); for
            ' example, start month 4 gives KJY=4. In any other year month 1 is used, and start
            ' month 1 gives the same result.
            If CurYear = xFormat(vAcct(3), iDataFormat.iInteger) Then
                If xFormat(vAcct(4), iDataFormat.iInteger) <> 1 Then
                    strSql = strSql & " AND KJY=" & xFormat(vAcct(4)) & " "
                Else
                    strSql &= " AND KJY=1 "
                End If
            Else
                strSql &= " AND KJY=1 "
            End If
            strSql &= " ORDER BY 1"

            If Not mExportClass.xExport_ToFile(sExportPath, iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, , iMaxProjectCount) Then
                Exit Function
            End If
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
        Else
            ' Runs one query per period from BegPeriod to EndPeriod, then adds one progress step
            ' like the opening-balance branch.
            For iRow As Integer = BegPeriod To EndPeriod
                strSql = "SELECT KMDM,"
                strSql &= "KJY,"
                strSql &= "YC_J,"
                strSql &= "0,"
                strSql &= "YJ_J,"
                strSql &= "YD_J,"
                strSql &= "0,"
                strSql &= "0 "
                strSql = strSql & "FROM " & xFormat(vAcct(0)) & "_Ye "
                strSql = strSql & "WHERE KJN=" & xFormat(CurYear) & " AND KJY=" & xFormat(iRow) & " "
                strSql &= "ORDER BY 1"

                ' The flag is False for BegPeriod and True for each later period, so the first
                ' query is handled apart from those that follow. The last argument is 1 here, not
                ' iMaxProjectCount.
                If Not mExportClass.xExport_ToFile(sExportPath, iExportGLBal, mFormInfo.MyP8Client, strSql, pAvi, iRow > BegPeriod, 1) Then
                    Exit Function
                End If
                If pAvi.xStoped Then
                    Exit Function
                End If
            Next
            pAvi.xAddStep()

        End If

        Return True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        OnTranGLVoucher = False

        Dim strSql As String


        ' Each detail line becomes one row. JDBZ 0 puts the amount and quantity in the debit
        ' columns, JDBZ 1 puts them in the credit columns, and any other value gives zeros. The
        ' first column is NULL and the type is a fixed text.
        strSql = "SELECT NULL,"
        strSql &= "a.PZRQ,"
        strSql &= "a.KJY,"
        strSql &= "'记账凭证',"
        strSql &= "a.PZH,"
        strSql &= "a.YSPZZS,"
        strSql &= "b.KMDM,"
        strSql &= "b.ZY,"
        strSql &= "(CASE WHEN b.JDBZ=0 THEN b.JE ELSE 0 END),"
        strSql &= "(CASE WHEN b.JDBZ=1 THEN b.JE ELSE 0 END),"
        strSql &= "(CASE WHEN b.JDBZ=0 THEN b.SL ELSE 0 END),"
        strSql &= "(CASE WHEN b.JDBZ=1 THEN b.SL ELSE 0 END),"
        strSql &= "a.ZZR "
        strSql = strSql & "FROM " & xFormat(vAcct(0)) & "_Pzgl_M a "
        strSql = strSql & "LEFT JOIN " & xFormat(vAcct(0)) & "_Pzgl_D b ON a.PZH=b.PZH "
        strSql = strSql & "WHERE a.KJN=" & xFormat(CurYear) & " AND (a.KJY BETWEEN " & xFormat(BegPeriod) & " AND " & xFormat(EndPeriod) & ") "
        ' Sorts by period, type text and voucher number (PZH).
        strSql = strSql & "ORDER BY 3,4,5"

        If Not mExportClass.xExport_ToFile(sExportPath, iExportGLVoucher, mFormInfo.MyP8Client, strSql, pAvi, , iMaxProjectCount) Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Builds the account list in three passes. It reads the database names from master, keeps the
    ''' databases that have a user table named tableName, and reads ZTID and ZTMC from each of
    ''' those. Finally it reads the current year, month and QYBZ from each account's
    ''' "&lt;ZTID&gt;_XTSZ" table.
    ''' </summary>
    Private Function GetAcctTable(ByVal tableName As String) As DataTable
        Dim tSql As String
        Dim tBaseDT As DataTable = Nothing
        Dim tTables As DataTable = Nothing

        GetAcctTable = New DataTable

        tSql = "SELECT name "
        tSql = tSql & "FROM sysdatabases "
        ' System and sample databases are skipped by name, compared in upper case.
        tSql = tSql & "WHERE UPPER(name) NOT IN ('MASTER','MODEL','MSDB','TEMPDB','PUBS','NORTHWIND')"
        mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, m_DataBaseType, "master", cobServer.Text, , , Me.txtUID.Text, txtPWD.Text)
        mFormInfo.MyP8Client.CommandText = tSql
        tBaseDT = mFormInfo.MyP8Client.GetDataTable

        tSql = ""

        Dim tDBName As String
        For i As Integer = 0 To tBaseDT.Rows.Count - 1
            tDBName = tBaseDT.Rows(i).Item(0)

            If Not tSql = "" Then tSql = tSql & " UNION ALL "

            ' Quotes are doubled inside the literal and ] is doubled inside the brackets, so
            ' database names with these characters still form valid SQL.
            tSql = tSql & "SELECT '" & tDBName.Replace("'", "''") & "',COUNT(*) "
            tSql = tSql & "FROM [" & tDBName.Replace("]", "]]") & "].dbo.sysobjects "
            ' HAVING COUNT(*)>0 drops databases without the table, so only matching databases
            ' return a row.
            tSql = tSql & "WHERE xtype='U' AND id=OBJECT_ID('[" & tDBName.Replace("]", "]]").Replace("'", "''") & "].dbo." & tableName & "') HAVING COUNT(*)>0"
        Next

        mFormInfo.MyP8Client.CommandText = tSql

        tBaseDT = mFormInfo.MyP8Client.GetDataTable

        ' With no matching database the user is told, and Nothing is returned, which leaves the
        ' tree empty.
        If tBaseDT.Rows.Count <= 0 Then
            MsgBox("没有找到账套信息")

            Return Nothing
        End If

        GetAcctTable.TableName = "AcctData"
        GetAcctTable.Columns.Add("AcctNum")
        GetAcctTable.Columns.Add("AcctName")
        GetAcctTable.Columns.Add("DataBase")

        GetAcctTable.Columns.Add("QYN")
        GetAcctTable.Columns.Add("QYY")
        GetAcctTable.Columns.Add("QYBZ")

        tSql = ""

        For i As Integer = 0 To tBaseDT.Rows.Count - 1
            If Not tSql = "" Then tSql = tSql & " UNION ALL "
            ' The database name is added as a third column, so each account row records where its
            ' tables live.
            tSql = tSql & "SELECT ZTID,ZTMC,'" & Replace(tBaseDT.Rows(i).Item(0), "'", "''") & "' FROM [" & Replace(tBaseDT.Rows(i).Item(0), "]", "]]") & "].dbo.ZTXX"
        Next
        tSql = tSql & " ORDER BY 1"

        tBaseDT = Nothing

        mFormInfo.MyP8Client.CommandText = tSql
        tBaseDT = mFormInfo.MyP8Client.GetDataTable

        Dim tDataRowRow As DataRow = Nothing

        For i As Integer = 0 To tBaseDT.Rows.Count - 1
            tDataRowRow = GetAcctTable.NewRow
            tDataRowRow("AcctNum") = tBaseDT.Rows(i).Item(0)
            tDataRowRow("AcctName") = tBaseDT.Rows(i).Item(1)
            tDataRowRow("DataBase") = tBaseDT.Rows(i).Item(2)

            ' The table name is the account's ZTID plus "_XTSZ", read from that account's own
            ' database.
            tSql = "SELECT DQKJN,DQKJY,QYBZ FROM [" & Replace(tBaseDT.Rows(i).Item(2), "]", "]]") & "].dbo." & tBaseDT.Rows(i).Item(0) & "_XTSZ"
            mFormInfo.MyP8Client.CommandText = tSql
            tTables = mFormInfo.MyP8Client.GetDataTable

            ' If the settings table is empty, the year, month and QYBZ columns stay unset for that
            ' account.
            If tTables.Rows.Count > 0 Then
                tDataRowRow("QYN") = tTables.Rows(0).Item(0)
                tDataRowRow("QYY") = tTables.Rows(0).Item(1)
                tDataRowRow("QYBZ") = tTables.Rows(0).Item(2)
            End If

            GetAcctTable.Rows.Add(tDataRowRow)
        Next
    End Function
End Class
