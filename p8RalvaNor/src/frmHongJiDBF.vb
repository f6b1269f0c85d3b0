' Reads financial data from FoxPro tables whose names end in p1 and exports it through the shared
' export class. OnLoadTree turns the chosen file into one tree node whose tag is a row holding the
' file path. Selecting that node builds the connection string, scans the tables for years, and
' offers periods 1 to 12. OnTranProc walks the checked nodes, and iniTranPar points the client at
' each node's path before calling OnTranBatch. OnMyTranProc writes the define file, then the
' period, project type, project, account, balance and voucher files in that order. The fields
' vAcct, m_sConn, CurYear, BegPeriod and EndPeriod carry state between these steps, so a node must
' be loaded or prepared before its export runs.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.DBExpand
Public Class frmHongJiDBF
    Inherits p8Form.frmP8Form
    Private mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Path of the data file last passed to OnLoadTree.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row of the selected or currently exported account; column 2 (ZtFile) holds the file path
    ''' that the connection string and the table scan both depend on.
    ''' </summary>
    Private vAcct As DataRow

    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount, lDays, CurYear, BegPeriod, EndPeriod As Integer
    Private m_DataBaseType As eDataBaseType = eDataBaseType.eDB_FoxProv
    ''' <summary>
    ''' Export categories; OnMyTranProc writes the financial files only when this list contains
    ''' iExportInfo_Fin.
    ''' </summary>
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Set to 0 by OnTranProjectType and then passed to the project, account, balance and voucher
    ''' exports, so project type must run first.
    ''' </summary>
    Private iMaxProjectCount As Integer
    Private mDBName As String = ""
    Private m_sConn As String
    ''' <summary>
    ''' Filled by OnLoadYear with keys like "2023_BegPeriod" and "2023_EndPeriod", each mapping to
    ''' the two characters after the year in a table name.
    ''' </summary>
    Private dict As Generic.Dictionary(Of String, Object)

    ''' <summary>
    ''' Copies the shared year, period and export selections before the designer builds the
    ''' controls.
    ''' </summary>
    Public Sub New()
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        iExportInfo = mArrExportInfo

        InitializeComponent()

    End Sub
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        '定义窗体显示属性 不需要的的参数不用考虑
        mFormInfo.eCollectType = eCollectType.LocalFile

        ' Only the financial export category and the FoxPro database type are offered.
        mFormInfo.IntArrExportInfo = New Integer() {eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_FoxProv}

        '账套文件相关
        mFormInfo.AcctUsePath = False
        ' The pattern matches yearly tables such as 2023p1.dbf, the same name form OnTranAccount
        ' and OnTranGLVoucher build from CurYear.
        mFormInfo.AcctFile = "*p1.dbf"
        mFormInfo.AcctFileCaption = "鸿基财务数据文件 (*p1.dbf)"

        '数据文件相关

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*p1.dbf"
        mFormInfo.DataFileCaption = "鸿基财务数据文件 (*p1.dbf)"

        MyBase.OnP8Start(mFormInfo)

    End Sub

    Public Overrides Function OnP8Search() As ArrayList
        Dim oListAcctFile As New ArrayList

        Return oListAcctFile

    End Function

#Region "自动识别账套"
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean

        On Error GoTo LB

        Return (True)
LB:

    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable

        On Error GoTo LB
        Return Nothing

LB:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable

        Dim oTable As DataTable
        Dim oRow As DataRow
        Dim oNewTable As DataTable = Nothing

        ' A missing file returns Nothing, so the row loop in OnLoadTree raises and its error
        ' handler shows the message.
        If Not System.IO.File.Exists(sFile) Then Exit Function


        oTable = New DataTable
        oTable.TableName = "AcctData"

        oTable.Columns.Add("ZtBh")
        oTable.Columns.Add("ZtName")
        oTable.Columns.Add("ZtFile")

        If System.IO.File.Exists(sFile) Then
            oRow = oTable.NewRow
            ' The table holds one row: ZtName (column 1) becomes the tree text and ZtFile (column
            ' 2) is read back later as vAcct(2).
            oRow.Item("ZtBh") = 1
            oRow.Item("ZtName") = xGetFileNameWOExt(sFile)
            oRow.Item("ZtFile") = sFile
            oTable.Rows.Add(oRow)
        End If

        oNewTable = oTable
        OnLoadDataFile = oNewTable

    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo LB

        Dim i As Integer, oTable As DataTable = Nothing

        Dim Catalog As Object
        Dim Conn As Object
        Dim lngCount As Integer
        Dim iDBDAte As String

        ' Reads vAcct, so OnLoadTreeItem must have set it before this runs.
        m_sConn = xGetConntionString(ConfigData, m_DataBaseType, vAcct(2).ToString, cobServer.Text, "", "", txtUID.Text, txtPWD.Text)

        Conn = CreateObject("ADODB.Connection")
        Conn.ConnectionString = m_sConn
        ' 3 is adUseClient; a client-side cursor gives a real RecordCount and allows
        ' AbsolutePosition, which the loop below needs.
        Conn.CursorLocation = 3
        Conn.Open()

        ' 20 is adSchemaTables; the filter keeps ordinary tables and drops views and system
        ' tables.
        Catalog = Conn.OpenSchema(20)
        Catalog.Filter = "TABLE_TYPE = 'TABLE'"

        dict = New Generic.Dictionary(Of String, Object)
        Dim intEndDate As Integer
        Dim intBegDate As Integer

        lngCount = 0
        For i = 1 To Catalog.RecordCount
            Catalog.AbsolutePosition = i
            ' Example: table "2023P1" gives iDBDAte "2023" and "202305P1" gives "202305"; Replace
            ' removes every "P1", not just the suffix.
            If UCase(Catalog.Fields("Table_Name").Value) Like "*P1" Then
                iDBDAte = Trim(Replace(UCase(Catalog.Fields("Table_Name").Value), "P1", ""))
                If IsNumeric(iDBDAte) Then
                    lngCount = lngCount + 1

                    ' The first matching table fixes intEndDate and each later match overwrites
                    ' intBegDate, so both years follow the order the schema lists tables; with one
                    ' match both hold the same year.
                    If lngCount = 1 Then
                        intEndDate = CInt(Mid(iDBDAte, 1, 4))
                        intBegDate = CInt(Mid(iDBDAte, 1, 4))
                    Else
                        intBegDate = CInt(Mid(iDBDAte, 1, 4))
                    End If

                    ' A year's begin period is written once: the first year found takes characters
                    ' 5-6 of its name, any other year "01". The end period is overwritten on each
                    ' match, so tables 202303 then 202307 give Beg "03", End "07". A bare "2023"
                    ' yields empty text.
                    If Not dict.ContainsKey(Mid(iDBDAte, 1, 4) & "_BegPeriod") Then
                        If Mid(iDBDAte, 1, 4) = intEndDate Then
                            dict(Mid(iDBDAte, 1, 4) & "_BegPeriod") = Mid(iDBDAte, 5, 2)
                        Else
                            dict(Mid(iDBDAte, 1, 4) & "_BegPeriod") = "01"
                        End If

                    End If
                    dict(Mid(iDBDAte, 1, 4) & "_EndPeriod") = Mid(iDBDAte, 5, 2)

                End If
            End If

        Next

        Catalog.Close()
        Conn.Close()
        ' The first year found is passed as the first argument and the last year found as the
        ' second.
        MyBase.OnLoadYear(intEndDate, intBegDate)
        Exit Function
LB:
        MsgBox(Err.Description, MsgBoxStyle.Critical)
        ' Closes only objects that exist and are still open; State 0 means closed.
        If Not Catalog Is Nothing AndAlso Catalog.State <> 0 Then Catalog.Close()
        If Not Conn Is Nothing AndAlso Conn.State <> 0 Then Conn.Close()
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo LB
        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer
        Dim i As Integer
        Dim iPeriod As ArrayList = New ArrayList
        iYear = mFormInfo.iBegYear
        ' Ignores arrPeriod and sets the shared period fields to a fixed 1 to 12; OnMyTranProc
        ' later reloads them from the globals.
        BegPeriod = 1 : EndPeriod = 12
        For i = BegPeriod To EndPeriod
            iPeriod.Add(i)
        Next
        MyBase.OnLoadPeriod(iPeriod)

        Exit Function
LB:
        MsgBox(Err.Description, MsgBoxStyle.Critical)


    End Function


    Public Overrides Sub OnLoadTree(ByVal sFile)
        '''''' '加载文件信息到tree 
        On Error GoTo LB
        ' Refreshes the database type from the form info before any connection string is built.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        Dim oTable As DataTable = Nothing
        m_sFile = sFile

        ' Both collection styles load the file the same way.
        If mFormInfo.eCollectStyle = eCollectStyle.ePeriod Then
            oTable = OnLoadDataFile(sFile)
        Else
            oTable = OnLoadDataFile(sFile)
        End If
        Dim oNode As TreeNode = Nothing
        Dim i As Integer
        For i = 0 To oTable.Rows.Count - 1
            ' Column 1 is ZtName; the whole row is kept in Tag for OnLoadTreeItem and iniTranPar.
            oNode = TVItems.Nodes.Add(oTable.Rows(i).Item(1))
            oNode.Tag = oTable.Rows(i)
        Next

        TVItems.ExpandAll()
        Me.OnSelectFristAcct(TVItems)

        Exit Sub
LB:
        MsgBox(Err.Description, MsgBoxStyle.Critical)

    End Sub
#End Region

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        ' Nodes whose tag is not a DataRow are ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            ' bolConWithServer chooses the server and credentials from the form info or the IP,
            ' instance and port boxes; both use the file path as the database name.
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' With the client connection set, years and then periods are reloaded for this
            ' account.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)

        End If
    End Sub
    ''' <summary>
    ''' Recursive walk: a checked leaf tagged with a DataRow is exported, any other node is searched
    ''' further. It returns True only when such a leaf is a direct child of e; deeper results are
    ''' not passed up.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim oNode As TreeNode

        For Each oNode In e.Nodes
            If oNode.Checked = True AndAlso oNode.Nodes.Count = 0 AndAlso oNode.Tag.GetType Is GetType(DataRow) Then

                '处理同属性一个帐套多个单位的情况
                GetNode = True
                iniTranPar(oNode)
            Else
                GetNode(oNode)
            End If
        Next
    End Function

    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)

        ' Example: node text "Ledger | Unit A" gives sCompanyName "Unit A"; text without "|" is
        ' used whole.
        If InStr(e.Text, "|") > 0 Then '兼容多单位同属一个账套的情况
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd)
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' The connection string is set before OnTranBatch, so the batch reads this node's file.
        OnTranBatch()
    End Function
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Exit Function

        ' The progress object is created before GetNode because every export step uses pAvi for
        ' tips, steps and the stop flag.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim rStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(rStep.OnGetSetp, 0)
        GetNode(TVItems)

        ' Runs once, after all checked nodes have been handled.
        OnTranBatchOK()


    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        ' Reloads year, periods, export path and categories from the shared settings, replacing
        ' the 1 to 12 left by OnLoadPeriod.
        CurYear = iCurYear
        BegPeriod = iBegPeriod : EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        OnMyTranProc = False
        pAvi.xSetTipText("正在创建主文件...")

        ' The define file gets EndPeriod - BegPeriod + 1 periods, e.g. 1 to 12 gives 12; failure
        ' stops before any data file is written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then
            Exit Function
        End If
        pAvi.xAddStep()

        ' Each file type runs only if selected, in this fixed order; a failing step returns False
        ' and skips the rest, including OnExportOK.
        If iExportInfo.Contains(eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        mExportClass.OnExportOK()
        OnMyTranProc = True
    End Function

#Region "迁移主文件"

    Private Function OnTranPeriod() As Boolean

        Dim sTable, sCondtion As String
        OnTranPeriod = False
        sTable = "" : sCondtion = ""
        ' Always writes twelve monthly periods for CurYear, whatever period range is selected.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function

        ' A stop by the user returns False here, which makes OnMyTranProc end too.
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranPeriod = True
    End Function
    Private Function OnTranProjectType() As Boolean
        Dim sTable, sCondtion As String
        OnTranProjectType = False
        iMaxProjectCount = 0 : sTable = "" : sCondtion = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sCondtion, pAvi) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProjectType = True
    End Function
    Private Function OnTranProject() As Boolean
        Dim sTable, sCondtion As String
        OnTranProject = False
        sTable = "" : sCondtion = ""
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sCondtion, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sTable, sCondtion As String
        OnTranAccount = False
        ' Collects account codes and names from the four code/name column pairs a4/a5, a6/a7,
        ' a8/a9 and za8/za9; a blank name falls back to a468. kmxz is the first code character,
        ' and kmfx is 1 for codes starting 1 or 4, otherwise -1.
        sCondtion = "select kmdm,max(kmmc),max(kmxz),max(kmfx),max(hsxms) from ("
        sCondtion = sCondtion & "select distinct a4 as kmdm,rtrim(iif(rtrim(a5)='',a468,a5)) as kmmc,left(a4,1) as kmxz,str(iif(left(a4,1)='1' or left(a4,1)='4' ,1,-1)) as kmfx,0 hsxms"
        sCondtion = sCondtion & " from " & CurYear & "p1"
        sCondtion = sCondtion & " where a4<>''"
        sCondtion = sCondtion & " union "
        sCondtion = sCondtion & " select distinct a6,rtrim(iif(rtrim(a7)='',a468,a7)),left(a6,1),str(iif(left(a6,1)='1' or left(a6,1)='4' ,1,-1)),0"
        sCondtion = sCondtion & " from " & CurYear & "p1"
        sCondtion = sCondtion & " where a6<>''"
        sCondtion = sCondtion & " union "
        sCondtion = sCondtion & " select distinct a8,rtrim(iif(rtrim(a9)='',a468,a9)),left(a8,1),str(iif(left(a8,1)='1' or left(a8,1)='4' ,1,-1)),0"
        sCondtion = sCondtion & " from " & CurYear & "p1"
        sCondtion = sCondtion & " where a8<>''"
        sCondtion = sCondtion & " union "
        sCondtion = sCondtion & " select distinct za8,rtrim(iif(rtrim(za9)='',a468,za9)),left(za8,1),str(iif(left(za8,1)='1' or left(za8,1)='4' ,1,-1)),0"
        sCondtion = sCondtion & " from " & CurYear & "p1"
        sCondtion = sCondtion & " where za8<>''"
        sCondtion = sCondtion & " ) t1"
        ' Grouping by code with max collapses a code that appears with different names or from
        ' several columns into one row, ordered by code.
        sCondtion = sCondtion & " group by kmdm"
        sCondtion = sCondtion & "  order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sCondtion, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranAccount = True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim sTable, sCondtion As String
        OnTranGLBal = False
        sTable = "" : sCondtion = ""
        Dim i As Integer
        ' Exported period by period: the first call passes False and later calls True, e.g.
        ' periods 1 to 3 give False, True, True. The whole loop counts as one progress step.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                sCondtion = ""
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sCondtion, pAvi, (i > BegPeriod)) Then Exit Function
                If pAvi.xStoped Then Exit Function

            Next
            pAvi.xAddStep()
        Else


            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sCondtion, pAvi, False, iMaxProjectCount) Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If
        OnTranGLBal = True
    End Function
    Private Function OnTranGLVoucher() As Boolean
        Dim sTable, sCondtion As String
        OnTranGLVoucher = False
        sTable = "" : sCondtion = ""

        ' Column 3 is month(rq), 4 is a1, 5 is a2 and 2 is rq, so rows are ordered by month, then
        ' a1 and a2, then date.
        sCondtion = "select '',rq,month(rq),a1,a2,0,kkm,a7,a11,a12,0,0,a15 "
        sCondtion = sCondtion & " from " & CurYear & "p1"
        ' Example: BegPeriod 1 and EndPeriod 3 keep rows whose rq falls in January to March.
        sCondtion = sCondtion & " where month(rq) between " & BegPeriod & " and " & EndPeriod
        sCondtion = sCondtion & "  order by 3,4,5,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sCondtion, pAvi, False, iMaxProjectCount) Then Exit Function

        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        OnTranGLVoucher = True
    End Function
#End Region

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a number so it can match the numeric entries of the selected
        ' file type list.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
