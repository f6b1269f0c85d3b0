' Lists the accounting databases on a SQL Server and exports the chosen ones' periods, projects,
' accounts, balances and vouchers to files through the shared export class. Connecting to master,
' the form finds every database that holds an AAComIn table and shows each one as a tree node
' tagged with a row of database name and company name. Selecting a node points the shared client
' at that database and loads its year range and periods 1 to 12. OnTranProc walks the checked leaf
' nodes, and for each one iniTranPar reconnects and calls the base OnTranBatch. OnMyTranProc
' writes the define file and then each selected export file in a fixed order. m_sConn, mDBName and
' vAcct are shared between these steps, and the client's ConnectionString is whatever the last
' method to run assigned.
Imports CommLib

Public Class frmPSCWSQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' OnP8Start fills this in; its MyP8Client is the one client every query here uses, and several
    ''' methods reassign its ConnectionString.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress
#Region "参数"


    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' These three start from the globals when the form is created. OnMyTranProc reloads them
    ''' before each export, and OnLoadPeriod overwrites BegPeriod and EndPeriod with 1 and 12.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' OnTranProjectType resets this to 0. The account export, the yearly balance export and the
    ''' voucher export then pass it on, and nothing else in this class sets it.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' OnLoadTreeItem, iniTranPar and OnGetCompanyName set this. OnLoadYear reads it to query the
    ''' selected database.
    ''' </summary>
    Private m_sConn As String
    Private BegDate As String
    Private EndDate As String
    Private mDBName As String = ""
#End Region


    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)

        ' The base is called once with Nothing and then again after mFormInfo is filled in:
        ' collection from a database, financial export only, SQL Server only.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase

        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Returns an empty list, so no search results are offered.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim i As New ArrayList

        Return i
    End Function

    ''' <summary>
    ''' Returns False on both the normal path and the error path.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrExit
        Return False
        Exit Function
ErrExit:
    End Function
    Public Function OnLoadAcct() As DataTable
        On Error GoTo Herr

        Dim vdt As New DataTable, strSQL As String = ""

        ' Both load types produce the same table, because this hands straight off to
        ' OnLoadAcctMore.
        Return OnLoadAcctMore()

        Exit Function
Herr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo Herr

        Dim vReBldDT As DataTable = Nothing
        Dim vdt As New DataTable, dbdt As DataTable, RowT As DataRow, strSQL As String

        ' The connection targets master so the server's databases can be searched. When
        ' bolConWithServer is set, the server name from cobServer is used; otherwise IP, instance
        ' and port are used.
        If bolConWithServer Then
            strSQL = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            strSQL = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = strSQL

        ' The first table that xSQL_FindDB returns for "AAComIn" supplies candidate database names
        ' in its first column.
        dbdt = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "AAComIn", 0).Item(0)

        vdt = New DataTable
        vdt.TableName = "AcctData"
        vdt.Columns.Add("Database")
        vdt.Columns.Add("CompanyName")

        ' When nothing is found, the empty AcctData table is dropped and Nothing is returned,
        ' which leaves the tree empty in OnLoadTree.
        If IsNothing(dbdt) OrElse dbdt.Rows.Count = 0 Then
            MsgBox("无普实财务软件帐套信息!", MsgBoxStyle.Information, "")
            Return vReBldDT
        End If

        For i As Integer = 0 To dbdt.Rows.Count - 1

            ' Rows whose name formats to an empty string get no node.
            If CommLib.clsComm.xFormat(dbdt.Rows(i).Item(0)) = "" Then
                Continue For
            End If


            RowT = vdt.NewRow

            RowT("Database") = CommLib.clsComm.xFormat(dbdt.Rows(i).Item(0))
            ' OnGetCompanyName opens each database in turn and reassigns m_sConn and the client's
            ' connection. After the loop the client points at the last database listed, not at
            ' master.
            RowT("CompanyName") = OnGetCompanyName(CommLib.clsComm.xFormat(dbdt.Rows(i).Item(0)))

            vdt.Rows.Add(RowT)

        Next

        Return vdt

        Exit Function
Herr:
        ' Errors show a message and return Nothing, the same as finding no databases.
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return vReBldDT
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base gets 0,0 before the query and the found range afterwards. When the query finds
        ' no years, BegYear and EndYear stay 0, so the base gets 0,0 again.
        MyBase.OnLoadYear(0, 0)

        '根据输入条件,加载年度树

        On Error GoTo Herr
        Dim EndYear As Integer, BegYear As Integer


        Dim strSQL As String

        ' Without GROUP BY this returns a single row, so Rows(0) and the last row are the same row
        ' and the ORDER BY changes nothing. When GLVou is empty, min and max are NULL, and the
        ' year-lost message is shown.
        strSQL = "SELECT min(year(DocDate)),max(year(DocDate))"
        strSQL = strSQL + " FROM GLVou "
        strSQL = strSQL + " order by 1"


        ' m_sConn must already name the selected database; OnLoadTreeItem sets it before calling
        ' this.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL

        Dim vDt As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vDt) OrElse vDt.Rows.Count = 0 OrElse IsDBNull(vDt.Rows(0).Item(0)) OrElse IsDBNull(vDt.Rows(0).Item(1)) Then
            MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            BegYear = vDt.Rows(0).Item(0)
            EndYear = vDt.Rows(vDt.Rows.Count - 1).Item(1)
        End If

        MyBase.OnLoadYear(BegYear, EndYear)

        Exit Function
Herr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean

        On Error GoTo Herr
        MyBase.OnLoadPeriod(Nothing)

        Dim i As Integer, vItem As New ArrayList, BegYear As Integer
        BegYear = mFormInfo.iBegYear

        ' The period list is always 1 to 12, twelve entries, whatever arrPeriod or the year holds.
        BegPeriod = 1
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            vItem.Add(i)
        Next

        MyBase.OnLoadPeriod(vItem)
        Exit Function
Herr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo Herr
        MyBase.OnLoadTree(Nothing)

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()


        Dim vDT As DataTable = Nothing

        ' Both load types end in OnLoadAcctMore; any other load type leaves vDT as Nothing.
        If m_eLoadType = p8Form.frmP8Form.eLoadType.Acct Then
            vDT = OnLoadAcct()
        ElseIf m_eLoadType = p8Form.frmP8Form.eLoadType.AcctMore Then
            vDT = OnLoadAcctMore()
        End If
        ' vDT is Nothing when the load type matches neither branch, or when no ledgers were found;
        ' the tree then stays empty.
        If vDT Is Nothing Then Exit Sub
        Dim vitemc As System.Windows.Forms.TreeNode

        For i As Integer = 0 To vDT.Rows.Count - 1
            ' The node shows column 1, the company name, which is "" when that database's AAComIn
            ' has no rows. The tag keeps the whole row for OnLoadTreeItem and iniTranPar.
            vitemc = TVItems.Nodes.Add(vDT.Rows(i).Item(1))
            vitemc.Tag = vDT.Rows(i)
        Next

        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub
Herr:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        Dim strSQL As String = ""
        ' Only nodes tagged with a DataRow are acted on; any other node is ignored.
        If e.Tag.GetType Is GetType(System.Data.DataRow) Then

            vAcct = CType(e.Tag, DataRow)
            ' Column 0 of the tag row is the database name that the connection below opens.
            mDBName = vAcct.Item(0)
            If bolConWithServer Then
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")

            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Dim CompanyName As String = vAcct.Item(1)

            ' An empty company name falls back to the node's own text.
            If CompanyName <> "" Then
                txtCustName.Text = CompanyName
            Else
                txtCustName.Text = e.Text
            End If

            ' The connection must be set before this call, because OnLoadYear queries through
            ' m_sConn.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        Else


        End If

    End Sub
    ''' <summary>
    ''' 循环处理的入口
    ''' 整个数据采集过程分为多个循环,本程序只用到一次循环
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean

        vAcct = CType(e.Tag, DataRow)
        mDBName = vAcct.Item(0)
        ' Text containing "|" keeps the trimmed second piece, so "X | Y" gives "Y"; otherwise the
        ' whole trimmed text is used.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")

        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' The client has just been reconnected to this node's database, so the base batch works
        ' against it.
        MyBase.OnTranBatch()

    End Function
    Private Function GetNode(ByVal e) As Boolean

        ' e has no declared type, so this call is late-bound, and one routine takes either the
        ' TreeView or a TreeNode.
        For Each aNode As System.Windows.Forms.TreeNode In e.Nodes

            ' A checked leaf tagged with a DataRow starts a transfer for its database. Every other
            ' node is searched recursively, so checked leaves under unchecked parents are still
            ' found.
            If aNode.Checked = True AndAlso aNode.Nodes.Count = 0 AndAlso aNode.Tag.GetType Is GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(aNode)
            Else
                GetNode(aNode)
            End If

        Next
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' A failed input check stops the transfer before any progress bar is created.
        If MyBase.OnCheckInput() = False Then Return False


        ' The single-bar progress object is kept in pAvi and in mFormInfo.TranPgr. Each export
        ' step checks it for a stop request and advances it.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)

        mFormInfo.TranPgr = pAvi


        Dim vProStep As New p8Form.clsProStep(Me)

        pAvi.xSetProgressStep(vProStep.OnGetSetp, 0)


        ' Runs one transfer for each checked database before the base's batch completion call.
        GetNode(Me.TVItems)

        MyBase.OnTranBatchOK()

    End Function
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False



        ' These are reloaded from the globals so each database's export uses the current year and
        ' period choice.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo


        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; for periods 3 to 5 that is 3. If the
        ' define file fails, the method returns False and nothing else is exported.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu _
            , sExportPath _
            , mFormInfo.eDataBaseType _
            , iExportInfo _
            , EndPeriod - BegPeriod + 1 _
            , CurYear, BegPeriod, EndPeriod _
            , "", 0, 0, "", "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        ' Every file below is written only when financial info was chosen and its own type is
        ' selected. Any failure or stop returns False before OnExportOK runs.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) Then

                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If


            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function
    ''' <summary>
    ''' 已检查
    ''' </summary>
    ''' <returns></returns>
    Private Function OnTranPeriod() As Boolean
        Dim strSQL As String = ""
        OnTranPeriod = False

        strSQL = ""


        If mExportClass.xExport_ToFile(sExportPath _
            , clsExportTran.eExportFileType.iExportPeriod _
            , mFormInfo.MyP8Client _
            , strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        ' A stop requested on the progress bar ends the step with False before the step count
        ' advances. The other export steps follow the same pattern.
        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        OnTranProjectType = False
        ' Resetting this here means the account, yearly balance and voucher exports that follow
        ' all pass 0.
        iMaxProjectCount = 0


        strSQL = " "

        If mExportClass.xExport_ToFile(sExportPath _
            , clsExportTran.eExportFileType.iExportProjectType _
            , mFormInfo.MyP8Client _
            , strSQL _
            , pAvi _
            , False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        OnTranProject = False


        strSQL = ""

        If mExportClass.xExport_ToFile(sExportPath _
           , clsExportTran.eExportFileType.iExportProject _
           , mFormInfo.MyP8Client _
           , strSQL, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        OnTranAccount = False

        strSQL = " SELECT AccID"
        strSQL = strSQL + ",AccName"
        strSQL = strSQL + ",AccTypeID"
        strSQL = strSQL + ",AccDirect"
        strSQL = strSQL + ",0"
        ' A one-character ParentID is exported as '' and treated as no parent, so "1" becomes ''.
        ' Column 5 is a constant 0, and IsDetail 'Y' becomes 1, anything else 0.
        strSQL = strSQL + ",case when len(ParentID)=1 then '' else ParentID end "
        strSQL = strSQL + ",NLevel "
        strSQL = strSQL + ",case when IsDetail='Y' then 1 else 0 end  "
        strSQL = strSQL + " from GLAccHi"
        ' Accounts come from the GLAccHi rows of CurYear only.
        strSQL = strSQL + " where PeriodYear='" & CurYear & "'"
        strSQL = strSQL + " order by 1 "


        If mExportClass.xExport_ToFile(sExportPath _
                      , clsExportTran.eExportFileType.iExportAccount2 _
                      , mFormInfo.MyP8Client _
                      , strSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranAccount = True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""
        OnTranGLBal = False
        ' OnIsZZGLBal chooses between one query per period and a single query for the year's
        ' opening balance.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For iPeriod As Integer = BegPeriod To EndPeriod
                strSQL = " select ga.accid"

                'Begin 獲取該會計科目的金額(該科目及其所有子科目)
                strSQL = strSQL + "," & iPeriod
                strSQL = strSQL + ",sum(OrignBalance)"
                strSQL = strSQL + ",sum(OrignQty)"
                strSQL = strSQL + ",sum(CurDebit)"
                strSQL = strSQL + ",sum(CurCredit)"
                strSQL = strSQL + ",sum(CurInQty)"
                strSQL = strSQL + ",sum(CurOutQty)"

                ''END 獲取該會計科目的金額(該科目及其所有子科目)

                strSQL = strSQL + " from  GLAcc ga"
                ' The LIKE join matches an account and every account whose ID starts with it, so
                ' each parent's sums include all its descendants.
                strSQL = strSQL + " inner join AAFinFa af on af.AccID like ga.AccID+'%'"
                strSQL = strSQL + " where af.PeriodYear='" & CurYear & "'"
                ' ABSID is the year followed by the two-digit period; for period 3 that is CurYear
                ' then "03".
                strSQL = strSQL + " and af.ABSID='" & CurYear & iPeriod.ToString("00") & "'"

                strSQL = strSQL + " group by ga.accid"
                strSQL = strSQL + " order by 1 "

                If mExportClass.xExport_ToFile(sExportPath _
                              , clsExportTran.eExportFileType.iExportGLBal _
                              , mFormInfo.MyP8Client _
                              , strSQL, pAvi, iPeriod > BegPeriod, 1, "") = False Then
                    Exit Function
                End If

                If pAvi.xStoped() Then
                    Exit Function
                End If

            Next
            ' All the periods together advance the progress by a single step.
            pAvi.xAddStep()
        Else
            strSQL = " select ga.accid"

            'Begin 獲取該會計科目的金額(該科目及其所有子科目)
            strSQL = strSQL + ",sum(OrignBalance)"
            strSQL = strSQL + ",sum(OrignQty)"

            ''END 獲取該會計科目的金額(該科目及其所有子科目)

            strSQL = strSQL + " from  GLAcc ga"
            strSQL = strSQL + " inner join AAFinFa af on af.AccID like ga.AccID+'%'"
            strSQL = strSQL + " where af.PeriodYear='" & CurYear & "'"
            ' Here ABSID is the bare year. The HAVING clause drops accounts whose summed opening
            ' balance is 0.
            strSQL = strSQL + " and af.ABSID='" & CurYear & "'"

            strSQL = strSQL + " group by ga.accid"
            strSQL = strSQL + " Having Sum(OrignBalance) <> 0"
            strSQL = strSQL + " order by 1 "

            If mExportClass.xExport_ToFile(sExportPath _
                          , clsExportTran.eExportFileType.iExportGLBal _
                          , mFormInfo.MyP8Client _
                          , strSQL, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If

            If pAvi.xStoped() Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If


        OnTranGLBal = True
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""


        OnTranGLVoucher = False


        ' Column 0 is exported as an empty string, column 2 holds the period as the last two
        ' characters of AbsID, and Qty fills two columns.
        strSQL = " select ''"

        strSQL = strSQL + ",gl.DocDate"
        strSQL = strSQL + ",RIGHT(gl.AbsID,2)"
        strSQL = strSQL + ",gv.VouSeriesName"
        strSQL = strSQL + ",gla.DocNum"
        strSQL = strSQL + ",AtteNum"
        strSQL = strSQL + ",gla.AccID"
        strSQL = strSQL + ",gla.SumInfo"
        strSQL = strSQL + ",gla.Debit"
        strSQL = strSQL + ",gla.Credit"
        strSQL = strSQL + ",gla.Qty"
        strSQL = strSQL + ",gla.Qty"
        strSQL = strSQL + ",gl.OwnerName"


        strSQL = strSQL + " from  GLVoua gla"
        strSQL = strSQL + " left join  GLVou gl on gla.DocEntry =gl.DocEntry"
        strSQL = strSQL + " left join GLVouSe gv  on gv.VouSeriesID =gl.VouSeriesID"
        ' A voucher line with no matching GLVou header has a NULL DocDate, so this condition
        ' removes it despite the left join.
        strSQL = strSQL + " where year(gl.DocDate)='" & CurYear & "'"
        ' Both bounds are zero-padded, so the string comparison follows numeric order; periods 3
        ' to 11 compare as '03' to '11'.
        strSQL = strSQL & " and  RIGHT(gl.AbsID,2) between '" & BegPeriod.ToString("00") & "' and '" & EndPeriod.ToString("00") & "'"

        If mExportClass.xExport_ToFile(sExportPath _
                                  , clsExportTran.eExportFileType.iExportGLVoucher _
                                  , mFormInfo.MyP8Client _
                                  , strSQL, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped() Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function


    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Tests whether this file type is among those selected in mclsExportFileType, using the
        ' value Val returns for the enum.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' This builds the connection from cobServer, or from IP, instance and port, as
    ''' bolConWithServer says. It returns the first CompnyName in sort order, or "" when AAComIn
    ''' has no rows.
    ''' </summary>
    Private Function OnGetCompanyName(ByVal sDBName As String) As String
        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        Dim strSQL As String
        strSQL = "SELECT CompnyName FROM AAComIn order by 1"

        ' This reassigns the shared client, so later queries by the caller run against sDBName
        ' until the connection is set again.
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        mFormInfo.MyP8Client.CommandText = strSQL
        Dim vDt As DataTable = mFormInfo.MyP8Client.GetDataTable()
        If IsNothing(vDt) OrElse vDt.Rows.Count = 0 Then
            Return ""
        End If
        Return vDt.Rows(0).Item(0)
    End Function
End Class
