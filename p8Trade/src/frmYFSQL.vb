''' <summary>
''' Extracts financial data from a SQL Server accounting database and writes it to export files
''' through the p8Form base form's hooks. OnP8Search reads the local install's connection settings
''' from the registry, and OnLoadTree lists the account databases. Selecting a node runs
''' OnLoadTreeItem, which connects to that database and loads its years and periods into vPeriodTab.
''' OnTranProc then runs a batch for each checked account, and OnMyTranProc writes the period, type,
''' object, account, balance and voucher files in a fixed order. The period table must be loaded
''' before any export, because the dates in the SQL and the period bounds are read from it by row
''' index.
''' </summary>
Public Class frmYFSQL

    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base class; its MyP8Client is the one connection that every
    ''' query in this form uses, so each method sets ConnectionString before it runs SQL.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    ''' <summary>
    ''' Current account row: column 3 is the physical database name used to build connection
    ''' strings, and column 2 is the company name.
    ''' </summary>
    Dim vAcct As DataRow
    '导出文件路径
    Private m_sFile As String
    Private pAvi As CommLib.clsProgress
    ''' <summary>
    ''' These copies of the global year, period range and export selection are taken when the form
    ''' is created and refreshed at the start of each OnMyTranProc run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private iExportInfo As ArrayList = mArrExportInfo
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    Private m_sConn As String
    ''' <summary>
    ''' Number of auxiliary-type slots (the ACC_SIACTYPEIDnn and VOU_SIACOBJCODEnn column suffixes
    ''' 01..N) that the account, balance and voucher queries expand over.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Period rows from OnLoadPeriod: column 0 is the two-character period number, and columns 1
    ''' and 2 are the start and end date text; row k-1 holds period k.
    ''' </summary>
    Private vPeriodTab As DataTable
    ''' <summary>
    ''' Date bounds of the exported period range, set in OnMyTranProc and embedded in the balance
    ''' and voucher SQL.
    ''' </summary>
    Dim sBegDate As String
    Dim sEndDate As String

    'p8SystemEvent
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started first with Nothing and then again with the filled settings, so the
        ' collect type, export info and SQL Server-only database type are in place before the base
        ' applies them.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_SQLServer}

        MyBase.OnP8Start(mFormInfo)
    End Sub


    Public Overrides Function OnP8Search() As ArrayList
        ' Any error jumps to the end, so the function returns Nothing instead of a list.
        On Error GoTo Err
        Dim vClass As New Hashtable
        Dim vClassArr As New ArrayList
        Dim vArr() As String
        Dim i As Integer
        Dim para1 As String
        Dim para2 As String
        Dim para3 As String
        Dim para4 As String
        Dim para5 As String
        Dim SupportSQL As Integer
        ' Each subkey under the Windows uninstall key is one installed program, and its
        ' DisplayName is matched against the product pattern.
        vArr = CommLib.clsReg.RegEnumKey(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "")
        For i = 0 To vArr.Length - 1
            para1 = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\" & vArr(i), "DisplayName", "")
            If para1 Like "*远方财务*" Then
                ' The ini file sits in the program menu folder of the matching product's ledger
                ' entry; installs without it are skipped.
                para2 = CommLib.clsComm.xOnGet_ProgramMenuItemPath(para1, "账务处理")
                para2 = para2 & "\YFZW.ini"
                If IO.File.Exists(para2) = False Then Continue For
                ' Only installs whose ini names MSSQL as the driver and gives a non-empty server
                ' are accepted; others are skipped and the search continues.
                If UCase(CommLib.DBExpand.xReadProFile(para2, "Data", "Drive Name")) <> "MSSQL" Then
                    Continue For
                Else
                    para4 = UCase(CommLib.DBExpand.xReadProFile(para2, "Data", "Server Name"))
                    para5 = UCase(CommLib.DBExpand.xReadProFile(para2, "Data", "User Name"))
                    ' The password part is left empty, so sPara comes out as "SERVER|USER|"
                    ' (server and user are upper-cased), which is the three-field form
                    ' OnAutoSearch splits.
                    para3 = ""
                    If para4 = "" Then
                        Continue For
                    Else
                        SupportSQL = 1
                    End If

                End If
                ' Only the first qualifying install is returned: Exit For stops the search, so the
                ' list holds at most one Hashtable.
                If SupportSQL = 1 Then
                    vClass.Add("sName", para1)
                    vClass.Add("sPara", para4 & "|" & para5 & "|" & para3)
                    vClassArr.Add(vClass)
                    Exit For
                End If
            End If
        Next
        Return vClassArr
        Exit Function
Err:
    End Function

    ''' <summary>
    ''' Fills server, user and password from a "server|user|password" string such as the one
    ''' OnP8Search builds; the string needs at least three fields, or the indexing below throws.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        OnAutoSearch = False
        If StartPara = "" Then
            Exit Function
        End If
        Dim vOneArr() As String
        vOneArr = Split(StartPara, "|")
        Me.cobServer.Text = vOneArr(0)
        Me.txtUID.Text = vOneArr(1)
        Me.txtPWD.Text = vOneArr(2)
        Return True
    End Function

    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim aa As New ArrayList
        ' The base receives a one-item list holding m_sFile instead of the database list passed
        ' in.
        aa.Add(m_sFile)
        MyBase.OnTranTableProc(aa, v)
    End Sub

    Public Overrides Function OnTranProc() As Boolean
        OnTranProc = False
        If OnCheckInput() = False Then
            Exit Function
        End If

        ' A single progress bar is shared by every batch; each export step below calls xAddStep on
        ' it and checks xStoped to stop.
        pAvi = New CommLib.clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp)
        For i As Integer = 0 To TVItems.Nodes.Count - 1
            If TVItems.Nodes(i).Checked = True Then
                ' Each checked top-level node carries its account row in Tag, as built by
                ' OnLoadAcct or OnLoadAcctMore.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                ' With bolConWithServer set, the server combo alone names the server; otherwise
                ' IP, instance and port are passed separately. The database is always the account
                ' row's column 3.
                If bolConWithServer = True Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' Node text from OnLoadAcct has the form "company|database(year)", so the company
                ' name is the part before the first bar; text without a bar is used whole.
                If InStr(TVItems.Nodes(i).Text, "|") > 0 Then
                    sCompanyName = Trim(Split(TVItems.Nodes(i).Text, "|")(0))
                Else
                    sCompanyName = Trim(TVItems.Nodes(i).Text)
                End If
                ' Runs the base batch for this account with the connection and company name just
                ' set; the base is expected to call OnMyTranProc.
                OnTranBatch()
            End If
        Next
        OnTranBatchOK()
    End Function


    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo Err
        ' The base is called with Nothing to reset the tree, then again with the account table to
        ' fill it.
        MyBase.OnLoadTree(Nothing)
        m_DataBaseType = mFormInfo.eDataBaseType
        Dim vData As DataTable = Nothing

        ' Account-style collection reads the shared registry database; any other style scans the
        ' server for databases holding an ACSETPARA table.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            vData = OnLoadAcct()
        Else
            vData = OnLoadAcctMore()
        End If

        MyBase.OnLoadTree(vData)

        ' Selecting the first account loads its years and periods, so vPeriodTab is ready before
        ' an export.
        Me.OnSelectFristAcct(Me.TVItems)
        Exit Sub
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo Err

        MyBase.OnLoadTreeItem(Nothing)
        ' Binds the form to the clicked account: every later query in the form runs against this
        ' account's database until another node is selected.
        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)

        e.Nodes.Clear()
        sCompanyName = vAcct(2)
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' Years must load before periods, and both use the connection set just above.
        Me.OnLoadYear(0, 0)
        Me.OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub

    ''' <summary>
    ''' Returns one row per company database, or Nothing when there are none or the query fails.
    ''' </summary>
    Function OnLoadAcct() As DataTable
        On Error GoTo Err
        Dim vData As DataTable = Nothing
        OnLoadAcct = vData
        If bolConWithServer = True Then
            ' Account metadata is read from the fixed YFPUBSYS database, not from an account
            ' database.
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "YFPUBSYS", cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, "YFPUBSYS", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        Dim vSQL As String
        vSQL = "select d.DBI_DBASEID"
        ' Column 1 is the tree text: company, a bar, then the database's display name and year,
        ' where year '0' shows the current-year label.
        vSQL = vSQL & ",c.CPI_COMPNAME+'|'+ d.DBI_CDBASENAME+ case when d.DBI_YEAR ='0' then '(本年)' else '(' + d.DBI_YEAR +')' end"
        vSQL = vSQL & ",c.CPI_COMPNAME"
        ' Column 3 is the physical database name: the base name when the year is '0', the base
        ' name plus "_Next" for the next-year marker, otherwise the base name plus "_" and the
        ' year. For example, base ABC and year Y give ABC_Y.
        vSQL = vSQL & ",d.DBI_EDBASENAME + case "
        vSQL = vSQL & " when d.DBI_YEAR='0' then '' "
        vSQL = vSQL & " when d.DBI_YEAR='下年' then '_Next' "
        vSQL = vSQL & " else '_' + d.DBI_YEAR end"
        vSQL = vSQL & ",d.DBI_SERVERNAME"
        vSQL = vSQL & " from COMPANYINFO c"
        vSQL = vSQL & " inner join DATABASEINFO d on c.CPI_SYSID = d.DBI_SYSID and c.CPI_EDBASENAME = d.DBI_EDBASENAME"
        ' Only rows for system id '0001' are listed, ordered by company then year.
        vSQL = vSQL & " Where c.CPI_SYSID ='0001'"
        vSQL = vSQL & " order by c.CPI_COMPNAME,d.DBI_YEAR"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = vSQL
        vData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then Exit Function
        Return vData
        Exit Function
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    ''' <summary>
    ''' Builds a table with the same five-column layout as OnLoadAcct, so column 3 still holds the
    ''' database name that later connections use.
    ''' </summary>
    Function OnLoadAcctMore() As DataTable
        On Error GoTo Err
        Dim arr As New ArrayList
        Dim myTab As New DataTable
        Dim DR As DataRow
        myTab.Columns.Add("ZtBh")
        myTab.Columns.Add("ZtName")
        myTab.Columns.Add("DWName")
        myTab.Columns.Add("Database")
        myTab.Columns.Add("ServerName")
        ' The empty table is assigned as the result first, so the caller gets an empty table
        ' rather than Nothing when no database is found.
        OnLoadAcctMore = myTab
        ' The first element of the returned list is expected to be a table whose first column
        ' holds the name of each database containing ACSETPARA.
        arr = CommLib.DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "ACSETPARA")
        If CType(arr(0), DataTable).Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无可用帐套信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        For i As Integer = 0 To CType(arr(0), DataTable).Rows.Count - 1
            DR = myTab.NewRow()
            ' No company data exists here, so the database name fills the name, unit and database
            ' columns, and the server comes from the combo box.
            DR("ZtBh") = ""
            DR("ZtName") = CType(arr(0), DataTable).Rows(i)(0)
            DR("DWName") = CType(arr(0), DataTable).Rows(i)(0)
            DR("Database") = CType(arr(0), DataTable).Rows(i)(0)
            DR("ServerName") = Me.cobServer.Text
            myTab.Rows.Add(DR)
        Next
        Exit Function
Err:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Exit Function
    End Function

    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        ' Clears the year range first; if no year row is found, it stays cleared.
        Call MyBase.OnLoadYear(0, 0)
        If bolConWithServer = True Then
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString), cobServer.Text, "", "", txtUID.Text, txtPWD.Text)
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, CommLib.clsComm.xFormat(vAcct(3), CommLib.clsComm.iDataFormat.iString), txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
        End If
        Dim vSQL As String
        ' The account's current-year parameter may appear on several rows, and min and max give
        ' the range shown. With a single row, start and end are the same year.
        vSQL = "Select min(ACP_PARAVALUE),max(ACP_PARAVALUE)"
        vSQL = vSQL & " from ACSETPARA"
        vSQL = vSQL & " Where ACP_PARANAME='CURACYEAR'"
        vSQL = vSQL & " order by 1"
        ' The command text and connection are both set on the shared client before GetDataTable,
        ' so the order of these two lines does not matter.
        mFormInfo.MyP8Client.CommandText = vSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        Dim vData As DataTable = Nothing
        vData = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        iStartYear = CommLib.clsComm.xFormat(vData.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger)
        iEndYear = CommLib.clsComm.xFormat(vData.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iInteger)
        Call MyBase.OnLoadYear(iStartYear, iEndYear)
        Exit Function
    End Function


    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        ' Clears the period list first; if the account has no periods, it stays cleared.
        Call MyBase.OnLoadPeriod(Nothing)
        Dim vSQL As String
        Dim vData As Object
        Dim vArr As New ArrayList
        ' The last two characters of the parameter name give the period number, for example
        ' 'ACPERIOD03' gives '03'. The first and last ten characters of the value are the start
        ' and end dates.
        vSQL = "Select right(ACP_PARANAME,2)"
        vSQL = vSQL & ",left(ACP_PARAVALUE,10)"
        vSQL = vSQL & ",right(ACP_PARAVALUE,10)"
        vSQL = vSQL & " from ACSETPARA"
        vSQL = vSQL & " Where ACP_PARANAME like 'ACPERIOD%'"
        vSQL = vSQL & " and ACP_PARAVALUE <> ''"
        ' Sorting by the two-character number keeps '01'..'12' in numeric order, which is what
        ' lets later code find period k at row k-1.
        vSQL = vSQL & " order by 1"
        mFormInfo.MyP8Client.CommandText = vSQL
        vData = mFormInfo.MyP8Client.GetDataTable()
        ' Stored even when empty, so later exports always read the latest account's periods.
        vPeriodTab = vData
        If IsNothing(vData) = True OrElse vData.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
            Exit Function
        End If
        For i As Integer = 0 To vData.Rows.Count - 1
            vArr.Add(vData.Rows(i).Item(0))
        Next
        Call MyBase.OnLoadPeriod(vArr)
        Exit Function
    End Function

    ''' <summary>
    ''' Writes the same period query as OnLoadPeriod to the period file, as the column count 1 tells
    ''' it.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim vSQL As String = ""
        OnTranPeriod = False
        vSQL = "Select right(ACP_PARANAME,2)"
        vSQL = vSQL & ",left(ACP_PARAVALUE,10)"
        vSQL = vSQL & ",right(ACP_PARAVALUE,10)"
        vSQL = vSQL & " from ACSETPARA"
        vSQL = vSQL & " Where ACP_PARANAME like 'ACPERIOD%'"
        vSQL = vSQL & " and ACP_PARAVALUE <> ''"
        vSQL = vSQL & " order by 1"
        ' Each exporter returns False when writing fails, and that also stops the remaining
        ' exports in OnMyTranProc.
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportPeriod, mFormInfo.MyP8Client, vSQL, pAvi, , 1) Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
        Exit Function
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim vSQL As String = ""
        OnTranProjectType = False
        ' Exports the auxiliary type id and name, which the account export's slot columns refer to
        ' by id.
        vSQL = "select SIT_SIACTYPEID"
        vSQL = vSQL & ",SIT_SIACTYPENAME"
        vSQL = vSQL & " From SIACTYPE"
        vSQL = vSQL & " Order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, vSQL, pAvi, , 1) Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
        Exit Function
    End Function

    Private Function OnTranProject() As Boolean
        Dim vSQL As String = ""
        Dim sProjClass As New ArrayList
        Dim vTmp As New DataTable
        OnTranProject = False
        ' The type code read here is passed to the parent-code and level helpers, which take it as
        ' the code layout used to split object codes into levels.
        vSQL = "select SIT_SIACTYPEID"
        vSQL = vSQL & ",SIT_SIACTYPECODE"
        vSQL = vSQL & " From SIACTYPE"
        vSQL = vSQL & " Order by 1"
        mFormInfo.MyP8Client.CommandText = vSQL
        vTmp = mFormInfo.MyP8Client.GetDataTable
        For i As Integer = 0 To vTmp.Rows.Count - 1
            sProjClass.Add(vTmp.Rows(i))
        Next
        If sProjClass.Count > 0 Then
            vSQL = ""
            ' One SELECT per type, joined with union all, so each type's objects get their parent
            ' code and level computed with that type's own code layout.
            For i As Integer = 0 To sProjClass.Count - 1
                If i <> 0 Then vSQL = vSQL & vbCrLf & " union all " & vbCrLf
                vSQL = vSQL & " SELECT distinct SIO_SIACTYPEID"
                vSQL = vSQL & ",SIO_SIACOBJCODE"
                vSQL = vSQL & ",SIO_SIACOBJNAME"
                vSQL = vSQL & "," & CommLib.clsComm.xGetParentCode(m_DataBaseType, "SIO_SIACOBJCODE", CommLib.clsComm.xFormat(CType(sProjClass(i), DataRow)(1), CommLib.clsComm.iDataFormat.iString))
                vSQL = vSQL & "," & CommLib.clsComm.xGetCodeLevel(m_DataBaseType, "SIO_SIACOBJCODE", CommLib.clsComm.xFormat(CType(sProjClass(i), DataRow)(1), CommLib.clsComm.iDataFormat.iString))
                vSQL = vSQL & ",SIO_FLOORSIGN"
                vSQL = vSQL & " FROM SIACOBJ"
                ' The type id is placed in the SQL without quotes, so it is used as a number.
                vSQL = vSQL & " where SIO_SIACTYPEID = " & CType(sProjClass(i), DataRow)(0)
            Next
            ' The order by is added once after the last union branch, so it sorts the combined
            ' result by type id and then object code.
            vSQL = vSQL & vbCrLf & " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, vSQL, pAvi, , 1) Then Exit Function
        Else
            ' With no types defined, an empty project file is still written, so the file set stays
            ' complete.
            If Not mExportClass.xExportZeroFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportProject, pAvi) Then Exit Function
        End If
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
        Exit Function
    End Function

    Private Function OnTranAccount() As Boolean
        Dim vSQL As String = ""
        '导出科目
        OnTranAccount = False
        ' OnTranGLBal and OnTranGLVoucher also read this slot count, which OnMyTranProc also sets,
        ' so they have it even when this export is not selected.
        iMaxProjectCount = 10
        vSQL = "SELECT ACC_ACCODE"
        vSQL = vSQL & ",ACC_ACNAME"
        ' The first character of the account code is exported as a column of its own, and
        ' direction '1' gives 1 while anything else gives -1.
        vSQL = vSQL & ",LEFT(ACC_ACCODE,1)"
        vSQL = vSQL & ",case when ACC_CRDR= '1' then 1 else -1 end"
        ' Adds up a 0/1 flag per slot into one column counting the account's assigned types. For
        ' example, types 3 and 5 in slots 01 and 02 with the rest empty give 2.
        For i As Integer = 1 To iMaxProjectCount
            vSQL = vSQL & IIf(i = 1, ",", "+") & " (case when isnull(ACC_SIACTYPEID" & Format(i, "00") & ",0) > 0 then 1 else 0 end) "
        Next
        ' Then one column per slot with the type id or NULL, so the column count is fixed at four
        ' plus one plus iMaxProjectCount.
        For i As Integer = 1 To iMaxProjectCount
            vSQL = vSQL & ",(case when isnull(ACC_SIACTYPEID" & Format(i, "00") & ",0) > 0 then ACC_SIACTYPEID" & Format(i, "00") & " else NULL end) "
        Next
        vSQL = vSQL & " FROM ACCHART "
        ' Only rows with tag '0' are exported; rows with tag '1' hold the quantity records joined
        ' in the balance export.
        vSQL = vSQL & " where ACC_INHERITTAG = '0'"
        vSQL = vSQL & " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
        Exit Function
    End Function

    Private Function OnTranGLBal() As Boolean
        Dim vSQL As String = ""
        '导出科目月发生和余额表
        OnTranGLBal = False
        ' Period-balance mode writes one block per period: the opening balance and that period's
        ' debit and credit totals for each account.
        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For i As Integer = BegPeriod To EndPeriod
                ' The outer query adds the two union branches per account and period: the first
                ' fills only the opening columns and the second only the debit and credit columns,
                ' so each sum equals one branch's value.
                vSQL = " Select km,qj"
                vSQL = vSQL & ", sum(fAmt) " 'fAmt
                vSQL = vSQL & ", sum(fQty) " 'fQuantity
                vSQL = vSQL & ", sum(jffs) " 'JF
                vSQL = vSQL & ", sum(dffs) " 'DF
                vSQL = vSQL & ", sum(jfsl) " 'JFQuantity
                vSQL = vSQL & ", sum(dfsl) " 'DFQuantity
                vSQL = vSQL & " from ("
                vSQL = vSQL & " select a.ACC_ACCODE km"
                vSQL = vSQL & "," & i & " qj"
                ' Opening amount = start balance + direction sign × net of earlier debits minus
                ' credits. For example, with start balance 100, direction '1', and 30 debit with
                ' 10 credit before the period, the result is 100 + 20 = 120. With any other
                ' direction it is 100 − 20 = 80.
                vSQL = vSQL & ",a.ACC_BEGBAL + sum(IsNull(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
                vSQL = vSQL & ",q.ACC_BEGBAL + sum(IsNull(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
                vSQL = vSQL & ",0 jffs"
                vSQL = vSQL & ",0 dffs"
                vSQL = vSQL & ",0 jfsl"
                vSQL = vSQL & ",0 dfsl"
                vSQL = vSQL & " FROM ACCHART a"
                ' The quantity balance comes from the tag '1' row of the same account with FCID 0
                ' and QUID 1; if there is none, fQty is NULL.
                vSQL = vSQL & " Left Join ACCHART q "
                vSQL = vSQL & " on a.ACC_ACCODE=q.ACC_ACCODE"
                vSQL = vSQL & " and q.ACC_FCID=0"
                vSQL = vSQL & " and q.ACC_QUID=1"
                vSQL = vSQL & " and q.ACC_INHERITTAG = '1'"
                vSQL = vSQL & " Left Join ("
                vSQL = vSQL & " select VOU_ACCODE"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
                vSQL = vSQL & " from VOUCHER"
                ' Period i's start date is read from row i-1 of the period table, so the selected
                ' range must lie within the loaded periods.
                vSQL = vSQL & " where VOU_VOUCHDATE <  convert(datetime,'" & CType(vPeriodTab.Rows(i - 1), DataRow).Item(1) & "')"
                vSQL = vSQL & " and VOU_CANCELED<>'1'"
                vSQL = vSQL & " Group by VOU_ACCODE"
                vSQL = vSQL & " ) v "
                ' Vouchers are matched by code prefix, so a parent account sums the postings of
                ' all its child accounts.
                vSQL = vSQL & " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
                vSQL = vSQL & " where a.ACC_INHERITTAG = '0'"
                vSQL = vSQL & " Group by a.ACC_ACCODE,a.ACC_BEGBAL,q.ACC_BEGBAL"
                vSQL = vSQL & " Union all"
                vSQL = vSQL & " select a.ACC_ACCODE km"
                vSQL = vSQL & "," & i & " qj"
                vSQL = vSQL & ",0 fAmt"
                vSQL = vSQL & ",0 fQty"
                vSQL = vSQL & ",SUM(fJFAmt) jffs"
                vSQL = vSQL & ",SUM(fDFAmt) dffs"
                vSQL = vSQL & ",SUM(fJFQty) jfsl"
                vSQL = vSQL & ",SUM(fDFQty) dfsl"
                vSQL = vSQL & " FROM ACCHART a"
                vSQL = vSQL & " Left Join ACCHART q "
                vSQL = vSQL & " on a.ACC_ACCODE=q.ACC_ACCODE"
                vSQL = vSQL & " and q.ACC_FCID=0"
                vSQL = vSQL & " and q.ACC_QUID=1"
                vSQL = vSQL & " and q.ACC_INHERITTAG = '1'"
                vSQL = vSQL & " Left Join ("
                vSQL = vSQL & " select VOU_ACCODE"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then IsNull(VOU_AMT,0) else 0 end)) fJFAmt"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 0 else IsNull(VOU_AMT,0) end)) fDFAmt"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then IsNull(VOU_QUANTITY,0) else 0 end)) fJFQty"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 0 else IsNull(VOU_QUANTITY,0) end)) fDFQty"
                vSQL = vSQL & " from VOUCHER"
                ' Debits are rows with direction '1' and credits are all other rows, counted over
                ' the period's inclusive start-to-end date range.
                vSQL = vSQL & " where VOU_VOUCHDATE between  convert(datetime,'" & vPeriodTab.Rows(i - 1).Item(1) & "') and convert(datetime,'" & vPeriodTab.Rows(i - 1).Item(2) & "')"
                vSQL = vSQL & " and VOU_CANCELED<>'1'"
                vSQL = vSQL & " Group by VOU_ACCODE"
                vSQL = vSQL & " ) v "
                vSQL = vSQL & " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
                vSQL = vSQL & " where a.ACC_INHERITTAG = '0'"
                vSQL = vSQL & " Group by a.ACC_ACCODE"
                vSQL = vSQL & " ) aa"
                vSQL = vSQL & " group by km,qj"
                vSQL = vSQL & " order by 1,2"

                ' The first period creates the file, and each later period appends to it because
                ' the True argument is passed.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, , 1) Then Exit Function
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, True, 1) Then Exit Function
                End If
            Next
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        Else
            ' In the other mode a single opening-balance snapshot is taken as of sBegDate: first
            ' one row per account with every slot column NULL.
            vSQL = " select a.ACC_ACCODE"
            For i As Integer = 1 To iMaxProjectCount
                vSQL = vSQL & ",NULL"
            Next
            vSQL = vSQL & ",a.ACC_BEGBAL + sum(IsNull(v.fAMT,0) * (case when a.ACC_CRDR='1' then 1 else -1 end)) fAmt"
            vSQL = vSQL & ",q.ACC_BEGBAL + sum(IsNull(v.fQty,0) * (case when q.ACC_CRDR='1' then 1 else -1 end)) fQty"
            vSQL = vSQL & " FROM ACCHART a"
            vSQL = vSQL & " Left Join ACCHART q "
            vSQL = vSQL & " on a.ACC_ACCODE=q.ACC_ACCODE"
            vSQL = vSQL & " and q.ACC_FCID=0"
            vSQL = vSQL & " and q.ACC_QUID=1"
            vSQL = vSQL & " and q.ACC_INHERITTAG = '1'"
            vSQL = vSQL & " Left Join ("
            vSQL = vSQL & " select VOU_ACCODE"
            vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
            vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
            vSQL = vSQL & " from VOUCHER"
            vSQL = vSQL & " where VOU_VOUCHDATE <  convert(datetime,'" & sBegDate & "')"
            vSQL = vSQL & " and VOU_CANCELED<>'1'"
            vSQL = vSQL & " Group by VOU_ACCODE"
            vSQL = vSQL & " ) v "
            vSQL = vSQL & " on v.VOU_ACCODE like a.ACC_ACCODE+'%' "
            vSQL = vSQL & " where a.ACC_INHERITTAG = '0'"
            vSQL = vSQL & " Group by a.ACC_ACCODE,a.ACC_BEGBAL,q.ACC_BEGBAL"

            ' Then one union branch per slot i lists the opening balance of each auxiliary object
            ' on accounts with floor sign 'K' that have a type in slot i.
            For i As Integer = 1 To iMaxProjectCount
                vSQL = vSQL & vbCrLf & " union all" & vbCrLf
                vSQL = vSQL & " select c.SIO_ACCODE "
                For j As Integer = 1 To iMaxProjectCount
                    ' Slot columns: NULL where the account has no type in slot j, the object code
                    ' in slot i, and '无' in the account's other assigned slots. For example, with
                    ' types in slots 1 and 2, the branch for i=1 gives code, '无', then NULLs.
                    vSQL = vSQL & ",case when isnull(a.ACC_SIACTYPEID" & Format(j, "00") & ",0) =0 then NULL else " & IIf(j = i, "c.SIO_SIACOBJCODE", "'无'") & " end"
                Next
                ' The object balance uses the same sign rule as the account rows, applied to
                ' voucher net amounts for this account and object before sBegDate.
                vSQL = vSQL & ",c.SIO_BEGBAL + sum((case when c.SIO_CRDR='1' then 1 else -1 end) * IsNull(v.fAMT,0))"
                vSQL = vSQL & ",q.SIO_BEGBAL + sum((case when q.SIO_CRDR='1' then 1 else -1 end) * IsNull(v.fQty,0))"
                vSQL = vSQL & " FROM ACCHART a"
                vSQL = vSQL & " inner join SIACOBJ c on a.ACC_ACCODE = c.SIO_ACCODE and c.SIO_INHERITTAG='0'"
                vSQL = vSQL & " and a.ACC_SIACTYPEID" & Format(i, "00") & " = c.SIO_SIACTYPEID"
                vSQL = vSQL & " Left Join SIACOBJ q "
                vSQL = vSQL & " on c.SIO_ACCODE=q.SIO_ACCODE "
                vSQL = vSQL & " and c.SIO_SIACOBJCODE=q.SIO_SIACOBJCODE "
                vSQL = vSQL & " and c.SIO_SIACTYPEID=q.SIO_SIACTYPEID "
                vSQL = vSQL & " and q.SIO_FCID=0"
                vSQL = vSQL & " and q.SIO_QUID=1"
                vSQL = vSQL & " and q.SIO_INHERITTAG = '1'"

                vSQL = vSQL & " Left Join ("
                vSQL = vSQL & " select VOU_ACCODE"
                ' Voucher postings are grouped per account and slot-i object code, and rows with
                ' no code in that slot are left out.
                vSQL = vSQL & ",VOU_SIACOBJCODE" & Format(i, "00") & " fProjCode"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_AMT) fAmt"
                vSQL = vSQL & ",SUM((case when VOU_CRDR = '1' then 1 else -1 end) * VOU_QUANTITY) fQty"
                vSQL = vSQL & " from VOUCHER"
                vSQL = vSQL & " where VOU_VOUCHDATE < convert(datetime, '" & sBegDate & "')"
                vSQL = vSQL & " and not VOU_SIACOBJCODE" & Format(i, "00") & " is null"
                vSQL = vSQL & " and VOU_CANCELED<>'1'"
                vSQL = vSQL & " Group by VOU_ACCODE,VOU_SIACOBJCODE" & Format(i, "00")
                vSQL = vSQL & " ) v "
                vSQL = vSQL & " on v.VOU_ACCODE=c.SIO_ACCODE and v.fProjCode=c.SIO_SIACOBJCODE "
                vSQL = vSQL & " where a.ACC_FLOORSIGN = 'K'"
                vSQL = vSQL & " and a.ACC_INHERITTAG = '0'"
                vSQL = vSQL & " and isnull(a.ACC_SIACTYPEID" & Format(i, "00") & ",0) >0 "
                vSQL = vSQL & " group by c.SIO_ACCODE"
                ' Every slot type id is grouped on because the slot CASE columns above read them.
                For j As Integer = 1 To iMaxProjectCount
                    vSQL = vSQL & ",a.ACC_SIACTYPEID" & Format(j, "00")
                Next
                vSQL = vSQL & ",c.SIO_SIACOBJCODE,c.SIO_BEGBAL,q.SIO_BEGBAL"
            Next
            ' Sorts by account, then by the slot columns 2 through iMaxProjectCount+1, so each
            ' account's own row and its object rows stay together.
            vSQL = vSQL & vbCrLf & " order by 1"
            For i As Integer = 1 To iMaxProjectCount
                vSQL = vSQL & "," & i + 1
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) Then Exit Function
            If pAvi.xStoped = True Then Exit Function
            pAvi.xAddStep()
        End If
        Return True
        Exit Function
    End Function

    Private Function OnTranGLVoucher() As Boolean
        Dim vSQL As String = ""
        '导出凭证
        OnTranGLVoucher = False
        ' The first column is a NULL placeholder, so the columns that follow sit where the voucher
        ' file layout expects them.
        vSQL = "SELECT NULL"
        vSQL = vSQL & ",v.VOU_VOUCHDATE"
        ' Splits the voucher number: the first character looks up the voucher type name,
        ' characters 2 and 3 form the second field, and the last five characters are converted to
        ' an integer entry number.
        vSQL = vSQL & ",substring(v.VOU_VOUCHNO,2,2)"
        vSQL = vSQL & ",(select VCT_VOUCHTYPENAME from VOUCHTYPE where VCT_VOUCHTYPEID = left(v.VOU_VOUCHNO,1))"
        vSQL = vSQL & ",convert(int,right(v.VOU_VOUCHNO,5))"
        vSQL = vSQL & ",v.VOU_ATTNUM"
        vSQL = vSQL & ",v.VOU_ACCODE"
        ' One object-code column per slot, matching the account file's slot order.
        For i As Integer = 1 To iMaxProjectCount
            vSQL = vSQL & ",v.VOU_SIACOBJCODE" & Format(i, "00")
        Next
        vSQL = vSQL & ",v.VOU_EXP"
        ' Debit columns take amounts with direction '1' and credit columns take direction '2'; a
        ' row with any other direction gives zero in both.
        vSQL = vSQL & ",case when v.VOU_CRDR='1' then v.VOU_AMT else 0 end"
        vSQL = vSQL & ",case when v.VOU_CRDR='2' then v.VOU_AMT else 0 end"
        vSQL = vSQL & ",case when v.VOU_CRDR='1' then v.VOU_QUANTITY else 0 end"
        vSQL = vSQL & ",case when v.VOU_CRDR='2' then v.VOU_QUANTITY else 0 end"
        vSQL = vSQL & ",v.VOU_PREPARED"
        vSQL = vSQL & " FROM VOUCHER v "
        ' Only non-cancelled vouchers dated from sBegDate to sEndDate inclusive are exported, in
        ' date, number and entry order.
        vSQL = vSQL & " WHERE v.VOU_VOUCHDATE between convert(datetime,'" & sBegDate & "') and convert(datetime,'" & sEndDate & "')"
        vSQL = vSQL & " and v.VOU_CANCELED<>'1'"
        vSQL = vSQL & " order by v.VOU_VOUCHDATE,v.VOU_VOUCHNO,v.VOU_VOUCHENTRYNO"
        If Not mExportClass.xExport_ToFile(sExportPath, CommLib.clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, vSQL, pAvi, , iMaxProjectCount) Then Exit Function
        If pAvi.xStoped = True Then Exit Function
        pAvi.xAddStep()
        Return True
        Exit Function
    End Function

    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo Err
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath

        iExportInfo = mArrExportInfo
        iMaxProjectCount = 10

        ' Uses the start date of the first selected period and the end date of the last. For
        ' example, periods 3 to 5 use row 2's start and row 4's end; this needs vPeriodTab to be
        ' loaded.
        sBegDate = vPeriodTab.Rows(BegPeriod - 1).Item(1)
        sEndDate = vPeriodTab.Rows(EndPeriod - 1).Item(2)

        pAvi.xSetTipText("正在创建主文件...")
        ' The main definition file records the period count, EndPeriod − BegPeriod + 1, which
        ' gives 3 for periods 3 to 5, together with the year and range. If it fails, no data files
        ' are written.
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) Then Exit Function
        pAvi.xAddStep()

        ' The type-slot count that the balance and voucher exports use is set above and again by
        ' OnTranAccount.
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            ' Each export runs only if its file type was selected. The order is fixed, and the
            ' first one to fail (or to be stopped) ends the run without calling OnExportOK.
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(CommLib.clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If
        mExportClass.OnExportOK()
        Return True
        Exit Function
Err:
        ' Errors are written to the log in the export folder, and the function then returns False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
    End Function

    Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' The enum is compared by its numeric value against the list of selected export file
        ' types.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

End Class
