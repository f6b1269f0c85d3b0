' Exports general-ledger and fixed-asset data from an account database on SQL Server or Oracle
' into files written through mExportClass, as a form built on the shared p8Form base. OnLoadTree
' lists the account sets, and OnLoadTreeItem builds a connection for the picked set before
' OnLoadYear and OnLoadPeriod offer the years and months found in voucher headers. OnTranProc
' starts a background worker whose WorkProc walks the checked nodes and calls the base OnTranBatch
' for each. OnMyTranProc exports the set held in vAcct: it checks for a GL_Yeb table to choose the
' 95 or 97 query family and runs the chosen steps in a fixed order. Steps share state through
' fields: m_Curdbname feeds fn_TbName, and m_PK_Corp, vProj and iMaxProjectCount are set by
' earlier 97 steps and read by later ones.
Imports System.ComponentModel
Imports CommLib.clsComm
Imports CommLib
Imports SysProg
Imports p8Form.clsActivate
''' <summary>
''' The base form calls the Overrides members below as its hooks for start-up, search, tree loading
''' and export; the private On* functions are the individual export steps.
''' </summary>
Public Class frm2kSQL
    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Holds the settings handed to the base form and the shared MyP8Client. Most queries here set
    ''' CommandText and ConnectionString on that one client, so a query that sets only CommandText
    ''' runs on whatever connection the previous query left.
    ''' </summary>
    Dim mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' Tree row of the account set being loaded or exported. Column 2 is the name used outside
    ''' account mode and column 3 the database name in account mode; WorkProc and OnLoadTreeItem set
    ''' it, OnMyTranProc reads it.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Progress and stop control for one export run, created in OnTranProc; each export step reads
    ''' its Stoped flag and calls AddStep after a successful file.
    ''' </summary>
    Private TranPgr As AsyncHelper
    ''' <summary>
    ''' Number of periods in the run, EndPeriod - BegPeriod + 1, passed to the define-file call.
    ''' </summary>
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Year and period bounds start from the shared values when the form is built; OnMyTranProc
    ''' reloads them before each run, and the depreciation steps may lower EndPeriod to 12 during a
    ''' run.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    Private m_DataBaseType As CommLib.DBExpand.eDataBaseType
    ''' <summary>
    ''' Selected data groups; OnTranProc_R95 and OnTranProc_R97 run a group's steps only when its
    ''' value is in this list.
    ''' </summary>
    Private iExportInfo As ArrayList = mArrExportInfo
    ''' <summary>
    ''' Number of auxiliary-code columns in the account, balance and voucher files. OnTranProc_R95
    ''' and OnTranProjectType95 set it to 4; OnTranProjectType97 sets it to the number of type codes
    ''' it finds, and OnTranAccount97 loops over that many entries of vProj.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Connection used while browsing the tree, years and periods, and by WorkProc for its
    ''' company-name lookup.
    ''' </summary>
    Private m_sConn As String
    ''' <summary>
    ''' Connection to the chosen account database, built in OnMyTranProc; fn_Check and the version
    ''' lookup use it, so they give meaningful results only after OnMyTranProc has set it.
    ''' </summary>
    Private m_DataConn As String
    Private BegDate As String
    Private EndDate As String
    ''' <summary>
    ''' Database name of the current account set. On Oracle fn_TbName prefixes every table with it
    ''' as the owner, so it has to be set before any query string is built.
    ''' </summary>
    Private m_Curdbname As String
    ''' <summary>
    ''' Company code read from GL_Kmxx by OnTranProc_R97 with single quotes doubled, since the 97
    ''' queries embed it inside string literals; empty until that read runs.
    ''' </summary>
    Private m_PK_Corp As String = ""
    ''' <summary>
    ''' Type codes returned by the first query in OnTranProjectType97, indexed from 0 to
    ''' iMaxProjectCount - 1 by OnTranAccount97.
    ''' </summary>
    Private vProj As Object
    ''' <summary>
    ''' The first base call with Nothing runs before mFormInfo is filled; the second passes the
    ''' configured object: database collection, SQL Server or Oracle allowed, ledger and fixed-asset
    ''' groups offered, SQL Server as the default type.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)

        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Oracle}
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin, clsComm.eExportInfo.iExportInfo_FA}
        mFormInfo.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer
        MyBase.OnP8Start(mFormInfo)
    End Sub

    ''' <summary>
    ''' Offers at most one source. When the current user's registry holds a server name under the
    ''' product key, one Hashtable is returned with a fixed display name in sName and the server
    ''' name in sPara; otherwise the list is empty.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim _Result As New Collections.Hashtable()
        Dim _Items As New ArrayList()
        Dim _Name As String = ""
        Dim servername As String

        servername = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
        If servername <> "" Then
            sName = "安易2000ERP"
            _Result.Add("sName", sName)
            _Result.Add("sPara", servername)
            _Items.Add(_Result)
        End If
        Return _Items
    End Function
    ''' <summary>
    ''' Returns True whenever StartPara is not empty and False otherwise. A registry server name
    ''' takes precedence over StartPara and also fills AcctServer and AcctUid; StartPara becomes the
    ''' server only when the registry value is empty. An error jumps to EndLine and the function
    ''' returns its default, False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo EndLine

        Dim _Result As Boolean = False
        Dim servername As String

        If StartPara <> "" Then
            servername = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
            If servername <> "" Then
                mFormInfo.AcctServer = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "ServerName", "")
                mFormInfo.AcctUid = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Anyi2000 for SQLServer", "UserName", "")
            Else
                servername = StartPara
            End If

            cobServer.Text = servername
            Return True
        End If

        Return _Result

EndLine:

    End Function

    ''' <summary>
    ''' Ignores the database list it is given and hands the base a one-item list holding m_sFile.
    ''' </summary>
    Public Overrides Sub OnTranTableProc(ByVal dbname As ArrayList, ByVal v As Object)
        Dim s As New ArrayList
        s.Add(m_sFile)
        MyBase.OnTranTableProc(s, v)
    End Sub

    ''' <summary>
    ''' Returns a two-item list: the count of periods from TmpBegPeriod to TmpEndPeriod inclusive,
    ''' then that span divided by three and rounded up. Both locals start at zero, so TmpEndPeriod
    ''' becomes 12 and the loop runs 13 times, giving 13 and Ceiling(12 / 3) = 4.
    ''' </summary>
    Private Function OnGetPeriodCount(ByVal TmpYear As Integer) As ArrayList
        Dim TmpBegPeriod As Integer
        Dim TmpEndPeriod As Integer
        Dim _Result1 As New ArrayList()
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim m_iYear As Integer

        m_iYear = mFormInfo.iBegYear

        If TmpEndPeriod <= 0 Then
            TmpEndPeriod = 12

        End If

        For j = 0 To TmpEndPeriod - TmpBegPeriod
            i = i + 1
        Next

        j = Math.Ceiling((TmpEndPeriod - TmpBegPeriod) / 3)

        _Result1.Add(i)
        _Result1.Add(j)

        Return _Result1
    End Function

    ''' <summary>
    ''' Starts the export on a worker and returns False at once; the outcome is reported later
    ''' through CompleteProc. Input is checked and the controls disabled before the worker starts,
    ''' and mFormInfo.TranPgr is set so the base sees the same progress object the steps use.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If Not OnCheckInput() Then Return False
        EnableTranStatus(False)
        TranPgr = New AsyncHelper(Me, SysProg.SysProgress.FormStyle.iLeft_Right Or SysProg.SysProgress.FormStyle.iShowTime Or SysProg.SysProgress.FormStyle.iShowProg Or SysProg.SysProgress.FormStyle.iShowStop Or SysProg.SysProgress.FormStyle.iShowStep, SysProg.SysProgress.AviType.iCopy)
        AddHandler TranPgr.DoWork, AddressOf WorkProc
        AddHandler TranPgr.RunWorkerCompleted, AddressOf CompleteProc
        ' Sets the total step count for the progress display from the form's step manager,
        ' starting at 0.
        TranPgr.SetProgressStep(p8Form.ProgStepManage.GetStep(Me), 0)
        mFormInfo.TranPgr = TranPgr
        TranPgr.RunWorkerAsync()

        Return False
    End Function

    ''' <summary>
    ''' Runs on the worker. For each checked node it sets vAcct, picks the database name by collect
    ''' style, builds a connection, reads the company name and calls OnTranBatch; unchecked nodes
    ''' jump to the nextdbname label. An exception stops the loop and its message goes into e.Result
    ''' for CompleteProc; the progress window is disposed whether or not an error occurred.
    ''' </summary>
    Private Sub WorkProc(ByVal o As Object, ByVal e As DoWorkEventArgs)
        Dim strsql As String
        Dim i As Integer
        Try
            For i = 0 To TVItems.Nodes.Count - 1
                If Not TVItems.Nodes(i).Checked Then GoTo nextdbname
                ' vAcct comes from the node's Tag, which OnLoadTree set to the node's DataRow.
                vAcct = IIf(IsNothing(TVItems.Nodes(i).Tag), "", TVItems.Nodes(i).Tag)
                sCompanyName = TVItems.Nodes(i).Tag.item(2).ToString.Trim
                ' The first account-set name other than the one excluded by the WHERE clause
                ' becomes the company name; when nothing comes back, the database name is used
                ' instead.
                strsql = "select ZTMC from " & fn_TbName("GL_ZTCS") & " where rtrim(ztmc)<>'系统账套'"
                If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
                    '如果账套类型是帐套,取数据库名
                    m_Curdbname = vAcct(3).ToString.Trim
                Else
                    m_Curdbname = vAcct(2).ToString.Trim
                End If
                ' bolConWithServer picks between a server name from the combo box and separate IP,
                ' instance and port fields; the same choice is made wherever a connection string
                ' is built in this form.
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.CommandText = strsql
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                If Not IsNothing(mFormInfo.MyP8Client.GetValue) Then
                    sCompanyName = mFormInfo.MyP8Client.GetValue.ToString.Trim
                End If
                If sCompanyName = "" Then
                    sCompanyName = m_Curdbname.Trim
                End If

                ' Base-class step for the current node; vAcct, m_Curdbname and sCompanyName have
                ' just been set for it.
                OnTranBatch()
nextdbname:

            Next
        Catch ex As Exception
            e.Result = ex.Message
        Finally
            TranPgr.DisposeProgress()
        End Try
    End Sub
    ''' <summary>
    ''' Controls are re-enabled first. A non-empty e.Result means WorkProc caught an exception, so
    ''' its message is shown and OnTranBatchOK is skipped.
    ''' </summary>
    Private Sub CompleteProc(ByVal o As Object, ByVal e As RunWorkerCompletedEventArgs)
        EnableTranStatus(True)
        If e.Error Is Nothing AndAlso Not IsNothing(e.Result) Then
            ModPub.MsgBox(CStr(e.Result), MsgBoxStyle.Critical, "")
            Exit Sub
        End If
        OnTranBatchOK()
    End Sub

    ''' <summary>
    ''' Fills TVItems with one root node per account set and selects the first. In account mode the
    ''' list is read through OnLoadAcct; if that yields nothing, the connection is rebuilt for
    ''' master and xSQL_FindDB looks for databases holding GL_ZTCS. Any error is shown in a message
    ''' box and the tree keeps whatever nodes were added before it.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal vData As Object)
        On Error GoTo ErrLine
        MyBase.OnLoadTree(Nothing)

        Dim _d As DataTable
        Dim _Tmp As String = ""

        ' Copies the chosen database type, which fn_TbName and every SQL builder test; this has to
        ' happen before any query string is built.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        If bolConWithServer Then
            ' The account-set list query runs against the database named anyisys.
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "anyisys", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "anyisys", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            _d = OnLoadAcct()
            If IsNothing(_d) OrElse _d.Rows.Count = 0 Then
                If bolConWithServer Then
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
                Else
                    m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, m_DataBaseType, "master", txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
                End If
                mFormInfo.MyP8Client.ConnectionString = m_sConn
                _d = CType(DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "GL_ZTCS", 1)(0), DataTable)
                ' Its rows name the database in column 2 only; column 3, which the account mode reads, is
                ' the same name.
                _d.Columns.Add("dbname", GetType(String), "DataBase")
            End If
        Else
            ' Outside account mode rows come from xSQL_FindDB with mode 0; column 2 of each row is
            ' the name that WorkProc and OnLoadTreeItem read in this mode.
            _d = CType(DBExpand.xSQL_FindDB(m_DataBaseType, mFormInfo.MyP8Client, "GL_ZTCS", 0)(0), DataTable)
        End If
        _d.TableName = "AcctData"
        Dim i As Integer
        Dim _Root As TreeNode

        For i = 0 To _d.Rows.Count - 1
            ' Node text is column 1; for the OnLoadAcct list that is code and name joined by '|',
            ' so code 001 with name X shows as 001|X. The whole row goes into Tag for later reads.
            _Root = TVItems.Nodes.Add(_d.Rows(i)(1))
            _Root.Tag = _d.Rows(i)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)

        Exit Sub

ErrLine:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Reads account sets on the current m_sConn: column 0 code, 1 code and name joined by '|', 2
    ''' name, 3 database name, sorted by code. Returns Nothing for no rows and, after showing the
    ''' message, for an error; either sends OnLoadTree to its master fallback.
    ''' </summary>
    Private Function OnLoadAcct() As DataTable
        On Error GoTo ErrLine

        Dim sSql As String
        Dim _Data As DataTable = Nothing

        sSql = "SELECT zth"
        sSql &= ",rtrim(zth+'|'+ztmc)"
        sSql &= ",rtrim(ztmc) "
        sSql &= ",rtrim(dbname)"
        sSql &= " FROM  " & fn_TbName("AnyiGL")
        sSql &= " ORDER BY 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        _Data = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(_Data) OrElse _Data.Rows.Count = 0 Then
            Return Nothing
        End If
        Return _Data

ErrLine:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Runs when a node is picked: sets vAcct, the company name, m_Curdbname and m_sConn, then
    ''' loads years and periods. The order matters: OnLoadYear puts m_sConn on the client and
    ''' OnLoadPeriod reuses that connection without setting it, and both build table names through
    ''' fn_TbName, which needs m_Curdbname.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        On Error GoTo ErrLine
        MyBase.OnLoadTreeItem(Nothing)

        vAcct = IIf(IsNothing(e.Tag), "", e.Tag)
        e.Nodes.Clear()

        ' Column 2 formatted as a string is a first company name; OnLoadYear replaces it with a
        ' name read from the database.
        sCompanyName = xFormat(vAcct.Item(2).ToString.Trim, clsComm.iDataFormat.iString, Nothing, 0)
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            '如果账套类型是帐套,取数据库名
            m_Curdbname = vAcct(3).ToString.Trim
        Else
            m_Curdbname = vAcct(2).ToString.Trim
        End If
        If bolConWithServer Then
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        '载入年份
        OnLoadYear(0, 0)

        '载入月份
        OnLoadPeriod(Nothing)

        MyBase.OnLoadTreeItem(Nothing)

        Exit Sub

ErrLine:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Ignores its arguments and passes the base the smallest and largest year found in voucher
    ''' headers whose zt is not 0. The year is the first four characters of kjqj, and codes of four
    ''' characters or fewer are left out. When no year is found the user is warned and 0, 0 go to
    ''' the base.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        On Error GoTo ErrLine
        MyBase.OnLoadYear(0, 0)

        Dim sSQL As String, sKmdm As String
        Dim TmpEndyear As Integer
        Dim TmpBegYear As Integer
        Dim _d As DataTable
        Dim sCompanyCode As String = ""

        ' Same company-name rule as in WorkProc: first name outside the excluded one, else the
        ' database name.
        sSQL = "select distinct ZTMC from " & fn_TbName("GL_ZTCS") & " where rtrim(ztmc)<>'系统账套'"
        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        If Not IsNothing(mFormInfo.MyP8Client.GetValue) Then
            sCompanyCode = mFormInfo.MyP8Client.GetValue.ToString.Trim
        End If
        If sCompanyCode = "" Then
            sCompanyCode = m_Curdbname.Trim
        End If
        MyBase.sCompanyName = sCompanyCode

        sSQL = "select distinct gsdm from " & fn_TbName("GL_Kmxx")
        mFormInfo.MyP8Client.CommandText = sSQL
        ' xSQL_GetValue returns a single value, so only one gsdm is used; quotes are doubled
        ' because it is pasted into the SQL literal below. When it is not empty, headers for that
        ' code are accepted besides '' and '_'.
        sKmdm = Replace(DBExpand.xSQL_GetValue(mFormInfo.MyP8Client, ""), "'", "''")

        ' SQL Server uses Left and len, Oracle substr and length; both read the first four
        ' characters of kjqj as the year.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = "select distinct min(Left(kjqj,4)),max(Left(kjqj,4)) "
            sSQL &= " from " & fn_TbName("GL_Pzml")
            sSQL &= " where zt <> 0 and len(kjqj) > 4"
            If sKmdm <> "" Then
                sSQL &= " and (gsdm='' or gsdm='_' or gsdm='" & sKmdm & "')"
            End If
            sSQL &= " order by 1"

        Else
            sSQL = "select distinct min(substr(kjqj,1,4)),max(substr(kjqj,1,4)) "
            sSQL &= " from " & fn_TbName("GL_Pzml")
            sSQL &= " where zt <> 0 and length(kjqj) > 4"
            If sKmdm <> "" Then
                sSQL &= " and (gsdm='' or gsdm='_' or gsdm='" & sKmdm & "')"
            End If
            sSQL &= " order by 1"
        End If

        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        _d = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(_d) OrElse _d.Rows.Count = 0 Then
            ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        Else
            ' min and max collapse the result into one row, so row 0 holds both years.
            TmpBegYear = xFormat(_d.Rows(0).Item(0), clsComm.iDataFormat.iInteger, Nothing, 0)
            TmpEndyear = xFormat(_d.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0)
        End If

        If TmpBegYear <= 0 Then
            ModPub.MsgBox("该帐套无年度信息!", MsgBoxStyle.Critical, "")
        End If

        MyBase.OnLoadYear(TmpBegYear, TmpEndyear)

        Exit Function

ErrLine:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Passes the base the distinct two-character period codes used in voucher headers of
    ''' mFormInfo.iBegYear, sorted as text; kjqj codes ending 01, 02 and 12 give '01', '02', '12'.
    ''' It sets no connection string, relying on the one left by OnLoadYear. No rows shows a warning
    ''' and passes an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrLine
        MyBase.OnLoadPeriod(Nothing)
        Dim sSQL As String, sKmdm As String
        Dim _d
        Dim TmpBegYear As Integer
        Dim ArrData As New ArrayList

        TmpBegYear = mFormInfo.iBegYear

        sSQL = "select distinct gsdm from " & fn_TbName("GL_Kmxx")
        mFormInfo.MyP8Client.CommandText = sSQL
        sKmdm = Replace(DBExpand.xSQL_GetValue(mFormInfo.MyP8Client, ""), "'", "''")

        If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sSQL = "select distinct right(kjqj,2) "
            sSQL &= " from " & fn_TbName("GL_Pzml")
            sSQL &= " where zt <> 0"
            If sKmdm <> "" Then
                sSQL &= " and (gsdm='' or gsdm='_' or gsdm='" & sKmdm & "')"
            End If
            ' The year is compared as text against the first four characters of kjqj.
            sSQL &= " and left(kjqj,4)='" & TmpBegYear & "'"
            sSQL &= " order by 1"
        Else

            sSQL = "select distinct substr(kjqj,5,2) "
            sSQL &= " from " & fn_TbName("GL_Pzml")
            sSQL &= " where zt <> 0"
            If sKmdm <> "" Then
                sSQL &= " and (gsdm='' or gsdm='_' or gsdm='" & sKmdm & "')"
            End If
            sSQL &= " and substr(kjqj,1,4)='" & TmpBegYear & "'"
            sSQL &= " order by 1"
        End If
        mFormInfo.MyP8Client.CommandText = sSQL
        _d = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(_d) OrElse _d.Rows.Count = 0 Then
            ModPub.MsgBox("该年度期间信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            Dim i As Integer
            For i = 0 To _d.Rows.Count - 1
                ArrData.Add(_d.Rows(i).Item(0))
            Next
        End If

        MyBase.OnLoadPeriod(ArrData)

        Exit Function

ErrLine:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function
    ''' <summary>
    ''' Writes the period file through xExportPeriod: monthly periods, twelve of them, for CurYear
    ''' on the shared client. Both the 95 and 97 paths call it.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sSQL As String = ""
        OnTranPeriod = False
        If Not mExportClass.xExportPeriod(sExportPath, ePeriodType.iPeriodMonth, 12, 0, CurYear, TranPgr, mFormInfo.MyP8Client) Then
            Exit Function
        End If
        ' Every export step follows the same pattern. It returns False on a failed export or when
        ' the user stops, and advances the progress only on success. The callers stop at a
        ' failed step.
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If
        OnTranPeriod = True
ErrLine:
    End Function
    ''' <summary>
    ''' Writes the auxiliary-type list for the 95 layout. Each branch is DISTINCT over a constant,
    ''' so a table adds one row, code '0' to '3' with its name, when it has any row for company ''
    ''' or '_', and no row otherwise. These digits are what OnTranAccount95 looks for in fzhs.
    ''' </summary>
    Private Function OnTranProjectType95() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType95 = False

        iMaxProjectCount = 4

        sSQL = "SELECT distinct " & "'0'"
        sSQL &= ",'部门核算'"
        sSQL &= " FROM " & fn_TbName("PubBmxx")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'1'"
        sSQL &= ",'项目核算'"
        sSQL &= " FROM " & fn_TbName("gl_xmzl")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'2'"
        sSQL &= ",'个人核算'"
        sSQL &= " FROM " & fn_TbName("PubZYXX")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'3'"
        sSQL &= ",'往来单位'"
        sSQL &= " FROM " & fn_TbName("PubKszl")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If
        OnTranProjectType95 = True
ErrLine:

    End Function
    ''' <summary>
    ''' Writes every auxiliary item of the four built-in kinds: the kind code matching
    ''' OnTranProjectType95, item code and name, an empty column and two constant 1 columns, sorted
    ''' by kind and then item code.
    ''' </summary>
    Private Function OnTranProject95() As Boolean
        Dim sSQL As String = ""

        OnTranProject95 = False

        sSQL = ""
        sSQL &= " SELECT '0'"
        sSQL &= ",BMDM"
        sSQL &= ",BMMC"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("PubBmxx")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " union all"
        sSQL &= " SELECT '1'"
        sSQL &= ",xmdm"
        sSQL &= ",xmmc"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("GL_Xmzl")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " union all"
        sSQL &= " SELECT '2'"
        sSQL &= ",zydm"
        sSQL &= ",zyxm"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("PubZyxx")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " union all"
        sSQL &= " SELECT '3'"
        sSQL &= ",dwdm"
        sSQL &= ",dwmc"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("PubKszl")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If

        OnTranProject95 = True

ErrLine:
    End Function
    ''' <summary>
    ''' Writes the account list for the 95 layout. The sign column is 1 when yefx is 'J' and -1
    ''' otherwise, the next column is the length of fzhs, then one column per built-in kind holding
    ''' the digit when fzhs contains it and NULL when not. fzhs '03' gives 2, '0', NULL, NULL, '3';
    ''' iMaxProjectCount, 4, tells the writer how many kind columns follow.
    ''' </summary>
    Private Function OnTranAccount95() As Boolean
        Dim sSQL As String = ""

        OnTranAccount95 = False

        sSQL = "SELECT kmdm"
        sSQL &= ",kmmc"
        sSQL &= ",kmxz"
        sSQL &= ",case when yefx= 'J' then 1 else -1 end"
        sSQL &= "," & DBExpand.xSQL_Len(m_DataBaseType, "fzhs")
        sSQL &= ",case when fzhs like '%0%' then '0' else NULL end "
        sSQL &= ",case when fzhs like '%1%' then '1' else NULL end "
        sSQL &= ",case when fzhs like '%2%' then '2' else NULL end "
        sSQL &= ",case when fzhs like '%3%' then '3' else NULL end "
        sSQL &= " FROM " & fn_TbName("GL_Kmxx")
        sSQL &= " where (gsdm='' or gsdm='_')"
        sSQL &= " Order By kmdm"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If

        OnTranAccount95 = True

ErrLine:
    End Function
    ''' <summary>
    ''' Writes balances for CurYear from GL_kmye. With the seed-ledger option there is one query per
    ''' period from BegPeriod to EndPeriod, each giving the balance before the period plus that
    ''' period's debit and credit; otherwise one query gives the balance before BegPeriod per
    ''' account and first two auxiliary codes. 'B' rows fill amount columns, 'S' rows quantity
    ''' columns, and amounts are multiplied by 1 when yefx is 'J', else -1.
    ''' </summary>
    Private Function OnTranGLBal95() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal95 = False

        Dim i As Integer
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then '按种子帐方式导出 
            For i = BegPeriod To EndPeriod
                sSQL = "select kmdm"
                sSQL &= "," & i
                sSQL &= ",sum(fAmt)"
                sSQL &= ",sum(fQty)"
                sSQL &= ",sum(jf)"
                sSQL &= ",sum(df)"
                sSQL &= ",sum(jfsl)"
                sSQL &= ",sum(dfsl)"
                sSQL &= " from ("
                sSQL &= vbNewLine
                sSQL &= " SELECT k.kmdm"
                sSQL &= ",sum(y.kmncj - y.kmncd "
                Dim j As Integer
                ' The balance before period i is year-opening debit minus credit plus each earlier
                ' month's debit minus credit: i = 3 adds kmjf1 - kmdf1 + kmjf2 - kmdf2, and i = 1
                ' adds nothing.
                For j = 1 To i - 1
                    sSQL &= " + y.kmjf" & j & " - y.kmdf" & j
                Next
                sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
                sSQL &= ",0 fQty"
                sSQL &= ",y.kmjf" & i & " as jf"
                sSQL &= ",y.kmdf" & i & " as df"
                sSQL &= ",0 as jfsl"
                sSQL &= ",0 as dfsl"
                sSQL &= " FROM " & fn_TbName("GL_Kmxx k")
                sSQL &= "," & fn_TbName("GL_kmye y")
                sSQL &= " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurYear & "'"
                sSQL &= " and (k.gsdm='' or k.gsdm='_')"
                ' Joins each account to every balance row whose code starts with it, so an account
                ' sums its sub-accounts: k.kmdm 1002 takes rows for 1002 and 100201.
                sSQL &= " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSQL &= " group by k.kmdm,k.yefx"
                sSQL &= " , y.kmjf" & i
                sSQL &= " , y.kmdf" & i

                sSQL &= vbNewLine & " Union All" & vbNewLine

                sSQL &= " SELECT k.kmdm"
                sSQL &= ",0 fAmt"
                sSQL &= ",sum(y.kmncj - y.kmncd "
                Dim k As Integer
                For k = 1 To i - 1
                    sSQL &= " + y.kmjf" & k & " - y.kmdf" & k
                Next
                sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
                sSQL &= ",0 as jf"
                sSQL &= ",0 as df"
                sSQL &= ",y.kmjf" & i & " as jfsl"
                sSQL &= ",y.kmdf" & i & " as dfsl"
                sSQL &= " FROM " & fn_TbName("GL_Kmxx k")
                sSQL &= "," & fn_TbName("GL_kmye y")
                sSQL &= " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'S' and y.kjnd='" & CurYear & "'"
                sSQL &= " and (k.gsdm='' or k.gsdm='_')"
                sSQL &= " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSQL &= " group by k.kmdm,k.yefx"
                sSQL &= " , y.kmjf" & i
                sSQL &= " , y.kmdf" & i
                sSQL &= ") a"
                sSQL &= " group by kmdm "
                sSQL &= " order by 1,2"
                ' The first period's file call passes False and each later period's call passes
                ' True for the same file type; a progress step is added after each period.
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
                        Exit Function
                    End If
                    If TranPgr.Stoped Then
                        GoTo ErrLine
                    Else

                        TranPgr.AddStep()
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1, "") Then
                        Exit Function
                    End If
                    If TranPgr.Stoped Then
                        GoTo ErrLine
                    Else

                        TranPgr.AddStep()
                    End If
                End If
            Next

        Else '按明细导出
            sSQL = "select fAcctCode"
            sSQL &= ",fzdm1"
            sSQL &= ",fzdm2"
            ' Pads the output to iMaxProjectCount auxiliary columns: fzdm1 and fzdm2 are real, so
            ' with 4 the loop adds two blank columns, for i = 3 and 4.
            For i = 3 To iMaxProjectCount
                sSQL &= " ,''"
            Next
            sSQL &= ",sum(fAmt),sum(fQty)"
            sSQL &= " from ("
            sSQL &= vbNewLine

            sSQL &= " SELECT k.kmdm fAcctCode"
            sSQL &= " ,'' fzdm1"
            sSQL &= " ,'' fzdm2"
            sSQL &= ",(y.kmncj - y.kmncd "
            ' Same balance sum as above but only up to BegPeriod - 1, giving one balance at the
            ' start of the range; BegPeriod 1 leaves just the year-opening amounts.
            For i = 1 To BegPeriod - 1
                sSQL &= " + y.kmjf" & i & " - y.kmdf" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSQL &= ",0 fQty"
            sSQL &= " FROM " & fn_TbName("GL_Kmxx k")
            sSQL &= "," & fn_TbName("GL_kmye y")
            sSQL &= " where y.kmdm=k.kmdm and y.gsdm=k.gsdm and y.yeblx = 'B' and y.kjnd='" & CurYear & "'"
            sSQL &= " and (k.gsdm='' or k.gsdm='_')"
            sSQL &= vbNewLine & " Union All" & vbNewLine

            sSQL &= " SELECT k.kmdm"
            sSQL &= " ,'' fzdm1"
            sSQL &= " ,'' fzdm2"
            sSQL &= ",0"
            sSQL &= ",(s.kmncj - s.kmncd "
            For i = 1 To BegPeriod - 1
                sSQL &= " + s.kmjf" & i & " - s.kmdf" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end)"
            sSQL &= " FROM " & fn_TbName("GL_Kmxx k")
            sSQL &= "," & fn_TbName("GL_kmye s")
            sSQL &= " where s.kmdm=k.kmdm and s.gsdm=k.gsdm and s.yeblx = 'S' and s.kjnd='" & CurYear & "'"
            sSQL &= " and (k.gsdm='' or k.gsdm='_')"

            sSQL &= vbNewLine & " Union All" & vbNewLine

            sSQL &= " SELECT k.kmdm "
            sSQL &= " ,w.fzdm1"
            sSQL &= " ,w.fzdm2"
            sSQL &= ",(w.ncj - w.ncd "
            For i = 1 To BegPeriod - 1
                sSQL &= " + w.yj" & i & " - w.yd" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end)"
            sSQL &= ",0"
            sSQL &= " FROM " & fn_TbName("GL_kmxx k")
            sSQL &= "," & fn_TbName("GL_fzye w")
            sSQL &= " where w.gsdm=k.gsdm"
            sSQL &= " and w.KMDM=k.KMDM and w.kjnd='" & CurYear & "'"
            ' The auxiliary balance type is the first two characters of the account's fzhs
            ' followed by 'B' here and 'S' below, joined with || on Oracle and + on SQL Server;
            ' fzhs 23 uses yeblx 23B for amounts.
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL &= " and w.yeblx= substr(k.fzhs,1,2) ||'B'"
            Else
                sSQL &= " and w.yeblx= left(k.fzhs,2) +'B'"
            End If
            sSQL &= " and (k.gsdm='' or k.gsdm='_')"

            sSQL &= vbNewLine & " Union All" & vbNewLine

            sSQL &= " SELECT k.kmdm "
            sSQL &= " ,s.fzdm1"
            sSQL &= " ,s.fzdm2"
            sSQL &= ",0"
            sSQL &= ",(s.ncj - s.ncd "
            For i = 1 To BegPeriod - 1
                sSQL &= " + s.yj" & i & " - s.yd" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end)"
            sSQL &= " FROM " & fn_TbName("GL_kmxx k")
            sSQL &= "," & fn_TbName("GL_fzye s")
            sSQL &= " where s.gsdm=k.gsdm"
            sSQL &= " and s.KMDM=k.KMDM and s.kjnd='" & CurYear & "'"
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
                sSQL &= " and s.yeblx=substr(k.fzhs,1,2) ||'S'"
            Else
                sSQL &= " and s.yeblx=left(k.fzhs,2) +'S'"
            End If
            sSQL &= " and (k.gsdm='' or k.gsdm='_')"
            ' The outer query sums the four branches per account and auxiliary pair, so the
            ' account-level rows come out once with blank fzdm1 and fzdm2.
            sSQL &= vbNewLine & " ) a"
            sSQL &= " group by fAcctCode,fzdm1,fzdm2"
            sSQL &= " order by 1,2,3"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then
                GoTo ErrLine
            Else
                TranPgr.AddStep()
            End If
        End If
        OnTranGLBal95 = True

ErrLine:
    End Function
    ''' <summary>
    ''' Writes voucher lines from BegPeriod to EndPeriod of CurYear, joining header to line by
    ''' company, period, source and number, and line to account for its fzhs. The period is the last
    ''' two characters of kjqj; pzh is split into its first four characters, trimmed, and the rest.
    ''' wldm goes to the kind-3 column when fzhs contains 3 and to the kind-2 column when it
    ''' contains 2. Lines with zero amount and quantity are skipped.
    ''' </summary>
    Private Function OnTranGLVoucher95() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher95 = False

        sSQL = "SELECT NULL"
        sSQL &= "," & fn_ToDate("m.pzrq")
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= ",substr(m.kjqj,5,2)"
            sSQL &= ",trim(substr(m.pzh,1,4))"
            sSQL &= ",trim(substr(m.pzh,5))"
        Else
            sSQL &= ",right(m.kjqj,2)"
            sSQL &= ",rtrim(left(m.pzh,4))"
            sSQL &= ",ltrim(right(m.pzh,Len(m.pzh)-4))"
        End If
        sSQL &= ",m.fjzs"
        sSQL &= ",b.kmdm"
        sSQL &= ",case when k.fzhs like '%3%' then b.wldm else '' end"
        sSQL &= ",b.bmdm"
        sSQL &= ",case when k.fzhs like '%2%' then b.wldm else '' end"
        sSQL &= ",b.xmdm"
        sSQL &= ",b.zy"
        ' jdbz decides the side: '借' puts je and sl into the first pair of amount and quantity
        ' columns, '贷' into the second, and the other side gets 0.
        sSQL &= ",case when b.jdbz='借' then b.je else 0 end"
        sSQL &= ",case when b.jdbz='贷' then b.je else 0 end"
        sSQL &= ",case when b.jdbz='借' then b.sl else 0 end"
        sSQL &= ",case when b.jdbz='贷' then b.sl else 0 end"
        sSQL &= ",m.sr"
        sSQL &= " From " & fn_TbName("GL_Pzml m")
        sSQL &= "," & fn_TbName("GL_Pznr b")
        sSQL &= "," & fn_TbName("GL_Kmxx k")
        sSQL &= " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        sSQL &= " and k.gsdm=m.gsdm and k.kmdm=b.kmdm "
        sSQL &= " and (m.gsdm='' or m.gsdm='_') "
        ' kjqj is compared as text between the four-digit year followed by two-digit BegPeriod and
        ' the same year followed by two-digit EndPeriod; periods 1 and 12 give the range year01 to
        ' year12.
        sSQL &= " and (m.kjqj between '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "' and '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "') "
        sSQL &= " and (b.je <> 0 or b.sl <> 0)"
        sSQL &= " and m.zt <> 0 "
        sSQL &= " order by m.pzrq,m.pzh,b.flh"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If
        OnTranGLVoucher95 = True
ErrLine:
    End Function
    ''' <summary>
    ''' Writes fixed-asset categories with company code '' only, with an empty column and two
    ''' constant 1 columns, sorted by category code.
    ''' </summary>
    Private Function OnTranFA_Cate95() As Boolean
        Dim sSQL As String = ""

        OnTranFA_Cate95 = False

        sSQL = "select lbdm"
        sSQL &= ",lbmc"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " from " & fn_TbName("FA_Gdlb")
        sSQL &= " where gsdm=''"
        sSQL &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else

            TranPgr.AddStep()
        End If
        OnTranFA_Cate95 = True
ErrLine:
    End Function
    ''' <summary>
    ''' Writes fixed-asset cards joined to their depreciation method by code and company; yjnx*12
    ''' turns years into months, so 5 becomes 60, and the start date goes through fn_ToDate.
    ''' </summary>
    Private Function OnTranFA_Card95() As Boolean
        Dim sSQL As String = ""

        OnTranFA_Card95 = False

        sSQL = "select c.lbdm"
        sSQL &= ",c.kpbh"
        sSQL &= ",c.gddm"
        sSQL &= ",c.gdmc"
        sSQL &= ",c.gdgg"
        sSQL &= ",''"
        sSQL &= ",c.gdsl"
        sSQL &= "," & fn_ToDate("c.ksrq")
        sSQL &= ",z.zjffmc "
        sSQL &= ",c.yjnx*12"
        sSQL &= ",c.yz"
        sSQL &= ",c.ljzj"
        sSQL &= ",c.jczl"
        sSQL &= " from " & fn_TbName("FA_kp c")
        sSQL &= "," & fn_TbName("FA_Zjff z")
        sSQL &= " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        sSQL &= " and c.gsdm='' "
        sSQL &= " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else

            TranPgr.AddStep()
        End If

        OnTranFA_Card95 = True
ErrLine:

    End Function
    ''' <summary>
    ''' Builds one SELECT per month from BegPeriod to EndPeriod joined with UNION ALL; month 3 reads
    ''' ZJL03 and ZJ03 and keeps only cards with a non-zero ZJ03. Each row's date is the end date of
    ''' that period number in PubKjqj for CurYear, and rows are sorted by month, then card number.
    ''' </summary>
    Private Function OnTranFA_Depreciation95() As Boolean
        Dim sSQL As String = ""
        Dim lMonth As Integer
        OnTranFA_Depreciation95 = False

        sSQL = ""
        ' Caps EndPeriod at 12. The field itself changes, so steps that run after this one in the
        ' same run see 12 as well.
        If EndPeriod > 12 Then
            EndPeriod = 12
        End If

        For lMonth = BegPeriod To EndPeriod
            ' The separator goes only before the second and later SELECTs, so a single month
            ' yields a plain query.
            If sSQL <> "" Then
                sSQL &= vbNewLine & " union all"
            End If
            sSQL &= " select " & lMonth
            sSQL &= ",(select " & fn_ToDate("jsrq")
            sSQL &= " from " & fn_TbName("PubKjqj")
            sSQL &= " where kjnd ='" & CurYear & "'"
            sSQL &= " and kjqjxh =" & (lMonth)
            sSQL &= ")"
            sSQL &= ",k.kpbh"
            sSQL &= ",k.yz"
            sSQL &= ",z.ZJL" & Format(lMonth, "00")
            sSQL &= ",z.ZJ" & Format(lMonth, "00")
            sSQL &= ",''"
            sSQL &= ",''"
            sSQL &= " from " & fn_TbName("FA_Zjfp z")
            sSQL &= "," & fn_TbName("FA_kp k")
            sSQL &= " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            sSQL &= " and z.gsdm='' "
            sSQL &= " and z.zj" & Format(lMonth, "00") & " <> 0 "
        Next
        sSQL &= vbNewLine & " order by 1,3"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else

            TranPgr.AddStep()
        End If

        OnTranFA_Depreciation95 = True
ErrLine:

    End Function
    ''' <summary>
    ''' Writes the auxiliary-type list for the 97 layout and sets vProj and iMaxProjectCount. The
    ''' first query returns codes only: xm0 to xm3 for each built-in table with a row whose gsdm is
    ''' CurYear, m_PK_Corp or '', plus each enabled GL_Fzxlb type. Its count becomes
    ''' iMaxProjectCount; four filled built-in tables and two enabled types give 6. The second query
    ''' repeats the union with names for the file.
    ''' </summary>
    Private Function OnTranProjectType97() As Boolean
        Dim sSQL As String = ""

        OnTranProjectType97 = False
        sSQL = "SELECT distinct " & "'xm0'"
        sSQL &= " FROM " & fn_TbName("PubBmxx")
        sSQL &= " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm1'"
        sSQL &= " FROM " & fn_TbName("gl_xmzl")
        sSQL &= " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm2'"
        sSQL &= " FROM " & fn_TbName("PubZYXX")
        sSQL &= " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm3'"
        sSQL &= " FROM " & fn_TbName("PubKszl")
        sSQL &= " where gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm=''"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "lbdm"
        sSQL &= " FROM " & fn_TbName("GL_Fzxlb")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        ' fn_Check probes for a kjnd column; when the probe succeeds, only types for CurYear are
        ' kept.
        If fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else
        End If
        sSQL &= " and SFQY =1"
        mFormInfo.MyP8Client.CommandText = sSQL
        vProj = mFormInfo.MyP8Client.GetValues

        iMaxProjectCount = vProj.count.ToString     '最大自定义核算个数
        sSQL = "SELECT distinct " & "'xm0'"
        sSQL &= ",'部门核算'"
        sSQL &= " FROM " & fn_TbName("PubBmxx")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm1'"
        sSQL &= ",'项目核算'"
        sSQL &= " FROM " & fn_TbName("gl_xmzl")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm2'"
        sSQL &= ",'个人核算'"
        sSQL &= " FROM " & fn_TbName("PubZYXX")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm3'"
        sSQL &= ",'往来单位'"
        sSQL &= " FROM " & fn_TbName("PubKszl")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "lbdm"
        sSQL &= ",lbmc"
        sSQL &= " FROM " & fn_TbName("GL_Fzxlb")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        If fn_Check(fn_TbName("GL_Fzxlb"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If
        sSQL &= " and SFQY =1"
        sSQL &= " ORDER BY 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If

        OnTranProjectType97 = True

ErrLine:

    End Function
    ''' <summary>
    ''' Writes auxiliary items for the 97 layout: the four built-in kinds with their xm codes and
    ''' '', 1, 1 in the places where the GL_Fzxzl branch puts parent, level and leaf flag, followed
    ''' by items of user-defined types with those values computed. Each source gets a kjnd filter
    ''' only when fn_Check finds that column.
    ''' </summary>
    Private Function OnTranProject97() As Boolean
        Dim sSQL As String = ""

        OnTranProject97 = False
        '部门核算
        sSQL = ""
        sSQL &= " SELECT distinct " & "'xm0'"
        sSQL &= ",BMDM"
        sSQL &= ",BMMC"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("PubBmxx")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        If fn_Check(fn_TbName("PubBmxx"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm1'"
        sSQL &= ",xmdm"
        sSQL &= ",xmmc"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("GL_Xmzl")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        If fn_Check(fn_TbName("GL_Xmzl"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm2'"
        sSQL &= ",zydm"
        sSQL &= ",zyxm"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("PubZyxx")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        If fn_Check(fn_TbName("PubZyxx"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If

        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "'xm3'"
        sSQL &= ",dwdm"
        sSQL &= ",dwmc"
        sSQL &= ",''"
        sSQL &= ",1"
        sSQL &= ",1"
        sSQL &= " FROM " & fn_TbName("PubKszl")
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        If fn_Check(fn_TbName("PubKszl"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If
        sSQL &= " union all"
        sSQL &= " SELECT distinct " & "lbdm"
        sSQL &= ",fzdm"
        sSQL &= ",fzmc"
        ' Parent is the largest other code of the same type that prefixes this one; level counts
        ' prefixing codes including itself; leaf is 1 unless another code starts with it. For 01,
        ' 0101 and 010101, item 0101 gets parent 01, level 2, leaf 0. Oracle uses trim and ||, SQL
        ' Server ltrim(rtrim()) and +.
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= ",(select max(fzdm) "
            sSQL &= " from " & fn_TbName("GL_Fzxzl")
            sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
            sSQL &= " and lbdm =o.lbdm"
            sSQL &= " and o.fzdm like trim(fzdm) || '%'"
            sSQL &= " and fzdm <>o.fzdm)"
            sSQL &= ",(select count(*) "
            sSQL &= " from " & fn_TbName("GL_Fzxzl")
            sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
            sSQL &= " and lbdm =o.lbdm"
            sSQL &= " and o.fzdm like trim(fzdm) || '%')"
            sSQL &= ",(select case when count(*) >1 then 0 else 1 end "
            sSQL &= " from " & fn_TbName("GL_Fzxzl")
            sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
            sSQL &= " and lbdm =o.lbdm"
            sSQL &= " and fzdm like trim(o.fzdm) || '%')"
            sSQL &= " FROM " & fn_TbName("GL_Fzxzl o")
        Else
            sSQL &= ",(select max(fzdm) "
            sSQL &= " from " & fn_TbName("GL_Fzxzl")
            sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
            sSQL &= " and lbdm =o.lbdm"
            sSQL &= " and o.fzdm like ltrim(rtrim(fzdm)) + '%'"
            sSQL &= " and fzdm <>o.fzdm)"
            sSQL &= ",(select count(*) "
            sSQL &= " from " & fn_TbName("GL_Fzxzl")
            sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
            sSQL &= " and lbdm =o.lbdm"
            sSQL &= " and o.fzdm like ltrim(rtrim(fzdm)) + '%')"
            sSQL &= ",(select case when count(*) >1 then 0 else 1 end "
            sSQL &= " from " & fn_TbName("GL_Fzxzl")
            sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
            sSQL &= " and lbdm =o.lbdm"
            sSQL &= " and fzdm like ltrim(rtrim(o.fzdm)) + '%')"
            sSQL &= " FROM " & fn_TbName("GL_Fzxzl o")

        End If
        sSQL &= " where (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='' or gsdm='_')"
        If fn_Check(fn_TbName("GL_Fzxzl"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If

        sSQL &= " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else

            TranPgr.AddStep()
        End If

        OnTranProject97 = True

ErrLine:
    End Function
    ''' <summary>
    ''' Writes the account list for the 97 layout, grouped by kmdm so one code appears once. fzhs is
    ''' matched as a comma-wrapped list: for each vProj entry the count column adds 1 and a type
    ''' column holds the code when fzhs contains ,code,. With vProj xm0, xm3 and fzhs ,xm3, the
    ''' count is 1 and the columns are NULL and xm3. Parent code, level and max(kmmx) follow.
    ''' </summary>
    Private Function OnTranAccount97() As Boolean
        Dim sSQL As String = ""
        Dim i As Integer
        OnTranAccount97 = False
        sSQL = "SELECT b.kmdm"
        sSQL &= ",max(b.kmmc)"
        sSQL &= ",max(b.kmxz)"
        sSQL &= ",case when max(b.yefx)= 'J' then 1 else -1 end"

        sSQL &= ",0"

        For i = 0 To iMaxProjectCount - 1
            sSQL &= " + case when max(b.fzhs) like '%," & vProj(i).ToString.Trim & ",%' then 1 else 0 end "
        Next
        For i = 0 To iMaxProjectCount - 1
            sSQL &= ",case when max(b.fzhs) like '%," & vProj(i).ToString.Trim & ",%' then '" & vProj(i).ToString.Trim & "' else NULL end "
        Next

        '放在最后
        sSQL &= ",(SELECT isnull(MAX(kmdm),'') FROM " & fn_TbName("GL_Kmxx")
        sSQL &= "  WHERE rtrim(b.kmdm) LIKE rtrim(kmdm) + '%' and rtrim(b.kmdm)>rtrim(kmdm) and (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If
        sSQL &= " )" & vbCr


        sSQL &= ",(SELECT case when count(*)=0 then 1 else count(*)+1 end  FROM " & fn_TbName("GL_Kmxx")
        sSQL &= " WHERE rtrim(b.kmdm) LIKE rtrim(kmdm) + '%' and rtrim(b.kmdm)>rtrim(kmdm) and (gsdm ='" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
        If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If
        sSQL &= " )" & vbCr

        sSQL &= ",max(b.kmmx)" & vbCr
        sSQL &= " FROM " & fn_TbName("GL_Kmxx", "b")
        sSQL &= " where (b.gsdm ='" & CurYear & "' or b.gsdm='" & m_PK_Corp & "' or b.gsdm='')"
        If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
            sSQL &= " and kjnd ='" & CurYear & "'"
        Else

        End If


        sSQL &= " group by b.kmdm "
        sSQL &= " Order By 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount2, mFormInfo.MyP8Client, sSQL, TranPgr, False, iMaxProjectCount, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If

        OnTranAccount97 = True

ErrLine:
    End Function
    ''' <summary>
    ''' Writes balances for the 97 layout from GL_Yeb with ncj/ncd and monthly yj/yd columns. The
    ''' seed-ledger branch mirrors OnTranGLBal95 period by period and adds one progress step after
    ''' all periods. The detail branch carries eleven auxiliary columns, fzdm0 to fzdm10, and passes
    ''' 11 as the column count.
    ''' </summary>
    Private Function OnTranGLBal97() As Boolean
        Dim sSQL As String = ""

        OnTranGLBal97 = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then '按种子帐方式导出 
            Dim i As Integer
            For i = BegPeriod To EndPeriod
                sSQL = "select kmdm"
                sSQL &= "," & i
                sSQL &= ",sum(fAmt)"
                sSQL &= ",sum(fQty)"
                sSQL &= ",sum(jf)"
                sSQL &= ",sum(df)"
                sSQL &= ",sum(jfsl)"
                sSQL &= ",sum(dfsl)"
                sSQL &= " from ("
                sSQL &= vbNewLine
                sSQL &= " SELECT k.kmdm"
                sSQL &= ",sum(y.ncj - y.ncd "
                Dim j As Integer
                For j = 1 To i - 1
                    sSQL &= " + y.yj" & j & " - y.yd" & j
                Next
                sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
                sSQL &= ",0 fQty"
                sSQL &= ",y.yj" & i & " as jf"
                sSQL &= ",y.yd" & i & " as df"
                sSQL &= ",0 as jfsl"
                sSQL &= ",0 as dfsl"
                sSQL &= " from " & fn_TbName("GL_Yeb", "y")
                sSQL &= " ," & fn_TbName("GL_Kmxx", "k")
                ' Balance rows are limited to gsdm = m_PK_Corp, so OnTranProc_R97 must have read
                ' it first; account rows accept CurYear, m_PK_Corp or ''.
                sSQL &= " where y.gsdm = '" & m_PK_Corp & "'"
                sSQL &= " and y.kjnd = '" & CurYear & "'"
                sSQL &= " and y.yeblx = 'B'"
                If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
                    sSQL &= " and k.kjnd = '" & CurYear & "'"
                Else

                End If
                sSQL &= " and (k.gsdm = '" & CurYear & "'  or k.gsdm='" & m_PK_Corp & "' or k.gsdm='')"
                sSQL &= " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSQL &= " group by k.kmdm,k.yefx"
                sSQL &= " , y.yj" & i
                sSQL &= " , y.yd" & i
                sSQL &= vbNewLine & " Union All" & vbNewLine
                sSQL &= " SELECT k.kmdm"
                sSQL &= ",0 fAmt"
                sSQL &= ",sum(y.ncj - y.ncd "
                Dim k As Integer
                For k = 1 To i - 1
                    sSQL &= " + y.yj" & k & " - y.yd" & k
                Next
                sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
                sSQL &= ",0 as jf"
                sSQL &= ",0 as df"
                sSQL &= ",y.yj" & i & " as jfsl"
                sSQL &= ",y.yd" & i & " as dfsl"
                sSQL &= " from " & fn_TbName("GL_Yeb", "y")
                sSQL &= " ," & fn_TbName("GL_Kmxx", "k")
                sSQL &= " where y.gsdm = '" & m_PK_Corp & "'"
                sSQL &= " and y.kjnd = '" & CurYear & "'"
                sSQL &= " and y.yeblx = 'S'"
                If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
                    sSQL &= " and k.kjnd = '" & CurYear & "'"
                Else

                End If
                sSQL &= " and (k.gsdm = '" & CurYear & "'  or k.gsdm='" & m_PK_Corp & "' or k.gsdm='')"
                sSQL &= " and y.kmdm like rtrim(k.kmdm) + '%'"
                sSQL &= " group by k.kmdm,k.yefx"
                sSQL &= " , y.yj" & i
                sSQL &= " , y.yd" & i
                sSQL &= ") a"
                sSQL &= " group by kmdm "
                sSQL &= " order by 1,2"
                If i = BegPeriod Then
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
                        Exit Function
                    End If
                Else
                    If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, True, 1, "") Then
                        Exit Function
                    End If
                End If
            Next
            If TranPgr.Stoped Then
                GoTo ErrLine
            Else
                TranPgr.AddStep()
            End If

        Else '按明细导出
            sSQL = "select kmdm"
            Dim i As Integer
            ' The outer select lists fzdm0 through fzdm10, eleven columns, matching the 11 passed
            ' to the writer below.
            For i = 0 To 10
                sSQL &= ",fzdm" & i
            Next
            sSQL &= ",sum(fAmt)"
            sSQL &= ",sum(fQty)"
            sSQL &= " from ("
            sSQL &= vbNewLine
            sSQL &= " SELECT k.kmdm"
            For i = 0 To 10
                sSQL &= ",''  fzdm" & i
            Next
            sSQL &= ",sum(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL &= " + y.yj" & i & " - y.yd" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSQL &= ",0 fQty"
            sSQL &= " from " & fn_TbName("GL_Yeb y")
            ' The account side is grouped to one row per code with max(yefx) before the prefix
            ' join, so the same code under several company codes matches each balance row once.
            sSQL &= " left join ("
            sSQL &= " select kmdm,max(yefx) yefx"
            sSQL &= " from " & fn_TbName("GL_Kmxx")
            sSQL &= " where (gsdm = '" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
                sSQL &= " and kjnd='" & CurYear & "'"
            Else

            End If
            sSQL &= " group by kmdm "
            sSQL &= " ) k "
            sSQL &= " on y.kmdm like rtrim(k.kmdm) + '%' "
            sSQL &= " where y.kjnd = '" & CurYear & "'"
            sSQL &= " and y.yeblx = 'B'"
            ' The first two branches give account totals with blank auxiliary codes, 'B' rows
            ' limited to an empty zdydm; the last two keep rows where any of fzdm0 to fzdm10 is
            ' filled, and the outer query sums per account and code set.
            sSQL &= " and y.zdydm=''"
            sSQL &= " group by k.kmdm,k.yefx"

            sSQL &= vbNewLine & " Union All" & vbNewLine

            sSQL &= " SELECT k.kmdm"
            For i = 0 To 10
                sSQL &= ",'' fzdm" & i
            Next
            sSQL &= ",0 fAmt"
            sSQL &= ",sum(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL &= " + y.yj" & i & " - y.yd" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSQL &= " from " & fn_TbName("GL_Yeb y")
            sSQL &= " left join ("
            sSQL &= " select kmdm,max(yefx) yefx"
            sSQL &= " from " & fn_TbName("GL_Kmxx")
            sSQL &= " where (gsdm = '" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
                sSQL &= " and kjnd='" & CurYear & "'"
            Else

            End If
            sSQL &= " group by kmdm "
            sSQL &= " ) k "
            sSQL &= " on y.kmdm like rtrim(k.kmdm) + '%' "
            sSQL &= " where y.kjnd = '" & CurYear & "'"
            sSQL &= " and y.yeblx = 'S'"
            sSQL &= " group by k.kmdm,k.yefx"

            sSQL &= vbNewLine & " Union All" & vbNewLine

            sSQL &= " SELECT k.kmdm"
            For i = 0 To 10
                sSQL &= ",fzdm" & i
            Next
            sSQL &= ",(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL &= " + y.yj" & i & " - y.yd" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fAmt"
            sSQL &= ",0 fQty"
            sSQL &= " from " & fn_TbName("GL_Yeb y")
            sSQL &= " left join ("
            sSQL &= " select kmdm,max(yefx) yefx"
            sSQL &= " from " & fn_TbName("GL_Kmxx")
            sSQL &= " where (gsdm = '" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
                sSQL &= " and kjnd='" & CurYear & "'"
            Else

            End If
            sSQL &= " group by kmdm "
            sSQL &= " ) k "
            sSQL &= " on y.kmdm like rtrim(k.kmdm) + '%' "
            sSQL &= " where y.kjnd = '" & CurYear & "'"
            sSQL &= " and y.yeblx = 'B'"
            ' Builds fzdm0 <> '' or fzdm1 <> '' ... or fzdm10 <> ''; the first term gets no or.
            sSQL &= " and ("
            For i = 0 To 10
                sSQL &= IIf(i = 0, " ", " or ")
                sSQL &= " y.fzdm" & i & " <> ''"
            Next
            sSQL &= " )"

            sSQL &= vbNewLine & " Union All" & vbNewLine

            sSQL &= " SELECT k.kmdm"
            For i = 0 To 10
                sSQL &= ",fzdm" & i
            Next
            sSQL &= ",0 fAmt"
            sSQL &= ",(y.ncj - y.ncd "
            For i = 1 To BegPeriod - 1
                sSQL &= " + y.yj" & i & " - y.yd" & i
            Next
            sSQL &= " ) * (case when k.yefx='J' then 1 else -1 end) fQty"
            sSQL &= " from " & fn_TbName("GL_Yeb y")
            sSQL &= " left join ("
            sSQL &= " select kmdm,max(yefx) yefx"
            sSQL &= " from " & fn_TbName("GL_Kmxx")
            sSQL &= " where (gsdm = '" & CurYear & "' or gsdm='" & m_PK_Corp & "' or gsdm='')"
            If fn_Check(fn_TbName("GL_Kmxx"), "kjnd") = True Then
                sSQL &= " and kjnd='" & CurYear & "'"
            Else

            End If
            sSQL &= " group by kmdm "
            sSQL &= " ) k "
            sSQL &= " on y.kmdm like rtrim(k.kmdm) + '%' "
            sSQL &= " where y.kjnd = '" & CurYear & "'"
            sSQL &= " and y.yeblx = 'S'"
            sSQL &= " and ("
            For i = 0 To 10
                sSQL &= IIf(i = 0, " ", " or ")
                sSQL &= " y.fzdm" & i & " <> ''"
            Next
            sSQL &= " )"
            sSQL &= vbNewLine & " ) a"
            sSQL &= " group by kmdm"
            For i = 0 To 10
                sSQL &= ",fzdm" & i
            Next
            sSQL &= " order by kmdm"
            For i = 0 To 10
                sSQL &= ",fzdm" & i
            Next
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sSQL, TranPgr, False, 11, "") Then
                Exit Function
            End If
            If TranPgr.Stoped Then
                GoTo ErrLine
            Else
                TranPgr.AddStep()
            End If
        End If
        OnTranGLBal97 = True
ErrLine:
    End Function
    ''' <summary>
    ''' Writes voucher lines for the 97 layout with the same date, period and number split as
    ''' OnTranGLVoucher95, then kmdm and eleven auxiliary codes in fixed order, bmdm, xmdm, zydm,
    ''' wldm and fzdm4 to fzdm10, matching the 11 passed to the writer. No account table is joined;
    ''' header company may be '', '_' or m_PK_Corp.
    ''' </summary>
    Private Function OnTranGLVoucher97() As Boolean
        Dim sSQL As String = ""
        OnTranGLVoucher97 = False

        sSQL = "SELECT NULL"
        sSQL &= "," & fn_ToDate("m.pzrq")
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            sSQL &= ",substr(m.kjqj,5,2)"
            sSQL &= ",trim(substr(m.pzh,1,4))"
            sSQL &= ",trim(substr(m.pzh,5))"
        Else
            sSQL &= ",right(m.kjqj,2)"
            sSQL &= ",rtrim(left(m.pzh,4))"
            sSQL &= ",ltrim(right(m.pzh,Len(m.pzh)-4))"
        End If
        sSQL &= ",m.fjzs"
        sSQL &= ",b.kmdm"
        sSQL &= ",b.bmdm"
        sSQL &= ",b.xmdm"
        sSQL &= ",b.zydm"
        sSQL &= ",b.wldm"
        sSQL &= ",b.fzdm4"
        sSQL &= ",b.fzdm5"
        sSQL &= ",b.fzdm6"
        sSQL &= ",b.fzdm7"
        sSQL &= ",b.fzdm8"
        sSQL &= ",b.fzdm9"
        sSQL &= ",b.fzdm10"
        sSQL &= ",b.zy"
        sSQL &= ",case when b.jdbz='借' then b.je else 0 end"
        sSQL &= ",case when b.jdbz='贷' then b.je else 0 end"
        sSQL &= ",case when b.jdbz='借' then b.sl else 0 end"
        sSQL &= ",case when b.jdbz='贷' then b.sl else 0 end"
        sSQL &= ",m.sr"
        sSQL &= " From " & fn_TbName("GL_Pzml m")
        sSQL &= "," & fn_TbName("GL_Pznr b")
        sSQL &= " where m.gsdm=b.gsdm and m.kjqj=b.kjqj AND m.pzly=b.pzly AND m.pzh=b.pzh "
        sSQL &= " and (m.gsdm='' or m.gsdm='_' or m.gsdm='" & m_PK_Corp & "')"
        sSQL &= " and (m.kjqj between '" & Format(CurYear, "0000") & Format(BegPeriod, "00") & "' and '" & Format(CurYear, "0000") & Format(EndPeriod, "00") & "') "
        sSQL &= " and (b.je <> 0 or b.sl <> 0)"
        sSQL &= " and m.zt <> 0 "
        If fn_Check(fn_TbName("GL_Pzml"), "zt") = True Then
            sSQL &= " and m.zt <> 0 "
        Else

        End If
        sSQL &= " order by m.pzrq,m.pzh,b.flh"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sSQL, TranPgr, False, 11, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else
            TranPgr.AddStep()
        End If
        OnTranGLVoucher97 = True
ErrLine:
    End Function
    ''' <summary>
    ''' Writes categories with parent, level and leaf flag derived from code prefixes, for company
    ''' '', '_' or m_PK_Corp. For 01, 0101 and 010101, category 0101 gets parent 01, level 2 because
    ''' &gt;= counts itself, and leaf 0.
    ''' </summary>
    Private Function OnTranFA_Cate97() As Boolean
        Dim sSQL As String = ""

        OnTranFA_Cate97 = False

        sSQL = "select lbdm"
        sSQL &= ",lbmc"
        ' isnull turns a missing parent into ''.
        sSQL &= ",(select isnull(max(lbdm),'') "

        sSQL &= " from " & fn_TbName("FA_Gdlb")
        sSQL &= " where o.lbdm>lbdm"
        sSQL &= " and o.lbdm like rtrim(lbdm)+'%'"
        sSQL &= " and (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "'))"
        sSQL &= ",(select count(*) "
        sSQL &= " from " & fn_TbName("FA_Gdlb")
        sSQL &= " where o.lbdm>=lbdm"
        sSQL &= " and o.lbdm like rtrim(lbdm)+'%'"
        sSQL &= " and (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "'))"
        ' The result is 1 unless a longer code starts with this one.
        sSQL &= ",(select case when count(*) >0 then 0 else 1 end "
        sSQL &= " from " & fn_TbName("FA_Gdlb")
        sSQL &= " where lbdm>o.lbdm"
        sSQL &= " and lbdm like rtrim(o.lbdm)+'%'"
        sSQL &= " and (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "'))"
        sSQL &= " from " & fn_TbName("FA_Gdlb o")
        sSQL &= " where (gsdm='' or gsdm='_' or gsdm='" & m_PK_Corp & "')"
        sSQL &= " order by 1"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Cate, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else

            TranPgr.AddStep()
        End If
        OnTranFA_Cate97 = True
ErrLine:
    End Function
    ''' <summary>
    ''' Same columns as OnTranFA_Card95; the company filter tests c.gsdm for '' and z.gsdm for '_'
    ''' or m_PK_Corp.
    ''' </summary>
    Private Function OnTranFA_Card97() As Boolean
        Dim sSQL As String = ""

        OnTranFA_Card97 = False

        sSQL = "select c.lbdm"
        sSQL &= ",c.kpbh"
        sSQL &= ",c.gddm"
        sSQL &= ",c.gdmc"
        sSQL &= ",c.gdgg"
        sSQL &= ",''"
        sSQL &= ",c.gdsl"
        sSQL &= "," & fn_ToDate("c.ksrq")
        sSQL &= ",z.zjffmc "
        sSQL &= ",c.yjnx*12"
        sSQL &= ",c.yz"
        sSQL &= ",c.ljzj"
        sSQL &= ",c.jczl"
        sSQL &= " from " & fn_TbName("FA_kp c")
        sSQL &= "," & fn_TbName("FA_Zjff z")
        sSQL &= " where c.zjff=z.zjffdm and c.gsdm=z.gsdm"
        sSQL &= " and (c.gsdm='' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"
        sSQL &= " order by 1,2"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Card, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else

            TranPgr.AddStep()
        End If

        OnTranFA_Card97 = True
ErrLine:

    End Function
    ''' <summary>
    ''' Same month-by-month union as OnTranFA_Depreciation95, also capping EndPeriod at 12, with
    ''' depreciation rows limited to kjnd = CurYear and company '', '_' or m_PK_Corp.
    ''' </summary>
    Private Function OnTranFA_Depreciation97() As Boolean
        Dim sSQL As String = ""
        Dim lMonth As Integer
        OnTranFA_Depreciation97 = False

        sSQL = ""
        If EndPeriod > 12 Then
            EndPeriod = 12
        End If
        For lMonth = BegPeriod To EndPeriod
            If sSQL <> "" Then
                sSQL &= vbNewLine & " union all"
            End If
            sSQL &= " select " & lMonth
            sSQL &= ",(select "
            sSQL &= " " & fn_ToDate("jsrq")
            sSQL &= " from " & fn_TbName("PubKjqj")
            sSQL &= " where kjnd ='" & CurYear & "'"
            sSQL &= " and kjqjxh =" & (lMonth)
            sSQL &= ")"
            sSQL &= ",k.kpbh"
            sSQL &= ",k.yz"
            sSQL &= ",z.ZJL" & Format(lMonth, "00")
            sSQL &= ",z.ZJ" & Format(lMonth, "00")
            sSQL &= ",''"
            sSQL &= ",''"
            sSQL &= " from " & fn_TbName("FA_Zjfp z")
            sSQL &= "," & fn_TbName("FA_kp k")
            sSQL &= " where z.gsdm=k.gsdm and z.gddm=k.gddm"
            sSQL &= " and (z.gsdm='' or z.gsdm='_' or z.gsdm='" & m_PK_Corp & "')"
            sSQL &= " and z.kjnd='" & CurYear & "'"
            sSQL &= " and z.zj" & Format(lMonth, "00") & " <> 0 "
        Next
        sSQL &= vbNewLine & " order by 1,3"
        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportFA_Depreciation, mFormInfo.MyP8Client, sSQL, TranPgr, False, 1, "") Then
            Exit Function
        End If
        If TranPgr.Stoped Then
            GoTo ErrLine
        Else

            TranPgr.AddStep()
        End If

        OnTranFA_Depreciation97 = True
ErrLine:

    End Function
    ''' <summary>
    ''' Exports the account set in vAcct. It reloads year, periods, export path and groups from the
    ''' shared values, connects to the account database, sets the company name and picks a query
    ''' family: the 97 path when GL_Yeb exists and the version is missing or above 9.5, the 95 path
    ''' otherwise. OnExportOK runs only after a successful path; an error logs to the export path
    ''' and returns False.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        On Error GoTo ErrLine

        Dim _Result As Boolean = False
        Dim sSQL As String
        Dim sReturn As String

        '获取基础参数
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        ' Inclusive count: periods 4 to 6 give 3.
        lPeriodCount = Me.EndPeriod - Me.BegPeriod + 1

        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            '如果账套类型是帐套,取数据库名
            m_Curdbname = vAcct(3).ToString.Trim
        Else
            m_Curdbname = vAcct(2)
        End If
        If bolConWithServer Then
            m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        Else
            m_DataConn = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, m_Curdbname, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text, "", "", "")
        End If

        ' Unlike WorkProc, no name is excluded here, so the first value GL_ZTCS returns becomes
        ' the company name.
        sSQL = "select ZTMC from " & fn_TbName("GL_ZTCS")

        mFormInfo.MyP8Client.CommandText = sSQL
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        If Not IsNothing(mFormInfo.MyP8Client.GetValue) Then
            sCompanyName = mFormInfo.MyP8Client.GetValue.ToString.Trim
        End If
        If sCompanyName = "" Then
            sCompanyName = m_Curdbname.Trim
        End If
        MyBase.sCompanyName = sCompanyName
        '取得版本号
        mFormInfo.MyP8Client.ConnectionString = m_DataConn
        sSQL = "select version from " & Me.fn_TbName("Sys_ControlVersion") & " where filename='database'"
        ' GetSQLValues opens its own client on m_DataConn and returns '' for a missing value or an
        ' error.
        sReturn = GetSQLValues(m_DataConn, sSQL)

        If sReturn <> "" Then
            ' The comparison is between strings, character by character: 9.6 passes, 9.5 itself
            ' does not.
            If sReturn > "9.5" Or sReturn = "" Then
                '检查科目
                If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                    ' SQL Server looks in sysobjects for a user table named GL_Yeb; Oracle looks
                    ' in all_tables with the owner taken from row column 2, quotes doubled. Any
                    ' returned value selects the 97 path.
                    sSQL = " select name from sysobjects where name='GL_Yeb' and xtype='U'"
                Else
                    sSQL = " select table_name from all_tables where upper(table_name)='GL_YEB' and OWNER='" & Replace(vAcct(2).ToString.Trim, "'", "''") & "'"
                End If
                Me.mFormInfo.MyP8Client.CommandText = sSQL
                If Not IsNothing(Me.mFormInfo.MyP8Client.GetValue) Then
                    _Result = OnTranProc_R97(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
                Else
                    _Result = OnTranProc_R95(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
                End If
            Else
                _Result = OnTranProc_R95(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            End If
        Else
            '检查科目
            If m_DataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
                sSQL = " select name from sysobjects where name='GL_Yeb' and xtype='U'"
            Else
                sSQL = " select table_name from all_tables where upper(table_name)='GL_YEB' and OWNER='" & Replace(vAcct(2).ToString.Trim, "'", "''") & "'"
            End If
            Me.mFormInfo.MyP8Client.CommandText = sSQL
            If Not IsNothing(Me.mFormInfo.MyP8Client.GetValue) Then
                _Result = OnTranProc_R97(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            Else
                _Result = OnTranProc_R95(sExportPath, CurYear, BegPeriod, EndPeriod, iExportInfo, TranPgr)
            End If


        End If


        If _Result Then mExportClass.OnExportOK()


        Return _Result

ErrLine:
        clsFile.xWriteLogs(Me.sExportPath, "导出数据失败:" & Err.Description, True)
    End Function
    ''' <summary>
    ''' Creates the define file with layout flag 0 and counts one step, then runs the 95 steps:
    ''' ledger group period, types, items, accounts, balances, vouchers, then fixed-asset
    ''' categories, cards, depreciation. The first step that returns False ends the run with False.
    ''' The parameters carry the same values as the fields, and the steps read the fields.
    ''' </summary>
    Private Function OnTranProc_R95(ByVal sExportPath As String, _
            ByVal CurYear As Long, _
            ByVal BegPeriod As Long, ByVal EndPeriod As Long, _
            ByVal iExportInfo As ArrayList, _
            ByVal pAvi As SysProg.IProgress) As Boolean


        OnTranProc_R95 = False

        TranPgr.SetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, m_DataBaseType, _
                iExportInfo, _
                Me.lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        End If

        TranPgr.AddStep()

        ' Steps run in a fixed order, each only when its file type is selected. The 95 account,
        ' balance and voucher queries always carry the four built-in auxiliary columns, even
        ' when the auxiliary-type step is not selected.
        iMaxProjectCount = 4
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType95() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject95() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount95() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal95() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher95() Then Exit Function
            End If
        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then
                If Not OnTranFA_Cate95() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then
                If Not OnTranFA_Card95() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then
                If Not OnTranFA_Depreciation95() Then Exit Function
            End If
        End If

        OnTranProc_R95 = True
    End Function
    ''' <summary>
    ''' Same shape as OnTranProc_R95 with define-file flag 1 and the 97 steps. OnTranAccount97 reads
    ''' vProj and iMaxProjectCount that OnTranProjectType97 sets, so the type step has to run before
    ''' the account step in this order.
    ''' </summary>
    Private Function OnTranProc_R97(ByVal sExportPath As String, _
            ByVal CurYear As Long, _
            ByVal BegPeriod As Long, ByVal EndPeriod As Long, _
            ByVal iExportInfo As ArrayList, _
            ByVal pAvi As SysProg.IProgress) As Boolean


        OnTranProc_R97 = False

        TranPgr.SetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, m_DataBaseType, _
                iExportInfo, _
                Me.lPeriodCount, CurYear, BegPeriod, EndPeriod, "", 1, 0, "", "") Then
            Exit Function
        End If

        TranPgr.AddStep()

        '取得公司编码
        Dim sSQL As String = " select distinct gsdm from " & fn_TbName("GL_Kmxx")
        Me.mFormInfo.MyP8Client.CommandText = sSQL
        ' Reads one company code with quotes doubled; every 97 step embeds it in string literals,
        ' so it is read before any of them runs.
        m_PK_Corp = Replace(Me.mFormInfo.MyP8Client.GetValue.ToString.Trim, "'", "''")

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                If Not OnTranProjectType97() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                If Not OnTranProject97() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                If Not OnTranAccount97() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                If Not OnTranGLBal97() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                If Not OnTranGLVoucher97() Then Exit Function
            End If

        End If
        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_FA) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Cate) Then
                If Not OnTranFA_Cate97() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Card) Then
                If Not OnTranFA_Card97() Then Exit Function
            End If
            If CheckExportFile(clsExportTran.eExportFileType.iExportFA_Depreciation) Then
                If Not OnTranFA_Depreciation97() Then Exit Function
            End If

        End If

        OnTranProc_R97 = True
    End Function
    ''' <summary>
    ''' True when the numeric value of the file type is in the list of chosen file types held by
    ''' mclsExportFileType.
    ''' </summary>
    Public Overloads Function CheckExportFile(ByVal i As CommLib.clsExportTran.eExportFileType) As Boolean

        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))

    End Function
    ''' <summary>
    ''' On Oracle prefixes the table with m_Curdbname as owner; elsewhere returns the trimmed name.
    ''' An alias may come inside sTable or separately: 'GL_Kmxx k' on Oracle with database D gives
    ''' D.GL_Kmxx k, and ('GL_Kmxx', 'b') on SQL Server gives GL_Kmxx b.
    ''' </summary>
    Private Function fn_TbName(ByVal sTable As String, Optional ByVal sAliasName As String = "") As String
        On Error Resume Next
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_TbName = m_Curdbname & "." & Trim(sTable)
        Else
            fn_TbName = Trim(sTable)
        End If
        If sAliasName <> "" Then
            fn_TbName = fn_TbName & " " & sAliasName
        End If
    End Function
    ''' <summary>
    ''' Returns a SQL expression that turns an eight-character YYYYMMDD text field into YYYY-MM-DD,
    ''' joined with || on Oracle and + on SQL Server.
    ''' </summary>
    Private Function fn_ToDate(ByVal sField As String) As String
        If m_DataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            fn_ToDate = "substr(" & sField & ",1,4) || '-' || substr(" & sField & ",5,2) || '-' || substr(" & sField & ",7,2)"
        Else
            fn_ToDate = "left(" & sField & ",4) +'-' + substring(" & sField & ",5,2) + '-' + substring(" & sField & ",7,2)"
        End If
    End Function
    ''' <summary>
    ''' Runs a one-value query on its own client with the given connection and returns the value as
    ''' text; returns '' for DBNull, an empty value or any error.
    ''' </summary>
    Private Function GetSQLValues(ByVal sConn As String, ByVal sSQL As String) As String
        On Error GoTo errline
        Dim Client As New P8Client(m_DataBaseType)
        GetSQLValues = ""

        Client.ConnectionString = sConn
        Client.CommandText = sSQL


        If Not Client.GetValue() Is DBNull.Value Then
            Dim sReturn As String = xFormat(Client.GetValue.ToString, clsComm.iDataFormat.iString, Nothing, 0)
            If sReturn <> "" Then Return sReturn
        End If

        Exit Function
errline:
        Exit Function
    End Function
    ''' <summary>
    ''' Runs select field from table on its own client over m_DataConn and returns True only when
    ''' Exec returns an empty string, False otherwise or on an error. The 97 steps call it to decide
    ''' whether to add a kjnd filter to a table.
    ''' </summary>
    Private Function fn_Check(ByVal sTable As String, ByVal sField As String) As Boolean
        On Error GoTo ErrLine
        Dim Client As New P8Client(m_DataBaseType)

        fn_Check = False


        Dim sSQL As String
        sSQL = " select " & sField & " from " & sTable

        Client.ConnectionString = Me.m_DataConn
        Client.CommandText = sSQL

        Return (Client.Exec = "")

ErrLine:
        Exit Function

    End Function

End Class
