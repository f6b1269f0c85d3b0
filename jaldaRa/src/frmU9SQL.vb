' Lists the account sets and companies found on a SQL Server and exports a chosen company's ledger
' and fixed-asset data for one year and period range. OnLoadTree builds a two-level tree of
' account-set rows with company rows under them. OnLoadTreeItem loads the year range and periods
' for a clicked company. OnTranProc starts WorkProc on a background helper; WorkProc walks the
' checked company leaves and passes each to iniTranPar, which sets the shared fields vAcct,
' m_PK_Corp and m_Curdbname and calls the base batch routine. OnMyTranProc then runs the selected
' export steps in a fixed order, all through the single client held in mFormInfo.MyP8Client.
Imports CommLib
Imports p8Form

Public Class frmU9SQL
    Inherits frmP8Form
    ''' <summary>
    ''' mFormInfo.MyP8Client is the one database client every query here uses. Several methods
    ''' reassign its ConnectionString, so a query reaches whichever database was assigned most
    ''' recently.
    ''' </summary>
    Dim mFormInfo As New clsForm
    ''' <summary>
    ''' Becomes the only entry in the list that OnTranTableProc passes to the base form.
    ''' </summary>
    Dim m_sFile As String = ""
    ''' <summary>
    ''' Row of the parent account-set node. Column 0 is overwritten with the company's ztbh and then
    ''' used as the zth filter; column 3 in account mode, otherwise column 2, names the set's
    ''' database.
    ''' </summary>
    Dim vAcct As DataRow
    ''' <summary>
    ''' Created anew on each OnTranProc call. The export steps check it for a user stop and advance
    ''' it by one step when they succeed.
    ''' </summary>
    Dim TranPgr As SysProg.AsyncHelper

    ''' <summary>
    ''' Set in OnMyTranProc to EndPeriod - BegPeriod + 1. For periods 3 to 5 this gives 3, which is
    ''' passed to xExportDefineFile.
    ''' </summary>
    Dim lPeriodCount As Integer
    Dim lDays As Integer

    ''' <summary>
    ''' These three start from the base form's values when the form is built, and OnMyTranProc
    ''' reloads them at the start of every export.
    ''' </summary>
    Dim CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod
    Dim EndPeriod As Integer = iEndPeriod
    Dim m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer

    ''' <summary>
    ''' List of export groups. OnMyTranProc tests it for the Fin and FA entries to decide which
    ''' steps to run.
    ''' </summary>
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Filled by OnTranProjectType with the count of enabled GL_Fzxlb rows; OnTranAccount uses it
    ''' as the number of category columns it builds.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    ''' <summary>
    ''' m_sConn is used to browse the tree and load years and periods. m_DataConn is the exported
    ''' set's connection, built in OnMyTranProc and reused by CheckTableIsExist.
    ''' </summary>
    Dim m_sConn As String
    Dim m_DataConn As String
    Dim BegDate As String
    Dim EndDate As String
    Dim m_Curdbname As String
    ''' <summary>
    ''' Company code (hsdwdm, column 0 of the company row). The queries use it as the gsdm filter.
    ''' </summary>
    Dim m_PK_Corp As String = ""
    ''' <summary>
    ''' Distinct enabled category codes (lbdm) from OnTranProjectType. OnTranAccount reads entries 0
    ''' to iMaxProjectCount - 1.
    ''' </summary>
    Dim vProj As Object

    Public Overrides Sub OnP8Start(ByVal vClsForm As clsForm)
        ' The base form is started once with Nothing. The filled mFormInfo is passed on the second
        ' call, after the settings below are assigned.
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        ' Only the SQL Server database type is offered, and only the Fin and FA export groups are
        ' available.
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_FA}

        MyBase.OnP8Start(mFormInfo)
    End Sub

    Public Overrides Function OnP8Search() As System.Collections.ArrayList
        Dim sTemp As String

        Dim h As New Hashtable
        Dim arr As New ArrayList
        Dim Value As String

        sTemp = ""
        ' Reads the server name from the current user's registry. Only a non-empty value produces
        ' a result entry.
        Value = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
        If Value <> "" Then
            sName = "用友U9(SQLSERVER)"
            ' The base form reads each hashtable by its sName key, the display label, and its
            ' sPara key, the server. When no registry value exists the list is returned empty.
            h.Add("sName", sName)
            h.Add("sPara", Value)
            arr.Add(h)
        End If

        Return arr
    End Function

    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        ' If any error occurs, control jumps to the label and returns bolflag, which is False
        ' unless the server box has already been filled.
        On Error GoTo PROC_ERR

        Dim bolflag As Boolean = False
        Dim Value As String
        ' An empty StartPara returns False and leaves the form unchanged.
        If Not (StartPara = "") Then
            Value = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
            If Value <> "" Then
                ' If the registry holds a server name, it takes precedence over StartPara, and the
                ' registry's server and user name are copied into mFormInfo.
                mFormInfo.AcctServer = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
                mFormInfo.AcctUid = CommLib.clsReg.RegGetValue(CommLib.clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "UserName", "")

            Else
                Value = StartPara
            End If
            ' The server box gets either the registry name or, if there is none, StartPara itself.
            Me.cobServer.Text = Value
            bolflag = True
        End If

PROC_ERR:
        Return bolflag
    End Function
    Public Overrides Sub OnTranTableProc(ByVal dbname As System.Collections.ArrayList, ByVal v As Object)
        Dim COLL As New ArrayList
        ' The incoming dbname list is ignored; the base form receives a list holding m_sFile
        ' instead.
        COLL.Add(m_sFile)

        MyBase.OnTranTableProc(COLL, v)
    End Sub
    Public Overrides Function OnTranProc() As Boolean
        ' If the base input check fails, nothing is started.
        If MyBase.OnCheckInput() = False Then Exit Function

        ' Controls stay disabled until CompleteProc re-enables them on the helper's completion
        ' event.
        Call EnableTranStatus(False)

        TranPgr = New SysProg.AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc

        ' The total step count comes from ProgStepManage. Each export step's AddStep call moves
        ' the bar one step.
        TranPgr.SetProgressStep(ProgStepManage.GetStep(Me), 0)
        ' Stored in mFormInfo so code receiving mFormInfo can reach the same progress helper.
        mFormInfo.TranPgr = TranPgr

        ' Returns right after starting the worker. The outcome is reported by CompleteProc, not by
        ' this function's return value.
        TranPgr.RunWorkerAsync()


        Exit Function
    End Function
    ''' <summary>
    ''' Runs on the helper's worker. Any exception becomes a message in e.Result so CompleteProc can
    ''' show it, and the progress display is disposed whether or not an error occurs.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            GetNode(TVItems)
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    Private Sub CompleteProc(ByVal o As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Call EnableTranStatus(True)
        ' A non-null Result exists only when WorkProc caught an exception. In that case the
        ' message is shown and OnTranBatchOK is skipped.
        If Not IsNothing(e.Result) Then
            MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If

        Call OnTranBatchOK()
    End Sub
    ''' <summary>
    ''' Depth-first walk started with the TreeView itself, whose Nodes collection is reached by late
    ''' binding. A checked leaf whose Tag is a DataRow is processed at once, in tree order, so each
    ''' checked company gets its own batch. Every other node is searched further; an unchecked leaf
    ''' has no children, so that recursion does nothing. The return value reflects only targets
    ''' found at this level; results from the recursive calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim bolflag As Boolean
        For Each vBaseNode As System.Windows.Forms.TreeNode In e.Nodes
            ' AndAlso stops evaluating before Tag.GetType when the node is unchecked or has
            ' children, so Tag is only inspected on checked leaves.
            If vBaseNode.Checked _
                AndAlso vBaseNode.Nodes.Count = 0 _
                AndAlso vBaseNode.Tag.GetType Is GetType(DataRow) Then
                bolflag = True
                Call iniTranPar(vBaseNode)
            Else
                GetNode(vBaseNode)
            End If
        Next

        Return bolflag
    End Function
    ''' <summary>
    ''' Sets the account-set row, company name, company code and connection that the export
    ''' queries read; these must be set before OnTranBatch.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        sCompanyName = e.Parent.Text

        ' vAcct refers to the parent node's DataRow itself, not a copy. Assigning vAcct(0) below
        ' therefore rewrites that row in the tree's table, which keeps the ztbh of the last
        ' company processed.
        vAcct = IIf(IsNothing(e.Parent.Tag), "", e.Parent.Tag)
        ' The company name from column 1 (ztmc) replaces the parent text assigned two lines above;
        ' later code sees this value.
        Me.sCompanyName = e.Tag.item(1).ToString.Trim
        ' Column 0 of the company row (hsdwdm) becomes the gsdm filter for every export query.
        m_PK_Corp = e.Tag.item(0)
        ' The company's ztbh, which the queries filter zth on, as OnLoadTreeItem writes it.
        vAcct(0) = e.Tag.item(2)
        ' OnTranBatch reads the periods (OnLoadPeriod) on the shared client before OnMyTranProc
        ' connects, so the client is set to the set's database here, as OnMyTranProc finds it.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            m_Curdbname = vAcct(3).ToString.Trim
        Else
            m_Curdbname = vAcct(2)
        End If
        ' bolConWithServer chooses between a connection by server name and one by IP, instance and
        ' port. The same branch is repeated wherever a connection string is built in this form.
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        ' Every field that the export queries read is set before this call, so each company's
        ' batch runs with its own values.
        Call OnTranBatch()

    End Function
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        ' The base form is notified first. After that, any error shows its description in a
        ' message box and building the tree stops there.
        Call MyBase.OnLoadTree(Nothing)
        On Error GoTo PROC_ERR
        Dim sTemp As String
        Dim x, y As Integer
        Dim vDataBase As DataTable
        Dim vCorp As DataTable
        Dim vNode As TreeNode, vChild As TreeNode

        sTemp = ""
        TVItems.Nodes.Clear()
        If bolConWithServer Then
            ' Connects to the anyisys database first; OnLoadAcct uses this connection to read its
            ' account-set table.
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "anyisys", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "anyisys", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            vDataBase = OnLoadAcct()
            ' If the account-set table returns no rows or fails, the form switches to the master
            ' database and lists the databases that contain a gl_yeb table.
            If IsNothing(vDataBase) OrElse vDataBase.Rows.Count = 0 Then
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                ' The first element of xSQL_FindDB's result is used as the table of databases.
                vDataBase = DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "gl_yeb", 1)(0)
                ' Its rows name the database in column 2 only; column 3, which the account mode reads, is
                ' the same name.
                vDataBase.Columns.Add("dbname", GetType(String), "DataBase")

            End If
        Else
            ' In the other collect style the database list always comes from xSQL_FindDB, with no
            ' account-set table read first.
            vDataBase = DBExpand.xSQL_FindDB(DBExpand.eDataBaseType.eDB_SQLServer, mFormInfo.MyP8Client, "gl_yeb", 1)(0)

        End If


        ' Adds one top-level node per database row: the text comes from column 1 and the Tag holds
        ' the whole row, which iniTranPar and OnLoadTreeItem later read.
        For x = 0 To vDataBase.Rows.Count - 1

            vNode = New System.Windows.Forms.TreeNode()
            vNode.Text = vDataBase.Rows(x)(1)
            vNode.Tag = vDataBase.Rows(x)
            TVItems.Nodes.Add(vNode)
            ' Setting m_Curdbname first makes OnLoadCorp connect to this row's database.
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
                m_Curdbname = vDataBase.Rows(x)(3).ToString.Trim
            Else
                m_Curdbname = vDataBase.Rows(x)(2)
            End If
            vCorp = OnLoadCorp()

            ' If OnLoadCorp returned Nothing (no companies, or an error it already reported), this
            ' line raises. The remaining rows are then skipped and control goes to PROC_ERR.
            vCorp.TableName = "AcctData"
            For y = 0 To vCorp.Rows.Count - 1
                vChild = New System.Windows.Forms.TreeNode()
                ' The company name is both Text and Name. OnLoadTreeItem takes sCompanyName from
                ' Name.
                vChild.Text = vCorp.Rows(y)(1)
                vChild.Name = vCorp.Rows(y)(1)
                ' The Tag holds the company row: hsdwdm, ztmc, ztbh, in the column order set by
                ' OnLoadCorp.
                vChild.Tag = vCorp.Rows(y)
                vNode.Nodes.Add(vChild)
            Next
        Next

        TVItems.ExpandAll()
        ' Selects the first account after the tree is fully built and expanded.
        Call OnSelectFristAcct(TVItems)
        Exit Sub

PROC_ERR:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub
    ''' <summary>
    ''' Reads the companies of the account-set database named in m_Curdbname. It returns Nothing
    ''' when no rows come back or on an error, after showing the error.
    ''' </summary>
    Private Function OnLoadCorp() As DataTable
        On Error GoTo PROC_ERR
        Dim vData As DataTable = Nothing
        Dim sSql As String
        ' The column order matters: 0 is the company code, 1 is the display name, 2 is the ztbh
        ' that iniTranPar writes into vAcct(0).
        sSql = "SELECT distinct hsdwdm"
        sSql = sSql & ",ztmc"
        sSql = sSql & ",ztbh"
        sSql = sSql & " FROM GL_Ztcs "
        ' Rows whose ztbh or hsdwdm equals the fixed code shown here are left out.
        sSql = sSql & " where ztbh <>'99999999999999999999'"
        sSql = sSql & " and hsdwdm <>'99999999999999999999'"
        ' Sorts by ztbh, then by company code, so companies sharing a ztbh appear next to each
        ' other.
        sSql = sSql & " ORDER BY 3,1"
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' Points the shared client at this set's database. Later queries keep this connection
        ' until another method reassigns it.
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        vData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then Exit Function

        Return vData

PROC_ERR:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

        ' Inside the function, the function's name refers to its own return variable, which has
        ' not been assigned on this path, so the call returns Nothing.
        Return OnLoadCorp

    End Function
    ''' <summary>
    ''' Reads the list of account sets through m_sConn, which OnLoadTree set to the anyisys
    ''' database. It returns Nothing if the table is empty or the query fails.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo PROC_ERR
        Dim vData As DataTable = Nothing
        Dim sSql As String
        ' Column 1 joins zth and ztmc with a bar for display; for example, zth 001 and ztmc Demo
        ' give 001|Demo. Column 3 is the database name read in account mode.
        sSql = "SELECT zth"
        sSql = sSql & ",zth+'|'+ztmc"
        sSql = sSql & ",ztmc "
        sSql = sSql & ",dbname"
        sSql = sSql & " FROM AnyiGL "
        sSql = sSql & " ORDER BY 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        vData = mFormInfo.MyP8Client.GetDataTable()

        If IsNothing(vData) OrElse vData.Rows.Count = 0 Then Exit Function

        Return vData

PROC_ERR:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)

        Return OnLoadAcct

    End Function

    ''' <summary>
    ''' Loads years and periods when a node with no children is clicked. The base form is called
    ''' with Nothing before and after this work.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        Call MyBase.OnLoadTreeItem(Nothing)

        On Error GoTo PROC_ERR

        Dim sTemp As String
        If e.Nodes.Count = 0 Then
            ' The parent is the account-set node, whose Tag is that set's DataRow. The assignments
            ' below mirror iniTranPar so that OnLoadYear and OnLoadPeriod filter on the same zth
            ' and gsdm.
            vAcct = IIf(IsNothing(e.Parent.Tag), "", e.Parent.Tag)
            e.Nodes.Clear()
            sCompanyName = IIf(IsNothing(e.Name), "", e.Name)
            m_PK_Corp = e.Tag.item(0)
            vAcct(0) = e.Tag.item(2)
            ' Column 3 is used as the database name here.
            m_Curdbname = vAcct(3)

            If bolConWithServer Then
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
            Else
                m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
            End If

            ' The year range is loaded first. OnLoadPeriod then queries periods for the year held
            ' in mFormInfo.iBegYear.
            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        End If

        Call MyBase.OnLoadTreeItem(Nothing)
        Exit Sub

PROC_ERR:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Both arguments are ignored. The range comes from PubKjqj for the current zth and company,
    ''' and is passed to the base form after the base has been reset with 0, 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean

        Dim YearData As DataTable
        Dim sSql As String
        Dim BegYear, EndYear As Integer

        On Error GoTo PROC_ERR
        Call MyBase.OnLoadYear(0, 0)

        MyBase.sCompanyName = MyBase.sCompanyName
        ' An aggregate query without GROUP BY returns one row even when nothing matches, with NULL
        ' minimum and maximum values. The BegYear check below therefore also covers that case, not
        ' only an empty table.
        sSql = "Select distinct min(kjnd),max(kjnd) "
        sSql = sSql & " from PubKjqj"
        sSql = sSql & " where zth ='" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
        sSql = sSql & " and gsdm ='" & Me.m_PK_Corp & "'"

        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql

        YearData = mFormInfo.MyP8Client.GetDataTable()

        ' When the query fails and returns Nothing, BegYear keeps its default of 0, so the check
        ' below runs as well.
        If IsNothing(YearData) OrElse YearData.Rows.Count = 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
        Else
            BegYear = clsComm.xFormat(YearData.Rows(0)(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            EndYear = clsComm.xFormat(YearData.Rows(0)(1), clsComm.iDataFormat.iInteger, Nothing, 0)

        End If

        If BegYear <= 0 Then
            MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical)
        End If


        ' The base form receives whatever range was found, including 0, 0 when none was.
        Call MyBase.OnLoadYear(BegYear, EndYear)
        Exit Function

PROC_ERR:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' The argument is ignored. The period numbers (kjqjxh) of the year in mFormInfo.iBegYear are
    ''' read through the client's current connection, which OnLoadYear left on m_sConn.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        Dim arr As New ArrayList
        On Error GoTo PROC_ERR
        Dim x, i As Integer
        Dim sSql As String
        Dim vDate As Object
        Call MyBase.OnLoadPeriod(Nothing)


        x = mFormInfo.iBegYear
        sSql = "select kjqjxh"
        sSql = sSql & " from PubKjqj"
        sSql = sSql & " where zth ='" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
        sSql = sSql & " and gsdm ='" & Me.m_PK_Corp & "' and kjnd=" & x
        sSql = sSql & " order by 1"

        mFormInfo.MyP8Client.CommandText = sSql
        vDate = mFormInfo.MyP8Client.GetDataTable()

        ' If no periods are found, Nothing is passed to the base form rather than an empty list.
        If IsNothing(vDate) _
          OrElse vDate.Rows.Count = 0 Then
            arr = Nothing
        Else
            For i = 0 To vDate.Rows.Count - 1
                arr.Add(vDate.Rows(i)(0))
            Next
        End If

        Call MyBase.OnLoadPeriod(arr)
        Exit Function

PROC_ERR:
        Call MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function


    ''' <summary>
    ''' Every export step follows the same rule: it returns False if the export call fails or the
    ''' user has stopped the progress helper, and otherwise advances the bar and returns True.
    ''' OnMyTranProc stops the whole run at the first False.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSql As String = ""
        OnTranPeriod = False

        ' Delegates entirely to the export class, passing the month period type with 12 and 0, the
        ' current year and the shared client.
        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Runs three queries on the enabled (SFQY = 1) category rows for the company and year. The
    ''' first counts them into iMaxProjectCount. The second loads the distinct codes into vProj. The
    ''' third is exported with one name per code.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSql As String = ""
        OnTranProjectType = False
        ' COUNT(*) counts rows while the next query returns distinct codes. OnTranAccount indexes
        ' vProj up to this count, so it relies on one enabled row per lbdm.
        sSql = "SELECT Count(*)"
        sSql = sSql & " FROM GL_Fzxlb"
        sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"
        sSql = sSql & " and SFQY =1"
        mFormInfo.MyP8Client.CommandText = sSql
        iMaxProjectCount = mFormInfo.MyP8Client.GetValue

        sSql = "SELECT distinct lbdm"
        sSql = sSql & " FROM GL_Fzxlb"
        sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"
        sSql = sSql & " and SFQY =1"
        mFormInfo.MyP8Client.CommandText = sSql
        vProj = mFormInfo.MyP8Client.GetValues

        ' MAX(lbmc) picks one name per code when the same lbdm appears in several rows.
        sSql = "SELECT lbdm"
        sSql = sSql & ",max(lbmc)"
        sSql = sSql & " FROM GL_Fzxlb"
        sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"
        sSql = sSql & " and SFQY =1"
        sSql = sSql & " group BY lbdm"
        sSql = sSql & " ORDER BY 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Exports auxiliary items with their hierarchy derived from code prefixes. For codes 01, 0102
    ''' and 010203, item 010203 gets parent 0102 (the greatest other code that is a prefix of it),
    ''' level 3 (three codes are its prefixes, itself included), and leaf flag 1 (no other code
    ''' starts with 010203).
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSql As String = ""
        OnTranProject = False

        sSql = "SELECT lbdm"
        sSql = sSql & ",fzdm"
        sSql = sSql & ",fzmc"
        ' Among prefixes of one code, a longer prefix compares greater, so MAX returns the closest
        ' ancestor. It returns NULL for a top-level code.
        sSql = sSql & ",(select max(fzdm) "
        sSql = sSql & " from GL_Fzxzl"
        sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"
        sSql = sSql & " and lbdm =o.lbdm"
        sSql = sSql & " and o.fzdm like fzdm+'%'"
        sSql = sSql & " and fzdm <>o.fzdm)"
        sSql = sSql & ",(select count(*) "
        sSql = sSql & " from GL_Fzxzl"
        sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"
        sSql = sSql & " and lbdm =o.lbdm"
        sSql = sSql & " and o.fzdm like fzdm+'%')"
        ' The leaf flag is 0 when any other code begins with this one, and 1 otherwise.
        sSql = sSql & ",(select case when count(*) >1 then 0 else 1 end "
        sSql = sSql & " from GL_Fzxzl"
        sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"
        sSql = sSql & " and lbdm =o.lbdm"
        sSql = sSql & " and fzdm like o.fzdm+'%')"
        sSql = sSql & " FROM GL_Fzxzl o"
        sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"
        ' Both optional tables are added only if a trial select on them succeeds. Their rows are
        ' flat leaves under the fixed category codes 1 and 2, with an empty parent.
        If CheckTableIsExist("GL_XMZL") = True Then
            ' UNION, unlike UNION ALL, drops rows that are identical in every column.
            sSql = sSql & " Union "
            sSql = sSql & " Select '1'"                         '类别代码
            sSql = sSql & ",xmdm"                               '辅助项代码
            sSql = sSql & ",XMMC"                               '辅助项名称
            sSql = sSql & ",''"                                 '上级辅助项目代码
            sSql = sSql & ",1"                                  '是否末级
            sSql = sSql & ",1"                                  '启用标志
            sSql = sSql & " FROM GL_XMZL  "
            sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
            sSql = sSql & " and kjnd ='" & CurYear & "'"
        End If
        If CheckTableIsExist("PUBZYXX") = True Then
            sSql = sSql & " Union "
            sSql = sSql & " Select '2'"                         '类别代码
            sSql = sSql & ",zydm"                               '辅助项代码
            sSql = sSql & ",zyxm"                               '辅助项名称
            sSql = sSql & ",''"                                 '上级辅助项目代码
            sSql = sSql & ",1"                                  '是否末级
            sSql = sSql & ",1"                                  '启用标志
            sSql = sSql & " FROM PUBZYXX  "
            sSql = sSql & " where gsdm ='" & m_PK_Corp & "'"
            sSql = sSql & " and kjnd ='" & CurYear & "'"
        End If
        ' Sorts by category, then item code, across all parts of the union.
        sSql = sSql & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Exports the subjects from GL_Kmxx. Each subject row has its name, type, a balance sign (1
    ''' when yefx is J, otherwise -1), the number of enabled categories attached to it, and one
    ''' column per category holding that code or NULL.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSql As String = ""

        OnTranAccount = False

        sSql = "SELECT kmdm"
        sSql = sSql & ",max(kmmc)"
        sSql = sSql & ",kmxz"
        sSql = sSql & ",case when yefx= 'J' then 1 else -1 end"
        sSql = sSql & ",0"
        ' These loops use iMaxProjectCount and vProj as OnTranProjectType last left them. If it
        ' has not run, the count is 0 and both loops add nothing.
        For x As Integer = 0 To iMaxProjectCount - 1
            ' fzhs is matched as a comma-wrapped list. With categories 01 and 02 and fzhs ,01,03,
            ' the sum is 1 and the columns below are 01 and NULL.
            sSql = sSql & " + case when fzhs like '%," & vProj(x).ToString.Trim & ",%' then 1 else 0 end "
        Next x
        For x As Integer = 0 To iMaxProjectCount - 1
            sSql = sSql & ",case when fzhs like '%," & vProj(x).ToString.Trim & ",%' then '" & vProj(x).ToString.Trim & "' else NULL end "
        Next x

        sSql = sSql & " FROM GL_Kmxx "

        sSql = sSql & " where zth ='" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
        sSql = sSql & " and gsdm ='" & Me.m_PK_Corp & "'"
        sSql = sSql & " and kjnd ='" & CurYear & "'"

        ' Grouping on fzhs as well keeps the category columns valid. MAX(kmmc) supplies the name
        ' for each group.
        sSql = sSql & " group by kmdm,kmxz,yefx,fzhs"
        sSql = sSql & " Order By 1"

        ' Passes the category count so the export knows how many category columns follow.
        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSql, TranPgr, , iMaxProjectCount) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True

    End Function
    ''' <summary>
    ''' Builds opening balances in one of two shapes, chosen by OnIsZZGLBal. The first gives one
    ''' file section per period, with opening amount, quantity and period activity. The second gives
    ''' opening balances at BegPeriod, broken down by up to 11 auxiliary codes.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSql As String = ""
        Dim x As Integer, y As Integer
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) = True Then
            ' For period y, the opening amount is ncj - ncd plus yj x - yd x for every earlier
            ' period x, multiplied by the balance sign. For y = 3 this is ncj - ncd + yj1 - yd1 +
            ' yj2 - yd2, and the period's debit and credit are yj3 and yd3. With ncj 100, ncd 30
            ' and yefx not J, the opening amount is -70.
            For y = BegPeriod To EndPeriod
                sSql = "select kmdm"
                sSql = sSql & "," & y
                sSql = sSql & ",sum(fAmt)"    '期初金额
                sSql = sSql & ",sum(fQty)"
                sSql = sSql & ",sum(jf)"
                sSql = sSql & ",sum(df)"
                sSql = sSql & ",sum(jfsl)"
                sSql = sSql & ",sum(dfsl)"
                sSql = sSql & " from ("
                sSql = sSql & vbCrLf
                sSql = sSql & " SELECT k.kmdm"
                sSql = sSql & ",sum(y.ncj - y.ncd "
                For x = 1 To y - 1
                    sSql = sSql & " + y.yj" & x & " - y.yd" & x
                Next
                sSql = sSql & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
                sSql = sSql & ",0 fQty"
                sSql = sSql & ",y.yj" & y & " as jf"
                sSql = sSql & ",y.yd" & y & " as df"
                sSql = sSql & ",0 as jfsl"
                sSql = sSql & ",0 as dfsl"
                ' The comma join with LIKE on the trimmed subject code rolls every lower-level
                ' balance row into each ancestor subject. Subject 1001, for example, also sums
                ' rows for 100101.
                sSql = sSql & " from GL_Yeb y "
                sSql = sSql & " , GL_Kmxx k "
                sSql = sSql & " where y.gsdm = '" & Me.m_PK_Corp & "'"
                sSql = sSql & " and y.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
                sSql = sSql & " and y.kjnd = '" & CurYear & "'"
                ' Amounts come from balance rows of type B and quantities from rows of type S. The
                ' UNION ALL keeps both, and the outer SUM merges them into one row per subject.
                sSql = sSql & " and y.yeblx = 'B'"
                sSql = sSql & " and k.gsdm = '" & Me.m_PK_Corp & "'"
                sSql = sSql & " and k.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
                sSql = sSql & " and k.kjnd = '" & CurYear & "'"
                sSql = sSql & " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSql = sSql & " group by k.kmdm,k.yefx"
                sSql = sSql & " , y.yj" & y
                sSql = sSql & " , y.yd" & y
                sSql = sSql & vbCrLf & " Union All" & vbCrLf
                sSql = sSql & " SELECT k.kmdm"
                sSql = sSql & ",0 fAmt"
                sSql = sSql & ",sum(y.ncj - y.ncd "
                For x = 1 To y - 1
                    sSql = sSql & " + y.yj" & x & " - y.yd" & x
                Next
                sSql = sSql & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
                sSql = sSql & ",0 as jf"
                sSql = sSql & ",0 as df"
                sSql = sSql & ",y.yj" & y & " as jfsl"
                sSql = sSql & ",y.yd" & y & " as dfsl"
                sSql = sSql & " from GL_Yeb y "
                sSql = sSql & " , GL_Kmxx k "
                sSql = sSql & " where y.gsdm = '" & Me.m_PK_Corp & "'"
                sSql = sSql & " and y.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
                sSql = sSql & " and y.kjnd = '" & CurYear & "'"
                sSql = sSql & " and y.yeblx = 'S'"
                sSql = sSql & " and k.gsdm = '" & Me.m_PK_Corp & "'"
                sSql = sSql & " and k.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
                sSql = sSql & " and k.kjnd = '" & CurYear & "'"
                sSql = sSql & " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSql = sSql & " group by k.kmdm,k.yefx"
                sSql = sSql & " , y.yj" & y
                sSql = sSql & " , y.yd" & y
                sSql = sSql & ") a"
                sSql = sSql & " group by kmdm "
                sSql = sSql & " order by 1,2"

                ' The first period's export call omits the extra True argument that the later
                ' periods pass, so it is handled differently from the rest.
                If y = BegPeriod Then
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr) = False Then
                        Exit Function
                    End If
                Else
                    If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, True) = False Then
                        Exit Function
                    End If
                End If

                If TranPgr.Stoped = True Then
                    Exit Function
                Else
                    TranPgr.AddStep()
                End If
            Next
        Else
            ' This branch reuses y as the index 0 to 10 of the eleven auxiliary code columns fzdm0
            ' to fzdm10.
            sSql = "select kmdm"
            For y = 0 To 10
                sSql = sSql & ",fzdm" & y
            Next
            sSql = sSql & ",sum(fAmt)"
            sSql = sSql & ",sum(fQty)"
            sSql = sSql & " from ("
            sSql = sSql & vbCrLf
            ' The first two parts give subject-level totals, rolled up by prefix, with empty
            ' auxiliary codes: amount from type B and quantity from type S.
            sSql = sSql & " SELECT k.kmdm"
            For y = 0 To 10
                sSql = sSql & ",''  fzdm" & y
            Next
            sSql = sSql & ",sum(y.ncj - y.ncd "
            ' The opening balance sums periods before BegPeriod only. With BegPeriod 1 the loop
            ' adds nothing and the balance is ncj - ncd.
            For x = 1 To BegPeriod - 1
                sSql = sSql & " + y.yj" & x & " - y.yd" & x
            Next
            sSql = sSql & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSql = sSql & ",0 fQty"
            sSql = sSql & " from GL_Yeb y "
            sSql = sSql & " , GL_Kmxx k "
            sSql = sSql & " where y.gsdm = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and y.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sSql = sSql & " and y.kjnd = '" & CurYear & "'"
            sSql = sSql & " and y.yeblx = 'B'"
            sSql = sSql & " and k.gsdm = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and k.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sSql = sSql & " and k.kjnd = '" & CurYear & "'"
            sSql = sSql & " and y.kmdm like rtrim(k.kmdm) + '%'"
            sSql = sSql & " group by k.kmdm,k.yefx"

            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT k.kmdm"
            For y = 0 To 10
                sSql = sSql & ",'' fzdm" & y
            Next
            sSql = sSql & ",0 fAmt"
            sSql = sSql & ",sum(y.ncj - y.ncd "
            For x = 1 To BegPeriod - 1
                sSql = sSql & " + y.yj" & x & " - y.yd" & x
            Next
            sSql = sSql & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSql = sSql & " from GL_Yeb y "
            sSql = sSql & " , GL_Kmxx k "
            sSql = sSql & " where y.gsdm = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and y.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sSql = sSql & " and y.kjnd = '" & CurYear & "'"
            sSql = sSql & " and y.yeblx = 'S'"
            sSql = sSql & " and k.gsdm = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and k.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sSql = sSql & " and k.kjnd = '" & CurYear & "'"
            sSql = sSql & " and y.kmdm like rtrim(k.kmdm) + '%'"
            sSql = sSql & " group by k.kmdm,k.yefx"
            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT k.kmdm"
            For y = 0 To 10
                sSql = sSql & ",fzdm" & y
            Next
            sSql = sSql & ",(y.ncj - y.ncd "
            For x = 1 To BegPeriod - 1
                sSql = sSql & " + y.yj" & x & " - y.yd" & x
            Next
            sSql = sSql & " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSql = sSql & ",0 fQty"
            sSql = sSql & " from GL_Yeb y "
            ' The auxiliary-level parts join on the exact subject code, so they are not rolled up
            ' to parents. They cover only rows where at least one auxiliary code is non-empty.
            sSql = sSql & " inner Join GL_Kmxx k On y.kmdm = k.kmdm and y.gsdm=k.gsdm and y.kjnd='" & CurYear & "' and y.zth=k.zth"
            sSql = sSql & " where y.gsdm = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and y.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sSql = sSql & " and y.kjnd = '" & CurYear & "'"
            sSql = sSql & " and y.yeblx = 'B'"
            sSql = sSql & " and ("
            For y = 0 To 10
                sSql = sSql & IIf(y = 0, " ", " or ")
                sSql = sSql & " y.fzdm" & y & " <> ''"
            Next
            sSql = sSql & " )"

            sSql = sSql & vbCrLf & " Union All" & vbCrLf
            sSql = sSql & " SELECT k.kmdm"
            For y = 0 To 10
                sSql = sSql & ",fzdm" & y
            Next
            sSql = sSql & ",0 fAmt"
            sSql = sSql & ",(y.ncj - y.ncd "
            For x = 1 To BegPeriod - 1
                sSql = sSql & " + y.yj" & x & " - y.yd" & x
            Next
            sSql = sSql & " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSql = sSql & " from GL_Yeb y "
            sSql = sSql & " inner Join GL_Kmxx k On y.kmdm = k.kmdm and y.gsdm=k.gsdm and y.kjnd='" & CurYear & "' and y.zth=k.zth"
            sSql = sSql & " where y.gsdm = '" & Me.m_PK_Corp & "'"
            sSql = sSql & " and y.zth = '" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sSql = sSql & " and y.kjnd = '" & CurYear & "'"
            sSql = sSql & " and y.yeblx = 'S'"
            sSql = sSql & " and ("
            For y = 0 To 10
                sSql = sSql & IIf(y = 0, " ", " or ")
                sSql = sSql & " y.fzdm" & y & " <> ''"
            Next
            sSql = sSql & " )"
            ' The outer query groups by the subject and all eleven codes, so the amount and
            ' quantity rows of the same combination merge into one line.
            sSql = sSql & vbCrLf & " ) a"
            sSql = sSql & " group by kmdm"
            For y = 0 To 10
                sSql = sSql & ",fzdm" & y
            Next
            sSql = sSql & " order by kmdm"
            For y = 0 To 10
                sSql = sSql & ",fzdm" & y
            Next

            ' The column count 11 tells the export how many auxiliary code columns each row
            ' carries.
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSql, TranPgr, , 11) = False Then
                Exit Function
            End If

            If TranPgr.Stoped = True Then
                Exit Function
            Else
                TranPgr.AddStep()
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Exports voucher lines: headers from GL_Pzml joined to details from GL_Pznr on company, set,
    ''' period, source and voucher number, for the selected period range.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSql As String = ""

        OnTranGLVoucher = False

        sSql = "SELECT NULL"
        ' pzrq is read as an eight-character string and rebuilt with dashes after characters 4 and
        ' 6; for example, 12345678 becomes 1234-56-78.
        sSql = sSql & ",left(m.pzrq,4) +'-' + substring(m.pzrq,5,2) + '-' + substring(m.pzrq,7,2)"
        sSql = sSql & ",right(m.kjqj,2)"
        sSql = sSql & ",rtrim(left(m.pzh,4))"   '凭证类别
        ' The first four characters of pzh, right-trimmed, are the voucher type, and the rest,
        ' left-trimmed, is the number. For example, AB  0012 gives AB and 0012.
        sSql = sSql & ",ltrim(right(m.pzh,Len(m.pzh)-4))"   '凭证号
        sSql = sSql & ",m.fjzs"
        sSql = sSql & ",b.kmdm"
        sSql = sSql & ",b.bmdm"
        sSql = sSql & ",b.xmdm"
        sSql = sSql & ",b.zydm"
        sSql = sSql & ",b.wldm"

        sSql = sSql & ",b.fzdm4"
        sSql = sSql & ",b.fzdm5"
        sSql = sSql & ",b.fzdm6"
        sSql = sSql & ",b.fzdm7"
        sSql = sSql & ",b.fzdm8"
        sSql = sSql & ",b.fzdm9"
        sSql = sSql & ",b.fzdm10"

        sSql = sSql & ",b.zy"

        ' jdbz decides the side: the first marker places je and sl in the first amount and
        ' quantity columns, the second marker in the others, and any other value gives 0 in both.
        sSql = sSql & ",case when b.jdbz='借' then b.je else 0 end"
        sSql = sSql & ",case when b.jdbz='贷' then b.je else 0 end"
        sSql = sSql & ",case when b.jdbz='借' then b.sl else 0 end"
        sSql = sSql & ",case when b.jdbz='贷' then b.sl else 0 end"
        sSql = sSql & ",m.sr"

        sSql = sSql & " From GL_Pzml m"
        sSql = sSql & " Inner join GL_Pznr b on m.gsdm=b.gsdm and m.zth=b.zth and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "

        sSql = sSql & " where m.zth ='" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
        sSql = sSql & " and m.gsdm ='" & Me.m_PK_Corp & "'"


        ' kjqj is compared as text against the year followed by a two-digit period. Fixed widths
        ' keep the string order numeric: periods 3 to 5 give bounds ending in 03 and 05.
        sSql = sSql & " and (m.kjqj between '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "' and '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "') "
        ' Only headers with a non-blank jzr are exported.
        sSql = sSql & " and rtrim(m.jzr)<>''"


        ' flh keeps the detail lines of each voucher in their stored order.
        sSql = sSql & " order by m.kjqj,m.pzh,b.flh"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSql, TranPgr, , 11) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True

    End Function

    '----------------------------------------
    '固定资产
    '1.固定资产类别表
    '2.固定资产卡片
    '3.固定资产折旧(提取)表
    '-----------------------------------------

    Private Function OnTranFA_Cate() As Boolean

        Dim sSql As String = ""
        OnTranFA_Cate = False

        sSql = "select lbdm"
        sSql = sSql & ",lbmc"
        sSql = sSql & ",(select max(lbdm) "
        sSql = sSql & " from FA_Gdlb"
        sSql = sSql & " where gsdm ='" & Me.m_PK_Corp & "'"
        sSql = sSql & " and o.lbdm like lbdm+'%'"
        sSql = sSql & " and lbdm <>o.lbdm)"
        sSql = sSql & ",(select count(*) "
        sSql = sSql & " from FA_Gdlb"
        sSql = sSql & " where gsdm ='" & Me.m_PK_Corp & "'"
        sSql = sSql & " and o.lbdm like lbdm+'%')"
        sSql = sSql & ",(select case when count(*) >1 then 0 else 1 end "
        sSql = sSql & " from FA_Gdlb"
        sSql = sSql & " where gsdm ='" & Me.m_PK_Corp & "'"
        sSql = sSql & " and lbdm like o.lbdm+'%')"
        sSql = sSql & " from FA_Gdlb o"
        sSql = sSql & " where gsdm ='" & Me.m_PK_Corp & "'"
        sSql = sSql & " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True

    End Function

    Private Function OnTranFA_Card() As Boolean
        Dim sSql As String = ""
        OnTranFA_Card = False

        ' Exports the asset cards of the company, ordered by category and card number.
        sSql = "select c.lbdm"
        sSql = sSql & ",c.kpbh"          '卡片编号
        sSql = sSql & ",c.gddm"          '固定资产编号
        sSql = sSql & ",c.gdmc"          '固定资产名称
        sSql = sSql & ",c.gdgg"          '规格型号
        sSql = sSql & ",''"      '计量单位
        sSql = sSql & ",c.gdsl"          '数量
        sSql = sSql & ",left(c.ksrq,4) +'-' + substring(c.ksrq,5,2) + '-' + substring(c.ksrq,7,2)"          '使用开始日期
        ' The depreciation method's name is looked up in FA_Zjff by code. It is NULL when no row
        ' matches.
        sSql = sSql & ",(select zjffmc from FA_Zjff where gsdm ='" & Me.m_PK_Corp & "' and zjffdm=c.zjff)"
        ' Converts years to months; for example, 5 becomes 60.
        sSql = sSql & ",c.yjnx*12"       '使用年限
        sSql = sSql & ",c.yz"            '残值
        sSql = sSql & ",c.ljzj"          '累计折旧（这应该不需要）
        sSql = sSql & ",c.jczl"      '基础折旧率
        sSql = sSql & " from FA_kp c"
        sSql = sSql & " where gsdm ='" & Me.m_PK_Corp & "'"
        sSql = sSql & " order by 1,2"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds one SELECT per period and joins them with UNION ALL. Each SELECT reads that period's
    ''' rate and amount columns and the period end date, and keeps only assets with a non-zero
    ''' amount.
    ''' </summary>
    Private Function OnTranFA_Depreciation() As Boolean
        Dim sSql As String = ""
        OnTranFA_Depreciation = False

        sSql = ""
        Dim vBegPeriod As Integer = BegPeriod, vEndPeriod As Integer = EndPeriod
        For x As Integer = vBegPeriod To vEndPeriod
            ' The separator goes before every SELECT except the first, so periods 3 and 4 produce
            ' exactly two SELECTs joined once.
            If sSql <> "" Then sSql = sSql & vbCrLf & " union all"
            sSql = sSql & " select " & x
            ' The period end date is taken from PubKjqj for the same set, company and year, and
            ' formatted with dashes.
            sSql = sSql & ",(select left(jsrq,4) +'-' + substring(jsrq,5,2) + '-' + right(jsrq,2) "
            sSql = sSql & " from PubKjqj"
            sSql = sSql & " where gsdm ='" & Me.m_PK_Corp & "'"
            sSql = sSql & " and zth ='" & clsComm.xFormat(vAcct(0), clsComm.iDataFormat.iString, Nothing, 0) & "'"
            sSql = sSql & " and kjnd ='" & CurYear & "'"
            sSql = sSql & " and kjqjxh =" & x
            sSql = sSql & ")"
            sSql = sSql & ",k.kpbh"          '卡片编号
            sSql = sSql & ",k.yz"            '残值
            ' The column names are built from the period number; for x = 3 they are ZJL03 and
            ' ZJ03.
            sSql = sSql & ",z.ZJL" & Format(x, "00")
            sSql = sSql & ",z.ZJ" & Format(x, "00")
            sSql = sSql & ",''"
            sSql = sSql & ",''"
            sSql = sSql & " from FA_Zjfp z"
            sSql = sSql & " inner join FA_kp k on z.gsdm=k.gsdm and z.gddm=k.gddm"
            sSql = sSql & " where z.gsdm ='" & Me.m_PK_Corp & "'"
            sSql = sSql & " and z.kjnd ='" & CurYear & "'"
            sSql = sSql & " and z.zj" & Format(x, "00") & " <> 0 "
        Next
        ' A single ORDER BY for the whole union: by period, then card number.
        sSql = sSql & vbCrLf & " order by 1,3"


        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sSql, TranPgr) = False Then
            Exit Function
        End If

        If TranPgr.Stoped = True Then
            Exit Function
        Else
            TranPgr.AddStep()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Runs one company's export. It reloads the year, period range and export path from the base
    ''' form, connects to the set's database, writes the definition file, then runs each selected
    ''' step. Steps run in order and stop at the first failure. OnExportOK is called only when every
    ''' selected step succeeds. TranPgr must already exist, as OnTranProc creates it.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo PROC_ERR
        OnMyTranProc = False

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        lPeriodCount = EndPeriod - BegPeriod + 1

        ' Chooses the same database column as iniTranPar, so the export reads the set that was
        ' checked in the tree.
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            m_Curdbname = vAcct(3).ToString.Trim
        Else
            m_Curdbname = vAcct(2)
        End If

        If bolConWithServer Then
            m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.cobServer.Text, "", "", Me.txtUID.Text, Me.txtPWD.Text)
        Else
            m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, Me.txtUID.Text, Me.txtPWD.Text)
        End If

        ' m_DataConn is kept separately so that CheckTableIsExist can restore this connection
        ' during the run.
        mFormInfo.MyP8Client.ConnectionString = m_DataConn

        TranPgr.SetTipText("正在创建主文件...")
        ' If the definition file cannot be written, no data step runs and the function returns
        ' False.
        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, m_DataBaseType, iExportInfo, lPeriodCount, CurYear, BegPeriod, EndPeriod) = False Then Exit Function
        TranPgr.AddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) = True Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                ' A step that fails or is cancelled returns False and jumps to EXPORT_OK. The
                ' remaining steps and OnExportOK are skipped, and the method returns False.
                If OnTranPeriod() = False Then GoTo EXPORT_OK
            End If
            ' OnTranProjectType runs before OnTranAccount, because OnTranAccount reads the
            ' category count and codes that it fills.
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If OnTranProjectType() = False Then GoTo EXPORT_OK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If OnTranProject() = False Then GoTo EXPORT_OK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If OnTranAccount() = False Then GoTo EXPORT_OK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If OnTranGLBal() = False Then GoTo EXPORT_OK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If OnTranGLVoucher() = False Then GoTo EXPORT_OK
            End If
        End If

        ' The fixed-asset steps run after the ledger steps and only if the FA group was selected.
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) = True Then

            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then
                If OnTranFA_Cate() = False Then GoTo EXPORT_OK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then
                If OnTranFA_Card() = False Then GoTo EXPORT_OK
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then
                If OnTranFA_Depreciation() = False Then GoTo EXPORT_OK
            End If

        End If
        ' Reached only when every selected step has returned True.
        mExportClass.OnExportOK()

        Return True
EXPORT_OK:
        Exit Function

' Any runtime error is written to the export log instead of being shown, and the function returns
' False.
PROC_ERR:
        Call clsFile.xWriteLogs(sExportPath, "导出数据失败:" & Err.Description, True)
        Exit Function
    End Function
    ''' <summary>
    ''' Returns True when a select on the named table runs without an error text, and False on an
    ''' error text or an exception.
    ''' </summary>
    Private Function CheckTableIsExist(ByVal sTableName As String) As Boolean
        Dim bolOK As Boolean = False
        Try
            Dim sSql As String
            sSql = "Select * from " & sTableName
            ' The queries that follow in the same run keep this connection, the exported set's.
            mFormInfo.MyP8Client.ConnectionString = m_DataConn
            mFormInfo.MyP8Client.CommandText = sSql
            ' Exec returns the error's text rather than raising it.
            If mFormInfo.MyP8Client.Exec() <> "" Then Return False
            bolOK = True
        Catch ex As Exception

        End Try
        Return bolOK
    End Function
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        CheckExportFile = False

        ' True when the selected file-type list contains Val(i); each export step in OnMyTranProc
        ' runs only in that case.
        If mclsExportFileType.mArrExportFileType.Contains(Val(i)) = True Then
            CheckExportFile = True
        End If

    End Function

End Class
