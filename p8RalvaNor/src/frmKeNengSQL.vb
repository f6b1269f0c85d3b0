' Reads accounting data from SQL Server databases and writes it to export files through the base
' form and the shared export class. OnLoadTree connects to master and lists the databases that
' xSQL_FindDB returns for "Zt_Name". It adds each account row from a database's Zt_Name table as a
' child node, and selecting an account loads its voucher years and months. OnTranProc walks the
' tree and, for each checked account leaf, sets the shared fields sDBName, mAcct and m_sConn and
' the client connection before calling OnTranBatch. OnMyTranProc writes the define file, then runs
' the finance steps in a fixed order, each gated by CheckExportFile and reporting to the shared
' progress object pAvi.
Imports CommLib
Imports p8Form

Partial Public Class frmKeNengSQL
    Inherits frmP8Form
    ''' <summary>
    ''' Holds the settings passed to the base form in OnP8Start, and owns MyP8Client, the single
    ''' client that every query and export step in this form runs on.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' 选择的帐套信息
    ''' </summary>
    Private vAcct As System.Data.DataRow
    ''' <summary>
    ''' Passed as the only entry of the database list that OnTranTableProc hands to the base.
    ''' </summary>
    Private m_sFile As String

    ''' <summary>
    ''' Created in OnTranProc before the tree walk; each export step reads xStoped from it and calls
    ''' xAddStep on it, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Private pAvi As clsProgress

    ''' <summary>
    ''' 默认年
    ''' </summary>
    Private CurYear As Integer = iCurYear
    ''' <summary>
    ''' 默认开始期间
    ''' </summary>
    Private BegPeriod As Integer = iBegPeriod
    ''' <summary>
    ''' 默认结束期间
    ''' </summary>
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' 选择的导出信息
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo


    ''' <summary>
    ''' 数据库类型
    ''' </summary>
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' 连接字符串
    ''' </summary>
    Private m_sConn As String

    ''' <summary>
    ''' Reset to 0 by OnTranProjectType; the account, balance and voucher steps pass this value to
    ''' xExport_ToFile.
    ''' </summary>
    Private iMaxProjectCount As Integer

    ''' <summary>
    ''' Name of the database being loaded or exported; OnLoadAcct returns Nothing while it is empty.
    ''' </summary>
    Private sDBName As String
    ''' <summary>
    ''' First column of the selected account row; fn_TBName appends it to table names.
    ''' </summary>
    Private mAcct As String
    Private colParent As String
    Private strCATEGORY As String
    Private dictData

    Public Sub New()
        MyBase.New()

        InitializeComponent()
    End Sub
    ''' <summary>
    ''' The base is first started with Nothing and then again with mFormInfo, after the collect
    ''' type, the finance-only export info and SQL Server as the only database type have been set on
    ''' it.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' The handler is jumped to only on error and does nothing, so the function returns Nothing
    ''' either way.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo hErr
        Exit Function
hErr:

    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

    End Function

    ''' <summary>
    ''' Discards the incoming list and passes the base a list holding only m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim Dbs As New ArrayList
        Dbs.Add(m_sFile)
        MyBase.OnTranTableProc(Dbs, v)
    End Sub

    ''' <summary>
    ''' Returns without exporting when OnCheckInput fails; otherwise the progress bar gets its step
    ''' count from clsProStep before any account is exported.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pTemp As New clsProStep(Me)
        pAvi.xSetProgressStep(pTemp.OnGetSetp, 0)
        GetNode(Me.TVItems)
        OnTranBatchOK()
    End Function
    ''' <summary>
    ''' Recursive walk: a checked node with no children whose Tag is a DataRow is an account leaf
    ''' and is exported; any other node is searched in turn. Accounts are exported in tree order,
    ''' one batch each. The return value is set only for leaves found directly under e.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim tn As TreeNode
        For Each tn In e.Nodes
            If tn.Checked And tn.Nodes.Count = 0 And tn.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(tn)
            Else
                GetNode(tn)
            End If
        Next
    End Function
    ''' <summary>
    ''' Puts the shared fields in the same state that OnLoadTreeItem gives a selected account, so
    ''' OnTranBatch exports the account in node e.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        ' The parent node's Tag is the database name stored by OnLoadTree.
        sDBName = e.Parent.Tag
        mAcct = vAcct(0)
        ' bolConWithServer chooses between the server name from cobServer (with empty instance and
        ' port) and the IP, instance and port boxes; OnLoadTree, OnLoadTreeItem and OnLoadDB make
        ' the same choice.
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                  mFormInfo.eDataBaseType, _
                                                  sDBName, _
                                                  Me.cobServer.Text, _
                                                  "", _
                                                  "", _
                                                  Me.txtUID.Text, _
                                                  Me.txtPWD.Text, _
                                                  "", _
                                                  "", _
                                                  "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                  mFormInfo.eDataBaseType, _
                                                  sDBName, _
                                                  Me.txtIP.Text, _
                                                  Me.txtInstance.Text, _
                                                  Me.txtPort.Text, _
                                                  Me.txtUID.Text, _
                                                  Me.txtPWD.Text, _
                                                  "", _
                                                  "", _
                                                  "")
        End If
        ' Export steps query through MyP8Client, so it must point at this account's database
        ' before the batch starts.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Text after the first "|" is the company name; for example "01 | Main" gives "Main", and
        ' text with no "|" is used whole after trimming.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        OnTranBatch()
    End Function
    ''' <summary>
    ''' 载入帐套
    ''' </summary>
    ''' <param name="sFile">不需要输入</param>
    Public Overrides Sub OnLoadTree(ByVal sFile)
        ' The handler is empty, so any error ends loading silently and leaves whatever nodes were
        ' already added.
        On Error GoTo hErr
        Me.TVItems.Nodes.Clear()


        ' An empty list here means the master query failed or found nothing; OnLoadDB has already
        ' shown a message in that case.
        Dim arDbName As ArrayList = OnLoadDB()
        If arDbName.Count = 0 Then
            Exit Sub
        End If
        ' The first list element is the table of database names; column 0 of each row is the name.
        Dim dtDbName As DataTable = arDbName(0)

        If dtDbName.Rows.Count = 0 Then
            Exit Sub
        End If

        Dim tnParent As TreeNode
        Dim tnChild As TreeNode
        Dim i As Integer
        Dim k As Integer
        For i = 0 To dtDbName.Rows.Count - 1
            tnParent = Me.TVItems.Nodes.Add(dtDbName.Rows(i)(0))
            ' The database name goes into both text and Tag; child nodes read it back through
            ' Parent.Tag.
            tnParent.Tag = dtDbName.Rows(i)(0)

            sDBName = dtDbName.Rows(i)(0)
            If Me.bolConWithServer = True Then
                ' OnLoadAcct reads m_sConn and sDBName, so both are set for this database before
                ' it is called.
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                   mFormInfo.eDataBaseType, _
                                                       sDBName, _
                                               Me.cobServer.Text, _
                                               "", _
                                               "", _
                                               Me.txtUID.Text, _
                                               Me.txtPWD.Text, _
                                               "", _
                                               "", _
                                               "")
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                      mFormInfo.eDataBaseType, _
                                                      sDBName, _
                                                      Me.txtIP.Text, _
                                                      Me.txtInstance.Text, _
                                                      Me.txtPort.Text, _
                                                      Me.txtUID.Text, _
                                                      Me.txtPWD.Text, _
                                                      "", _
                                                      "", _
                                                      "")
            End If

            Dim dataTblAcct As DataTable = OnLoadAcct()
            If IsNothing(dataTblAcct) OrElse dataTblAcct.Rows.Count = 0 Then
                ' A database with no accounts, or whose account query failed, keeps its node with
                ' no children.
                Continue For
            End If
            ' "AcctData" is the marker OnLoadTreeItem checks to recognise account rows.
            dataTblAcct.TableName = "AcctData"
            Dim dataTblRowAcct As DataRow

            For k = 0 To dataTblAcct.Rows.Count - 1
                dataTblRowAcct = dataTblAcct.Rows(k)
                ' The account query returns 帐套名称 in all three columns, so the node text (column 1)
                ' and mAcct (column 0) are the same name.
                tnChild = tnParent.Nodes.Add(dataTblRowAcct(1))
                tnChild.Tag = dataTblAcct.Rows(k)

            Next
            tnParent.Expand()
        Next
        ' Set after every database has been processed, then the first account is selected in the
        ' finished tree.
        iCompanyLevel = 1
        OnSelectFristAcct(Me.TVItems)
hErr:
    End Sub
    ''' <summary>
    ''' Only account nodes, whose Tag is a DataRow from a table named "AcctData", load anything;
    ''' database nodes carry a string Tag and only get the base calls.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        On Error GoTo hErr
        MyBase.OnLoadTreeItem(Nothing)
        If e.Tag.GetType Is GetType(DataRow) Then
            Select Case CType(e.Tag, DataRow).Table.TableName
                Case "AcctData"
                    ''系统帐套级

                    vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
                    ' Clears the node's children before the shared fields are reset for this
                    ' account.
                    e.Nodes.Clear()
                    sDBName = e.Parent.Tag
                    mAcct = vAcct(0)
                    If InStr(e.Text, "|") > 0 Then
                        sCompanyName = Trim(Split(e.Text, "|")(1))
                    Else
                        sCompanyName = Trim(e.Text)
                    End If
                    If bolConWithServer = True Then
                        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                              mFormInfo.eDataBaseType, _
                                                              sDBName, _
                                                              Me.cobServer.Text, _
                                                              "", _
                                                              "", _
                                                              Me.txtUID.Text, _
                                                              Me.txtPWD.Text, _
                                                              "", _
                                                              "", _
                                                              "")
                    Else
                        m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                              mFormInfo.eDataBaseType, _
                                                              sDBName, _
                                                              Me.txtIP.Text, _
                                                              Me.txtInstance.Text, _
                                                              Me.txtPort.Text, _
                                                              Me.txtUID.Text, _
                                                              Me.txtPWD.Text, _
                                                              "", _
                                                              "", _
                                                              "")
                    End If
                    mFormInfo.MyP8Client.ConnectionString = m_sConn

                    ' OnLoadPeriod sets no connection string, so it relies on the one set here,
                    ' and it reads mFormInfo.iBegYear; it therefore runs after OnLoadYear.
                    OnLoadYear(0, 0)
                    OnLoadPeriod(Nothing)
            End Select
        End If
        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
hErr:
        ' Any error in loading shows its description in a critical message box.
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    Private Function OnLoadDB() As ArrayList
        On Error GoTo hErr
        ' Starts as an empty list, so a caller still gets Count = 0 when an error jumps to the
        ' handler.
        OnLoadDB = New ArrayList
        Dim ConnmStr As String
        If Me.bolConWithServer = True Then
            ' Connects to the master database to list databases; the database name argument is
            ' fixed while the server fields follow bolConWithServer.
            ConnmStr = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                   mFormInfo.eDataBaseType, _
                                                   "master", _
                                               Me.cobServer.Text, _
                                               "", _
                                               "", _
                                               Me.txtUID.Text, _
                                               Me.txtPWD.Text, _
                                               "", _
                                               "", _
                                               "")
        Else
            ConnmStr = DBExpand.xGetConntionString(ModPub.ConfigData, _
                                                  mFormInfo.eDataBaseType, _
                                                  "master", _
                                                  Me.txtIP.Text, _
                                                  Me.txtInstance.Text, _
                                                  Me.txtPort.Text, _
                                                  Me.txtUID.Text, _
                                                  Me.txtPWD.Text, _
                                                  "", _
                                                  "", _
                                                  "")
        End If

        mFormInfo.MyP8Client.ConnectionString = ConnmStr
        OnLoadDB = DBExpand.xSQL_FindDB(mFormInfo.eDataBaseType, mFormInfo.MyP8Client, "Zt_Name", 0)
        ' Shows a message only when the search returns no list entries; an empty table inside the
        ' list is left for OnLoadTree to skip.
        If OnLoadDB.Count = 0 Then
            ModPub.MsgBox("数据库不存在!", MsgBoxStyle.Critical, "")
        End If
        Exit Function
hErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Function OnLoadAcct() As DataTable
        On Error GoTo hErr
        Dim sSQL As String = ""
        Dim dTbl As DataTable = Nothing

        ' Returns Nothing unless rows are found: on an empty sDBName, a null or empty result, or
        ' an error.
        OnLoadAcct = dTbl
        If sDBName = "" Then
            Exit Function
        End If
        sSQL &= " select 帐套名称"
        sSQL &= ",帐套名称"
        sSQL &= ",帐套名称"
        sSQL &= " from Zt_Name "

        ' Uses the connection built by the caller for sDBName, so OnLoadTree sets m_sConn before
        ' calling.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        dTbl = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dTbl) = False Then
            If dTbl.Rows.Count = 0 Then
                Exit Function
            End If
        Else
            Exit Function
        End If
        ' Return leaves before hErr, so the message box appears only on an error.
        Return dTbl
hErr:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is first called with 0, 0 and later with the range read from the vouchers.
        MyBase.OnLoadYear(0, 0)
        Dim sSQL As String
        ' Returns one row: the earliest and latest voucher years. With no vouchers SQL Server
        ' still returns one row, holding NULLs, so the message below shows only when no table is
        ' returned.
        sSQL = "select distinct min(year(日期)),max(year(日期)) from voucher order by 1"
        Dim DataTable As DataTable
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(DataTable) = False Then
            If DataTable.Rows.Count = 0 Then
                ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
                Exit Function
            End If
        Else
            ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        ' Both years go through xFormat as integers, with 0 passed as its last argument.
        iStartYear = clsComm.xFormat(DataTable.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
        iEndYear = clsComm.xFormat(DataTable.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)
        MyBase.OnLoadYear(iStartYear, iEndYear)
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)
        Dim ar As New ArrayList
        Dim sSQL As String
        ' The year comes from mFormInfo.iBegYear, which OnLoadPeriod reads after OnLoadYear has
        ' run.
        CurYear = mFormInfo.iBegYear

        ' Lists the distinct voucher months of that year in ascending order; vouchers in months 1,
        ' 2 and 5 give the list 1, 2, 5.
        sSQL = "select distinct month(日期) "
        sSQL &= " from voucher "
        sSQL &= " where year(日期)=" & CurYear
        sSQL &= " order by 1"
        mFormInfo.MyP8Client.CommandText = sSQL
        ' Declared without a type, so the table is used late-bound.
        Dim MyDataTable

        MyDataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(MyDataTable) = False Then
            If MyDataTable.Rows.Count = 0 Then
                ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
                Exit Function
            End If
        Else
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        For i As Integer = 0 To MyDataTable.Rows.Count - 1
            ar.Add(MyDataTable.Rows(i).Item(0))
        Next
        ' Only the months that have vouchers are offered, so gaps stay out of the list.
        MyBase.OnLoadPeriod(ar)
    End Function
#Region "导出函数部分"

#Region "期间"

    ''' <summary>
    ''' 导出期间
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        ' The steps below share one pattern: return False if the export call fails or the user
        ' stopped the progress, otherwise advance the progress by one step and return True.
        Dim sQuery As String = ""
        OnTranPeriod = False
        sQuery = ""
        ' Exports months as periods, with 12 periods and 0 passed, for CurYear.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
#End Region

    ''' <summary>
    ''' 导出项目大类信息
    ''' </summary>
    ''' <returns>True 成功 False 失败</returns>
    Private Function OnTranProjectType() As Boolean
        Dim sQuery As String = ""
        OnTranProjectType = False
        ' Sets the shared maximum to 0 before the account, balance and voucher steps, which run
        ' after this one and pass it on.
        iMaxProjectCount = 0
        sQuery = ""
        ' Passes an empty query string, False and a count of 1 to xExport_ToFile.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sQuery, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    ''' <summary>
    ''' 导出项目信息
    ''' </summary>
    ''' <returns>True 成功 False 失败</returns>
    Private Function OnTranProject() As Boolean
        Dim sQuery As String = ""
        OnTranProject = False
        sQuery = ""
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sQuery, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranProject = True
    End Function
    ''' <summary>
    ''' 导出科目信息
    ''' </summary>
    ''' <returns>True 成功 False 失败</returns>
    Private Function OnTranAccount() As Boolean
        Dim sQuery As String = ""
        OnTranAccount = False
        ' Columns: code, name, first character of the code, balance direction (1 for 借, else -1),
        ' 0, parent code, level, and leaf flag.
        sQuery = "select distinct 科目编号"
        sQuery &= " ,科目名称"
        sQuery &= " ,left(科目编号,1)"
        sQuery &= " ,case when 借贷='借' then 1 else -1 end"
        sQuery &= " ,0 "
        ' Parent: the largest code among other accounts whose code is a prefix of this one. For
        ' 100201 with accounts 10 and 1002, the string max is 1002.
        sQuery &= ",(select max(科目编号) from balance where b.科目编号 like 科目编号 + '%' and b.科目编号<>科目编号)"
        ' Level: the number of prefix accounts plus 1, so 1002 gives 1 and 100201 gives 2 when
        ' only 1002 is its prefix.
        sQuery &= ",(select count(1)+1 from balance where b.科目编号 like 科目编号 + '%' and b.科目编号<>科目编号)"
        ' Leaf flag: 1 when no other account starts with this code; 1002 gives 0 if 100201 exists.
        sQuery &= ",(select case when count(*)=0 then 1 else 0 end  from balance where 科目编号 like b.科目编号 + '%' and b.科目编号<>科目编号)"
        sQuery &= " from balance b "
        sQuery &= " order by 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sQuery, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    ''' <summary>
    ''' 导出总帐余额
    ''' </summary>
    ''' <returns>True 成功 False 失败</returns>
    Private Function OnTranGLBal() As Boolean
        Dim sQuery As String = ""
        Dim iPeriod As Integer
        OnTranGLBal = False
        ' Which branch runs is decided by clsFormExpand.OnIsZZGLBal for this form's settings.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            For iPeriod = BegPeriod To EndPeriod
                sQuery = ""
                ' Exports once per period with an empty query; the Boolean is False only for the
                ' first period and True for the rest. The stop check runs only after the whole
                ' loop.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sQuery, pAvi, iPeriod <> BegPeriod, 1, "") = False Then
                    Exit Function
                End If
            Next
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()

        Else
            ' From period 1 the stored opening amounts and quantities are used unchanged.
            If BegPeriod = 1 Then
                sQuery = "select 科目编号,"
                sQuery &= " 期初金额,"
                sQuery &= " 期初数量"
                sQuery &= " from balance "
                sQuery &= " order by 1"
            Else
                sQuery = "select "
                sQuery &= " vv.科目编号"
                ' Opening = stored opening plus (earlier debits minus earlier credits) times the
                ' direction; opening 100 with debits 30 and credits 10 gives 120 for a 借 account
                ' and 80 otherwise.
                sQuery &= " ,sum(vv.期初金额)+(sum(syjfje)-sum(sydfje))*(case when b.借贷='借' then 1 else -1 end) as QCJE"
                sQuery &= " ,sum(vv.期初数量)+(sum(syjfsl)-sum(sydfsl))*(case when b.借贷='借' then 1 else -1 end ) as QCSL"
                sQuery &= " From"
                sQuery &= " (select 科目编号"
                sQuery &= " ,期初金额"
                sQuery &= " ,期初数量"
                sQuery &= " ,0 as syjfje"
                sQuery &= " ,0 as sydfje"
                sQuery &= " ,0 as syjfsl"
                sQuery &= " ,0 as sydfsl"
                sQuery &= " From balance"
                sQuery &= " Union All"
                sQuery &= " Select b.科目编号"
                sQuery &= " ,0 as qcje"
                sQuery &= " ,0 as qcsl"
                ' Only voucher lines of CurYear with a month before BegPeriod count; with
                ' BegPeriod 4, months 1 to 3 are summed.
                sQuery &= " ,sum(case when month(日期)<" & BegPeriod & " then 借方金额 else 0 end) as syjfje"
                sQuery &= " ,sum(case when month(日期)<" & BegPeriod & " then 贷方金额 else 0 end) as sydfje"
                sQuery &= " ,sum(case when month(日期)<" & BegPeriod & " then 借方数量 else 0 end) as syjfsl"
                sQuery &= " ,sum(case when month(日期)<" & BegPeriod & " then 贷方数量 else 0 end) as sydfsl"
                ' The prefix join rolls voucher lines on child accounts into every parent account
                ' whose code is their prefix.
                sQuery &= " from voucher a right join balance b on a.科目编号 like b.科目编号 + '%'"
                sQuery &= " Where Year(日期) = " & CurYear
                ' The outer right join keeps a row for each balance account and supplies the 借贷
                ' used for the sign.
                sQuery &= " group by b.科目编号) vv right join balance b on vv.科目编号=b.科目编号"
                sQuery &= " group by vv.科目编号,b.借贷"
                sQuery &= " order by 1"
            End If
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sQuery, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
        End If

        OnTranGLBal = True
    End Function
    ''' <summary>
    ''' 导出总帐明细
    ''' </summary>
    ''' <returns>True 成功 False 失败</returns>
    Private Function OnTranGLVoucher() As Boolean
        Dim sQuery As String = ""
        OnTranGLVoucher = False
        ' Columns: null, date, month, voucher type, voucher number, attachments, account, summary,
        ' debit, credit, two zeros, preparer.
        sQuery = "select null"
        sQuery &= " ,日期"
        sQuery &= " ,month(日期)"
        sQuery &= " ,凭证类型"
        sQuery &= " ,凭证编号"
        sQuery &= " ,附件"
        sQuery &= " ,科目编号"
        sQuery &= " ,摘要"
        sQuery &= " ,借方金额"
        sQuery &= " ,贷方金额"
        sQuery &= " ,0"
        sQuery &= " ,0"
        sQuery &= " ,制证 "
        sQuery &= " from voucher "
        ' Limits lines to CurYear and months BegPeriod through EndPeriod inclusive; 3 to 5 covers
        ' three months.
        sQuery &= " where year(日期)=" & CurYear
        sQuery &= " and month(日期) between " & BegPeriod & " and " & EndPeriod
        ' Orders by date, month, voucher type and voucher number, so the lines of one voucher stay
        ' together.
        sQuery &= " order by 2,3,4,5"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sQuery, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped Then
            Exit Function
        End If
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' 导出程序主体（该函数可以根据单位变化）
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        ' Any error jumps to the log entry and returns False.
        On Error GoTo hErr
        OnMyTranProc = False
        ' Reloads year, periods, path and export info from the module values at the start of each
        ' batch, so each account uses the current selections.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The period count is EndPeriod - BegPeriod + 1; periods 3 to 5 give 3.
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") = False Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Only the finance group is handled. Its steps run in a fixed order and each is gated by
        ' CheckExportFile.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            '期间
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                ' A failed or stopped step ends the export here, so the later steps do not run.
                If Not OnTranPeriod() Then Exit Function
            End If
            '项目大类（新增）
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If
            '项目
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If
            '科目
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If
            '总帐余额
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            '总帐明细
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If

        End If


        ' Reached only when no step failed or stopped, so OnExportOK runs only after a full
        ' export.
        mExportClass.OnExportOK()
        Return True
hErr:
        ' Writes the error to the log under the export path; the function keeps its False result.
        clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Checks the numeric value of the file type against the list of file types selected for
        ' export.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' 获取使用的帐套下的制定表名
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        ' Trims trailing spaces, appends mAcct and then the alias after a space; "GL_" with mAcct
        ' "01" and alias "a" gives "GL_01 a".
        sTableName = RTrim(sTableName)
        fn_TBName = sTableName & mAcct
        If sAliasName <> "" Then
            fn_TBName &= " " & sAliasName
        End If
    End Function
#End Region

End Class
