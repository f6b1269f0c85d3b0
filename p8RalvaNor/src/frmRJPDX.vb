' Lets the user pick account sets from a Paradox-based accounting data source and exports their
' finance data for a chosen year and period range. Account sets come either from the 帐务 section of
' rock.ini or from one data folder. Each set becomes a tree node whose Tag is a DataRow, with the
' data folder in column 2 and the display text in column 5. Selecting a node builds the connection
' string, then OnLoadYear scans the folder's _yyZWWIN.CFG files and OnLoadPeriod parses one of
' them into m_RJInfo. OnTranProc walks the checked nodes and starts one batch for each.
' OnMyTranProc then writes the define file and runs the selected exports in a fixed order, whose
' SQL draws table names from RJ_Table and period dates and voucher types from m_RJInfo.
Imports CommLib
Imports System.IO
Imports System.Text

Public Class frmRJPDX
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form in OnP8Start, later read back for the selected year,
    ''' collect style and database type, and holding the client whose ConnectionString every query
    ''' uses.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    Private m_sFile As String = ""
    ''' <summary>
    ''' Row tagged on the node last selected or being transferred; column 2 is the data folder.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Created in OnTranProc, so OnMyTranProc and every export method must run after it; each
    ''' export adds one step and checks xStoped to stop early.
    ''' </summary>
    Private pAvi As clsProgress

    Private lPeriodCount As Int32, lDays As Int32

    ''' <summary>
    ''' Copied from the shared values when the form is built and refreshed at the start of
    ''' OnMyTranProc, so the exports see the range chosen for the current run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod

    ''' <summary>
    ''' Paradox until OnLoadTree replaces it with mFormInfo.eDataBaseType; stored in each
    ''' account-set row and used by N2Z.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Paradox
    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Dimension-column count passed to the account, start-period balance and voucher exports.
    ''' </summary>
    Private iMaxProjectCount As Integer

    Private vItem As DataTable
    Private sItemValue As String

    ''' <summary>
    ''' Connection string of the selected account set; RJ_Option sets it on the client again before
    ''' its query.
    ''' </summary>
    Private m_sConn As String

    Private BegDate As String
    Private EndDate As String

    ''' <summary>
    ''' Data folder of the selected account set: where OnLoadYear looks for CFG files, what
    ''' OnGet_RJ_Info opens, and the database name in the connection string.
    ''' </summary>
    Private mDBName As String = ""

    ''' <summary>
    ''' Filled by OnGet_RJ_Info; OnLoadPeriod, OnTranPeriod and OnTranGLVoucher read its period
    ''' table and voucher types.
    ''' </summary>
    Private m_RJInfo As t_RJInfo

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base start runs twice: first with Nothing, then with mFormInfo once the collection
        ' options below are set.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}

        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Paradox}

        ' The data source is picked as a folder path, while the account file is looked up by name
        ' only.
        mFormInfo.DataUsePath = True
        mFormInfo.DataFileCaption = "润嘉数据文件"

        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "rock.ini"
        mFormInfo.AcctFileCaption = "润嘉帐套文件(rock.ini)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim oRtnFile As Hashtable = New Hashtable
        OnP8Search = New ArrayList

        Dim sPath As String = ""
        ' Only the Windows directory is searched; the list is empty when rock.ini is not there and
        ' holds one entry otherwise.
        sPath = clsComm.xGetWindowsDirectory() & "\rock.ini"
        If File.Exists(sPath) Then
            sName = "润嘉财务软件@(Paradox)"

            oRtnFile.Add("sName", sName)
            oRtnFile.Add("sPara", sPath)

            OnP8Search.Add(oRtnFile)
        End If
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' Any error leaves the result False, since it is set True only after both assignments
        ' succeed.
        On Error GoTo L0
        OnAutoSearch = False

        If StartPara <> "" Then
            If File.Exists(StartPara) Then
                mFormInfo.AcctFile = StartPara
                Me.cobServer.Text = StartPara

                OnAutoSearch = True
            End If
        End If
L0:
    End Function

    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim i As Integer, iCount As Integer

        Dim sSectName As Object = New Object()
        OnLoadAcctFile = Nothing

        ' iCount entries are read from sSectName below; when iCount is zero the function returns
        ' Nothing and the tree stays empty.
        iCount = DBExpand.xReadProFileSection(sFile, "帐务", sSectName, "")

        Dim vAcctFile As DataTable
        Dim vAcct As DataRow

        vAcctFile = New DataTable()
        vAcctFile.TableName = "AcctData"

        ' Column order matters: OnLoadTree reads index 5 for the node text, and OnLoadTreeItem and
        ' iniTranPar read index 2 for the data folder.
        vAcctFile.Columns.Add("ZtBh")
        vAcctFile.Columns.Add("ZtName")
        vAcctFile.Columns.Add("Database")
        vAcctFile.Columns.Add("ServerName")
        vAcctFile.Columns.Add("DBType")
        vAcctFile.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vAcctFile.Columns.Add("DispName")

        If iCount <> 0 Then
            For i = 0 To iCount - 1
                vAcct = vAcctFile.NewRow()
                ' Set number is the text before the first '=', e.g. '01=abc' gives '01'. An entry
                ' without '=' makes Left get -1, which raises an error, so the handler shows the
                ' message and the whole list comes back Nothing.
                vAcct("ZtBh") = Microsoft.VisualBasic.Left(sSectName(i), InStr(1, sSectName(i), "=", CompareMethod.Binary) - 1)
                ' Name and database are read from the section named 帐务 followed by the full entry
                ' text.
                vAcct("ZtName") = DBExpand.xReadProFile(sFile, "帐务" & sSectName(i), "帐套名")
                vAcct("Database") = DBExpand.xReadProFile(sFile, "帐务" & sSectName(i), "DateBaseName")
                vAcct("ServerName") = Me.cobServer.Text
                vAcct("DBType") = m_DataBaseType
                vAcct("DispName") = sSectName(i) & "|" & DBExpand.xReadProFile(sFile, "帐务" & sSectName(i), "帐套名")
                vAcctFile.Rows.Add(vAcct)
            Next

            Return vAcctFile
        End If
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "提示")
    End Function

    ''' <summary>
    ''' Treats sFile as one data folder and returns a one-row table for it, or Nothing when the
    ''' folder does not exist.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim vAcctFile As DataTable
        Dim RtnData As DataTable, vAcct As DataRow = Nothing

        OnLoadDataFile = Nothing


        If Not Directory.Exists(sFile) Then
            Exit Function
        End If

        vAcctFile = New DataTable()
        vAcctFile.TableName = "AcctData"

        ' Same column layout as OnLoadAcctFile, so the tree code can read both by index.
        vAcctFile.Columns.Add("ZtBh")
        vAcctFile.Columns.Add("ZtName")
        vAcctFile.Columns.Add("Database")
        vAcctFile.Columns.Add("ServerName")
        vAcctFile.Columns.Add("DBType")
        vAcctFile.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        vAcctFile.Columns.Add("DispName")

        If Directory.Exists(sFile) Then
            vAcct = vAcctFile.NewRow()
            ' The folder gets the fixed set number 001 and its own name as the set name; the
            ' folder path itself is the database.
            vAcct("ZtBh") = "001"
            vAcct("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            vAcct("Database") = sFile
            vAcct("ServerName") = Me.cobServer.Text
            vAcct("DBType") = m_DataBaseType
            vAcct("DispName") = "001" & "|" & clsComm.xGetFileNameWOExt(sFile)
            vAcctFile.Rows.Add(vAcct)
        End If

        RtnData = vAcctFile
        Return RtnData
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Called with 0, 0 first; the real range is passed only after the scan succeeds.
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0
        Dim iMaxYear As Integer = 9999, iMinYear As Integer = 1000

        Dim sDir As String, sPath As String = ""

        sPath = mDBName
        ' Matches one CFG file per year: an underscore then a two-digit year. For _19ZWWIN.CFG,
        ' Mid(sDir, 2, 2) gives 19, which CDate turns into a full year. Dir() with no argument
        ' continues this same search, so no other Dir call may run inside the loop.
        sDir = Dir(sPath & "\_??ZWWIN.CFG")
        Do While sDir <> ""
            If File.Exists(sPath & "\" & sDir) Then
                ' iMaxYear starts at 9999 and is lowered to the earliest year found, and iMinYear
                ' starts at 1000 and is raised to the latest; with no files the base gets 9999 and
                ' 1000.
                If iMaxYear > Year(CDate(Mid(sDir, 2, 2) & "-01-01")) Then
                    iMaxYear = Year(CDate(Mid(sDir, 2, 2) & "-01-01"))
                End If
                If iMinYear < Year(CDate(Mid(sDir, 2, 2) & "-01-01")) Then
                    iMinYear = Year(CDate(Mid(sDir, 2, 2) & "-01-01"))
                End If
            End If
            sDir = Dir()
        Loop
        MyBase.OnLoadYear(iMaxYear, iMinYear)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "提示")
    End Function

    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)

        Dim I As Long
        Dim arrPer As New ArrayList
        Dim iYear As Integer = mFormInfo.iBegYear

        ' Reads the CFG file for mFormInfo.iBegYear. When it is missing, the wrong size or stores
        ' another year, the period list stays as the Nothing call left it, and m_RJInfo may still
        ' hold values from this or an earlier read.
        If Not OnGet_RJ_Info(clsComm.xFormat(mDBName, clsComm.iDataFormat.iString, Nothing, 0), clsComm.xFormat(iYear, clsComm.iDataFormat.iInteger, Nothing, 0)) Then
            Exit Function
        End If

        ' Periods are numbered 1 to iPeriodCount, e.g. 12 gives 1 to 12.
        For I = 0 To m_RJInfo.iPeriodCount - 1
            arrPer.Add(I + 1)
        Next

        MyBase.OnLoadPeriod(arrPer)
        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "提示")
    End Function

    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        ' Taken from mFormInfo here so every row built below carries the type chosen on the form.
        m_DataBaseType = mFormInfo.eDataBaseType

        Me.TVItems.Nodes.Clear()
        Dim vAcctFile As DataTable = Nothing

        m_sFile = CStr(sFile)

        ' eAcct reads the sets from the rock.ini file; any other style treats the selected path as
        ' one data folder.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vAcctFile = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            vAcctFile = OnLoadDataFile(CStr(sFile))
        End If

        Dim nNote As TreeNode, i As Integer

        ' A Nothing table (missing folder, no entries or a read error) leaves the tree empty.
        If IsNothing(vAcctFile) Then Exit Sub
        For i = 0 To vAcctFile.Rows.Count - 1
            nNote = Me.TVItems.Nodes.Add(vAcctFile.Rows(i)(5))
            nNote.Tag = vAcctFile.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(Me.TVItems)
        Exit Sub

L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "提示")
    End Sub

    Public Overrides Sub OnLoadTreeItem(ByVal e As TreeNode)
        Dim myStr As String = ""
        ' Only nodes tagged with an account-set row react; the connection uses the server combo
        ' box when bolConWithServer is set, otherwise the IP, instance and port boxes.
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = CType(e.Tag, DataRow)
            mDBName = CStr(CType(vAcct.Item(2), String))
            Me.txtCustName.Text = e.Text

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            ' Years load before periods; OnLoadPeriod then parses the CFG file of
            ' mFormInfo.iBegYear from the new folder, refreshing m_RJInfo for the exports.
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk: every checked leaf tagged with a DataRow starts its own transfer through
    ''' iniTranPar in tree order, and every other node is searched for checked leaves below it. The
    ''' result is True only when such a leaf sits directly under e; results of the recursive calls
    ''' are dropped.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim n As TreeNode

        For Each n In e.Nodes
            If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(n)
            Else
                Call GetNode(n)
            End If
        Next
    End Function

    ''' <summary>
    ''' Points the form at one checked account set, with the same connection rules as
    ''' OnLoadTreeItem, and runs the batch for it.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = CType(e.Tag, DataRow)
        mDBName = CStr(CType(vAcct.Item(2), String))
        Me.txtCustName.Text = e.Text

        ' Company name is the part after the first |, e.g. '001|Name' gives 'Name'; text without |
        ' is used whole.
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Nothing here re-reads the CFG file, so m_RJInfo still holds what the last OnGet_RJ_Info
        ' call stored.
        Call OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' Stops before any progress or batch setup when the input check fails.
        If Not OnCheckInput() Then
            Return Nothing
        End If

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim vClsPro_RJPDX As New p8Form.clsProStep(Me)
        ' Step total comes from clsProStep; each export method adds one step.
        pAvi.xSetProgressStep(vClsPro_RJPDX.OnGetSetp, 0)

        ' Runs one batch per checked account set before the base finishing step.
        GetNode(Me.TVItems)

        Call MyBase.OnTranBatchOK()
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        Dim bool As Boolean = False

        ' Year and period range are reread here for each batch.
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        bool = False

        pAvi.xSetTipText("正在创建主文件...")

        ' Define file gets the period count as EndPeriod - BegPeriod + 1, e.g. periods 3 to 5 give
        ' 3.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Return False
        End If
        pAvi.xAddStep()

        ' Items are the only dimension, so the later exports read one dimension column even
        ' when the project types are not exported.
        iMaxProjectCount = 1
        ' Exports run only for the finance export, each only when its file type is selected, in
        ' the order periods, item classes, items, accounts, balances, vouchers. The first failure
        ' returns False, and OnExportOK is not reached.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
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

        Return True
    End Function

    ''' <summary>
    ''' Builds the period table from m_RJInfo rather than a query, writes it to a temporary XML file
    ''' and passes that file's path to the exporter.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim bool As Boolean = False

        Dim dtPeriod As DataTable = New DataTable("Period")
        dtPeriod.Columns.Add(New DataColumn("fPeriod"))
        dtPeriod.Columns.Add(New DataColumn("fBegDate"))
        dtPeriod.Columns.Add(New DataColumn("fEndDate"))

        Dim drPeriod As DataRow
        Dim I As Integer
        For I = 0 To m_RJInfo.iPeriodCount - 1
            drPeriod = dtPeriod.NewRow

            drPeriod.Item(0) = I + 1
            ' Columns 0 and 1 of iPeriodInfo give the begin month and day, and columns 2 and 3 the
            ' end month and day, each padded to two digits (month 1 gives 01). Both dates take
            ' their year from CurYear.
            drPeriod.Item(1) = CurYear & "-" & Format(m_RJInfo.iPeriodInfo(I, 0), "00") & "-" & Format(m_RJInfo.iPeriodInfo(I, 1), "00")
            drPeriod.Item(2) = CurYear & "-" & Format(m_RJInfo.iPeriodInfo(I, 2), "00") & "-" & Format(m_RJInfo.iPeriodInfo(I, 3), "00")

            dtPeriod.Rows.Add(drPeriod)
        Next

        Dim sTempFile As String = System.IO.Path.GetTempFileName()
        dtPeriod.WriteXml(sTempFile)

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, sTempFile, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim strSQL As String = ""
        Dim bool As Boolean = False

        ' The account, voucher and start-period balance exports pass this on. OnMyTranProc sets the
        ' same value before the exports, so they also get 1 when the item-class export is not
        ' selected.
        iMaxProjectCount = 1

        ' DISTINCT over constant columns yields one row, item class B, when the HD table has any
        ' rows and none when it is empty.
        strSQL = "SELECT distinct 'B'"
        strSQL &= ",'往来核算'"
        strSQL &= " from " & RJ_Table("HD", CurYear)

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranProject() As Boolean
        Dim strSQL As String = ""
        Dim bool As Boolean = False

        strSQL = ""

        ' Item code is the account code and HD code joined by '-', e.g. 1122 and 001 give
        ' 1122-001; the balance and voucher queries build the same key so they match these items.
        strSQL = "" & _
        "select 'B'" & _
        ",HEADCODE + '-' + HDCODE" & _
        ",HEADCODE + '-' + HDNAME" & _
        ",''" & _
        ",1,1" & _
        " from " & RJ_Table("HD", CurYear) & _
        " order by 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, strSQL, pAvi, False, 1, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim strSQL As String = ""
        Dim bool As Boolean = False

        strSQL = "SELECT HEADCODE"
        strSQL &= ",HEADNAME"

        ' Account class maps the five category texts to 1 to 5 and anything else to 6; balance
        ' direction 借 gives 1, anything else -1.
        strSQL &= ",iif(ITEMTYPE='资产', 1 "
        strSQL &= "   ,iif(ITEMTYPE='负债', 2"
        strSQL &= "   ,iif(ITEMTYPE='权益', 3"
        strSQL &= "   ,iif(ITEMTYPE='成本', 4"
        strSQL &= "   ,iif(ITEMTYPE='损益', 5"
        strSQL &= "   ,6)))))"

        strSQL &= ",iif( BRANCH = '借' ,1 ,-1 )"
        ' Accounts with the HD flag are linked to item class B.
        strSQL &= ",iif(HD,1,0)"
        strSQL &= ",iif(HD,'B','')"
        ' Parent code is the largest code that is a proper prefix of this one, which is the
        ' longest such prefix: 112201 with 11 and 1122 present gives 1122. Top-level accounts get
        ' NULL.
        strSQL &= ",(select max(HEADCODE) "
        strSQL &= " from " & RJ_Table("KMZD", CurYear)
        strSQL &= " where o.HEADCODE like HEADCODE +'%'"
        strSQL &= " and o.HEADCODE <> HEADCODE "
        strSQL &= " )"
        strSQL &= ",KMJC"

        ' Leaf flag is 1 when no other code starts with this one (only itself matches) and 0 when
        ' it has children.
        strSQL &= ",(select iif(count(*)>1,0,1) "
        strSQL &= " from " & RJ_Table("KMZD", CurYear)
        strSQL &= " where HEADCODE like o.HEADCODE +'%'"
        strSQL &= " )"

        strSQL &= " from " & RJ_Table("KMZD", CurYear) & " o"

        strSQL &= " Order By 1"


        ' Exported as iExportAccount2, while OnMyTranProc gates this step on iExportAccount.
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim strSQL As String = ""
        Dim bool As Boolean = False
        Dim IntI As Integer

        ' With OnIsZZGLBal, one query runs per period from BegPeriod to EndPeriod, giving the
        ' opening balance and that period's debit and credit. Otherwise one query gives balances
        ' at the start of BegPeriod per account and item.
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            Dim J As Integer

            For IntI = BegPeriod To EndPeriod
                strSQL = "SELECT k.HEADCODE, " & IntI
                ' Opening balance of period IntI is NCYE signed by FX (J positive) plus debit
                ' minus credit of every earlier period, then multiplied by the account's
                ' direction; e.g. IntI = 3 adds JJE1 - DJE1 + JJE2 - DJE2.
                strSQL &= ",(y.NCYE * IIF(y.FX='J', 1, -1)"
                For J = 1 To IntI - 1
                    strSQL &= " + y.JJE" & J & " - y.DJE" & J
                Next
                strSQL &= " ) * IIF(k.BRANCH='借', 1, -1)"

                strSQL &= " ,0 "
                strSQL &= ",y.JJE" & IntI
                strSQL &= ",y.DJE" & IntI
                strSQL &= ",0,0 "
                strSQL &= " FROM (" & RJ_Table("KMZD", CurYear) & " as k"
                strSQL &= " Left Join " & RJ_Table("YEJE", CurYear) & " as y On k.HEADCODE=y.HEADCODE) "

                strSQL &= " order by 1,2"

                ' The flag argument is False only for the first period's call. A failure or stop
                ' jumps to L0 and returns False, and one progress step is added after all periods.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, (IntI > BegPeriod), 1, "") Then
                    GoTo L0
                End If
                If pAvi.xStoped Then GoTo L0
            Next
            pAvi.xAddStep()
        Else

            strSQL = "SELECT k.HEADCODE"
            ' Item key matches OnTranProject's format; rows without HDCODE get an empty key.
            strSQL &= ",IIF(y.HDCODE<>'',k.HEADCODE + '-' + y.HDCODE,'')"
            strSQL &= ",(y.NCYE * IIF(y.FX='J', 1, -1)"
            ' BegPeriod 1 adds no terms, so the balance is the signed NCYE alone.
            For IntI = 1 To BegPeriod - 1
                strSQL &= " + y.JJE" & IntI & " - y.DJE" & IntI
            Next
            strSQL &= " ) * IIF(k.BRANCH='借', 1, -1)"

            strSQL &= ",0"
            strSQL &= " FROM (" & RJ_Table("KMZD", CurYear) & " as k"
            strSQL &= " Left Join " & RJ_Table("YEJE", CurYear) & " as y On k.HEADCODE=y.HEADCODE) "

            strSQL &= " order by 1,2"

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then
                GoTo L0
            End If
            If pAvi.xStoped Then GoTo L0

            pAvi.xAddStep()

        End If

        bool = True
L0:
        Return bool
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim strSQL As String = ""
        Dim bool As Boolean = False

        ' Rows of the VOUC and UNVOU tables are joined by UNION ALL, so both halves must keep the
        ' same columns in the same order.
        strSQL = "SELECT NULL"
        strSQL &= ",'" & CurYear & "-' + DMONTH + '-' + DDAY"
        strSQL &= ",v.KJQ"
        Dim I As Integer

        ' Voucher type column is a nested iif chain, one level per type from the CFG file, mapping
        ' VOUCHER_T to 'code-name' and falling back to ''; quotes are doubled for the SQL literal.
        For I = 0 To m_RJInfo.iPZTypeCount - 1
            strSQL &= ",iif(v.VOUCHER_T='" & Replace(m_RJInfo.vPZTypeCode(I), "'", "''") & "', '" & Replace(m_RJInfo.vPZTypeCode(I), "'", "''") & "-" & Replace(m_RJInfo.vPZTypeName(I), "'", "''") & "'"
        Next

        ' Closes one parenthesis per iif, e.g. 2 types give ,'')); with no types the column is
        ' just ''.
        strSQL &= ",''" & "".PadLeft(m_RJInfo.iPZTypeCount, ")"c) & ""

        strSQL &= ",v.VOUCHER_N"
        strSQL &= ",v.ATTEST"
        strSQL &= ",v.HEADCODE"
        strSQL &= ",IIF(v.HDCODE<>'',v.HEADCODE + '-' + v.HDCODE,'')"
        strSQL &= ",v.ABSTRACT"
        strSQL &= ",IIF(v.FX='J', v.AMOUNT_M, 0)"
        strSQL &= ",IIF(v.FX='D', v.AMOUNT_M, 0)"
        strSQL &= ",0"
        strSQL &= ",0"
        strSQL &= ",''"
        strSQL &= ",v.VOUCHER_R"


        strSQL &= " From " & RJ_Table("VOUC", CurYear) & " as v"
        ' KJQ is compared as text, so the periods are padded to two digits to keep order: 3 to 12
        ' becomes '03' to '12'.
        strSQL &= " where (v.KJQ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "') "

        strSQL &= vbCrLf & " union all" & vbCrLf

        strSQL &= " SELECT NULL"
        strSQL &= ",'" & CurYear & "-' + DMONTH + '-' + DDAY"
        strSQL &= ",v.KJQ"

        For I = 0 To m_RJInfo.iPZTypeCount - 1
            strSQL &= ",iif(v.VOUCHER_T='" & Replace(m_RJInfo.vPZTypeCode(I), "'", "''") & "', '" & Replace(m_RJInfo.vPZTypeCode(I), "'", "''") & "-" & Replace(m_RJInfo.vPZTypeName(I), "'", "''") & "'"
        Next

        strSQL &= ",''" & "".PadLeft(m_RJInfo.iPZTypeCount, ")"c) & ""

        strSQL &= ",v.VOUCHER_N"
        strSQL &= ",v.ATTEST"
        strSQL &= ",v.HEADCODE"
        strSQL &= ",IIF(v.HDCODE<>'',v.HEADCODE + '-' + v.HDCODE,'')"
        strSQL &= ",v.ABSTRACT"
        strSQL &= ",IIF(v.FX='J', v.AMOUNT_M, 0)"
        strSQL &= ",IIF(v.FX='D', v.AMOUNT_M, 0)"
        strSQL &= ",0"
        strSQL &= ",0"
        strSQL &= ",''"
        strSQL &= ",v.VOUCHER_R"

        strSQL &= " From " & RJ_Table("UNVOU", CurYear) & " as v"
        strSQL &= " where (v.KJQ between '" & Format(BegPeriod, "00") & "' and '" & Format(EndPeriod, "00") & "') "

        ' Sorts by date, voucher type, number and then VOUCHER_R (columns 2, 4, 5 and 15).
        strSQL &= " order by 2,4,5,15"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, strSQL, pAvi, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()

        Return True
    End Function

    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        ' True when the selected export-file list holds the numeric value of i.
        CheckExportFile = mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Returns the first ITEMVALUE of ZW_ZHTJG for the set number, year and item, or "" when
    ''' nothing matches; quotes in the text arguments are doubled.
    ''' </summary>
    Private Function RJ_Option(ByVal sItem As String, Optional ByVal sNo As String = "", Optional ByVal iYear As Long = 0) As String
        RJ_Option = ""

        Dim strSQL As String = "select ITEMVALUE from ZW_ZHTJG "

        strSQL &= " where ZHTH = '" & Replace(sNo, "'", "''") & "'"
        strSQL &= " And ND = '" & iYear & "'"
        strSQL &= " And ITEM = '" & Replace(sItem, "'", "''") & "'"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = strSQL


        Dim vdt As DataTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(vdt) OrElse vdt.Rows.Count = 0 Then
            RJ_Option = ""
        Else
            RJ_Option = vdt.Rows(0)(0)
        End If
    End Function

    Private Function N2Z(ByVal sField As String, Optional ByVal sDevalutValue As String = "0") As String
        Return DBExpand.xSQL_IsNull(m_DataBaseType, sField, sDevalutValue)
    End Function

    Private Function RJ_Table(ByVal sTableName, ByVal iYear) As String
        ' Tables are named with an underscore, the two-digit year and the name, in brackets: KMZD
        ' and year 2019 give [_19KMZD], the same year prefix the CFG file uses.
        RJ_Table = "[_" & Format(iYear Mod 100, "00") & sTableName & "]"
    End Function

    ''' <summary>
    ''' Reads a length-prefixed GB2312 string: the byte at iPos holds a length L, and the L - 1
    ''' bytes after it are decoded, e.g. 5 gives 4 bytes. A length byte of 0 returns ""; 1 decodes
    ''' no bytes and also gives "".
    ''' </summary>
    Private Function RJ_ReadStr(ByVal br As BinaryReader, ByVal iPos As Integer) As String
        Dim iLen As Byte
        Dim Bytes() As Byte

        RJ_ReadStr = ""

        br.BaseStream.Seek(iPos, SeekOrigin.Begin)
        iLen = br.ReadByte
        If iLen = 0 Then Exit Function

        ReDim Bytes(iLen - 1)
        br.BaseStream.Seek(iPos + 1, SeekOrigin.Begin)
        Bytes = br.ReadBytes(iLen - 1)

        RJ_ReadStr = System.Text.Encoding.GetEncoding("gb2312").GetString(Bytes)
    End Function

    ''' <summary>
    ''' Parses the year's CFG file into m_RJInfo. The result is True only when the file exists, is
    ''' exactly 26624 bytes and stores the requested year; a wrong year still leaves m_RJInfo
    ''' filled.
    ''' </summary>
    Private Function OnGet_RJ_Info(ByVal sPath As String, ByVal iYear As Long) As Boolean
        On Error GoTo L1

        Dim br As BinaryReader = Nothing, fsR As FileStream
        Dim I As Integer, J As Long
        Dim bool As Boolean = False
        Dim sTemp As String

        Dim sFile As Object = sPath & "\_" & Format(iYear Mod 100, "00") & "ZWWIN.CFG"
        If Not File.Exists(sFile) Then
            Return bool
        End If

        fsR = File.OpenRead(sFile)
        ' A file of any other size returns False before m_RJInfo is touched.
        If fsR.Length <> 26624 Then
            GoTo L0
        End If

        br = New BinaryReader(fsR)

        m_RJInfo.sName = RJ_ReadStr(br, 165)

        'date
        ReDim Preserve m_RJInfo.iPeriodInfo(13, 3)
        ' Reads 56 Int32 values from offset 456, stored field by field: all 14 begin months first,
        ' then the 14 begin days, end months and end days.
        br.BaseStream.Seek(456, SeekOrigin.Begin)
        For J = 0 To 3
            For I = 0 To 13
                m_RJInfo.iPeriodInfo(I, J) = br.ReadInt32
            Next
        Next

        br.BaseStream.Seek(760, SeekOrigin.Begin)
        m_RJInfo.iYear = br.ReadInt32
        br.BaseStream.Seek(764, SeekOrigin.Begin)
        m_RJInfo.iBegPeriod = br.ReadInt32

        m_RJInfo.iPZTypeCount = 0
        ' Voucher types are 227-byte records from offset 1200, with the code string at the record
        ' start and the name string 5 bytes in; e.g. the second code sits at 1427.
        J = 1200 + 1

        Do
            sTemp = RJ_ReadStr(br, J - 1)
            If sTemp = "" Then Exit Do

            ReDim Preserve m_RJInfo.vPZTypeCode(m_RJInfo.iPZTypeCount)
            m_RJInfo.vPZTypeCode(m_RJInfo.iPZTypeCount) = sTemp

            J = J + 5
            sTemp = RJ_ReadStr(br, J - 1)
            ' An empty code or name ends the list; a code without a name is kept in vPZTypeCode
            ' but not counted.
            If sTemp = "" Then Exit Do

            ReDim Preserve m_RJInfo.vPZTypeName(m_RJInfo.iPZTypeCount)
            m_RJInfo.vPZTypeName(m_RJInfo.iPZTypeCount) = sTemp

            J = J + 222
            m_RJInfo.iPZTypeCount = m_RJInfo.iPZTypeCount + 1
            ' At most 99 types are read.
            If m_RJInfo.iPZTypeCount = 99 Then
                Exit Do
            End If
        Loop

        bool = (m_RJInfo.iYear = iYear)

        ' Period count is the index of the first period whose begin month is 0, e.g. 12 filled
        ' rows give 12. When all 14 are filled, the loop leaves 14, which is reset to 0.
        For m_RJInfo.iPeriodCount = 0 To 13
            If m_RJInfo.iPeriodInfo(m_RJInfo.iPeriodCount, 0) = 0 Then Exit For
        Next

        If m_RJInfo.iPeriodCount = 14 Then
            m_RJInfo.iPeriodCount = 0
        End If
L0:
        ' Cleanup runs on both success and error: errors jump through L1 to here, keeping bool as
        ' it was.
        On Error Resume Next
        If fsR IsNot Nothing Then
            fsR.Close()
            fsR.Dispose()
        End If

        If br IsNot Nothing Then
            br.Close()
        End If

        Return bool
L1:
        GoTo L0
    End Function

    ''' <summary>
    ''' Settings read from one CFG file: set name, stored year, begin period, a 14 by 4 period table
    ''' (begin month, begin day, end month, end day), and parallel voucher-type code and name arrays
    ''' whose first iPZTypeCount entries are the counted types.
    ''' </summary>
    Public Structure t_RJInfo
        Dim sName As String
        Dim iYear As Integer
        Dim iBegPeriod As Integer

        Dim iPeriodInfo(,) As Integer
        Dim iPeriodCount As Integer

        Dim iPZTypeCount As Integer
        Dim vPZTypeCode() As String
        Dim vPZTypeName() As String
    End Structure
End Class
