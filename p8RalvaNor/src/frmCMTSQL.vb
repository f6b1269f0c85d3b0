' Connects to a SQL Server instance, lists as accounts the user databases that contain a user
' table named IdxBill, and exports inventory data from a chosen account to files for a year and
' month range. OnLoadTree fills the tree through OnLoadAcctMore. Choosing a node sets vAcct and
' calls OnLoadYear, which queries that database for its span of bill years. OnTranProc points the
' shared MyP8Client at each checked database, sets sCompanyName and calls the base batch routine.
' OnMyTranProc copies the year and period settings into fields and then writes the define file and
' each selected inventory file in a fixed order. Every query shares MyP8Client's ConnectionString
' and CommandText, so each query depends on the connection string set just before it.
Imports Microsoft.VisualBasic.ControlChars

Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.clsExportTran

Imports SysProg



Partial Public Class frmCMTSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the settings handed to the base form, plus the MyP8Client that runs every query in
    ''' this form.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_DataBaseType As eDataBaseType
    Public m_LoadType As eLoadType = eLoadType.Acct
    ''' <summary>
    ''' The current account row from OnLoadAcctMore. Column 1 is the text shown in the tree, and
    ''' column 2 is the database name placed in connection strings.
    ''' </summary>
    Private vAcct As DataRow
    Private pAvi As CommLib.clsProgress

    ''' <summary>
    ''' CurYear, BegPeriod and EndPeriod are set in OnMyTranProc before any export runs. The list,
    ''' buy and sale queries then build their date filters from them.
    ''' </summary>
    Private CurYear As Integer
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList

    ''' <summary>
    ''' Calls the base with Nothing first, then again with the filled settings. This limits the form
    ''' to SQL Server sources and to inventory export only.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Inv}

        mFormInfo.eDataBaseType = eDataBaseType.eDB_SQLServer
        m_DataBaseType = mFormInfo.eDataBaseType

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList

        On Error GoTo err

        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err

        Exit Function
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Public Overrides Sub OnLoadTreeItem(ByVal vTreeNode As System.Windows.Forms.TreeNode)
        ' Only rows placed in Tag by OnLoadTree are handled. The year range is reloaded for the
        ' new account before its name is shown.
        If (vTreeNode.Tag.GetType() Is GetType(System.Data.DataRow)) Then
            Dim tmpR As DataRow = vTreeNode.Tag
            vAcct = tmpR

            OnLoadYear(0, 0)

            Me.txtCustName.Text = tmpR.Item(1)
        End If
    End Sub

    ''' <summary>
    ''' Only the Acct and AcctMore load types build a table, and both end up in OnLoadAcctMore. Any
    ''' other type, or a load that failed and returned Nothing, leaves the tree untouched.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        Dim tmpTable As DataTable

        If m_LoadType = eLoadType.Acct Then
            tmpTable = OnLoadAcct()
        ElseIf m_LoadType = eLoadType.AcctMore Then
            tmpTable = OnLoadAcctMore()
        Else
            tmpTable = Nothing
        End If

        If tmpTable Is Nothing Then Exit Sub

        Dim i As Integer
        Dim tmpN As TreeNode

        Me.TVItems.Nodes.Clear()

        If tmpTable.Rows.Count <> 0 Then
            For i = 0 To tmpTable.Rows.Count - 1
                tmpN = Me.TVItems.Nodes.Add(tmpTable.Rows(i).Item(1))
                tmpN.Tag = tmpTable.Rows(i)
            Next i
        Else
            MsgBox("帐套信息不存在!", MsgBoxStyle.Critical, "")
            Exit Sub
        End If

        ' By default the first account is checked and made current, so the year range and name
        ' fields match it.
        If (Me.TVItems.Nodes.Count > 0) Then
            Me.TVItems.Nodes.Item(0).Checked = True
            vAcct = tmpTable.Rows(0)

            OnLoadYear(0, 0)

            Me.txtCustName.Text = vAcct.Item(1)
        End If

        Me.TVItems.ExpandAll()
    End Sub
    Private Function OnLoadAcct() As DataTable

        ' If the load raises an error, the error text is shown and the function falls through to
        ' return Nothing, which OnLoadTree treats as nothing to load.
        On Error GoTo err
        Return OnLoadAcctMore()
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    Private Function OnLoadAcctMore() As DataTable

        On Error GoTo err
        Dim tmpConnStr As String
        ' bolConWithServer decides how the server is addressed: by the name in cobServer, or by IP
        ' address, instance and port. The same choice is repeated in OnLoadYear and OnTranProc.
        If bolConWithServer Then
            tmpConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            tmpConnStr = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        Dim strSQL As String
        strSQL = "SELECT name "
        strSQL &= "FROM sysdatabases "
        ' The first query runs against master and lists every database except the system and
        ' sample ones, compared in upper case.
        strSQL &= "WHERE UPPER(name) not in ('MASTER','MODEL','MSDB','NORTHWIND','PUBS','TEMPDB') "
        strSQL &= "ORDER BY 1"

        Dim tmpTable As New DataTable
        tmpTable.TableName = "ACCTDATA"
        tmpTable.Columns.Add("AcctNum")
        tmpTable.Columns.Add("AcctName")
        tmpTable.Columns.Add("Database")

        mFormInfo.MyP8Client.CommandText = strSQL
        mFormInfo.MyP8Client.ConnectionString = tmpConnStr
        Dim tmpDBs As DataTable = mFormInfo.MyP8Client.GetDataTable
        Dim i As Integer

        ' Builds one SELECT per database and joins them with UNION ALL. For databases A and B this
        ' gives "SELECT 'A' as db,COUNT(*) as count,'A' as account FROM [A].dbo.sysobjects WHERE
        ' ..." followed by the same for B. Quotes are doubled inside the literals, and closing
        ' brackets are doubled inside the identifiers.
        strSQL = ""
        For i = 0 To tmpDBs.Rows.Count - 1
            If strSQL <> "" Then
                strSQL &= " UNION ALL "
            End If
            Dim tmpDBName As String = tmpDBs.Rows(i)(0).ToString
            strSQL &= "SELECT '" & tmpDBName.Replace("'", "''") & "' as db,"
            strSQL &= "COUNT(*) as count,"
            strSQL &= "'" & tmpDBName.Replace("'", "''") & "' as account "
            strSQL &= "FROM [" & tmpDBName.Replace("]", "]]") & "].dbo.sysobjects "
            strSQL &= "WHERE xtype='U' and UPPER(name)='IDXBILL'"
        Next i
        ' Keeps only the databases that hold a user table named IDXBILL, so count is 0 or 1 for
        ' each one.
        strSQL = "SELECT * FROM (" & strSQL & ") a WHERE a.count>0"
        mFormInfo.MyP8Client.CommandText = strSQL
        tmpDBs = mFormInfo.MyP8Client.GetDataTable

        For i = 0 To tmpDBs.Rows.Count - 1
            Dim tmpR As DataRow = tmpTable.NewRow

            ' Both the account number and the shown name are the database name. Column 2 keeps the
            ' database name for the connection strings.
            tmpR.Item("AcctNum") = tmpDBs.Rows(i)(2)
            tmpR.Item("AcctName") = tmpDBs.Rows(i)(2)
            tmpR.Item("Database") = tmpDBs.Rows(i)(0)

            tmpTable.Rows.Add(tmpR)
        Next i

        Return tmpTable
err:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' The base is first reset with 0 and 0. The year range then comes from the earliest and latest
    ''' bill dates in IdxBill of the current account's database.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        Dim strSQL As String = ""
        Dim useConn As String
        Dim tmpTable As New DataTable

        strSQL = "SELECT max(year(rqi)),min(year(rqi)) "
        strSQL &= "FROM IdxBill"

        If bolConWithServer Then
            useConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct.Item(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            useConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct.Item(2), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = useConn
        mFormInfo.MyP8Client.CommandText = strSQL
        tmpTable = mFormInfo.MyP8Client.GetDataTable

        ' MAX and MIN over an empty IdxBill return one row of NULLs. In that case the base stays
        ' at the 0 and 0 reset.
        If IsDBNull(tmpTable.Rows(0).Item(0)) OrElse IsDBNull(tmpTable.Rows(0).Item(1)) Then Exit Function

        Dim maxYear As Integer = tmpTable.Rows(0).Item(0)
        Dim minYear As Integer = tmpTable.Rows(0).Item(1)
        ' The minimum is passed first. Bills spread over three consecutive years pass the first of
        ' them and the last of them, in that order.
        MyBase.OnLoadYear(minYear, maxYear)

    End Function

    ''' <summary>
    ''' Offers periods 1 to 12 whatever year is chosen, and takes CurYear from the start year in the
    ''' settings.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        MyBase.OnLoadPeriod(Nothing)

        Dim tmpArry As New ArrayList
        Dim i As Integer, From As Long, End_ As Long

        CurYear = mFormInfo.iBegYear
        From = 1
        End_ = 12

        For i = From To End_
            tmpArry.Add(i)
        Next

        MyBase.OnLoadPeriod(tmpArry)
    End Function


    ''' <summary>
    ''' Validates the input first. It then creates a two-bar progress display whose step total comes
    ''' from clsProStep.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then Exit Function

        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iDoubleBarWithTime, Me)
        mFormInfo.TranPgr = pAvi

        Dim tmpStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(tmpStep.OnGetSetp, 0)

        Dim i As Integer
        For i = 0 To Me.TVItems.Nodes.Count - 1
            If Me.TVItems.Nodes(i).Checked = True Then
                ' Each checked account gets its own connection and company name before the base
                ' batch routine runs for it.
                vAcct = IIf(IsNothing(Me.TVItems.Nodes(i).Tag), "", Me.TVItems.Nodes(i).Tag)
                If bolConWithServer Then
                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct.Item(2), cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    mFormInfo.MyP8Client.ConnectionString = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, vAcct.Item(2), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                sCompanyName = vAcct.Item(1)

                OnTranBatch()
            End If
        Next i

        ' Runs once, after every checked account has been processed.
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Returns False on the first step that fails or is stopped, and OnExportOK is then skipped. It
    ''' returns True only after every selected file has been written.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False

        ' The export settings are copied into fields here, because the OnTran functions read these
        ' fields rather than the base values.
        CurYear = iCurYear

        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        pAvi.xSetTipText("正在创建主文件...")
        ' The define file is told how many periods are covered. BegPeriod 3 and EndPeriod 5 give 5
        ' - 3 + 1 = 3.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        pAvi.xAddStep()


        ' Inventory files are written only when inventory export was selected. Each file is
        ' written only if CheckExportFile lists its type, and the order below is the order the
        ' files are produced.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Inv) = True Then

            If CheckExportFile(eExportFileType.iExportICType) = True AndAlso Not OnTranICType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICCate) = True AndAlso Not OnTranICCate() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICItem) = True AndAlso Not OnTranICItem() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICStock) = True AndAlso Not OnTranICStock() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICBussType) = True AndAlso Not OnTranICBussType() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICBal) = True AndAlso Not OnTranICBal() Then Exit Function
            If CheckExportFile(eExportFileType.iExportICList) = True AndAlso Not OnTranICList() Then Exit Function
            If CheckExportFile(eExportFileType.iExportIC_Buy) = True AndAlso Not OnTranICBuy() Then Exit Function
            If CheckExportFile(eExportFileType.iExportIC_Sale) = True AndAlso Not OnTranICSale() Then Exit Function

        End If
        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Tests whether the user's list of chosen file types contains the given type.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Writes this file through xExportZeroFile without a query. Like every OnTran function here,
    ''' it returns False on a write failure or a stop request, and adds a progress step only on
    ''' success.
    ''' </summary>
    Private Function OnTranICType() As Boolean

        OnTranICType = False

        If mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICType, pAvi) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICType = True
    End Function

    Private Function OnTranICCate() As Boolean

        OnTranICCate = False

        Dim tmpStr As String

        ' Categories are BaseProduct rows that have children (sonCount not 0). Items are the leaf
        ' rows, so the two files split one table between them.
        tmpStr = "SELECT class_id,"    '分类号
        tmpStr &= "mcheng "               '分类名称
        tmpStr &= "FROM BaseProduct "
        tmpStr &= "WHERE sonCount<>0"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICCate, mFormInfo.MyP8Client, tmpStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICCate = True
    End Function

    Private Function OnTranICItem() As Boolean

        OnTranICItem = False

        Dim tmpStr As String

        ' Leaf products become items, with parent_id as their category. Spec, tax rates and
        ' reference cost are written as constants because they are not read from the table.
        tmpStr = "SELECT class_id,"     '存货编号
        tmpStr &= "mcheng,"                '存货名称
        tmpStr &= "parent_id,"             '所属分类码
        tmpStr &= "'',"             '存货规格
        tmpStr &= "gge,"               '主计量单位
        tmpStr &= "dwei,"                   '计量单位组
        tmpStr &= "0,"                   '进项税率
        tmpStr &= "0,"                    '销项税率
        tmpStr &= "0,"                   '参考成本
        tmpStr &= "2 "                   '存货属性
        tmpStr &= "FROM BaseProduct "
        tmpStr &= "WHERE SonCount=0"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICItem, mFormInfo.MyP8Client, tmpStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICItem = True
    End Function

    Private Function OnTranICStock() As Boolean

        OnTranICStock = False

        Dim tmpStr As String

        tmpStr = "SELECT id,"      '仓库编号
        tmpStr &= "mcheng "                '仓库名称
        tmpStr &= "FROM BaseStorage "
        ' Exports only leaf storage rows that are not system rows.
        tmpStr &= "WHERE SonCount=0 AND sysrow=0"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICStock, mFormInfo.MyP8Client, tmpStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICStock = True
    End Function

    Private Function OnTranICBussType() As Boolean

        OnTranICBussType = False

        Dim tmpStr As String

        ' Business types are a fixed set of five rows built from literals, with no table read.
        ' Their codes are the bill-number prefixes that the list, buy and sale queries take with
        ' LEFT(bhao,2).
        tmpStr = "SELECT 'JH','进货','进货单' "
        tmpStr &= "UNION ALL SELECT 'JHT','进货退货','进货退货单' "
        tmpStr &= "UNION ALL SELECT 'XS','销售','销售出库单' "
        tmpStr &= "UNION ALL SELECT 'XST','销售退货','销售退货单' "
        tmpStr &= "UNION ALL SELECT 'QC','存货','出入库单据'"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICBussType, mFormInfo.MyP8Client, tmpStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICBussType = True
    End Function


    ''' <summary>
    ''' Written through xExportZeroFile, in the same way as the type file.
    ''' </summary>
    Private Function OnTranICBal() As Boolean

        OnTranICBal = False

        If mExportClass.xExportZeroFile(sExportPath, eExportFileType.iExportICBal, pAvi) = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranICBal = True
    End Function
    Private Function OnTranICList() As Boolean
        OnTranICList = False

        Dim tmpStr As String

        ' Every stock line is joined to its bill header. The business type is the first two
        ' characters of the bill number, and the fields that are not read are written as empty
        ' strings or zeros.
        tmpStr = "SELECT NULL,"
        tmpStr &= "LEFT(b.bhao,2),"    '业务类型
        tmpStr &= "b.bhao,"             '单据编号
        tmpStr &= "b.rqi,"              '单据日期
        tmpStr &= "b.s_id,"                '部门编码
        tmpStr &= "'',"                   '收付款单位客户客商编码
        tmpStr &= "'',"                   '业务员
        tmpStr &= "a.p_id,"               '存货编码
        tmpStr &= "a.jge,"                  '单芥
        tmpStr &= "a.sliang,"               '数量
        tmpStr &= "a.je,"                 '金额
        tmpStr &= "0,"                     '税率
        tmpStr &= "0,"                   '税额
        tmpStr &= "a.bzhu,"                '备注
        tmpStr &= "'' "                  '仓库编码
        tmpStr &= "FROM BillStore a "
        tmpStr &= "LEFT JOIN IdxBill b ON a.bill_id=b.id "
        ' With CurYear, BegPeriod 3 and EndPeriod 5, the filter keeps bills dated in months 3 to 5
        ' of CurYear. Lines without a matching IdxBill have a NULL rqi and fail the filter.
        tmpStr &= "WHERE year(b.rqi)=" & CurYear & " AND month(b.rqi) BETWEEN " & BegPeriod & " AND " & EndPeriod & ""
        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportICList, mFormInfo.MyP8Client, tmpStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICList = True
    End Function
    Private Function OnTranICBuy() As Boolean

        OnTranICBuy = False

        Dim tmpStr As String

        ' Purchase lines use the same column layout as sales. Currency is fixed to RMB at rate 1,
        ' and the other party's name comes from BaseClient through the bill header.
        tmpStr = "SELECT NULL,"
        tmpStr &= "b.rqi,"               '单据日
        tmpStr &= "LEFT(b.bhao,2),"    '业务类型
        tmpStr &= "b.bhao,"             '发票号
        tmpStr &= "'',"                     '对方单位编码
        tmpStr &= "c.mcheng,"                '对方单位
        tmpStr &= "'RMB',"                 '币种
        tmpStr &= "1,"                     '汇率
        tmpStr &= "a.p_id,"               '存货编码
        tmpStr &= "a.sliang,"                     '数量
        tmpStr &= "a.dwei_idx," '20100829 对应非金额式帐的单芥组,保留暂时使用单芥 
        tmpStr &= "a.jge," '单芥
        tmpStr &= "a.je,"            '金额
        tmpStr &= "1,"                     '税率
        tmpStr &= "a.slv,"  '增值值税税率
        tmpStr &= "a.se,"                   '增值值税税额
        tmpStr &= "a.bzhu,"                   '摘要
        tmpStr &= "a.Org_id,"                  '仓库
        ' The leading space in " FROM" keeps the empty-string column separate from the keyword.
        tmpStr &= "''"                  '科目编码
        tmpStr &= " FROM BillBuy a "
        tmpStr &= "LEFT JOIN IdxBill b ON a.bill_id=b.id "
        tmpStr &= "LEFT JOIN BaseClient c ON b.c_id=c.id "
        tmpStr &= "WHERE year(b.rqi)=" & CurYear & " AND month(b.rqi) BETWEEN " & BegPeriod & " AND " & EndPeriod & ""

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, tmpStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICBuy = True
    End Function
    ''' <summary>
    ''' Same columns, joins and date filter as OnTranICBuy, read from BillSale instead of BillBuy.
    ''' </summary>
    Private Function OnTranICSale() As Boolean

        OnTranICSale = False

        Dim tmpStr As String

        tmpStr = "SELECT NULL,"
        tmpStr &= "b.rqi,"               '单据日
        tmpStr &= "LEFT(b.bhao,2),"    '业务类型
        tmpStr &= "b.bhao,"             '发票号
        tmpStr &= "'',"                     '对方单位编码
        tmpStr &= "c.mcheng,"                '对方单位
        tmpStr &= "'RMB',"                 '币种
        tmpStr &= "1,"                     '汇率
        tmpStr &= "a.p_id,"               '存货编码
        tmpStr &= "a.sliang,"                     '数量
        tmpStr &= "a.dwei_idx," '20100829 对应非金额式帐的单芥组,保留暂时使用单芥 
        tmpStr &= "a.jge," '单芥
        tmpStr &= "a.je,"            '金额
        tmpStr &= "1,"                     '税率
        tmpStr &= "a.slv,"  '增值值税税率
        tmpStr &= "a.se,"                   '增值值税税额
        tmpStr &= "a.bzhu,"                   '摘要
        tmpStr &= "a.Org_id,"                  '仓库
        tmpStr &= "'' "                  '科目编码
        tmpStr &= "FROM BillSale a "
        tmpStr &= "LEFT JOIN IdxBill b ON a.bill_id=b.id "
        tmpStr &= "LEFT JOIN BaseClient c ON b.c_id=c.id "
        tmpStr &= "WHERE year(b.rqi)=" & CurYear & " AND month(b.rqi) BETWEEN " & BegPeriod & " AND " & EndPeriod & ""

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, tmpStr, pAvi, False, 1, "") = False Then
            Exit Function
        End If

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        OnTranICSale = True
    End Function

End Class
