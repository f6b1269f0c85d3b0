' Lets the user pick an account set and unit from an external accounting application's database,
' then exports that unit's finance data through the shared export class. OnP8Search reads the
' application's registry entries to offer connection candidates. OnAutoSearch turns a chosen
' candidate into a database type and server text. OnLoadTree builds a two-level tree of account
' sets and units from OnLoadAcct, OnLoadAcctMore or OnLoadDataFile plus OnLoadUnit. Selecting a
' unit node, or exporting one through iniTranPar, stores its database, unit code and connection in
' fields, and OnMyTranProc then runs the selected exports in a fixed order from those fields.
Imports CommLib
Imports SysProg
Imports p8Form
Imports p8Form.clsForm
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports CommLib.clsForm
Imports CommLib.CtlExpand
Imports CommLib.clsReg
Imports CommLib.clsCWModPub
Imports CommLib.DBExpand
Imports System.Object

Public Class AccountSelectForm
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' mFormInfo holds the settings handed to the base in OnP8Start and carries the shared
    ''' MyP8Client, whose ConnectionString each loader and export step overwrites before use;
    ''' m_sFile keeps the last path passed to OnLoadTree.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm, m_sFile As String = ""
    ''' <summary>
    ''' Row of the selected or currently exported unit, shaped like OnLoadUnit's tables: column 0 is
    ''' the unit code and column 2 the database name.
    ''' </summary>
    Dim vAcct As System.Data.DataRow
    ''' <summary>
    ''' Progress object created per transfer in OnTranProc; every export step reads xStoped from it
    ''' and advances it with xAddStep, so it must exist before OnMyTranProc runs.
    ''' </summary>
    Dim pAvi As clsProgress
    ''' <summary>
    ''' These initializers copy the global year and period values once, at construction;
    ''' OnMyTranProc copies them again at the start of every export, and OnLoadPeriod overwrites the
    ''' period pair with 1 and 12.
    ''' </summary>
    Dim lPeriodCount As Integer,       lDays As Integer,            CurYear As Integer = iCurYear
    Dim BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Database type used to build every SQL fragment; it starts as SQL Server and OnLoadTree
    ''' replaces it with the type chosen on the form.
    ''' </summary>
    Dim m_DataBaseType As eDataBaseType
    Dim iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of project columns (K0 upward, CK characters) that the account, balance and voucher
    ''' queries emit; OnMyTranProc and OnTranProjectType both set it to 5.
    ''' </summary>
    Dim iMaxProjectCount As Integer
    Dim mDBName As String = ""
    ''' <summary>
    ''' Connection string to the selected unit's database, set on node selection and on each
    ''' exported node; OnGetOption reads the year through it.
    ''' </summary>
    Dim m_sConn As String
    ''' <summary>
    ''' mUnitNo is pasted inside quoted SQL literals as the HDO filter; an empty code, as produced
    ''' by OnLoadUnit's fallback, matches only rows whose HDO is empty.
    ''' </summary>
    Dim vUnit As Object, mUnitNo As String
    Dim mAcctPos As Long

    ''' <summary>
    ''' The base is called with Nothing first, then mFormInfo is set up for database collection of
    ''' finance data from Access or SQL Server with *.CWD data files and handed to the base again.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        With mFormInfo
            .eCollectType = clsComm.eCollectType.DataBase
            .IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
            .IntArrDataBaseType = New Integer() {CommLib.DBExpand.eDataBaseType.eDB_Access, CommLib.DBExpand.eDataBaseType.eDB_SQLServer}
            ' This is only a default; OnLoadTree copies the form's chosen type into m_DataBaseType
            ' before any query is built.
            m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        End With
        
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.CWD"
        mFormInfo.DataFileCaption = "保会通数据文件 (*.CWD)"

        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Builds one search entry per registry subkey whose name contains "6." (the Like pattern
    ''' "*6.*"), each a Hashtable with sName for display and sPara packed as "type|location". DBType
    ''' "1" means an ODBC DSN, so the location is that DSN's Server value, read first from the
    ''' current user's ODBC.INI and then from the machine-wide one; any other type stores the
    ''' DataDir value. Example: DBType "1" with DSN server "SRV" gives sPara "1|SRV". With no
    ''' subkeys the list comes back empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim hSearchList = New Hashtable
        Dim vSearchList = New ArrayList
        Dim sXTMC As String = "", sCompany As String = "", vCompany As String = "", sServerName As String = "", sDBName As String = ""

        ' The result's Length is checked, so a key with no subkeys skips the loop entirely.
        Dim subArrName = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw", "")
        If subArrName.Length > 0 Then
            For i As Long = 0 To subArrName.Length - 1
                If subArrName(i) Like "*6.*" Then
                    sCompany = "保会通财务软件 Ver" & subArrName(i)

                    sXTMC = OnlyText(RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" & subArrName(i), "DBType", ""))
                    If sXTMC = "1" Then
                        vCompany = OnlyText(RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" & subArrName(i), "DSN", ""))
                        sDBName = OnlyText(RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "SOFTWARE\ODBC\ODBC.INI\" & vCompany, "Server", ""))
                        ' A DSN defined only machine-wide has no Server value under the current
                        ' user, so HKEY_LOCAL_MACHINE is tried second.
                        If sDBName = "" Then sDBName = OnlyText(RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, "Software\ODBC\ODBC.INI\" & vCompany, "Server", ""))
                        sXTMC = sXTMC & "|" & sDBName
                    Else
                        sXTMC = sXTMC & "|" & OnlyText(RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\bhtsoft\Smcw\" & subArrName(i), "DataDir", ""))
                    End If

                    ' A fresh Hashtable per match is needed because vSearchList stores references;
                    ' refilling one object would make every entry show the last match.
                    hSearchList = New Hashtable
                    hSearchList.Add("sName", sCompany)
                    hSearchList.Add("sPara", sXTMC)

                    vSearchList.Add(hSearchList)
                End If
            Next
        End If

        Return vSearchList
    End Function

    ''' <summary>
    ''' Parses the sPara format built by OnP8Search: "1" selects SQL Server and anything else
    ''' Access, and the second part goes into cobServer either way. An empty StartPara returns
    ''' False. A value without "|" makes sPara(1) raise, which jumps to L0 and also returns False,
    ''' since the function value was never set.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0

        If StartPara <> "" Then
            Dim sPara = Split(StartPara, "|")
            If sPara(0) = "1" Then
                mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
                cobServer.Text = sPara(1)
            Else
                mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
                cobServer.Text = sPara(1)
            End If
            Return True
        End If

L0:
    End Function

    ''' <summary>
    ''' Lists account-set databases by reading sysdatabases through the master database, keeping
    ''' names made of cwd, four characters and four digits. substring(name,4,4) yields the set code,
    ''' so a database named cwdABCD1234 becomes ZtBh "ABCD", ZtName and Database both hold the full
    ''' name, and DispName is "ABCD|cwdABCD1234". On no rows or an error a message is shown, and the
    ''' caller gets the empty, column-less table assigned at the start, which OnLoadTree treats as
    ''' zero rows.
    ''' </summary>
    Public Function OnLoadAcct() As DataTable
        On Error GoTo L0

        Dim table As New DataTable
        Dim vTable As New DataTable
        Dim sConn, sSQL As String
        Dim rs, rsTable As DataTable
        Dim i As Integer
        Dim vRow As DataRow
        OnLoadAcct = vTable

        ' bolConWithServer chooses between the server name in cobServer and the separate IP,
        ' instance and port boxes; every connecting method repeats this same choice.
        If bolConWithServer Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "select substring(name,4,4) "
        sSQL &= ",name"
        sSQL &= ",name "
        sSQL &= " from sysdatabases "
        sSQL &= " where name like 'cwd____[0-9][0-9][0-9][0-9]' "
        sSQL &= " order by name "

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        rsTable = mFormInfo.MyP8Client.GetDataTable

        ' Column order matters: OnLoadTree reads index 5 for the node text, 0 for the tag and 2
        ' for the database, and the unit handlers read indexes 0 and 2 of unit rows built with the
        ' same layout.
        vTable = New DataTable
        vTable.TableName = "sAcctData"
        vTable.Columns.Add("ZtBh")
        vTable.Columns.Add("ZtName")
        vTable.Columns.Add("Database")
        vTable.Columns.Add("ServerName")
        vTable.Columns.Add("DBType")
        vTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vTable.Columns.Add("DispName")

        If IsNothing(rsTable) OrElse rsTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("保会通财务软件系统帐套信息丢失!", MsgBoxStyle.Information)
            Exit Function
        End If

        For i = 0 To rsTable.Rows.Count - 1
            ' Rows whose first column formats to empty text are skipped rather than added as blank
            ' nodes.
            If xFormat(rsTable.Rows(i)(0)) <> "" Then
                vRow = vTable.NewRow
                vRow.Item("ZtBh") = xFormat(rsTable.Rows(i)(0))
                vRow.Item("ZtName") = xFormat(rsTable.Rows(i)(1))
                vRow.Item("Database") = xFormat(rsTable.Rows(i)(2))
                vRow.Item("ServerName") = cobServer
                vRow.Item("DBType") = m_DataBaseType
                vRow.Item("DispName") = (xFormat(rsTable.Rows(i)(0)) & "|") & xFormat(rsTable.Rows(i)(1))
                vTable.Rows.Add(vRow)
            End If
        Next

        Return vTable
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Lists every database on the server except the system and sample ones in the NOT IN list,
    ''' comparing upper-cased names so case does not matter. Codes come from the row position, so
    ''' the first row gets "001" and the twelfth "012"; a skipped empty name leaves a gap in the
    ''' numbering. Empty and error handling match OnLoadAcct.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo L0

        Dim table As New DataTable
        Dim vTable As New DataTable
        Dim sConn, sSQL As String
        Dim rs, rsTable As DataTable
        Dim i As Integer
        Dim vRow As DataRow
        OnLoadAcctMore = vTable

        If bolConWithServer Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        mFormInfo.MyP8Client.ConnectionString = sConn

        sSQL = "select name"
        sSQL &= ",name"
        sSQL &= ",name "
        sSQL &= " from sysdatabases "
        sSQL &= " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB') "
        sSQL &= " order by name "

        vTable = New DataTable
        vTable.TableName = "sAcctData"
        vTable.Columns.Add("ZtBh")
        vTable.Columns.Add("ZtName")
        vTable.Columns.Add("Database")
        vTable.Columns.Add("ServerName")
        vTable.Columns.Add("DBType")
        vTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vTable.Columns.Add("DispName")

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        rsTable = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(rsTable) OrElse rsTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("无保会通财务软件帐套信息!", MsgBoxStyle.Information)
            Exit Function
        End If

        For i = 0 To rsTable.Rows.Count - 1
            If xFormat(rsTable.Rows(i)(0)) <> "" Then
                vRow = vTable.NewRow()
                vRow.Item("ZtBh") = Format(i + 1, "000")
                vRow.Item("ZtName") = xFormat(rsTable.Rows(i)(0))
                vRow.Item("Database") = xFormat(rsTable.Rows(i)(0))
                vRow.Item("ServerName") = cobServer
                vRow.Item("DBType") = m_DataBaseType
                vRow.Item("DispName") = Format(i + 1, "000") & "|" & xFormat(rsTable.Rows(i)(0))
                vTable.Rows.Add(vRow)
            End If
        Next

        Return vTable
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Access route: wraps one path into a one-row table with code "001", the name without
    ''' extension as ZtName, and the full path as Database. A row is added only when
    ''' IO.Directory.Exists finds a directory at that path, so an ordinary file path yields an empty
    ''' table that still has the standard columns.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim table As DataTable = Nothing, vTable As New DataTable, vRow As DataRow
        OnLoadDataFile = vTable

        vTable = New DataTable
        vTable.TableName = "sAcctData"
        vTable.Columns.Add("ZtBh")
        vTable.Columns.Add("ZtName")
        vTable.Columns.Add("Database")
        vTable.Columns.Add("ServerName")
        vTable.Columns.Add("DBType")
        vTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        vTable.Columns.Add("DispName")

        If IO.Directory.Exists(sFile) Then
            vRow = vTable.NewRow
            vRow.Item("ZtBh") = "001"
            vRow.Item("ZtName") = xGetFileNameWOExt(sFile)
            vRow.Item("Database") = sFile
            vRow.Item("ServerName") = cobServer.Text
            vRow.Item("DBType") = m_DataBaseType
            vRow.Item("DispName") = "001|" & xGetFileNameWOExt(sFile)
            vTable.Rows.Add(vRow)
        End If

        Return vTable
    End Function

    ''' <summary>
    ''' Lists the units inside one account-set database for the tree's second level. The main query
    ''' cross-joins SmDw with SYSTAB, pairing each unit with every SYSTAB row and naming it from
    ''' both, so t.NA "Head" and d.NA "Branch" give "Head(Branch)", with d.KNO as the unit code.
    ''' When that returns nothing, a fallback reads only SYSTAB names with an empty code and a
    ''' DispName without "|", which OnLoadTreeItem handles by taking the whole text as the company
    ''' name.
    ''' </summary>
    Public Function OnLoadUnit(ByVal sDBName As String) As DataTable
        On Error GoTo L0

        Dim table As New DataTable
        Dim sConn, sSQL As String
        Dim rs, rsTable As DataTable
        Dim i As Integer
        Dim vRow As DataRow
        OnLoadUnit = rs

        rsTable = New DataTable
        rs = New DataTable
        ' The result starts as Nothing and becomes this empty table here, so an error or early
        ' exit from this point on returns an empty table instead of Nothing.
        OnLoadUnit = rs

        If bolConWithServer Then
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, sDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        sSQL = "select d.KNO"
        sSQL &= ",rtrim(t.NA) +'(' + rtrim(d.NA) + ')'"
        sSQL &= " from SmDw d"
        sSQL &= ",SYSTAB t"
        sSQL &= " order by 1"

        mFormInfo.MyP8Client.ConnectionString = sConn
        mFormInfo.MyP8Client.CommandText = sSQL

        rsTable = mFormInfo.MyP8Client.GetDataTable

        rs = New DataTable
        rs.TableName = "AcctData"
        rs.Columns.Add("ZtBh")
        rs.Columns.Add("ZtName")
        rs.Columns.Add("Database")
        rs.Columns.Add("ServerName")
        rs.Columns.Add("DBType")
        rs.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        rs.Columns.Add("DispName")

        ' No unit rows means the database has no SmDw entries to pair, so SYSTAB alone supplies a
        ' single-level list.
        If IsNothing(rsTable) OrElse rsTable.Rows.Count = 0 Then
            sSQL = "select ''"
            sSQL &= ",rtrim(NA)"
            sSQL &= " from SYSTAB "

            mFormInfo.MyP8Client.ConnectionString = sConn
            mFormInfo.MyP8Client.CommandText = sSQL

            rsTable = mFormInfo.MyP8Client.GetDataTable

            If IsNothing(rsTable) OrElse rsTable.Rows.Count = 0 Then
                CommLib.ModPub.MsgBox("无保会通财务软件帐套信息!", MsgBoxStyle.Information)
                Exit Function
            End If

            For i = 0 To rsTable.Rows.Count - 1
                If xFormat(rsTable.Rows(i)(1)) <> "" Then
                    vRow = rs.NewRow
                    vRow.Item("ZtBh") = ""
                    vRow.Item("ZtName") = xFormat(rsTable.Rows(i)(1))
                    ' Database is always the sDBName passed in, so every child row points back to
                    ' its parent set's database.
                    vRow.Item("Database") = sDBName
                    vRow.Item("ServerName") = cobServer
                    vRow.Item("DBType") = m_DataBaseType
                    vRow.Item("DispName") = xFormat(rsTable.Rows(i)(1))
                    rs.Rows.Add(vRow)
                End If
            Next

            Return rs
        End If

        For i = 0 To rsTable.Rows.Count - 1
            If xFormat(rsTable.Rows(i)(0)) <> "" Then
                vRow = rs.NewRow
                vRow.Item("ZtBh") = xFormat(rsTable.Rows(i)(0))
                vRow.Item("ZtName") = xFormat(rsTable.Rows(i)(1))
                vRow.Item("Database") = sDBName
                vRow.Item("ServerName") = cobServer
                vRow.Item("DBType") = m_DataBaseType
                vRow.Item("DispName") = (xFormat(rsTable.Rows(i)(0)) & "|") & xFormat(rsTable.Rows(i)(1))
                rs.Rows.Add(vRow)
            End If
        Next

        Return rs
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Reads the year from SYSTAB column PY through m_sConn and passes it as both first and last
    ''' year, so exactly one year is offered. The base receives zeros before the lookup. A year of
    ''' zero or below shows the missing-year message and leaves the zero range in place; any
    ''' exception, including the conversion of an empty lookup string to Integer, lands in L0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)

        On Error GoTo L0

        Dim iBegYear As Integer = OnGetOption("PY")
        Dim iLastYear As Integer = OnGetOption("PY")

        If iBegYear <= 0 Then
            CommLib.ModPub.MsgBox("年度信息丢失!", MsgBoxStyle.Critical)
            Exit Function
        End If

        MyBase.OnLoadYear(iBegYear, iLastYear)

        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Always loads the twelve monthly periods 1 through 12 whatever arrPeriod holds, and as a side
    ''' effect resets the BegPeriod and EndPeriod fields to 1 and 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As System.Collections.ArrayList) As Boolean
        On Error GoTo L0

        MyBase.OnLoadPeriod(Nothing)

        Dim iBegYear, i As Integer, arrPeriod1 As New ArrayList
        iBegYear = mFormInfo.iBegYear
        BegPeriod = 1 : EndPeriod = 12
        For i = BegPeriod To EndPeriod
            arrPeriod1.Add(i)
        Next

        MyBase.OnLoadPeriod(arrPeriod1)

        Exit Function
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Rebuilds the tree: top nodes are account sets whose Tag is the set code string, and each
    ''' child is a unit whose Tag is its whole DataRow. Only unit nodes carry a DataRow, which is
    ''' how OnLoadTreeItem and GetNode tell units from sets. Units are loaded with one OnLoadUnit
    ''' query per set, using the set's Database column. A set without units stays a leaf with a
    ''' string Tag and is not expanded.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0

        m_DataBaseType = mFormInfo.eDataBaseType

        TVItems.Nodes.Clear()
        Dim vTable As DataTable = Nothing, iTable As DataTable
        Dim vNode, ivNode As Windows.Forms.TreeNode
        Dim i, j As Integer

        m_sFile = sFile

        ' Access takes the data-file route. Any other type lists databases according to the
        ' load mode, and a mode matching neither branch leaves vTable Nothing.
        If m_DataBaseType = CommLib.DBExpand.eDataBaseType.eDB_Access Then
            vTable = OnLoadDataFile(sFile)
        Else
            If m_eLoadType = frmP8Form.eLoadType.Acct Then
                vTable = OnLoadAcct()
            ElseIf m_eLoadType = frmP8Form.eLoadType.AcctMore Then
                vTable = OnLoadAcctMore()
            End If
        End If

        For i = 0 To vTable.Rows.Count - 1
            ' Index 5 is DispName, the "code|name" text that OnLoadTreeItem and iniTranPar later
            ' split.
            vNode = TVItems.Nodes.Add(vTable.Rows(i)(5))
            vNode.Tag = vTable.Rows(i)(0)
            iTable = OnLoadUnit(vTable.Rows(i)(2))
            If IsNothing(iTable) OrElse iTable.Rows.Count = 0 Then Continue For
            iTable.TableName = "AcctData"
            For j = 0 To iTable.Rows.Count - 1
                ivNode = vNode.Nodes.Add(iTable.Rows(j)(5))
                ivNode.Tag = iTable.Rows(j)
            Next
            vNode.Expand()
        Next

        iCompanyLevel = 1
        OnSelectFristAcct(TVItems)

        Exit Sub
L0:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical)
    End Sub

    ''' <summary>
    ''' Acts only on unit nodes, whose Tag is a DataRow; selecting an account-set node does nothing
    ''' here. It stores the unit's database and code, takes the company name from the text after "|"
    ''' (or the whole text), rebuilds m_sConn for that database and points the shared client at it.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType = GetType(System.Data.DataRow) Then
            vAcct = CType(e.Tag, System.Data.DataRow)
            mDBName = vAcct(2)
            mUnitNo = vAcct(0)

            If InStr(e.Text, "|") > 0 Then
                sCompanyName = Trim(Split(e.Text, "|")(1))
            Else
                sCompanyName = Trim(e.Text)
            End If

            ' Selecting a unit connects with the server and login typed in, as the export
            ' path in iniTranPar does.
            If bolConWithServer Then
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            Else
                m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
            End If
            ' OnLoadYear below reads PY through m_sConn, so the connection must be assigned before
            ' the year and period reload.
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            '帐套选择之后，年度、期间一定要初始化
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first. The parameter is untyped and late-bound, so the same call works
    ''' for the TreeView at the top and for each TreeNode below, since both expose Nodes. A checked
    ''' node with no children and a DataRow tag is exported through iniTranPar; every other node is
    ''' searched further. A checked account-set node is therefore never exported itself, only its
    ''' checked units, one at a time in tree order.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim iNode As Windows.Forms.TreeNode
        For Each iNode In e.Nodes
            If iNode.Checked AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.GetType = GetType(System.Data.DataRow) Then
                GetNode = True
                iniTranPar(iNode)
            Else : GetNode(iNode)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repeats OnLoadTreeItem's field setup for the node being exported, then runs the base batch
    ''' step; years and periods are not reloaded here. Single quotes in the unit code are doubled
    ''' because every export query pastes mUnitNo inside quoted SQL literals, so code O'K becomes
    ''' O''K.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = CType(e.Tag, System.Data.DataRow)
        mDBName = vAcct(2)
        mUnitNo = Replace(vAcct(0), "'", "''")

        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If

        If bolConWithServer Then
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops unless the base input checks pass. It creates a single-bar progress shared through
    ''' mFormInfo.TranPgr, sizes its steps from clsProStep, exports each checked unit through
    ''' GetNode, then calls the base completion.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not MyBase.OnCheckInput Then Exit Function


        pAvi = New clsProgress(CommLib.clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim pStep As New clsProStep(Me)
        pAvi.xSetProgressStep(pStep.OnGetSetp, 0)

        GetNode(TVItems)

        MyBase.OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Runs one export. It refreshes year, period range, export path and export list from the
    ''' globals, writes the define file with period count EndPeriod - BegPeriod + 1 (periods 3 to 5
    ''' give 3), then runs each finance export that CheckExportFile reports as selected. The order
    ''' is fixed: periods, project types, projects, accounts, balances, vouchers. AndAlso skips
    ''' unselected steps; a step returning False ends the run with False before OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False
        CurYear = iCurYear
        BegPeriod = iBegPeriod : EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        OnMyTranProc = False

        pAvi.xSetTipText("正在创建主文件...")
        ' Set before the define file and every later query, since the account, balance and voucher
        ' column counts depend on it.
        iMaxProjectCount = 5

        '导出定义文件
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then Exit Function

        pAvi.xAddStep()
        If iExportInfo.Contains(CommLib.clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) AndAlso Not OnTranPeriod() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) AndAlso Not OnTranProjectType() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) AndAlso Not OnTranProject() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) AndAlso Not OnTranAccount() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) AndAlso Not OnTranGLBal() Then Exit Function
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) AndAlso Not OnTranGLVoucher() Then Exit Function
        End If

        mExportClass.OnExportOK()

        OnMyTranProc = True
    End Function

    ''' <summary>
    ''' Passes twelve monthly periods of CurYear to the export class over the shared client; like
    ''' every step, it returns False on failure or cancel and advances the progress once on success.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = "", i As Integer
        OnTranPeriod = False

        sSQL = "select fPeriod"
        sSQL &= "," & fn_Date("fBeg")
        sSQL &= "," & fn_Date("fEnd")
        sSQL &= " from ("
        sSQL &= " select x.MM as fPeriod"
        sSQL &= "," & xSQL_IsNull(m_DataBaseType, "b.T0", "x.T0") & " as fBeg"
        sSQL &= "," & xSQL_IsNull(m_DataBaseType, "b.T1", "x.T1") & " as fEnd"
        sSQL &= " from ("
        For i = 1 To 12
            sSQL = sSQL & IIf(i = 1, "", vbCrLf & "  union all " & vbCrLf)
            sSQL = sSQL & " select '" & Format(i, "00") & "' as MM"
            sSQL = sSQL & " , 1 as nType"
            sSQL = sSQL & " , '" & CurYear & "' as YY"
            sSQL = sSQL & ",'" & Format(DateSerial(CurYear, i, 1), "YYYYMMDD") & "' as T0"
            ' The month's last day is one month after its first day minus one day, so month 2 runs
            ' from day 1 of month 2 to the day before month 3 starts.
            sSQL = sSQL & ",'" & Format(DateAdd("d", -1, DateAdd("m", 1, DateSerial(CurYear, i, 1))), "YYYYMMDD") & "' as T1"
            sSQL = sSQL & " from SYSTAB"
        Next
        sSQL &= " ) x"
        sSQL &= " left join BHTMONTH b on b.nType=x.nType And b.YY=x.YY and b.MM=x.MM "
        sSQL &= " ) x"
        sSQL &= " order by 1"


        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports top-level project classes: CWPRG11 rows with an empty FNO that belong to the current
    ''' unit or are shared (empty HDO). The second column is a conditional on NA being empty,
    ''' choosing between KNO and NA, so a class without a name still gets a label.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sSQL As String = ""
        OnTranProjectType = False

        iMaxProjectCount = 5

        sSQL = "SELECT KNO"
        sSQL &= "," & xSQL_Case(m_DataBaseType, "NA=''", "KNO", "NA")
        sSQL &= " FROM CWPRG11"
        sSQL &= " where (HDO='" & mUnitNo & "' or HDO='')"
        sSQL &= " and FNO=''"
        sSQL &= " Order By 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, pAvi, False, 1, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' Exports projects, the rows with a non-empty FNO, for the unit or shared. Columns are the
    ''' first FNO character as class, code, name, the parent code (blank when FNO trims to one
    ''' character, so its parent is the class), a level and a leaf flag. The level counts project
    ''' rows whose trimmed code prefixes v.KNO, itself included: codes 01, 0101 and 010101 give
    ''' 010101 level 3. The leaf flag is 1 when no longer code starts with v.KNO; that subquery has
    ''' no HDO filter.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sSQL As String = ""
        OnTranProject = False

        sSQL = "SELECT left(v.FNO,1)"
        sSQL &= ",v.KNO"
        sSQL &= ",v.NA"

        sSQL &= "," & xSQL_Case(m_DataBaseType, "len(rtrim(FNO))=1", "''", "FNO")
        sSQL &= ",(select count(*)"
        sSQL &= " from CWPRG11"
        sSQL &= " where (HDO='" & mUnitNo & "' or HDO='')"
        sSQL &= " and FNO<>''"
        sSQL &= " and v.KNO like rtrim(KNO)+'%')"

        ' Access SQL has no CASE expression, so iif is used there and CASE on SQL Server.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL &= " ,(SELECT iif(count(*)=0,1,0)"
        Else
            sSQL &= " ,(SELECT case when count(*)=0 then 1 else 0 end"
        End If
        sSQL &= " FROM CWPRG11"
        sSQL &= " WHERE KNO LIKE v.KNO + '%' and KNO > v.KNO)"

        sSQL &= " FROM CWPRG11 v"

        sSQL &= " where (v.HDO='" & mUnitNo & "' or v.HDO='')"
        sSQL &= " and v.FNO<>''"
        sSQL &= " Order By 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports the unit's and shared accounts. After code, name, first code character and F, one
    ''' column sums 1 for each non-empty character among the first iMaxProjectCount characters of
    ''' CK, followed by each character as its own column; CK "11" with 5 gives 1+1+0+0+0 = 2. The
    ''' level is 1 plus the other accounts of the same HDO whose trimmed code prefixes this one, so
    ''' 1001 and 100101 give 100101 level 2. The last column is 1 when no account of that HDO names
    ''' this one as FNO.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim sSQL As String = "", i As Integer
        OnTranAccount = False


        sSQL = "SELECT KNO"
        sSQL &= ",NA"
        sSQL &= "," & xSQL_SubString(m_DataBaseType, "KNO", 1, 1)
        sSQL &= ",F"
        For i = 1 To iMaxProjectCount
            ' The first term is preceded by a comma and the rest by "+", so the five conditionals
            ' form one summed column.
            sSQL &= IIf(i = 1, ",", "+")
            sSQL &= xSQL_Case(m_DataBaseType, ((xSQL_SubString(m_DataBaseType, "CK", i, 1) & "") & "=''"), 0, 1)
        Next
        For i = 1 To iMaxProjectCount
            sSQL &= "," & xSQL_SubString(m_DataBaseType, "CK", i, 1)
        Next
        sSQL &= " ,FNO"
        sSQL &= " ,(select count(1) from CWPRG10 where HDO=a.HDO and rtrim(a.KNO) like rtrim(KNO)+'%' and KNO <> a.KNO)+1"
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Access Then
            sSQL &= " ,(select iif(count(1)<>0,0,1) from CWPRG10 where HDO=a.HDO and a.KNO=FNO)"
        Else
            sSQL &= " ,(select case when count(1)<>0 then 0 else 1 end from CWPRG10 where HDO=a.HDO and a.KNO=FNO)"
        End If

        sSQL &= " FROM CWPRG10 a"

        sSQL &= " where (HDO='" & mUnitNo & "' or HDO='')"
        sSQL &= " Order By 1"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function
    ''' <summary>
    ''' Exports balances in one of two layouts chosen by clsFormExpand.OnIsZZGLBal. In both, a
    ''' ledger line b joins every account a whose trimmed code prefixes b.KNO, so a line on 100101
    ''' also adds to 1001, and amounts are multiplied by b.f and a.F. Period keys TT are the year
    ''' followed by a two-digit month, so period 3 of year Y is "Y03"; the fixed width lets string
    ''' &lt; and between order them by period.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sSQL As String = "", i As Integer
        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' First layout: one query per period from BegPeriod to EndPeriod, union-ing opening
            ' amount and quantity with debit and credit amount and quantity split on b.f=1, summed
            ' per account. The seventh export argument is False for the first period and True for
            ' each later one.
            For i = BegPeriod To EndPeriod
                sSQL = "select KNO,"
                sSQL = sSQL & i & ","
                sSQL &= "sum(qcje),sum(qcsl),sum(jffs),sum(dffs),sum(jfsl),sum(dfsl) from ("
                ' For period 1 the opening comes from the begin period's ye='0' lines; for later
                ' periods it is every line before that period.
                If i = 1 Then
                    sSQL &= "select a.KNO"
                    sSQL &= ",sum(b.MY * b.f * a.F) as qcje"
                    sSQL &= ",sum(b.NU * b.f * a.F) as qcsl"
                    sSQL &= ",0 as jffs"
                    sSQL &= ",0 as dffs"
                    sSQL &= ",0 as jfsl"
                    sSQL &= ",0 as dfsl"
                    sSQL &= " FROM CWPRG10 a"
                    sSQL &= ",CWBOOK1 b "
                    sSQL &= " where b.KNO LIKE rtrim(a.KNO) + '%' "
                    sSQL &= " and b.TT = '" & CurYear & Format(BegPeriod, "00") & "'"
                    sSQL &= " and b.HDO='" & mUnitNo & "'"
                    sSQL &= " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                    sSQL &= " and b.ye='0'"
                    sSQL &= " group by a.KNO"
                Else
                    sSQL &= " select a.KNO"
                    sSQL &= ",sum(b.MY * b.f * a.F) as qcje"
                    sSQL &= ",sum(b.NU * b.f * a.F) as qcsl"
                    sSQL &= ",0 as jffs"
                    sSQL &= ",0 as dffs"
                    sSQL &= ",0 as jfsl"
                    sSQL &= ",0 as dfsl"
                    sSQL &= " FROM CWPRG10 a"
                    sSQL &= ",CWBOOK1 b "
                    sSQL &= " where b.KNO LIKE rtrim(a.KNO) + '%' "
                    sSQL &= " and (b.TT < '" & CurYear & Format(i, "00") & "')"
                    sSQL &= " and b.HDO='" & mUnitNo & "'"
                    sSQL &= " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                    sSQL &= " group by a.KNO"
                End If

                sSQL &= " union all "

                sSQL = sSQL & "select a.KNO"
                sSQL &= ",0"
                sSQL &= ",0"
                sSQL &= ",sum(" & xSQL_Case(m_DataBaseType, "b.f=1", "b.MY", 0) & ")"
                sSQL &= ",sum(" & xSQL_Case(m_DataBaseType, "b.f=1", 0, "b.MY") & ")"
                sSQL &= ",sum(" & xSQL_Case(m_DataBaseType, "b.f=1", "b.NU", 0) & ")"
                sSQL &= ",sum(" & xSQL_Case(m_DataBaseType, "b.f=1", 0, "b.NU") & ")"
                sSQL &= " FROM ((CWDIR1 m"
                sSQL &= " INNER JOIN CWBOOK1 b on m.TT=b.TT and m.CER=b.CER"
                ' b.MY-b.MY is zero, so f is a zero-amount line with the same period, voucher,
                ' account and direction as b.
                sSQL &= " )LEFT JOIN CWBOOK1 f on b.TT=f.TT and b.CER=f.CER and b.KNO=f.KNO and b.F=f.F and f.MY=(b.MY-b.MY))"

                sSQL &= " inner join CWPRG10 a on b.KNO LIKE rtrim(a.KNO) + '%' "

                sSQL &= " where m.HDO='" & mUnitNo & "'"
                sSQL &= " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL &= " and m.TT between '" & CurYear & Format(i, "00") & "'"
                sSQL &= " and '" & CurYear & Format(i, "00") & "'"
                ' Zero-amount lines are left out of the movement totals.
                sSQL &= " and b.MY<>0 group by a.KNO) v"
                sSQL &= " group by KNO"
                sSQL &= " order by 1"

                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, i > BegPeriod, 1, "") Then Exit Function
                If pAvi.xStoped Then Exit Function
            Next
            pAvi.xAddStep()
        Else
            ' Second layout: a single query of opening values only, no movements. The first part
            ' totals per account with the project columns NULL; the second totals the same lines
            ' per account and project codes K0 upward, only for lines with at least one non-empty
            ' project code. With BegPeriod 1 the opening is the begin period's ye='0' lines,
            ' otherwise every line before BegPeriod.
            If BegPeriod = 1 Then
                '第一期
                sSQL = "select a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL &= ",NULL"
                Next
                sSQL &= ",sum(b.MY * b.f * a.F)"
                sSQL &= ",sum(b.NU * b.f * a.F)"
                sSQL &= " FROM CWPRG10 a"
                sSQL &= ",CWBOOK1 b "
                sSQL &= " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL &= " and b.TT = '" & CurYear & Format(BegPeriod, "00") & "'"
                sSQL &= " and b.HDO='" & mUnitNo & "'"
                sSQL &= " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL &= " and b.ye='0'"
                sSQL &= " group by a.KNO"

                sSQL &= vbCrLf & " union all" & vbCrLf
                '后面的
                sSQL &= " select a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",b.K" & i - 1
                Next

                sSQL &= ",sum(b.MY * b.f * a.F)"
                sSQL &= ",sum(b.NU * b.f * a.F)"
                sSQL &= " FROM CWPRG10 a"
                sSQL &= ",CWBOOK1 b "
                sSQL &= " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL &= " and b.TT = '" & CurYear & Format(BegPeriod, "00") & "'"
                sSQL &= " and b.HDO='" & mUnitNo & "'"
                sSQL &= " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL &= " and ("
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & IIf(i = 1, "", " or ") & "b.K" & i - 1 & "<>''"
                Next
                sSQL &= " )"
                sSQL &= " and b.ye='0'"
                sSQL &= " group by a.KNO"

                ' The project columns are added to GROUP BY so each project combination under an
                ' account gets its own total.
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",b.K" & i - 1
                Next

                ' With iMaxProjectCount 5 the loop below appends 2 through 6, giving ORDER BY
                ' 1,2,3,4,5,6: account first, then each project column.
                sSQL &= " ORDER BY 1"

                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & "," & i + 1
                Next
            Else
                '第一期
                sSQL = "select a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL &= ",NULL"
                Next
                sSQL &= ",sum(b.MY * b.f * a.F)"
                sSQL &= ",sum(b.NU * b.f * a.F)"
                sSQL &= " FROM CWPRG10 a"
                sSQL &= ",CWBOOK1 b "
                sSQL &= " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL &= " and (b.TT < '" & CurYear & Format(BegPeriod, "00") & "')"
                sSQL &= " and b.HDO='" & mUnitNo & "'"
                sSQL &= " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL &= " group by a.KNO"

                sSQL &= vbCrLf & " union all" & vbCrLf
                '后面的
                sSQL &= " select a.KNO"
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",b.K" & i - 1
                Next

                sSQL &= ",sum(b.MY * b.f * a.F)"
                sSQL &= ",sum(b.NU * b.f * a.F)"
                sSQL &= " FROM CWPRG10 a"
                sSQL &= ",CWBOOK1 b "
                sSQL &= " where b.KNO LIKE rtrim(a.KNO) + '%' "
                sSQL &= " and (b.TT < '" & CurYear & Format(BegPeriod, "00") & "')"
                sSQL &= " and b.HDO='" & mUnitNo & "'"
                sSQL &= " and (a.HDO='" & mUnitNo & "' or a.HDO='')"
                sSQL &= " and ("
                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & IIf(i = 1, "", " or ") & "b.K" & i - 1 & "<>''"
                Next
                sSQL &= " )"
                sSQL &= " group by a.KNO"

                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & ",b.K" & i - 1
                Next

                sSQL &= " ORDER BY 1"

                For i = 1 To iMaxProjectCount
                    sSQL = sSQL & "," & i + 1
                Next
            End If

            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
            If pAvi.xStoped Then Exit Function
            pAvi.xAddStep()
        End If

        Return True
    End Function
    ''' <summary>
    ''' Exports the unit's voucher lines from begin to end period, skipping zero amounts. Columns
    ''' are a NULL placeholder, the voucher date as yyyy-mm-dd via fn_Date, the month from TT
    ''' characters 5–6, and the voucher class name where CER starts with CNO. Then come CER, PN,
    ''' account, project codes and summary, followed by debit and credit amount, debit and credit
    ''' quantity split on b.f=1, and the operator name.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sSQL As String = "", i As Integer
        OnTranGLVoucher = False

        sSQL = "SELECT NULL"
        sSQL &= "," & fn_Date("m.T")
        sSQL &= "," & xSQL_SubString(m_DataBaseType, "m.TT", 5, 2)
        sSQL &= ",(select NA from CERCLS where m.CER like rtrim(CNO)+'%')"
        sSQL &= ",m.CER"
        sSQL &= ",m.PN"
        sSQL &= ",b.KNO"
        For i = 1 To iMaxProjectCount
            sSQL = sSQL & ",b.K" & i - 1
        Next
        ' f is the zero-amount line matching b's voucher, account and direction. Without f the
        ' summary is b.MRY; with both texts present it is f's text with b's in parentheses, so "A"
        ' and "B" give "A(B)"; otherwise it is f.MRY.
        sSQL &= "," & xSQL_Case(m_DataBaseType, "f.MRY is null", "b.MRY", xSQL_IsNull(m_DataBaseType, "b.MRY", "''") & "<>''", "rtrim(f.MRY) + '('+rtrim(b.MRY)+')'", "f.MRY")
        sSQL &= "," & xSQL_Case(m_DataBaseType, "b.f=1", "b.MY", 0)
        sSQL &= "," & xSQL_Case(m_DataBaseType, "b.f=1", 0, "b.MY")
        sSQL &= "," & xSQL_Case(m_DataBaseType, "b.f=1", "b.NU", 0)
        sSQL &= "," & xSQL_Case(m_DataBaseType, "b.f=1", 0, "b.NU")


        sSQL &= ",(select NA from OPR where OPNO = m.OPP)"
        sSQL &= " FROM (CWDIR1 m"
        sSQL &= "  INNER JOIN CWBOOK1 b on m.TT=b.TT and m.CER=b.CER"
        sSQL &= ") LEFT JOIN CWBOOK1 f on b.TT=f.TT and b.CER=f.CER and b.KNO=f.KNO and b.F=f.F and f.MY=(b.MY-b.MY)"

        sSQL &= " where m.HDO='" & mUnitNo & "'"
        sSQL &= " and m.TT between '" & CurYear & Format(BegPeriod, "00") & "' and '" & CurYear & Format(EndPeriod, "00") & "'"
        sSQL &= " and b.MY<>0"

        ' Lines sort by period and voucher, then by the matching zero-amount line's RN when one
        ' exists or their own RN, then by their own RN.
        sSQL &= " order by m.TT,m.CER," & xSQL_IsNull(m_DataBaseType, "f.RN", "b.RN") & ",b.RN"


        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, pAvi, False, iMaxProjectCount, "") Then Exit Function
        If pAvi.xStoped Then Exit Function
        pAvi.xAddStep()
        Return True
    End Function

    ''' <summary>
    ''' True when the given file type is in the selected list; the enum is passed through Val before
    ''' Contains.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Reads one SYSTAB column named by sKey through m_sConn; sKey goes into the SQL unquoted, so
    ''' it must be a column name. A failed lookup returns an empty string.
    ''' </summary>
    Private Function OnGetOption(ByVal sKey As String) As String
        Dim sSQL As String

        sSQL = "select " & sKey & " from SYSTAB"
        OnGetOption = GetSQLValues(m_sConn, sSQL)
    End Function

    ''' <summary>
    ''' Uses its own P8Client for m_DataBaseType, so the shared client's connection and command text
    ''' stay untouched. Any error, including ToString on a missing value from GetValue, jumps to L0
    ''' and returns an empty string, as does an empty result.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo L0

        Dim P8Client = New CommLib.P8Client(m_DataBaseType)
        GetSQLValues = ""

        P8Client.ConnectionString = sConn
        P8Client.CommandText = sSQL
        Dim sStr = xFormat(P8Client.GetValue.ToString)
        If sStr <> "" Then Return sStr Else Return GetSQLValues

L0:
        Return GetSQLValues
    End Function

    ''' <summary>
    ''' Turns a yyyymmdd text column into yyyy-mm-dd in SQL with three substrings joined by '-', so
    ''' "12345678" becomes "1234-56-78".
    ''' </summary>
    Private Function fn_Date(ByVal fDate As String) As String
        fn_Date = xSQL_SubString(m_DataBaseType, fDate, 1, 4) & "+'-'+" & xSQL_SubString(m_DataBaseType, fDate, 5, 2) & "+'-'+" & xSQL_SubString(m_DataBaseType, fDate, 7, 2)
    End Function
End Class
