' Reads an accounting suite's SQL Server databases and writes general ledger, inventory, wage and
' fixed-asset data to export files through mExportClass. Servers are found in the registry
' (OnP8Search) or taken from a start parameter (OnAutoSearch). OnLoadTree lists the accounts from
' the system database, and selecting one runs OnLoadTreeItem, which loads the account's year range
' and period list and resolves its per-year database. OnTranProc starts a background worker whose
' WorkProc calls OnTranBatch for each checked account, keeping the account row in vAcct.
' OnMyTranProc exports one account by calling the OnTran* methods in a fixed order; each builds
' one SQL text and returns False on failure or stop. Two connection strings are shared: m_sConn
' for the system database and m_DataConn for the account database, which OnMyTranProc also assigns
' to mFormInfo.MyP8Client.
Imports System.Data.SqlClient
Imports SysProg
Imports CommLib

Public Class frmU8SQL
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Form settings handed to the base class in OnP8Start. Its MyP8Client is the shared query
    ''' client whose connection string the loading steps and OnMyTranProc repoint, and its TranPgr
    ''' gives the base form the running progress worker.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm

    ''' <summary>
    ''' Single entry that OnTranTableProc passes to the base class in place of the supplied database
    ''' list.
    ''' </summary>
    Private m_sFile As String = ""
    ''' <summary>
    ''' Row bound to the current account node. OnLoadTreeItem sets it on the UI thread, and WorkProc
    ''' overwrites it for each checked node before exporting. Index 0 is read as the account ID;
    ''' index 2 is read as the company name or, outside account mode, as the database name.
    ''' </summary>
    Private vAcct As DataRow

    ''' <summary>
    ''' Background worker with a progress display, created anew for each run by OnTranProc. The
    ''' exporters read its Stoped flag and advance it with AddStep after each file.
    ''' </summary>
    Private TranPgr As AsyncHelper

    ''' <summary>
    ''' Number of periods in the run, EndPeriod - BegPeriod + 1, passed to the master-file export.
    ''' </summary>
    Private lPeriodCount, lDays As Integer

    ''' <summary>
    ''' Year and period window of the export. It is seeded from the globals when the form is built
    ''' and reloaded from them at the start of OnMyTranProc, so the values used in an export are the
    ''' ones current when the run starts.
    ''' </summary>
    Dim CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Dialect selector for the query builders. It starts as SQL Server, and the Access/SQL Server
    ''' branches in the exporters and helpers are chosen by it.
    ''' </summary>
    Dim m_DataBaseType As CommLib.DBExpand.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer
    ''' <summary>
    ''' Selected data areas (finance, inventory, wages, fixed assets). OnMyTranProc refreshes it
    ''' from mArrExportInfo and tests it with Contains to decide which group of exports runs.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Set to 5 in OnMyTranProc and passed to the account, ledger balance and voucher exports; the
    ''' other exports pass 1 in that position.
    ''' </summary>
    Dim iMaxProjectCount As Integer

    Private iItemCount As Integer, vItem As DataTable
    ''' <summary>
    ''' CASE or choose() expression that picks the wage value column for each item. OnTranWage
    ''' builds it and splices it into its main query.
    ''' </summary>
    Private sItemValue As String

    ''' <summary>
    ''' m_sConn targets the system database (UFSystem, or master after the fallback in OnLoadTree)
    ''' and is used for account, period and database-map lookups. m_DataConn targets the selected
    ''' account's own database and is used by fn_Check and by the export queries.
    ''' </summary>
    Private m_sConn As String, m_DataConn As String

    ''' <summary>
    ''' Version text read from the AA option VersionFlag. It is compared with 8.5 and 10.0 through
    ''' VB's implicit string-to-number conversion, so it has to be numeric text when the inventory
    ''' exports run.
    ''' </summary>
    Private sVersion As String
    ''' <summary>
    ''' Export date range as text. OnGetPeriodDate fills it, and it is placed as quoted literals in
    ''' the inventory, invoice and fixed-asset filters.
    ''' </summary>
    Private BegDate As String, EndDate As String

    ''' <summary>
    ''' Name of the account database that m_DataConn is built for.
    ''' </summary>
    Private m_Curdbname As String

    ''' <summary>
    ''' Calls the base with Nothing first, then fills mFormInfo: database collection, SQL Server as
    ''' the only database type, and the four data areas offered. The second base call passes the
    ''' filled object, so the settings have to be assigned between the two calls.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = CommLib.clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() { _
            clsComm.eExportInfo.iExportInfo_FA, _
            clsComm.eExportInfo.iExportInfo_Fin, _
            clsComm.eExportInfo.iExportInfo_Wag, _
            clsComm.eExportInfo.iExportInfo_Inv _
            }

        MyBase.OnP8Start(mFormInfo)

    End Sub
    ''' <summary>
    ''' Builds a list of candidate servers, each a Hashtable with sName (display name) and sPara
    ''' (server). Three registry roots are scanned in turn, and each adds at most one entry. A root
    ''' with no subkeys adds nothing, so the list holds zero to three entries.
    ''' </summary>
    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim hTable As New Hashtable
        Dim ArrList As New ArrayList
        Dim sName As String = ""
        Dim sPara As String
        Dim sKeys() As String

        sKeys = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Selsaro\WF", "")
        ' First root: only the first subkey is examined, because the loop leaves unconditionally
        ' after one pass.
        For I As Long = 0 To sKeys.Length - 1
            ' The display name prefers the Appearance text. Failing that, a key matching V8.* gets
            ' a versioned name, and any other key falls back to the bare key name further down.
            sName = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SelsaRo\WF\" & sKeys(I) & "\Appearance", "Other Text Content", ""))
            If sName <> "" Then
                sName = sName.Trim()
                sName = "用友软件@" & sName
            Else
                If sKeys(I) Like "V8.*" Then
                    sName = "用友软件@ U8 " & sKeys(I)
                End If
            End If
            ' The server is looked up in three places in order: the DbServer default value, then
            ' Server under Login\GL, then Server under Login. The first non-empty value wins.
            sPara = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SelsaRo\WF\" & sKeys(I) & "\DbServer", "", ""))
            If sPara = "" Then
                sPara = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SelsaRo\WF\" & sKeys(I) & "\Login\GL", "Server", ""))
            End If
            If sPara = "" Then
                sPara = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\Selsaro\WF\" & sKeys(I) & "\Login", "Server", ""))
            End If
            If sName = "" Then
                sName = sKeys(I)
            End If

            hTable.Add("sName", sName)
            hTable.Add("sPara", sPara)
            ArrList.Add(hTable)

            Exit For
        Next


        '经营版
        sKeys = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SelsaRo\UF2000", "")
        ' Second root: the first subkey with a non-empty CurrentInstGroup supplies the name, and
        ' its server comes from Login\GL only. Subkeys without that value are passed over.
        For I As Long = 0 To sKeys.Length - 1
            sName = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SelsaRo\UF2000\" & sKeys(I) & "\Install\CurrentInstGroup", "", ""))
            If sName <> "" Then
                sName = sName.Trim()
                sName = "用友软件@" & sName
                sPara = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SelsaRo\UF2000\" & sKeys(I) & "\Login\GL", "Server", ""))

                ' A fresh Hashtable is needed because the earlier one is already in the list and
                ' already holds both keys, so adding the keys to it again would fail.
                hTable = New Hashtable
                hTable.Add("sName", sName)
                hTable.Add("sPara", sPara)
                ArrList.Add(hTable)
                Exit For
            End If

        Next

        '商企版
        sKeys = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\用友软件股份有限公司", "")
        ' Third root: the first subkey whose trimmed name matches the wildcard pattern is used,
        ' and its server is read from the Login key under the second root's path.
        For I As Long = 0 To sKeys.Length - 1
            sName = Trim(sKeys(I))
            If sName Like "*用友通*" Then
                sName = "用友软件@" & sName
                sPara = CStr(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "SOFTWARE\SelsaRo\UF2000\" & sKeys(I) & "\Login", "Server", ""))

                hTable = New Hashtable
                hTable.Add("sName", sName)
                hTable.Add("sPara", sPara)
                ArrList.Add(hTable)
                Exit For
            End If
        Next

        Return ArrList
    End Function

    ''' <summary>
    ''' Takes a start parameter of the form server|password. For "srv|pw", the server box gets srv,
    ''' the password box gets pw, and True is returned. An empty parameter returns False. A text
    ''' without '|' sets the server box, then fails on the second index, jumps to L0 and returns
    ''' False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        OnAutoSearch = False

        If StartPara = "" Then Exit Function
        cobServer.Text = Split(StartPara, "|")(0)
        txtPWD.Text = Split(StartPara, "|")(1)

        OnAutoSearch = True
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Ignores the incoming database list and hands the base a one-element list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim Myarr As New System.Collections.ArrayList

        Myarr.Add(m_sFile)
        MyBase.OnTranTableProc(Myarr, v)
    End Sub
    ''' <summary>
    ''' Starts an export run. Input is checked first, and then the UI is disabled. The worker is
    ''' built, its DoWork and completion handlers attached and its step count set before
    ''' RunWorkerAsync, so no event fires before a handler exists. mFormInfo.TranPgr exposes the
    ''' same worker to the base form.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then Exit Function

        EnableTranStatus(False)

        TranPgr = New AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iDB)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr

        TranPgr.RunWorkerAsync()

    End Function
    ''' <summary>
    ''' Worker body: exports each checked top-level node in tree order. Any exception stops the
    ''' remaining accounts, and its message becomes e.Result for CompleteProc to show. The progress
    ''' display is disposed in every case.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            For iITem As Integer = 0 To TVItems.Nodes.Count - 1
                '只循环选中的帐套
                If TVItems.Nodes(iITem).Checked Then
                    ' The node's Tag carries the account row. Setting vAcct here is what lets
                    ' OnMyTranProc and the exporters read vAcct(0) and vAcct(2) for this account.
                    vAcct = IIf(IsNothing(TVItems.Nodes(iITem).Tag) = True, "", TVItems.Nodes(iITem).Tag)
                    sCompanyName = vAcct(2)

                    OnTranBatch()
                End If
            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the worker ends. Controls are re-enabled first so the form stays usable after an
    ''' error. A non-null Result means WorkProc caught an exception, and in that case the success
    ''' step OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Lists the accounts for the tree. The connection is built either from the server combo box or
    ''' from IP, instance and port, depending on bolConWithServer; the same choice recurs wherever a
    ''' connection string is built. Any error shows its description in a message box.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo L0

        MyBase.OnLoadTree(Nothing)
        Dim sTemp As String = ""

        If bolConWithServer Then
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "UFSystem", _
                cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "UFSystem", _
                txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' In account mode, the account table of the system database supplies the rows, ordered by
        ' ID: ID, "ID|name", name and path. Rows with an empty ID are left out.
        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            sTemp = "SELECT cAcc_ID"
            sTemp += ",cAcc_ID+'|'+cacc_Name"
            sTemp += ",cacc_Name "
            sTemp += ",cAcc_Path "
            sTemp += " from UA_Account "
            sTemp += " WHERE cAcc_ID<>''"
            sTemp += " ORDER BY 1"

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sTemp
            vData = mFormInfo.MyP8Client.GetDataTable

            ' Fallback when the account query returned no rows or nothing at all. m_sConn is
            ' switched to master, and xSQL_FindDB is asked for databases by ACCINFORMATION.
            ' m_sConn keeps pointing at master afterwards, and later system-database lookups use
            ' it.
            If (IsNothing(vData) = False AndAlso vData.Rows.Count() = 0) Or IsNothing(vData) = True Then

                If bolConWithServer Then
                    m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                        cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", _
                        txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn

                vData = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "ACCINFORMATION", 0)
            End If
        Else
            ' Outside account mode, the UA_Account query is skipped and the database search is
            ' used directly.
            vData = CommLib.DBExpand.xSQL_FindDB(CommLib.DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "ACCINFORMATION", 0)
        End If

        '提取帐套数据
        MyBase.OnLoadTree(vData)
        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Handles selection of an account node. It stores the node's row in vAcct, clears the node's
    ''' children, and reloads the year range and then the period list. Years come first because
    ''' OnLoadPeriod reads mFormInfo.iBegYear. The base method is called before and after the
    ''' reload.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo L0

        MyBase.OnLoadTreeItem(Nothing)
        vAcct = IIf(IsNothing(e.Tag) = True, "", e.Tag)
        e.Nodes.Clear()
        OnLoadYear(0, 0)
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)
        Exit Sub
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Finds the selected account's year range and passes it to the base. Account mode reads the
    ''' minimum and maximum iYear of the account from UA_Period in the system database. Database
    ''' mode reads the years of the earliest and latest voucher date in GL_accvouch of the database
    ''' named by vAcct(2).
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo L0

        MyBase.OnLoadYear(0, 0)
        Dim sTemp As String = ""
        Dim iBegYear As Integer
        Dim iCuryear As Integer
        ' Saved before the branches; it becomes sCompanyName only after a usable year range is
        ' found.
        Dim sAcctName As String = vAcct(2)

        OnLoadYear = True

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            sTemp = "select distinct min(iYear),max(iYear) "
            sTemp += " from UA_Period "
            sTemp += " where cAcc_ID='" & clsComm.xFormat(vAcct(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "'"

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sTemp
            Dim vData As DataTable = mFormInfo.MyP8Client.GetDataTable
            ' An aggregate without GROUP BY returns one row even when no period rows match. The
            ' error branch therefore fires only when GetDataTable returns Nothing or an empty
            ' table. A row whose minimum converts to 0 or less is caught by the check further
            ' down.
            If IsNothing(vData) = False AndAlso vData.Rows.Count <> 0 Then
                iBegYear = clsComm.xFormat(vData.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                iCuryear = clsComm.xFormat(vData.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            Else
                ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
                Exit Function
            End If
        Else
            ' Database mode: the third column of the account row is the database name itself.
            m_Curdbname = vAcct(2)

            ' This is built for the chosen connection mode; OnLoadPeriod rebuilds it right after.
            If bolConWithServer Then
                m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If

            ' Years of the first and last voucher date; this query also yields one row even on an
            ' empty table.
            sTemp = "select distinct year(min(dbill_date)),year(max(dbill_date)) "
            sTemp += " from GL_accvouch "
            sTemp += " Order by 1"

            mFormInfo.MyP8Client.ConnectionString = m_DataConn
            mFormInfo.MyP8Client.CommandText = sTemp

            Dim vData As DataTable = mFormInfo.MyP8Client.GetDataTable
            If IsNothing(vData) = False AndAlso vData.Rows.Count <> 0 Then
                iBegYear = clsComm.xFormat(vData.Rows(0).Item(0), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
                iCuryear = clsComm.xFormat(vData.Rows(0).Item(1), CommLib.clsComm.iDataFormat.iInteger, Nothing, 0)
            Else    '这里必须控制日期。因为vba.date函数获取的是当前日期
                ' Default window of twenty years back to the current year, e.g. Y-20 through Y
                ' when the clock is in year Y.
                iBegYear = Year(Now()) - 20
                iCuryear = Year(Now())
            End If
        End If

        ' Rejects a first year of 0 or less, so the base receives a range only when a positive
        ' start year was found.
        If iBegYear <= 0 Then
            ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
            Exit Function
        End If

        sCompanyName = sAcctName
        MyBase.OnLoadYear(iBegYear, iCuryear)

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Loads the period list for the first year of the selected range and fixes which database
    ''' later loads use. Account mode takes the iID values of UA_Period for that account and year,
    ''' from the global iBegPeriod on. Database mode always lists 1 through 12. Both modes finish by
    ''' rebuilding m_DataConn for m_Curdbname.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim iBase As Integer

        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)
        Dim iYear As Integer

        Dim sTemp As String, sDBName As String
        Dim vData As Object

        Dim arrMonth As New ArrayList
        iYear = mFormInfo.iBegYear

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            sTemp = "Select iID"
            sTemp += " From UA_Period"
            sTemp += " Where cAcc_id='" & clsComm.xFormat(vAcct(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sTemp += " and iYear=" & iYear
            sTemp += " and iID>=" & iBegPeriod

            ' If UA_AccountDatabase can be read in the system database, the database holding this
            ' year is looked up there. Otherwise, the name is derived by GetZTDB's naming rule.
            If fn_CheckVersion("UA_AccountDatabase", "*") Then
                sDBName = "select cDatabase "
                sDBName += "from UA_AccountDatabase "
                sDBName += "where cAcc_Id ='" & clsComm.xFormat(vAcct(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' "
                sDBName += "and " & iYear & " between iBeginYear and isnull(iEndYear,9999)"

                m_Curdbname = GetSQLValues(m_sConn, sDBName)
            Else
                m_Curdbname = GetZTDB(vAcct(0), clsComm.xFormat(iYear, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0))
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            mFormInfo.MyP8Client.CommandText = sTemp

            vData = mFormInfo.MyP8Client.GetDataTable

            ' An empty or failed period query sets arrMonth to Nothing rather than leaving an
            ' empty list.
            If (IsNothing(vData) = False AndAlso vData.Rows.Count() = 0) Or IsNothing(vData) = True Then
                arrMonth = Nothing
            Else
                For I As Integer = 0 To vData.Rows.Count - 1
                    arrMonth.Add(vData.Rows(I).Item(0))
                Next
            End If
        Else
            '根据期间
            For I As Integer = 1 To 12
                ' iBase keeps its default of 0 here, so the months are 1 to 12.
                arrMonth.Add(iBase + I)
            Next
            m_Curdbname = vAcct(2)
        End If

        If bolConWithServer Then
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        MyBase.OnLoadPeriod(arrMonth)

        Exit Function
L0:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Writes the period file: twelve monthly periods of CurYear. Like each exporter below, it
    ''' returns False when its export call fails or the user pressed stop, which makes OnMyTranProc
    ''' end the run. The progress advances by one step only on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sTmp As String = ""
        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth _
            , 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranPeriod = True
    End Function

    Private Function OnTranProjectType() As Boolean
        Dim sTmp As String = ""

        OnTranProjectType = False

        sTmp = ""
        sTmp += " SELECT distinct 'S','供应商'"
        sTmp += " FROM Vendor"
        sTmp += " union all"
        sTmp += " SELECT distinct 'C','客户'"
        sTmp += " FROM Customer"
        sTmp += " union all"
        sTmp += " SELECT distinct 'D','部门'"
        sTmp += " FROM Department"
        sTmp += " union all"
        sTmp += " SELECT distinct 'P','人员'"
        sTmp += " FROM Person"
        sTmp += " union all"
        sTmp += " SELECT 'I' + citem_class ,citem_name"
        sTmp += " FROM fItem"
        sTmp += " ORDER BY 1"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function

        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranProjectType = True

    End Function
    ''' <summary>
    ''' Lists every auxiliary item in six columns: type code, item code, name, parent code, grade
    ''' and leaf flag. Vendors, customers and persons are flat, so they get an empty parent and 1
    ''' for grade and leaf. Departments use their real grade and leaf flag and a parent code derived
    ''' from the code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sTmp As String = ""
        OnTranProject = False

        sTmp = ""
        sTmp += " SELECT 'S'"
        sTmp += ",cVenCode"
        sTmp += ",cVenName"
        sTmp += ",''"
        sTmp += ",1"
        sTmp += ",1"
        sTmp += " FROM Vendor"
        sTmp += " where cVenCode <> ''"

        sTmp += " union all"
        sTmp += " SELECT 'C'"
        sTmp += ",cCusCode"
        sTmp += ",cCusName"
        sTmp += ",''"
        sTmp += ",1"
        sTmp += ",1"
        sTmp += " FROM Customer"
        sTmp += " where cCusCode <> ''"

        sTmp += " union all"
        sTmp += " SELECT 'D'"
        sTmp += ",cDepCode"
        sTmp += ",cDepName"
        ' The parent is computed in SQL by xGetParentCode from the department coding scheme, which
        ' is the AA option cDepLevel of the account database. MyP8Client's connection at this
        ' point is the account database set by OnMyTranProc.
        sTmp += "," & clsComm.xGetParentCode(m_DataBaseType, "cDepCode", OnGetU8Option(mFormInfo.MyP8Client.ConnectionString, "AA", "cDepLevel"), "")
        sTmp += ",iDepGrade"
        sTmp += ",bDepEnd"
        sTmp += " FROM Department"
        sTmp += " where cDepCode <> ''"

        sTmp += " union all"
        sTmp += " SELECT 'P'"
        sTmp += ",cPersonCode"
        sTmp += ",cPersonName"
        sTmp += ",''"
        sTmp += ",1"
        sTmp += ",1"
        sTmp += " FROM Person"
        sTmp += " where cPersonCode <> ''"

        '判断 
        Dim sSQL As String
        ' fItem maps each item class to the table holding its items. Each class whose table has
        ' data adds one more UNION ALL branch.
        sSQL = "select citem_class,ctable "
        sSQL += " from fItem"
        sSQL += " where citem_class <> ''"
        sSQL += " order by 1"

        mFormInfo.MyP8Client.CommandText = sSQL
        Dim vData As Object = mFormInfo.MyP8Client.GetDataTable

        ' With no item classes, the query keeps only the four fixed branches.
        If (IsNothing(vData) = False AndAlso vData.Rows.Count() = 0) Or IsNothing(vData) = True Then
        Else
            ' An item class is skipped when OnIsExistItemClass finds no non-empty item code in its
            ' table. The ctable value is placed directly after FROM.
            For iCount As Integer = 0 To vData.Rows.Count - 1
                '获取自定义项表名称
                If OnIsExistItemClass(mFormInfo.MyP8Client.ConnectionString, vData.Rows(iCount).Item(1)) <> "" Then

                    sTmp += " union all"
                    Select Case LCase(clsComm.xFormat(vData.Rows(iCount).Item(1), CommLib.clsComm.iDataFormat.iString, "", 0))
                        Case "inventory"
                            sTmp += " SELECT 'I" & vData.Rows(iCount).Item(0) & "'"
                            sTmp += ",cInvCode"
                            sTmp += ",cInvName"
                            sTmp += ",''"
                            sTmp += ",1"
                            sTmp += ",1"
                            sTmp += " FROM " & vData.Rows(iCount).Item(1)
                            sTmp += " where cInvCode <> ''"
                        Case Else
                            sTmp += " SELECT 'I" & vData.Rows(iCount).Item(0) & "'"
                            sTmp += ",citemcode"
                            sTmp += ",citemname"
                            sTmp += ",''"
                            sTmp += ",1"
                            sTmp += ",1"
                            sTmp += " FROM " & vData.Rows(iCount).Item(1)
                            sTmp += " where citemcode <> ''"
                    End Select

                End If
            Next
        End If

        ' This ORDER BY applies to the whole union: type code first, then item code.
        sTmp += " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranProject = True

    End Function
    ''' <summary>
    ''' Exports the chart of accounts. Column three maps the account class to 1-5 (asset 1,
    ''' liability 2, equity 3, cost 4, anything else 5). Column four turns bproperty into 1 or -1.
    ''' Columns five to ten describe auxiliary accounting.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sTmp As String = ""

        OnTranAccount = False
        sTmp = "SELECT  distinct ccode"
        sTmp += ",ccode_name"
        sTmp += "," & DBExpand.xSQL_Case(Me.m_DataBaseType, "cclass='资产'", "1", "cclass ='负债'", "2", "cclass ='权益'", "3", "cclass ='成本'", "4", "5")
        sTmp += ",case when bproperty =1 then 1 else -1 end"
        ' Counts the auxiliary columns that follow. Person counts twice because a person flag also
        ' fills the D column. An account with customer and person flags gives 0+1+0+2+0 = 3,
        ' matching its C, D and P entries.
        sTmp += ",convert(int,bsup)+convert(int,bcus)+convert(int,bdept)+convert(int,bperson)*2+convert(int,bitem) "
        sTmp += ",case when bsup =1 then 'S' else NULL end "
        sTmp += ",case when bcus =1 then 'C' else NULL end "
        sTmp += ",case when bdept=1 or bperson =1 then 'D' else NULL end "
        sTmp += ",case when bperson=1 then 'P' else NULL end "
        sTmp += ",case when bitem =1 then 'I' + cass_item else NULL end "
        sTmp += " FROM code"

        '为会计科目表加上期初取数条件          zz080515
        If fn_Check("code", "iyear") Then
            sTmp += " where iyear = " & CurYear & vbCrLf
        End If

        sTmp += " Order by ccode"
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sTmp, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' Exports ledger balances in one of two shapes, chosen by OnIsZZGLBal. The first gives
    ''' per-period opening, debit and credit totals by account. The second gives only opening
    ''' balances at BegPeriod, split by auxiliary dimensions. Openings are signed against the
    ''' account's natural side: a debit-natured account with 500 recorded on the credit side exports
    ''' -500.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sTmp As String = "", aryFilter() As String

        OnTranGLBal = False

        If CommLib.clsFormExpand.OnIsZZGLBal(mFormInfo) Then

            sTmp = " SELECT b.ccode"
            sTmp += ",b.iperiod"
            sTmp += ",b.mb * case when (case when a.bproperty>0 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"
            sTmp += ",b.nb_s * case when (case when a.bproperty>0 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"

            sTmp += ",b.md"
            sTmp += ",b.mc"
            sTmp += ",b.nd_s "
            sTmp += ",b.nc_s "
            sTmp += " FROM GL_accsum b"
            sTmp += " inner JOIN Code a ON b.ccode=a.ccode "

            If fn_Check("GL_accsum", "iYPeriod") Then
                ' iYPeriod combines the year with a two-digit period, so with CurYear Y and
                ' periods 1 to 3 the filter reads BETWEEN Y01 AND Y03. Schemas without it use the
                ' plain period number.
                aryFilter = New String() {sTmp, " WHERE b.iYPeriod BETWEEN ", CStr(CurYear), Format(BegPeriod, "00"), " AND ", CStr(CurYear), Format(EndPeriod, "00")}
                sTmp = String.Concat(aryFilter)
            Else
                aryFilter = New String() {sTmp, " WHERE b.iperiod BETWEEN ", CStr(BegPeriod), " AND ", CStr(EndPeriod)}
                sTmp = String.Concat(aryFilter)
            End If

            If fn_Check("Code", "iYear") Then sTmp += " and a.iYear = " & CurYear
            sTmp += " ORDER BY 1,2"
            '导出明细
        Else
            ' Account-level opening rows fill the five auxiliary ID columns with NULL so they line
            ' up with the GL_accass branch.
            sTmp = "SELECT b.ccode"
            sTmp += ",NULL"
            sTmp += ",NULL"
            sTmp += ",NULL"
            sTmp += ",NULL"
            sTmp += ",NULL"
            sTmp += ",b.mb * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"
            sTmp += ",b.nb_s * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"
            sTmp += " FROM GL_accsum b "
            sTmp += " inner JOIN Code a ON b.ccode=a.ccode "

            If fn_Check("GL_accsum", "iYPeriod") Then
                sTmp += " Where b.iYPeriod = " & CurYear & Format(BegPeriod, "00")
            Else
                sTmp += " Where b.iPeriod = " & BegPeriod
            End If

            If fn_Check("Code", "iYear") Then sTmp += " and a.iYear = " & CurYear
            ' UNION rather than UNION ALL, so identical rows from the two sources collapse into
            ' one.
            sTmp += " UNION  "
            sTmp += " SELECT b.ccode"
            sTmp += ",b.csup_id "
            sTmp += ",b.ccus_id "
            sTmp += ",b.cdept_id "
            sTmp += ",b.cperson_id "
            sTmp += ",b.citem_id "
            sTmp += ",b.mb * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"
            sTmp += ",b.nb_s * case when (case when a.bproperty=1 then '借' else '贷' end)=b.cbegind_c then 1 else -1 end"
            sTmp += " FROM GL_accass b"
            sTmp += " inner JOIN code a ON b.ccode=a.ccode  "
            If fn_Check("GL_accass", "iYPeriod") Then
                sTmp += " Where b.iYPeriod = " & CurYear & Format(BegPeriod, "00")
            Else
                sTmp += " Where b.iPeriod = " & BegPeriod
            End If
            If fn_Check("Code", "iYear") Then sTmp += " and a.iYear = " & CurYear
            sTmp += " and (b.csup_id is not null or b.ccus_id  is not null or b.cdept_id is not null  or b.cperson_id is not null  or b.citem_id is not null )"
            sTmp += " Order by 1,2,3,4,5,6"
            '导出明细
        End If
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sTmp, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranGLBal = True

    End Function
    ''' <summary>
    ''' Exports voucher lines for the period range of CurYear. The order keeps each voucher's lines
    ''' together: period, voucher type, number, then line number. The first column is left NULL.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sTmp As String, aryFilter() As String

        OnTranGLVoucher = False
        sTmp = "SELECT null"
        sTmp += ",v.dbill_date"
        sTmp += ",v.iperiod"

        ' When the dsign table exists, the voucher-type code is replaced by its text; otherwise
        ' the raw code is exported.
        If DBExpand.CheckTableExist(mFormInfo.MyP8Client, "dsign", "") Then
            sTmp += ",(select top 1 ctext from dsign where csign =v.csign)"
        Else
            sTmp += ",v.csign"
        End If
        sTmp += ",v.ino_id"
        sTmp += ",v.idoc"
        sTmp += ",v.ccode"
        sTmp += ",v.csup_id "
        sTmp += ",v.ccus_id "
        sTmp += ",v.cdept_id "
        sTmp += ",v.cperson_id "
        sTmp += ",v.citem_id "
        sTmp += ",v.cdigest"
        sTmp += ",v.md"
        sTmp += ",v.mc"
        sTmp += ",v.nd_s"
        sTmp += ",v.nc_s"
        sTmp += ",v.cbill "
        sTmp += ",v.inid"
        sTmp += " FROM GL_accvouch v"
        aryFilter = New String() {sTmp, " Where (v.iperiod between ", CStr(BegPeriod), " and ", CStr(EndPeriod), ")"}
        sTmp = String.Concat(aryFilter)
        ' Prefers an iyear column; without it, the year is taken from the voucher date.
        If fn_Check("GL_accvouch", "iyear") Then
            sTmp += " and v.iyear=" & CurYear
        Else
            sTmp += " and Year(v.dbill_date)=" & CurYear
        End If

        ' A missing iflag counts as 0, and only flag-0 lines are exported.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += " and iif(isnull(v.iflag),0,v.iflag) = 0 "
        Else
            sTmp += " and isnull(v.iflag,0) = 0 "
        End If

        sTmp += " Order by v.iperiod,v.csign,v.ino_id,v.inid"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sTmp, TranPgr, False, iMaxProjectCount, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranGLVoucher = True
    End Function

    Private Function OnTranICCate() As Boolean
        Dim sTmp As String = ""

        OnTranICCate = False
        sTmp = "SELECT cInvCCode"
        sTmp += ",cInvCName"
        sTmp += " FROM InventoryClass "
        sTmp += " Order by cInvCCode"

        ' Inventory categories are exported by code with their names, with no filter.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICCate, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICCate = True
    End Function

    Private Function OnTranICType() As Boolean
        Dim sTmp As String = ""

        OnTranICType = False
        sTmp = " "
        ' No query runs here: the inventory type file is written through xExportZeroFile, and it
        ' still counts as a progress step.
        If mExportClass.xExportZeroFile(sExportPath, clsExportTran.eExportFileType.iExportICType, TranPgr) = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranICType = True
    End Function

    ''' <summary>
    ''' Exports the item master. From version 8.5 on, the unit name comes from ComputationUnit
    ''' through cComUnitCode, and the valuation text is mapped to a number (planned price 1, FIFO 4,
    ''' LIFO 5, specific identification 6, moving average 3, anything else 2). Older versions use
    ''' cInvM_Unit and 0.
    ''' </summary>
    Private Function OnTranICItem() As Boolean
        Dim sTmp As String = ""

        OnTranICItem = False
        sTmp = "SELECT i.cInvCode"
        sTmp += ",i.cInvName"
        sTmp += ",i.cInvCCode"
        sTmp += ",''"
        sTmp += ",i.cInvStd"
        ' sVersion is text; the comparison converts it to a number, so "8.50" and "10.0" both
        ' pass.
        If sVersion >= 8.5 Then
            sTmp += ",u.cComunitName"
        Else
            sTmp += ",i.cInvM_Unit"
        End If
        sTmp += ",i.iInvRCost"
        sTmp += ",i.iInvSCost"
        sTmp += ",i.iInvSPrice"
        If sVersion < 8.5 Then
            sTmp += ",0"    ' iaccount
        Else
            ' iaccount 核算方式
            sTmp += "," & DBExpand.xSQL_Case(Me.m_DataBaseType, "i.cValueType='计划价法'", "1", "i.cValueType='先进先出法'", "4", "i.cValueType='后进先出法'", "5", "i.cValueType='个别计价法'", "6", "i.cValueType='移动平均法'", "3", "2")
        End If

        sTmp += " FROM Inventory i"

        If sVersion >= 8.5 Then
            sTmp += " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If

        sTmp += " Order by i.cInvCode"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICItem, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICItem = True
    End Function

    Private Function OnTranICStock() As Boolean
        Dim sTmp As String = ""
        OnTranICStock = False

        sTmp = "SELECT distinct cWhCode"
        sTmp += ",cWhName"
        sTmp += " FROM Warehouse"
        sTmp += " Order by cWhCode "
        ' Warehouses are exported by code with their names.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICStock, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICStock = True
    End Function

    ''' <summary>
    ''' Exports receipt/issue categories in three parts: leaf Rd_Style entries, voucher types that
    ''' carry no category code, and one fixed transfer entry. Column three is the direction: 0 when
    ''' bRdFlag is 1, 1 otherwise, and 2 for transfers.
    ''' </summary>
    Private Function OnTranICBussType() As Boolean
        Dim sTmp As String = ""

        OnTranICBussType = False

        sTmp = "SELECT distinct cRdCode"
        sTmp += ",cRdCode + '-' + cRdName"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += ",iif(bRdFlag,0,1) "
        Else
            sTmp += ",case when bRdFlag=1 then 0 else 1 end "
        End If
        sTmp += " FROM Rd_Style "
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += " Where bRdEnd"
        Else
            sTmp += " Where bRdEnd=1 "
        End If
        sTmp += " union all"
        sTmp += " SELECT cVouchType"
        sTmp += ",cVouchType + '-' + max(cBusType)"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += ",iif(bRdFlag,0,1) "
        Else
            sTmp += ",case when bRdFlag=1 then 0 else 1 end "
        End If

        ' From version 10 the records come from RdRecord01; earlier versions have a single
        ' RdRecord table.
        If sVersion >= 10.0 Then
            sTmp += " FROM RdRecord01 "
        Else
            sTmp += " FROM RdRecord "
        End If

        sTmp += " WHERE cRdCode is null"
        ' Grouping by type and flag gives one row per voucher type and direction, and
        ' max(cBusType) picks one business-type name for the label.
        sTmp += " GROUP BY cVouchType, bRdFlag"
        sTmp += " UNION ALL "
        ' Top 1 from TransVouch yields the transfer entry only when transfer vouchers exist. Its
        ' code ###### is the one OnTranICList writes on transfer lines.
        sTmp += " Select Top 1 '######'"
        sTmp += ",'调拨出库'"
        sTmp += ",2 "
        sTmp += " From  TransVouch"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBussType, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICBussType = True
    End Function

    ''' <summary>
    ''' Exports inventory balances for each period from BegPeriod to EndPeriod, one UNION ALL branch
    ''' per period. Each branch groups by item over IA_Summary rows with iMonth up to that period.
    ''' For periods 1 to 3 the text has three SELECTs. Items with rows only in earlier months still
    ''' appear, with zeros in the month-specific columns.
    ''' </summary>
    Private Function OnTranICBal() As Boolean
        Dim sTmp As String = ""

        OnTranICBal = False

        For II As Integer = BegPeriod To EndPeriod

            If II = BegPeriod Then
                sTmp = ""
            Else
                sTmp += vbCrLf & " UNION ALL" & vbCrLf
            End If

            ' The branch is tagged with its period. Its opening quantity and amount are rebuilt by
            ' GetCurBeg from that month's row as closing minus receipts plus issues.
            sTmp += " SELECT " & II
            sTmp += ",cInvCode"

            '期初数量
            sTmp += "," & GetCurBeg(m_DataBaseType, "iNum", "iINum", "iONum", II)
            '期初金额
            sTmp += "," & GetCurBeg(m_DataBaseType, "iMoney", "iIMoney", "iOMoney", II)

            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            '本期收入数量金额、发出数量金额
            sTmp += ",sum(" & GetIsNull(m_DataBaseType, "iINum") & ")"
            ' These receipt and issue sums cover every grouped row, that is, all months up to II,
            ' so they are year-to-date totals.
            sTmp += ",sum(" & GetIsNull(m_DataBaseType, "iIMoney") & ")"
            sTmp += ",sum(" & GetIsNull(m_DataBaseType, "iONum") & ")"
            sTmp += ",sum(" & GetIsNull(m_DataBaseType, "iOMoney") & ")"
            '累计收入数量、金额 ' 累计发出数量、金额
            sTmp += "," & GetCurSum(m_DataBaseType, "iINum", II)
            ' GetCurSum keeps only the row of month II. These four give that month's receipts and
            ' issues, and the two after them give its closing quantity and amount.
            sTmp += "," & GetCurSum(m_DataBaseType, "iIMoney", II)
            sTmp += "," & GetCurSum(m_DataBaseType, "iONum", II)
            sTmp += "," & GetCurSum(m_DataBaseType, "iOMoney", II)
            sTmp += "," & GetCurSum(m_DataBaseType, "iNum", II)
            sTmp += "," & GetCurSum(m_DataBaseType, "iMoney", II)

            ' The same opening, sum and month-only measures are repeated for the cost-difference
            ' fields iDif, iIDif and iODif.
            sTmp += "," & GetCurBeg(m_DataBaseType, "iDif", "iIDif", "iODif", II)
            sTmp += ",sum(" & GetIsNull(m_DataBaseType, "iIDif") & ")"
            sTmp += ",sum(" & GetIsNull(m_DataBaseType, "iODif") & ")"
            sTmp += "," & GetCurSum(m_DataBaseType, "iIDif", II)
            sTmp += "," & GetCurSum(m_DataBaseType, "iODif", II)
            sTmp += "," & GetCurSum(m_DataBaseType, "iDif", II)
            sTmp += " FROM IA_Summary"
            sTmp += " Where iMonth<=" & II
            sTmp += " GROUP BY cInvCode "
        Next

        ' Sorts the whole union by period, then item code.
        sTmp += " ORDER BY  1,2 "
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICBal, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranICBal = True
    End Function

    ''' <summary>
    ''' Exports inventory movement lines. From version 10 the query unions six record families
    ''' (RdRecord01, 08, 09, 10, 11 and 32, each joined to its line table); earlier versions read
    ''' RdRecord/RdRecords. Every branch yields the same sixteen columns. The voucher key is
    ''' warehouse code plus voucher code, and the counterparty is the customer's name when a
    ''' customer code is set, else the vendor's.
    ''' </summary>
    Private Function OnTranICList() As Boolean     'iList
        Dim sTmp As String = ""

        OnTranICList = False
        sTmp = ""
        If sVersion >= 10.0 Then
            sTmp = "SELECT NULL"
            ' GetIsNull with a column as the default gives isnull(m.cRdCode, m.cVouchType).
            ' Vouchers without a category code fall back to their voucher type, which is the code
            ' OnTranICBussType exports for them.
            sTmp += "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")

            sTmp += ",m.cWhCode + m.cCode "   'ino_ID
            '.zz045 暂时解决该问题，不赋予time属性
            sTmp += ",m.dDate"
            sTmp += ",m.cWhCode"
            sTmp += ",''"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
            Else
                sTmp += ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
            End If
            sTmp += ",f.cInvCode"
            sTmp += ",f.iUnitCost"
            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            sTmp += ",f.iQuantity"	 '.收入数量
            sTmp += ",f.iPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
            sTmp += ",0"		 '.sn_id,单据号 '.发出数量
            sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
            sTmp += ",m.cMemo"	 '.sn_memo,单据备注信息
            sTmp += ",m.cMaker"	 '.sn_maker,操作员
            sTmp += ",f.AutoID"	 '.sn_sn_order 序号
            sTmp += " FROM ((RdRecord01 m "
            sTmp += "  INNER JOIN RdRecords01 f ON m.ID = f.ID"
            sTmp += ") left join Vendor v ON v.cVenCode = m.cVenCode"
            sTmp += ") left join Customer c ON c.cCusCode = m.cCusCode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
            Else
                sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
            End If

            sTmp += " union all "
            sTmp += " SELECT NULL"
            sTmp += "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")

            sTmp += ",m.cWhCode + m.cCode "   'ino_ID
            '.zz045 暂时解决该问题，不赋予time属性
            sTmp += ",m.dDate"
            sTmp += ",m.cWhCode"
            sTmp += ",''"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
            Else
                sTmp += ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
            End If
            sTmp += ",f.cInvCode"
            sTmp += ",f.iUnitCost"
            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            sTmp += ",f.iQuantity"	 '.收入数量
            sTmp += ",f.iPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
            sTmp += ",0"		 '.sn_id,单据号 '.发出数量
            sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
            sTmp += ",m.cMemo"	 '.sn_memo,单据备注信息
            sTmp += ",m.cMaker"	 '.sn_maker,操作员
            sTmp += ",f.AutoID"	 '.sn_sn_order 序号
            sTmp += " FROM ((RdRecord08 m "
            sTmp += "  INNER JOIN RdRecords08 f ON m.ID = f.ID"
            sTmp += ") left join Vendor v ON v.cVenCode = m.cVenCode"
            sTmp += ") left join Customer c ON c.cCusCode = m.cCusCode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
            Else
                sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
            End If

            sTmp += " union all "
            sTmp += " SELECT NULL"
            sTmp += "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")

            sTmp += ",m.cWhCode + m.cCode "   'ino_ID
            '.zz045 暂时解决该问题，不赋予time属性
            sTmp += ",m.dDate"
            sTmp += ",m.cWhCode"
            sTmp += ",''"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
            Else
                sTmp += ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
            End If
            sTmp += ",f.cInvCode"
            sTmp += ",f.iUnitCost"
            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            sTmp += ",f.iQuantity"	 '.收入数量
            sTmp += ",f.iPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
            sTmp += ",0"		 '.sn_id,单据号 '.发出数量
            sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
            sTmp += ",m.cMemo"	 '.sn_memo,单据备注信息
            sTmp += ",m.cMaker"	 '.sn_maker,操作员
            sTmp += ",f.AutoID"	 '.sn_sn_order 序号
            sTmp += " FROM ((RdRecord09 m "
            sTmp += "  INNER JOIN RdRecords09 f ON m.ID = f.ID"
            sTmp += ") left join Vendor v ON v.cVenCode = m.cVenCode"
            sTmp += ") left join Customer c ON c.cCusCode = m.cCusCode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
            Else
                sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
            End If

            sTmp += " union all "
            sTmp += " SELECT NULL"
            sTmp += "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")

            sTmp += ",m.cWhCode + m.cCode "   'ino_ID
            '.zz045 暂时解决该问题，不赋予time属性
            sTmp += ",m.dDate"
            sTmp += ",m.cWhCode"
            sTmp += ",''"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
            Else
                sTmp += ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
            End If
            sTmp += ",f.cInvCode"
            sTmp += ",f.iUnitCost"
            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            sTmp += ",f.iQuantity"	 '.收入数量
            sTmp += ",f.iPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
            sTmp += ",0"		 '.sn_id,单据号 '.发出数量
            sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
            sTmp += ",m.cMemo"	 '.sn_memo,单据备注信息
            sTmp += ",m.cMaker"	 '.sn_maker,操作员
            sTmp += ",f.AutoID"	 '.sn_sn_order 序号
            sTmp += " FROM ((RdRecord10 m "
            sTmp += "  INNER JOIN RdRecords10 f ON m.ID = f.ID"
            sTmp += ") left join Vendor v ON v.cVenCode = m.cVenCode"
            sTmp += ") left join Customer c ON c.cCusCode = m.cCusCode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
            Else
                sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
            End If

            sTmp += " union all "
            sTmp += " SELECT NULL"
            sTmp += "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")

            sTmp += ",m.cWhCode + m.cCode "   'ino_ID
            '.zz045 暂时解决该问题，不赋予time属性
            sTmp += ",m.dDate"
            sTmp += ",m.cWhCode"
            sTmp += ",''"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
            Else
                sTmp += ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
            End If
            sTmp += ",f.cInvCode"
            sTmp += ",f.iUnitCost"
            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            sTmp += ",f.iQuantity"	 '.收入数量
            sTmp += ",f.iPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
            sTmp += ",0"		 '.sn_id,单据号 '.发出数量
            sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
            sTmp += ",m.cMemo"	 '.sn_memo,单据备注信息
            sTmp += ",m.cMaker"	 '.sn_maker,操作员
            sTmp += ",f.AutoID"	 '.sn_sn_order 序号
            sTmp += " FROM ((RdRecord11 m "
            sTmp += "  INNER JOIN RdRecords11 f ON m.ID = f.ID"
            sTmp += ") left join Vendor v ON v.cVenCode = m.cVenCode"
            sTmp += ") left join Customer c ON c.cCusCode = m.cCusCode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
            Else
                sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
            End If

            sTmp += " union all "
            sTmp += " SELECT NULL"
            sTmp += "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")

            sTmp += ",m.cWhCode + m.cCode "   'ino_ID
            '.zz045 暂时解决该问题，不赋予time属性
            sTmp += ",m.dDate"
            sTmp += ",m.cWhCode"
            sTmp += ",''"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
            Else
                sTmp += ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
            End If
            sTmp += ",f.cInvCode"
            sTmp += ",f.iUnitCost"
            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            sTmp += ",f.iQuantity"	 '.收入数量
            sTmp += ",f.iPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
            sTmp += ",0"		 '.sn_id,单据号 '.发出数量
            sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
            sTmp += ",m.cMemo"	 '.sn_memo,单据备注信息
            sTmp += ",m.cMaker"	 '.sn_maker,操作员
            sTmp += ",f.AutoID"	 '.sn_sn_order 序号
            sTmp += " FROM ((RdRecord32 m "
            sTmp += "  INNER JOIN RdRecords32 f ON m.ID = f.ID"
            sTmp += ") left join Vendor v ON v.cVenCode = m.cVenCode"
            sTmp += ") left join Customer c ON c.cCusCode = m.cCusCode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
            Else
                sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
            End If

        Else
            sTmp = "SELECT NULL"
            sTmp += "," & GetIsNull(m_DataBaseType, "m.cRdCode", "m.cVouchType")

            sTmp += ",m.cWhCode + m.cCode "   'ino_ID
            '.zz045 暂时解决该问题，不赋予time属性
            sTmp += ",m.dDate"
            sTmp += ",m.cWhCode"
            sTmp += ",''"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += ",iif(m.cCusCode<>'',c.cCusName,v.cVenName)"
            Else
                sTmp += ",case when m.cCusCode<>'' then c.cCusName else v.cVenName end"
            End If
            sTmp += ",f.cInvCode"
            sTmp += ",f.iUnitCost"
            'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
            sTmp += ",f.iQuantity"	 '.收入数量
            sTmp += ",f.iPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
            sTmp += ",0"		 '.sn_id,单据号 '.发出数量
            sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
            sTmp += ",m.cMemo"	 '.sn_memo,单据备注信息
            sTmp += ",m.cMaker"	 '.sn_maker,操作员
            sTmp += ",f.AutoID"	 '.sn_sn_order 序号
            sTmp += " FROM ((RdRecord m "
            sTmp += "  INNER JOIN RdRecords f ON m.ID = f.ID"
            sTmp += ") left join Vendor v ON v.cVenCode = m.cVenCode"
            sTmp += ") left join Customer c ON c.cCusCode = m.cCusCode"
            If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
                sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
            Else
                sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
            End If
        End If
        '调拨出库
        sTmp += " UNION ALL "
        ' Transfer lines use the fixed code ######. The receiving warehouse goes where other
        ' branches put the warehouse, the sending warehouse goes in the column they leave empty,
        ' and the counterparty is empty.
        sTmp += " SELECT NULL"
        sTmp += ",'######'"
        sTmp += ",m.cTVCode"
        sTmp += ",m.dTVDate"
        sTmp += ",m.cIWhCode"
        sTmp += ",m.cOWhCode"
        sTmp += ",''"
        'factin：aff_quantity,收入数量,aff_amount,收入金额,affout_quantity,发出数量,affout_amount,发出金额,afntin_quantity,累计收入数量,afntin_amount,累计收入金额 	afntout_quantity,累计发出数量,afntout_amount,累计发出金额
        sTmp += ",f.cInvCode"
        sTmp += ",f.iTVACost"		 '.En,iPrice 每单位数量成本 '.收入金额
        sTmp += ",f.iTVQuantity"		 '.En,iPrice 每单位数量成本 '.收入金额
        sTmp += ",f.iTVAPrice"		 '.En,iPrice 每单位数量成本 '.收入金额
        sTmp += ",0"		 '.sn_id,单据号 '.发出数量
        sTmp += ",0"		 '.sn_amount,总金额 '.发出金额
        sTmp += ",m.cTVMemo"	 '.sn_memo,单据备注信息
        sTmp += ",m.cMaker"		 '.sn_maker,操作员
        sTmp += ",f.AutoID"		 '.sn_sn_order 序号
        sTmp += " FROM TransVouch m INNER JOIN TransVouchs f ON m.cTVCode = f.cTVCode"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += " WHERE (m.dTVDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
        Else
            sTmp += " WHERE (m.dTVDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
        End If
        ' Sorted by date, category code, voucher key and line AutoID.
        sTmp += " ORDER BY 4,2,3,16"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportICList, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()
        OnTranICList = True
    End Function
    '采购发票 
    Private Function OnTranIC_Buy() As Boolean 'iBuy
        ' Exports purchase invoice lines dated BegDate through EndDate, with invoice type name,
        ' vendor and item unit joined in. The unit price is the original amount divided by
        ' quantity, or 0 for a zero quantity. The tax rate is stored as a percentage and exported
        ' as a fraction, so 13 becomes 0.13.
        Dim sTmp As String = ""

        OnTranIC_Buy = False

        sTmp = "SELECT NULL"

        sTmp += ",m.dPBVDate"	 '.VouchDate
        sTmp += ",p.cTypeName"	 '.VouchType
        sTmp += ",m.cPBVCode"	 '.BillNum
        sTmp += ",m.cPBVCode"	 '.BillNum
        sTmp += ",v.cVenName"	 '.Customer
        sTmp += ",m.cexch_name"  '.pm_monType     币种 '.ExchCode
        sTmp += ",m.cExchRate"	 '.ExchRate
        sTmp += ",b.cInvCode"
        sTmp += ",b.iPBVQuantity"		 '.Quantity
        If sVersion >= 8.5 Then
            sTmp += ",u.cComunitName"
        Else
            sTmp += ",i.cInvM_Unit" 'zz0802 实际无此数据
        End If
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += ",iif(b.iPBVQuantity=0,0, b.iOriSum/b.iPBVQuantity)"
        Else
            sTmp += ",(case when b.iPBVQuantity=0 then 0 else b.iOriSum/b.iPBVQuantity end)"
        End If  'zz080714
        sTmp += ",b.iOriSum"
        sTmp += ",1"		 '汇率，用不到
        sTmp += ",m.iPBVTaxRate/100"
        sTmp += ",b.iOriTaxPrice" 'sn_amount,总金额
        sTmp += ",m.cPBVMemo"	 '.sn_memo,单据备注信息
        sTmp += ",''"		 '.sn_id,单据id
        sTmp += ",m.cPBVMaker"	 '.sn_maker,操作员
        sTmp += " FROM ((((PurBillVouch m"
        sTmp += " Inner join PurBillVouchs b on m.PBVID=b.PBVID)"
        sTmp += " Left Join Ap_VouchType p ON m.cPBVBillType = p.cTypeCode)"
        sTmp += " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If sVersion >= 8.5 Then
            sTmp += " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        ' Closes the outermost join group whether or not the unit join was added, so the nested
        ' parentheses balance on both version paths.
        sTmp += " )"
        sTmp += " Left Join Vendor v ON v.cVenCode = m.cVenCode"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += " WHERE (m.dPBVDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
        Else
            sTmp += " WHERE (m.dPBVDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
        End If

        sTmp += " Order by m.dPBVDate, m.PBVID,b.ID"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Buy, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranIC_Buy = True
    End Function
    ''' <summary>
    ''' Exports sales invoice lines in the date range, skipping voided invoices (those with a
    ''' non-empty cInvalider). The tax-inclusive unit price and the tax amount come straight from
    ''' the lines. The tax rate is divided by 100, as in the purchase export.
    ''' </summary>
    Private Function OnTranIC_Sale() As Boolean     'iSale
        Dim sTmp As String = ""

        OnTranIC_Sale = False
        sTmp = "SELECT NULL"
        sTmp += ",m.dDate"	 '.VouchDate
        sTmp += ",p.cTypeName"	 '.VouchType
        sTmp += ",m.cSBVCode"	 '.BillNum
        sTmp += ",m.cSBVCode"	 '.BillNum
        sTmp += ",v.cCusName"	 '.Customer
        sTmp += ",m.cexch_name"  '.pm_monType     币种 '.ExchCode
        sTmp += ",m.iExchRate"	 '.ExchRate
        sTmp += ",b.cInvCode"
        sTmp += ",b.iQuantity"	 '.Quantity
        If sVersion >= 8.5 Then
            sTmp += ",u.cComunitName"
        Else
            sTmp += ",i.cInvM_Unit"  'zz0802实际无此数据
        End If
        sTmp += ",b.iTaxUnitPrice"
        sTmp += ",b.iSum"
        sTmp += ",1"		 '.汇率，用不到
        sTmp += ",m.iTaxRate/100"
        sTmp += ",b.iTax"	   '.iTax税额
        sTmp += ",m.cMemo"
        sTmp += ",''"	   '.sn_bid
        sTmp += ",m.cMaker" '.cMaker 制单人
        sTmp += " FROM ((((SaleBillVouch m"
        sTmp += " Inner join SaleBillVouchs b on m.SBVID=b.SBVID)"
        sTmp += " Left Join Ap_VouchType p ON m.cVouchType = p.cTypeCode)"
        sTmp += " Left Join Inventory i ON b.cInvCode = i.cInvCode)"
        If sVersion >= 8.5 Then
            sTmp += " Left Join ComputationUnit u on u.cComunitCode = i.cComUnitCode"
        End If
        sTmp += " )"
        sTmp += " Left Join Customer v ON v.cCusCode = m.cCusCode"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            sTmp += " WHERE (m.dDate BETWEEN cdate('" & BegDate & "') AND cdate('" & EndDate & "'))"
        Else
            sTmp += " WHERE (m.dDate BETWEEN '" & BegDate & "' AND '" & EndDate & "')"
        End If
        sTmp += " and (m.cInvalider is NULL or m.cInvalider = '')"
        sTmp += " Order by m.dDate, m.SBVID,b.AutoID"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportIC_Sale, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranIC_Sale = True
    End Function


    ''' <summary>
    ''' Exports wages as one row per month, person and wage item. Wage values sit in columns
    ''' F_&lt;item id&gt; of WA_GZData. A first query therefore collects the item IDs, and
    ''' sItemValue turns them into an expression that picks the column matching each row's item.
    ''' </summary>
    Private Function OnTranWage() As Boolean
        Dim sTmp As String = "", iCount As Integer
        Dim arr As ArrayList, mP8Client As New CommLib.P8Client(m_DataBaseType)
        OnTranWage = False

        sTmp = "select distinct i.iGZItem_id "
        sTmp += " from WA_GZItem i"
        sTmp += " inner join WA_GZtblset t on i.iGZItem_id=t.iGZItem_id"
        sTmp += " where t.iSetGZItemStyle=0"
        If fn_Check("WA_GZItem", "iYear") Then
            sTmp += " and i.iYear=" & CurYear
        End If
        sTmp += " order by 1"
        mP8Client.ConnectionString = m_DataConn
        mP8Client.CommandText = sTmp
        ' The item IDs are read through a separate client on m_DataConn, one value per row.
        arr = mP8Client.GetValues()

        If arr.Count = 0 Then '至少包括一个4个数据项本身所在的列
            sItemValue = "'<无名称>'"
        Else
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                ' For items 3 and 7 the SQL Server form is: case i.iGZItem_id when 3 then d.F_3
                ' when 7 then d.F_7 else 0 end, so an item not listed gives 0.
                sItemValue = "case i.iGZItem_id "
                For iCount = 0 To arr.Count - 1
                    sItemValue = sItemValue & " when " & clsComm.xFormat(arr(iCount), clsComm.iDataFormat.iInteger, Nothing, 0) & " then d.F_" & clsComm.xFormat(arr(iCount), clsComm.iDataFormat.iInteger, Nothing, 0)
                Next
                sItemValue = sItemValue & " else 0 end"
            Else
                ' Other databases get choose(), which selects its argument by position, so the F_
                ' columns are listed in item-ID order.
                sItemValue = "choose(i.iGZItem_id"
                For iCount = 0 To arr.Count - 1
                    sItemValue = sItemValue & ",d.F_" & clsComm.xFormat(arr(iCount), clsComm.iDataFormat.iInteger, Nothing, 0)
                Next
                sItemValue = sItemValue & ")"
            End If
        End If

        sTmp = "select d.iMonth"
        sTmp += ",d.cPsn_Num"
        sTmp += ",d.cPsn_Name"
        sTmp += ",l.cPsnGrd"
        sTmp += ",p.bTaxBz"
        sTmp += ",n.cSetGZItemName + '(' + a.cGZGradeName + ')' "
        sTmp += "," & sItemValue
        sTmp += " from ((((WA_GZItem i"
        sTmp += " inner join WA_GZtblset n on n.iGZItem_id=i.iGZItem_id)"
        ' Data rows join items through the wage scheme number, so each person's monthly row is
        ' paired with every item of that scheme, and sItemValue then picks the matching column.
        sTmp += " inner join WA_GZData d on i.cGZGradeNum=d.cGZGradeNum)"
        sTmp += " inner join WA_psn p on d.cGZGradeNum=p.cGZGradeNum and d.cPsn_Num=p.cPsn_Num and d.cPsn_Name=p.cPsn_Name)"
        sTmp += " inner join WA_grade l on p.iPsnGrd_id=l.iPsnGrd_id)"
        ' Distinct scheme names from WA_account supply the label suffix, giving item labels of the
        ' form name(scheme).
        sTmp += " inner join (select distinct cGZGradeNum,cGZGradeName from WA_account) a on a.cGZGradeNum = p.cGZGradeNum"

        ' d.iYear is always filtered. The item and person year filters are added only where those
        ' tables have an iYear column.
        sTmp += " where d.iYear=" & CurYear
        If fn_Check("WA_GZItem", "iYear") Then
            sTmp += " and i.iYear=" & CurYear
        End If
        If fn_Check("WA_psn", "iYear") Then
            sTmp += " and p.iYear=" & CurYear
        End If

        sTmp += " and d.iMonth between " & CStr(BegPeriod) & " and " & CStr(EndPeriod)
        ' Sorted by month, person, grade and tax flag, then by the item's display order.
        sTmp += " order by 1,2,3,4,5, i.iOrder"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportWage, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranWage = True
    End Function
    '固定资产vouch_cate.dbf 的内容
    Private Function OnTranFA_Cate() As Boolean
        ' Exports asset categories below the root level: code, name, parent, level, and a leaf
        ' flag that is 1 when the category has no children.
        Dim sTmp As String = ""

        OnTranFA_Cate = False

        sTmp = "select sNum"
        sTmp += ",sName"
        sTmp += ",sParentNum"
        sTmp += ",iLevel"
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            sTmp += ",case when lChilds=0 then 1 else 0 end"
        Else
            sTmp += ",iif(lChilds=0 ,1 ,0)"
        End If
        sTmp += " from fa_AssetTypes"
        sTmp += " where iLevel >0"
        sTmp += " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranFA_Cate = True
    End Function
    ''' <summary>
    ''' Exports one card per card number. The subquery keeps, for each sCardNum, the highest sCardID
    ''' among versions with no dTransDate or one before EndDate. Inner joins drop cards whose
    ''' depreciation method or asset type has no match. Quantity is the constant 1, and the unit
    ''' comes from the asset type.
    ''' </summary>
    Private Function OnTranFA_Card() As Boolean
        Dim sTmp As String = ""

        OnTranFA_Card = False

        sTmp = "select c.sTypeNum"
        sTmp += ",c.sCardNum"
        sTmp += ",c.sAssetNum"
        sTmp += ",c.sAssetName"
        sTmp += ",c.sStyle"
        sTmp += ",t.sUnit" '???? “资产规格”同“单位”一样也不直接赋值，因为“资产规格”的删除在卡片中。而过滤掉的卡片的规格因为过滤条件的不同几乎可以取到任意值
        sTmp += ",1"		'不至于把资产表中没有的数量赋值为0.按Fd1不具有多义性的要求
        sTmp += ",c.dInputDate"
        sTmp += ",z.sName"
        sTmp += ",c.lLife"
        sTmp += ",c.dblValue"
        sTmp += ",c.dblTransInDeprTCard"	'.用了累计折旧
        sTmp += ",c.dblBVRate"
        sTmp += " from (fa_Cards c"
        sTmp += " Inner Join fa_Depreciations z on c.sDeprMethodID=z.sID) "
        sTmp += " Inner Join fa_AssetTypes t on c.sTypeNum=t.sNum "
        sTmp += " where c.sCardID IN("

        sTmp += " SELECT  MAX(sCardID) "
        sTmp += " FROM fa_Cards "
        sTmp += " where (dTransDate is null "
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_SQLServer Then
            ' The comparison is strict, so a version dated exactly EndDate is not taken.
            sTmp += " or dTransDate < convert(datetime, '" & EndDate & "')"
        Else
            sTmp += " or dTransDate < CDate('" & EndDate & "')"
        End If

        sTmp += " )"
        sTmp += " GROUP BY sCardNum"
        sTmp += " )"

        sTmp += " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()


        OnTranFA_Card = True
    End Function
    ''' <summary>
    ''' Exports monthly depreciation from fa_DeprTransactions, which holds one column set per month
    ''' (dblMonthValue1, dblDeprRate1, dblDepr1 and so on). Each month in range adds a UNION ALL
    ''' branch reading its own columns, and it keeps only cards with non-zero depreciation that
    ''' month.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim sTmp As String = ""

        OnTranFA_Depreciation = False

        sTmp = ""
        For iMonth As Integer = BegPeriod To EndPeriod
            If sTmp <> "" Then sTmp += vbCrLf & "union all"
            sTmp += " select " & iMonth
            ' Month-end date: the first of the next month minus one day. Month 2 gives the 28th or
            ' 29th, and month 12 rolls into January and back to the 31st.
            sTmp += ",'" & DateAdd(DateInterval.Month, 1, DateSerial(CurYear, iMonth, 1)).AddDays(-1).ToString("yyyy-MM-dd") & "'"

            sTmp += ",sCardNum"
            sTmp += ",dblMonthValue" & iMonth
            sTmp += ",dblDeprRate" & iMonth
            sTmp += ",dblDepr" & iMonth
            sTmp += ",''"
            sTmp += ",''"
            sTmp += " from fa_DeprTransactions"
            sTmp += " where dblDepr" & iMonth & " <> 0"
        Next
        ' Ordered by month, then card number.
        sTmp += vbCrLf & " order by 1,3"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sTmp, TranPgr, False, 1, "") = False Then Exit Function
        If TranPgr.Stoped Then Exit Function
        TranPgr.AddStep()

        OnTranFA_Depreciation = True
    End Function
    ''' <summary>
    ''' Runs the export for the current vAcct. It reloads the year, period window and export
    ''' settings from the globals and resolves the account database for CurYear, as OnLoadPeriod
    ''' does for the first year. It points MyP8Client at that database, reads the version and period
    ''' dates, writes the master file, and calls the selected exporters in a fixed order. The first
    ''' one returning False ends the run with False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo L1

        OnMyTranProc = False

        '导出帐套
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        Me.iMaxProjectCount = 5
        ' Inclusive count: periods 3 to 5 give 3.
        lPeriodCount = EndPeriod - BegPeriod + 1

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then

            If fn_CheckVersion("UA_AccountDatabase", "*") Then

                Dim sDBName As String = ""

                sDBName = "select cDatabase "
                sDBName += "from UA_AccountDatabase "
                sDBName += "where cAcc_Id ='" & clsComm.xFormat(vAcct(0), CommLib.clsComm.iDataFormat.iString, Nothing, 0) & "' "
                ' A null iEndYear counts as open up to 9999, as in OnLoadPeriod.
                sDBName += "and " & CurYear & " between iBeginYear and isnull(iEndYear,9999)"

                m_Curdbname = GetSQLValues(m_sConn, sDBName)
            Else
                ' Without the map table, the database name follows GetZTDB's fixed naming for
                ' CurYear.
                m_Curdbname = GetZTDB(vAcct(0), clsComm.xFormat(CurYear, CommLib.clsComm.iDataFormat.iInteger, Nothing, 0))
            End If
        Else
            ' Database mode: vAcct(2) already names the database.
            m_Curdbname = vAcct(2)
        End If

        If bolConWithServer Then
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = CommLib.DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' From here on, MyP8Client reads the account database, so every exporter query and
        ' fn_Check target it.
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        ' sVersion and the period dates have to be set here, before the exporters. The inventory
        ' queries read sVersion, and the inventory and asset queries read BegDate and EndDate.
        sVersion = clsComm.xFormat(OnGetU8Option(mFormInfo.MyP8Client.ConnectionString, "AA", "VersionFlag"), clsComm.iDataFormat.iString, Nothing, 0)
        ' The period dates come from UA_Period in the system database and are written into BegDate
        ' and EndDate through ByRef.
        OnGetPeriodDate(m_sConn, vAcct(0), CurYear, clsComm.ePeriodType.iPeriodMonth, 0, BegPeriod, EndPeriod, BegDate, EndDate)


        TranPgr.SetTipText("正在创建主文件...")
        ' The master file is written first, with the period count and window. A failure here ends
        ' the run before any data file is written.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount _
                                        , CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then Exit Function
        TranPgr.AddStep()


        '信息导出  
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then

            ' Each file is written only when its type is among the chosen export file types, as
            ' tested by CheckExportFile.
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If OnTranPeriod() = False Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If OnTranProjectType() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If OnTranProject() = False Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If OnTranAccount() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If OnTranGLBal() = False Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If OnTranGLVoucher() = False Then Exit Function
            End If
        End If

        '信息导出
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Inv) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportICCate) Then
                If OnTranICCate() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICType) Then
                If OnTranICType() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICItem) Then
                If OnTranICItem() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICStock) Then
                If OnTranICStock() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBussType) Then
                If OnTranICBussType() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICBal) Then
                If OnTranICBal() = False Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportICList) Then
                If OnTranICList() = False Then Exit Function
            End If
            '采购发票表
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Buy) Then
                If OnTranIC_Buy() = False Then Exit Function
            End If
            '销售发票表
            If CheckExportFile(clsExportTran.eExportFileType.iExportIC_Sale) Then
                If OnTranIC_Sale() = False Then Exit Function
            End If

        End If

        '信息导出  
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Wag) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportWage) Then
                If OnTranWage() = False Then Exit Function
            End If
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then

            '固定资产类型
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then
                If OnTranFA_Cate() = False Then Exit Function
            End If

            '资产卡片
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then
                If OnTranFA_Card() = False Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then
                If OnTranFA_Depreciation() = False Then Exit Function
            End If

        End If

        ' Reached only when each selected export succeeded.
        mExportClass.OnExportOK()

        Return True

L1:
        ' Error path: the error description is written to the log in the export path, and the
        ' function returns False.
        CommLib.clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function

    Public Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean
        ' Val turns the enum into a Double before the lookup. ArrayList.Contains compares with
        ' Equals, so a match needs the list to hold the same value as a Double.
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    Private Function OnGetU8Option(ByVal sConn As String, ByVal sCategory As String, ByVal sKey As String) As String
        On Error GoTo L0

        ' Reads one setting from AccInformation by system ID and name, e.g. category AA and key
        ' VersionFlag. Returns the value text, or an empty string when the value is empty or any
        ' error occurs.
        OnGetU8Option = ""

        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim sSql As String, sTmp As String

        sSql = "Select cValue "
        sSql += " from AccInformation"
        sSql += " where cSysID='" & sCategory & "'"
        sSql += " and cName='" & sKey & "'"
        mP8Client.ConnectionString = sConn
        mP8Client.CommandText = sSql
        sTmp = clsComm.xFormat(mP8Client.GetValue.ToString(), clsComm.iDataFormat.iString, Nothing, 0)
        If sTmp <> "" Then
            Return sTmp
        End If

        Exit Function
L0:
    End Function

    Private Function OnIsExistItemClass(ByVal sConn As String, ByVal sTable As String) As String
        On Error GoTo L0

        OnIsExistItemClass = ""

        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim sSql As String, sTmp As String

        ' This returns the first non-empty item code (cInvCode for the inventory table), or ""
        ' when there is none or on any error.
        Dim sField As String = "citemcode"
        If LCase(sTable) = "inventory" Then sField = "cInvCode"
        sSql = "SELECT Top 1 " & sField
        sSql += " FROM " & sTable
        sSql += " where " & sField & " <> ''"

        mP8Client.ConnectionString = sConn
        mP8Client.CommandText = sSql
        sTmp = clsComm.xFormat(mP8Client.GetValue.ToString(), clsComm.iDataFormat.iString, Nothing, 0)
        If sTmp <> "" Then
            Return sTmp
        End If

        Exit Function
L0:
    End Function
    '如果有指定表，指定字段返回true.否则返回false.
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        ' Probes a column by selecting it from the account database (m_DataConn). An empty-string
        ' return from Exec is taken as success and gives True; any other return, or a runtime
        ' error, gives False. Callers use it to add a filter only when the schema has the column.
        On Error GoTo L0

        fn_Check = False
        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim vData As Object, sSql As String

        sSql = " select " & sField & " from " & sTable
        mP8Client.ConnectionString = m_DataConn
        mP8Client.CommandText = sSql
        vData = mP8Client.Exec

        If vData = "" Then
            Return True
        End If
        Exit Function
L0:
    End Function
    Private Function fn_CheckVersion(ByVal sTable As String, ByVal sField As String) As Boolean
        ' Same probe as fn_Check, but against the system database (m_sConn). Callers pass * to
        ' test only whether the table can be read.
        On Error GoTo L0

        fn_CheckVersion = False
        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim vData As Object, sSql As String

        sSql = " select " & sField & " from " & sTable
        mP8Client.ConnectionString = m_sConn
        mP8Client.CommandText = sSql
        vData = mP8Client.Exec

        If vData = "" Then
            Return True
        End If
        Exit Function
L0:
    End Function
    '累计值
    Private Function GetCurSum(ByVal dbType As CommLib.DBExpand.eDataBaseType, ByVal sFieldName As String, ByVal iMonth As Long) As String
        ' Builds an aggregate that sums a field over one month's rows only. For SQL Server, field
        ' iINum and month 3 give Sum(case when iMonth = 3 then Isnull(iINum,0) else 0 end). Access
        ' gets the iif form, and other types get an empty string.
        If dbType = DBExpand.eDataBaseType.eDB_Access Then
            GetCurSum = "Sum(iif(iMonth=" & iMonth & "," & GetIsNull(dbType, sFieldName) & ",0))"
        ElseIf dbType = DBExpand.eDataBaseType.eDB_SQLServer Then
            GetCurSum = "Sum(case when iMonth = " & iMonth & " then " & GetIsNull(dbType, sFieldName) & " else 0 end)"
        Else
            GetCurSum = ""
        End If
    End Function

    '本期期初值
    Private Function GetCurBeg(ByVal dbType As CommLib.DBExpand.eDataBaseType, ByVal sEName As String, ByVal sIName As String, ByVal sOName As String, ByVal iMonth As Long) As String
        ' Builds the sum, over month iMonth's rows, of closing - receipts + issues, which is that
        ' month's opening value. Closing 100, receipts 30 and issues 10 give an opening of 80.
        Dim sCurBeg As String

        sCurBeg = GetIsNull(dbType, sEName) & " - " & GetIsNull(dbType, sIName) & " + " & GetIsNull(dbType, sOName)

        If dbType = DBExpand.eDataBaseType.eDB_Access Then
            GetCurBeg = "Sum(iif(iMonth=" & iMonth & "," & sCurBeg & ",0))"
        ElseIf dbType = DBExpand.eDataBaseType.eDB_SQLServer Then
            GetCurBeg = "Sum(case when iMonth = " & iMonth & " then " & sCurBeg & " else 0 end)"
        Else
            GetCurBeg = ""
        End If
    End Function

    ' 统一，减少多种写法造成的不一致。  isNull
    Private Function GetIsNull(ByVal dbType As CommLib.DBExpand.eDataBaseType, ByVal sFieldName As String, Optional ByVal sDefault As String = "0") As String

        ' Wraps a field in the dialect's null replacement: Isnull(f,0) for SQL Server,
        ' iif(Isnull(f),0,f) for Access, and empty text for other types. sDefault may be another
        ' column, as OnTranICList uses it.
        If dbType = DBExpand.eDataBaseType.eDB_Access Then
            GetIsNull = "iif(Isnull(" & sFieldName & ")," & sDefault & "," & sFieldName & ")"
        ElseIf dbType = DBExpand.eDataBaseType.eDB_SQLServer Then
            GetIsNull = "Isnull(" & sFieldName & "," & sDefault & ")"
        Else
            GetIsNull = ""
        End If
    End Function

    Private Sub OnGetPeriodDate(ByVal sMainConn As String, ByVal sAccno As String, ByVal CurYear As Long, ByVal iPeriodType As CommLib.clsComm.ePeriodType, ByVal iDays As Long, ByVal BegPeriod As Long, ByVal EndPeriod As Long, ByRef BegDate As String, ByRef EndDate As String)
        ' Fills BegDate and EndDate, which are ByRef and so update the caller's variables. With an
        ' empty connection, library helpers compute the dates from year and period. Otherwise,
        ' dBegin of the first period and dEnd of the last period are read from UA_Period. The
        ' parameters CurYear, BegPeriod and EndPeriod shadow the form fields of the same names.
        On Error GoTo L0

        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)

        'sMainConnection 为空采用默认当月1号至期末，否则获取起始日期
        If sMainConn = "" Then
            If iPeriodType = clsComm.ePeriodType.iPeriodMonth Then
                BegDate = CommLib.clsComm.xOnGetBegDate(CInt(CurYear), CInt(BegPeriod), 0)
                EndDate = CommLib.clsComm.xOnGetEndDate(CInt(CurYear), CInt(EndPeriod), 0)
            Else
                BegDate = CommLib.clsComm.xOnGetBegDate(CInt(CurYear), CInt(BegPeriod), CInt(iDays))
                EndDate = CommLib.clsComm.xOnGetEndDate(CInt(CurYear), CInt(EndPeriod), CInt(iDays))
            End If

        Else
            Dim sTmp As String, sCon As String
            sTmp = "Select dBegin "
            sTmp += " from UA_Period"
            sTmp += " where Cacc_id='" & sAccno & "'"
            sTmp += " and iYear=" & CurYear
            sTmp += " and iID = " & BegPeriod
            mP8Client.ConnectionString = sMainConn
            mP8Client.CommandText = sTmp

            sCon = clsComm.xFormat(mP8Client.GetValue(), clsComm.iDataFormat.iString, Nothing, 0)
            ' An empty result clears BegDate, so the fallback below applies. Only an empty or
            ' invalid value triggers the fallback.
            BegDate = sCon
            ' Fallback start: the first day of the period taken as a calendar month, so period 4
            ' of year Y gives Y-04-01.
            If BegDate = "" Or Not IsDate(BegDate) Then BegDate = Format(CurYear, "0000") & "-" & Format(BegPeriod, "00") & "-01"

            sTmp = "Select dEnd "
            sTmp += " from UA_Period"
            sTmp += " where cAcc_id='" & sAccno & "'"
            sTmp += " and iYear=" & CurYear
            sTmp += " and iID = " & EndPeriod
            mP8Client.CommandText = sTmp

            sCon = clsComm.xFormat(mP8Client.GetValue(), clsComm.iDataFormat.iString, Nothing, 0)
            EndDate = sCon
            ' Fallback end: the last day of EndPeriod's month, so period 2 ends on the 28th or
            ' 29th.
            If EndDate = "" Or Not IsDate(EndDate) Then EndDate = DateAdd(DateInterval.Month, 1, DateSerial(CInt(CurYear), CInt(EndPeriod), 1)).AddDays(-1).ToString("yyyy-MM-dd")
        End If
        Exit Sub
L0:
    End Sub

    Private Function GetZTDB(ByVal sAccno As String, ByVal iYear As Long) As String
        ' Derives the per-year account database name: account 001 and year Y give UFDATA_001_Y,
        ' with the year zero-padded to four digits.
        GetZTDB = "UFDATA_" & sAccno & "_" & Format(iYear, "0000")
    End Function

    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        ' Runs a scalar query and returns its first value as text, or an empty string when the
        ' value is empty or the query fails. OnLoadPeriod and OnMyTranProc use it to look up the
        ' account database.
        On Error GoTo L0

        GetSQLValues = ""

        Dim mP8Client As New CommLib.P8Client(m_DataBaseType)
        Dim sTmp As String

        mP8Client.ConnectionString = sConn
        mP8Client.CommandText = sSQL
        sTmp = clsComm.xFormat(mP8Client.GetValue.ToString(), clsComm.iDataFormat.iString, Nothing, 0)
        If sTmp <> "" Then
            Return sTmp
        End If

        Exit Function
L0:
    End Function

End Class
