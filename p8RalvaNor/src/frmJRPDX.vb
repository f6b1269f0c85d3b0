' Reads ledger data from a Paradox-based accounting source and exports it through the shared
' p8Form export pipeline. At startup the form is set to accept either an account configuration
' file (ZWCFG.DB, whose '帐务' section lists each ledger) or a data folder. OnLoadTree turns
' whichever was chosen into tree nodes, each tagged with a DataRow. Selecting a node builds the
' connection string, then loads the voucher year range and twelve periods. A transfer walks the
' checked leaf nodes, reconnects for each one and calls the inherited batch routine; OnMyTranProc
' writes the definition file and then runs the period, project type, project, account, balance and
' voucher steps in that fixed order, stopping at the first failure or user stop.
Option Strict Off
Option Explicit On

Imports CommLib

Public Class frmJRPDX
    Inherits p8Form.frmP8Form

    Dim mFormInfo As New p8Form.clsForm
    Dim m_sFile As String = ""
    Dim vAcct As DataRow

    Dim pAvi As CommLib.clsProgress
    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These three start from the inherited current year and period range when the form is built,
    ''' and OnMyTranProc copies them again so each export uses the values chosen at that moment.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Defaults to Paradox, but OnLoadTree overwrites it from mFormInfo before any account rows are
    ''' built, and those rows copy it into their DBType column.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Paradox

    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Reset to 0 by OnTranProjectType, then passed as a count argument to the account, balance and
    ''' voucher exports, so the project type step must run first for it to be fresh.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Dim vItem As DataTable, sItemValue As String

    Dim m_sConn As String
    Dim BegDate As String, EndDate As String
    ''' <summary>
    ''' Database column (index 2) of the selected DataRow; set by OnLoadTreeItem and iniTranPar
    ''' before the connection string is built from it.
    ''' </summary>
    Dim mDBName As String = ""

    ''' <summary>
    ''' Period layout and voucher type lists for the ledger; OnTranPeriod reads iPeriodCount and the
    ''' four columns of iPeriodInfo for each period.
    ''' </summary>
    Structure t_RJInfo
        Dim sName As String
        Dim iYear As Integer
        Dim iBegPeriod As Integer
        Dim iPeriodInfo(,) As Integer '开始月份与结束月份
        Dim iPeriodCount As Integer
        Dim iPZTypeCount As Integer
        Dim vPZTypeCode() As String

        Dim vPZTypeName() As String
    End Structure
    Dim m_RJInfo As t_RJInfo

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start is called with Nothing first, and called again below once mFormInfo has
        ' been filled in.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.AccountFormat_Year
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Paradox}

        mFormInfo.AcctUsePath = False
        ' Account mode looks for this fixed file name rather than a path, while data mode (below)
        ' asks for a folder instead.
        mFormInfo.AcctFile = "ZWCFG.DB"

        mFormInfo.AcctFileCaption = "金软财务软件帐套文件 (ZWCFG.DB)"

        mFormInfo.DataUsePath = True
        mFormInfo.DataFile = ""
        mFormInfo.DataFileCaption = "请选择金软财务软件数据文件存放路径"

        MyBase.OnP8Start(mFormInfo)
    End Sub
    ''' <summary>
    ''' Returns an empty list every time, so search finds no servers or files for this source.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim vDataList As New Hashtable, vList As New ArrayList, sFile As String = ""

        Return vList
    End Function

    ''' <summary>
    ''' 启动软件时需要传入的参数
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        ' Returns False for an empty argument, a path that does not exist, or any error raised
        ' below; True only once the file is taken as the account file.
        If StartPara = "" Then Exit Function
        If System.IO.File.Exists(StartPara) = False Then Exit Function


        mFormInfo.AcctFile = StartPara
        Me.cobServer.Text = StartPara

        Return True

        Exit Function
L0:
        Exit Function
    End Function
    ''' <summary>
    ''' Builds one row for each entry in the '帐务' section of the configuration file, and reads each
    ''' ledger's name and database from its own '帐务'+entry section.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        Dim i As Integer, rCount As Integer, vNewRow As DataRow, vAcctTable As DataTable

        On Error GoTo L0
        Dim vTmp As Object = New Object, PVInfo As String = ""
        ' The result starts as Nothing, so an empty section (rCount 0) or any error sends Nothing
        ' back and OnLoadTree adds no nodes.
        OnLoadAcctFile = Nothing : vAcctTable = OnLoadAcctFile

        rCount = CommLib.DBExpand.xReadProFileSection(sFile, "帐务", vTmp, "")

        PVInfo = ""

        vAcctTable = New DataTable
        vAcctTable.TableName = "AcctData"

        vAcctTable.Columns.Add("ZtBh")
        vAcctTable.Columns.Add("ZtName")
        vAcctTable.Columns.Add("Database")
        vAcctTable.Columns.Add("ServerName")
        vAcctTable.Columns.Add("DBType")
        vAcctTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcctTable.Columns.Add("DispName")

        If rCount = 0 Then Exit Function

        For i = 0 To rCount - 1
            vNewRow = vAcctTable.NewRow

            ' ZtBh is the text before the first '=', so an entry "001=x" gives "001"; an entry
            ' with no '=' makes InStr return 0, Left gets -1 and raises, which jumps to L0.
            vNewRow("ZtBh") = Microsoft.VisualBasic.Left(vTmp(i), InStr(1, vTmp(i), "=") - 1)
            vNewRow("ZtName") = CommLib.DBExpand.xReadProFile(sFile, "帐务" & vTmp(i), "帐套名")
            vNewRow("Database") = CommLib.DBExpand.xReadProFile(sFile, "帐务" & vTmp(i), "DateBaseName")

            vNewRow("ServerName") = Me.cobServer.Text
            vNewRow("DBType") = Me.m_DataBaseType
            ' DispName joins the entry and ledger name with '|', which iniTranPar later splits to
            ' take the part after the bar.
            vNewRow("DispName") = vTmp(i) & "|" & CommLib.DBExpand.xReadProFile(sFile, "帐务" & vTmp(i), "帐套名")

            vAcctTable.Rows.Add(vNewRow)
        Next

        Return vAcctTable

        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Data mode offers the chosen folder as a single ledger: code "001", name from the folder name
    ''' without extension, and the folder path as its Database. A missing folder returns Nothing.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vAcctTable As DataTable = Nothing, vAcct As DataRow
        If System.IO.Directory.Exists(sFile) = False Then
            Exit Function
        End If

        vAcctTable = New DataTable
        vAcctTable.TableName = "AcctData"

        vAcctTable.Columns.Add("ZtBh")
        vAcctTable.Columns.Add("ZtName")
        vAcctTable.Columns.Add("Database")
        vAcctTable.Columns.Add("ServerName")
        vAcctTable.Columns.Add("DBType")
        vAcctTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vAcctTable.Columns.Add("DispName")

        If System.IO.Directory.Exists(sFile) = True Then
            vAcct = vAcctTable.NewRow
            vAcct("ZtBh") = "001"
            vAcct("ZtName") = CommLib.clsComm.xGetFileNameWOExt(sFile)
            vAcct("Database") = sFile
            vAcct("ServerName") = Me.cobServer.Text
            vAcct("DBType") = Me.m_DataBaseType
            vAcct("DispName") = "001|" & CommLib.clsComm.xGetFileNameWOExt(sFile)
            vAcctTable.Rows.Add(vAcct)
        End If

        Return vAcctTable
    End Function

    ''' <summary>
    ''' 加载年
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' The base is called with zeros before the query and with the found range afterwards; if
        ' the query raises, L0 shows the error and the second call never happens.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0

        Dim xSelect As String = ""
        Dim sql As String = "", EndYear As Integer = 9999, BegYear As Integer = 1000
        Dim DBName As String = ""

        DBName = mDBName

        ' Needs MyP8Client's connection string set first, which OnLoadTreeItem does before calling
        ' this.
        sql = "Select min(MYear),max(MYear) From pzmaster"

        ' Fallback range when pzmaster holds no years: 15 years back through next year, 17 years
        ' in all.
        BegYear = Year(Now) - 15

        EndYear = Year(Now) + 1

        ' The years of the vouchers, where pzmaster holds any; else the range above.
        Me.mFormInfo.MyP8Client.CommandText = sql
        Dim dt As DataTable = Me.mFormInfo.MyP8Client.GetDataTable
        If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 AndAlso Not IsDBNull(dt.Rows(0)(0)) Then
            BegYear = dt.Rows(0)(0)
            EndYear = dt.Rows(0)(1)
        End If

        MyBase.OnLoadYear(BegYear, EndYear)

        Exit Function

L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function


    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        ' The argument is ignored; periods 1 to 12 are always offered.
        MyBase.OnLoadPeriod(Nothing)

        Dim vPeriodList As New ArrayList, iMonth As Integer, i As Long

        iMonth = Me.mFormInfo.iBegYear

        For i = 0 To 11
            vPeriodList.Add(i + 1)
        Next

        MyBase.OnLoadPeriod(vPeriodList)
        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim vAcctTable As DataTable, vAcct As DataRow
        On Error GoTo L0

        Me.m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()

        vAcctTable = Nothing
        m_sFile = sFile

        ' Account mode reads the configuration file kept in mFormInfo; any other style treats
        ' sFile as a data folder.
        If Me.mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vAcctTable = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            vAcctTable = OnLoadDataFile(sFile)
        End If

        If vAcctTable Is Nothing Then Exit Sub

        Dim vNote As TreeNode, i As Integer
        For i = 0 To vAcctTable.Rows.Count - 1
            ' Column 5 is DispName, used as the node text, while the whole row goes into Tag for
            ' the selection and transfer code.
            vNote = Me.TVItems.Nodes.Add(vAcctTable.Rows(i)(5))
            vNote.Tag = vAcctTable.Rows(i)
        Next

        Me.TVItems.ExpandAll()
        ' Selects the first ledger right away, which fills the year and period lists without user
        ' action.
        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Dim sDBName As String = ""
        ' Only nodes tagged with a DataRow are ledgers; anything else is ignored.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            Me.mDBName = vAcct.Item(2)
            Me.txtCustName.Text = e.Text

            ' A server connection uses the server box text as host; otherwise IP, instance and
            ' port are passed separately.
            If Me.bolConWithServer = True Then
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If

            Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years must load before periods, after the connection string has been set above.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Recurses through the tree; a checked node with no children and a DataRow tag starts one
    ''' transfer, and any other node has its children searched. Takes TreeView or TreeNode, both of
    ''' which expose Nodes through late binding.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim vNote As TreeNode, bTran As Boolean = False
        For Each vNote In e.Nodes

            If vNote.Checked = True AndAlso vNote.Nodes.Count = 0 AndAlso vNote.Tag.GetType Is GetType(DataRow) Then
                bTran = True
                Me.iniTranPar(vNote)
            Else
                GetNode(vNote)
            End If
        Next
        ' Only matches at this level set the result; matches found in deeper calls do not change
        ' it.
        Return bTran

    End Function
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        Me.mDBName = vAcct.Item(2)
        Me.txtCustName.Text = e.Text

        ' "001|Name" gives "Name"; text with no bar is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        If Me.bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, Me.mFormInfo.eDataBaseType, Me.mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        Me.mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Runs the inherited batch for this one ledger, so each checked ledger is exported with
        ' its own connection.
        OnTranBatch()
    End Function

    ''' <summary>
    ''' 自动添加数据信息
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        ' Stops with False before any progress display is made if the input check fails.
        If Me.OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vProcess As New p8Form.clsProStep(Me)
        ' Step count comes from clsProStep so that each xAddStep call in the export steps advances
        ' one step.
        pAvi.xSetProgressStep(vProcess.OnGetSetp, 0)

        GetNode(Me.TVItems)

        OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bolStoped As Boolean = False

        Me.CurYear = iCurYear
        Me.BegPeriod = iBegPeriod
        Me.EndPeriod = iEndPeriod

        Me.sExportPath = Me.sTmpExportPath
        Me.iExportInfo = Me.mArrExportInfo

        bolStoped = False

        pAvi.xSetTipText("正在创建主文件...")

        ' Period count is the inclusive range, e.g. periods 3 to 5 give 3. If the definition file
        ' fails, no step runs and the result is False.
        If Me.mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, Me.mFormInfo.eDataBaseType, iExportInfo, Me.EndPeriod - Me.BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then

        Else
            pAvi.xAddStep()

            ' Financial steps run only when the financial export was chosen; each runs only when
            ' its file type is selected, and any step returning False ends the whole transfer, so
            ' OnExportOK is not reached.
            If Me.iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) = True Then


                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                    If Not Me.OnTranPeriod() Then Exit Function
                End If

                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                    If Not Me.OnTranProjectType() Then Exit Function
                End If
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                    If Not Me.OnTranProject() Then Exit Function
                End If

                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                    If Not Me.OnTranAccount() Then Exit Function
                End If
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                    If Not Me.OnTranGLBal() Then Exit Function
                End If
                If Me.CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                    If Not Me.OnTranGLVoucher() Then Exit Function
                End If

            End If


            Me.mExportClass.OnExportOK()


            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds the period table in memory rather than with a query, and writes it to a temp XML file
    ''' whose name is passed to the exporter in place of SQL.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim bolStoped As Boolean = False
        Dim vNewRow As DataRow


        Dim xDTable As DataTable = New DataTable, sTmpFileName As String
        xDTable.TableName = "Period"
        '开始定义列
        xDTable.Columns.Add(New DataColumn("fPeriod"))
        xDTable.Columns.Add(New DataColumn("fBegDate"))
        xDTable.Columns.Add(New DataColumn("fEndDate"))
        '结束定义列
        '开始装载数据
        Dim i As Integer

        For i = 0 To m_RJInfo.iPeriodCount - 1
            vNewRow = xDTable.NewRow

            vNewRow(0) = i + 1
            ' Columns 0 and 1 of each period give the start month and day, columns 2 and 3 the
            ' end; each is padded to two digits, so 3 becomes "03".
            vNewRow(1) = CurYear & "-" & Format(m_RJInfo.iPeriodInfo(i, 0), "00") & "-" & Format(m_RJInfo.iPeriodInfo(i, 1), "00")
            vNewRow(2) = CurYear & "-" & Format(m_RJInfo.iPeriodInfo(i, 2), "00") & "-" & Format(m_RJInfo.iPeriodInfo(i, 3), "00")

            xDTable.Rows.Add(vNewRow)
        Next

        sTmpFileName = System.IO.Path.GetTempFileName
        xDTable.WriteXml(sTmpFileName)

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, Me.mFormInfo.MyP8Client, sTmpFileName, Me.pAvi, False, 1, "") = False Then
            Exit Function
        End If

        ' A stop from the progress window returns False here, which OnMyTranProc treats like a
        ' failure.
        bolStoped = Me.pAvi.xStoped

        If bolStoped Then
            Exit Function
        End If
        Me.pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim bolStoped As Boolean = False, xSelect As String = ""

        Me.iMaxProjectCount = 0

        xSelect = ""

        ' Passes an empty query, so this file type gets no source rows from here.
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProjectType, Me.mFormInfo.MyP8Client, xSelect, Me.pAvi, False, 1, "") = False Then
            Exit Function
        End If

        bolStoped = Me.pAvi.xStoped
        If bolStoped Then
            Exit Function
        End If

        Me.pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim bolStoped As Boolean = False, xSelect As String
        xSelect = ""

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportProject, Me.mFormInfo.MyP8Client, xSelect, Me.pAvi, False, 1, "") = False Then
            Exit Function
        End If

        bolStoped = Me.pAvi.xStoped
        If bolStoped Then
            Exit Function
        End If
        Me.pAvi.xAddStep()
        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim bolStoped As Boolean = False, xSelect As String
        ' Sorted by HeadCode; the third column is the first character of the code, and the fourth
        ' is -1 when FX is 'C' and 1 otherwise.
        xSelect = "Select HeadCode,HeadName,Left(HeadCode,1),iif(FX='C',-1,1),0 From kmzd order by 1"
        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportAccount, Me.mFormInfo.MyP8Client, xSelect, Me.pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If


        bolStoped = Me.pAvi.xStoped
        If bolStoped Then
            Exit Function
        End If
        Me.pAvi.xAddStep()

        Return True
    End Function
    Private Function OnTranGLBal() As Boolean
        Dim bolStoped As Boolean = False, xSelect As String
        Dim iMonth As Integer
        xSelect = ""

        ' In this mode one export runs per month, and the append argument is False only for the
        ' first month, e.g. BegPeriod 4 gives False for 4 and True for 5 onward. The progress step
        ' advances once after all months.
        If CommLib.clsFormExpand.OnIsZZGLBal(Me.mFormInfo) Then

            For iMonth = BegPeriod To EndPeriod
                xSelect = ""

                If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, xSelect, Me.pAvi, (iMonth > BegPeriod), 1, "") = False Then
                    Exit Function
                End If
                bolStoped = Me.pAvi.xStoped
                If bolStoped Then Exit Function
            Next
            Me.pAvi.xAddStep()
        Else

            ' The opening balance query is only built when the range starts at period 1; otherwise
            ' the empty query is passed.
            If Me.BegPeriod = 1 Then
                ' Balance is debit minus credit with nulls as 0, signed by FX: AmtD0 100, AmtC0
                ' null and FX 'C' give (100-0)*-1 = -100. Only rows with an empty dealcode are
                ' taken.
                xSelect = "Select a.headcode,(iif(isnull(a.AmtD0),0,a.AmtD0)-iif(isnull(a.AmtC0),0,a.AmtC0))*(iif(b.FX='C',-1,1)),0"
                xSelect = xSelect & " From kmye a"
                xSelect = xSelect & " left join kmzd b on a.headcode=b.headcode"
                xSelect = xSelect & " where a.dealcode=''"
                xSelect = xSelect & " order by 1"
            End If


            If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLBal, Me.mFormInfo.MyP8Client, xSelect, Me.pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If


            bolStoped = Me.pAvi.xStoped
            If bolStoped Then
                Exit Function
            End If
            Me.pAvi.xAddStep()

        End If

        Return True
    End Function

    Private Function OnTranGLVoucher() As Boolean

        Dim bolStoped = False, xSelect As String

        xSelect = ""

        ' Column order follows the voucher export layout, with constants filling the places this
        ' source has no data for.
        xSelect = "Select '',a.MakeDate,a.MMonth,c.TypeName,a.VoucherN,0,b.HeadCode,b.Abstract,b.Debit,b.Credit,0,0,a.MakeMan"
        ' The first join is parenthesised before the second is added, giving each detail line its
        ' master row and voucher type name.
        xSelect = xSelect & " From (pzmaster a"
        xSelect = xSelect & " left join pzdetail b on a.computerid=b.computerid)"
        xSelect = xSelect & " left join PzType c on a.VoucherT=c.TypeID"

        xSelect = xSelect & " where a.MYear = '" & Me.CurYear & "'"
        ' Year and month are compared as strings, which works for months because both ends are
        ' padded, e.g. 1 to 12 gives '01' and '12'.
        xSelect = xSelect & " and a.MMonth between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "'"
        ' Sorted by date, month, type name and voucher number, keeping each voucher's lines
        ' together.
        xSelect = xSelect & " order by 2,3,4,5"

        If Me.mExportClass.xExport_ToFile(Me.sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, Me.mFormInfo.MyP8Client, xSelect, Me.pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If


        bolStoped = Me.pAvi.xStoped
        If bolStoped Then
            Exit Function

        End If
        Me.pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Step runs only when its file type is in the export file type list, compared after Val
    ''' converts the enum value.
    ''' </summary>
    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        If Me.mclsExportFileType.mArrExportFileType.Contains(Val(i)) = True Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
