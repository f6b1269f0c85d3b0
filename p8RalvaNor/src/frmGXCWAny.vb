' Lets the user pick account sets from either a file-based AnyWhere database or a SQL Server
' instance, shows them as tree nodes, and exports the checked ones' finance data through
' mExportClass. OnLoadTree fills TVItems from one of four loaders, and each loader builds the same
' six-column AcctData table. Choosing a node in OnLoadTreeItem builds m_sConn and then refreshes
' the years and periods. Exporting starts in OnTranProc, which walks the checked leaves through
' GetNode and iniTranPar. OnMyTranProc writes the define file and runs the period, project type,
' project, account, balance and voucher steps in that order. These steps share m_sConn, the period
' fields, hTmpTable and iMaxProjectCount.
Imports p8Form.frmP8Form
Imports CommLib.clsExportTran
Imports SysProg
Imports CommLib
Imports CommLib.DBExpand
Imports System.IO

''' <summary>
''' Other methods read the AcctData columns by index: column 2 is Database and column 5 is DispName.
''' The column order in the four loaders must therefore stay the same.
''' </summary>
Public Class frmGXCWAny

    Inherits p8Form.frmP8Form
    ''' <summary>
    ''' Settings passed to the base form in OnP8Start. Its database type, account server and account
    ''' file feed every connection string built here.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_vBegDate() As Date
    ''' <summary>
    ''' Connection string of the current account, set by OnLoadTreeItem or iniTranPar. OnLoadYear
    ''' and OnTranProjectType query through it, so one of those two must run before them.
    ''' </summary>
    Private m_sConn As String = ""
    Private mDBName As String = ""
    ''' <summary>
    ''' DataRow of the chosen or currently exported account, taken from a tree node's Tag.
    ''' </summary>
    Private vAcct As DataRow
    Private m_DataBaseType As eDataBaseType
    Private pAvi As clsProgress
    Private m_dbArr() As ArrayList = Nothing

    Private sBegDate As String
    Private sEndDate As String
    Private strDate As String
    Private CurYear As Integer
    ''' <summary>
    ''' OnLoadPeriod sets the range to 1 to 12. OnMyTranProc then replaces it with the range chosen
    ''' on the base form before any export step reads it.
    ''' </summary>
    Private BegPeriod As Integer
    Private EndPeriod As Integer
    Private iExportInfo As ArrayList
    ''' <summary>
    ''' Number of rows in hTmpTable, or 0 when fzhsk is empty. It sets how many per-project columns
    ''' the account, balance and voucher queries build.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' Project type codes (fzbz) from fzhsk, filled by OnTranProjectType. Later steps read row j to
    ''' build auxiliary column j.
    ''' </summary>
    Private hTmpTable As DataTable

    ''' <summary>
    ''' Calls the base once with Nothing, then fills mFormInfo and passes it again. Account list
    ''' files are found by the fixed name QUICCSYSTEM.db and data files by the pattern quicc*.DB.
    ''' AnyWhere is the default type and is copied into m_DataBaseType, because the loaders stamp
    ''' that value into every row.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        Call MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.DataBase
        mFormInfo.IntArrDataBaseType = New Integer() {eDataBaseType.eDB_AnyWhere, eDataBaseType.eDB_SQLServer}
        mFormInfo.IntArrExportInfo = New Integer() {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.eDataBaseType = eDataBaseType.eDB_AnyWhere

        m_DataBaseType = mFormInfo.eDataBaseType
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "QUICCSYSTEM.db"
        mFormInfo.AcctFileCaption = "帐套文件"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "quicc*.DB"
        mFormInfo.DataFileCaption = "数据文件"


        MyBase.OnP8Start(mFormInfo)

    End Sub

    ''' <summary>
    ''' Looks for the account list file in two places in turn and returns at most one entry. Each
    ''' entry is a Hashtable with keys sName and sPara.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        On Error GoTo ErrorHD
        Dim sPara As String
        Dim resultList As New ArrayList
        Dim hashList As New Hashtable
        Dim i As Integer
        Dim lcount As Integer
        lcount = 0

        ' Reads the Driver value of the gxcw ODBC data source for the current user. An empty
        ' result means that data source gives no path.
        sPara = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\ODBC\ODBC.INI\gxcw", "Driver", ""))
        If sPara <> "" Then
            ' Takes the parent path twice, then appends \db\QUICCSYSTEM.db to locate the account
            ' list file.
            sPara = clsFile.GetParentPath(clsFile.GetParentPath(sPara)) + "\db\QUICCSYSTEM.db"
            hashList = New Hashtable
            hashList.Add("sName", sName)
            hashList.Add("sPara", sPara)
            resultList.Add(hashList)
            lcount += 1
        End If

        '没有找到
        If lcount = 0 Then
            ' Fallback: scans the Start Menu program entries and keeps the first one whose first
            ' four characters match those of sName. Exit For stops after that match, and sPara
            ' stays empty because the ODBC lookup found nothing.
            Dim iArr() As String
            iArr = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Start Menu2\Programs", "")
            If IsArray(iArr) Then
                For i = 0 To iArr.Length - 1
                    If Strings.Left(iArr(i), 4) = Strings.Left(sName, 4) Then
                        hashList = New Hashtable
                        hashList.Add("sName", iArr(i))
                        hashList.Add("sPara", sPara)
                        resultList.Add(hashList)
                        lcount += 1
                        Exit For
                    End If
                Next i
            End If
        End If

        ' The list is empty when neither lookup matches. On an error the message is shown and the
        ' function returns Nothing.
        Return resultList
        Exit Function

ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Takes the start parameter as the account list file. An empty parameter leaves AcctFile
    ''' unchanged and returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo ErrorHD
        OnAutoSearch = False
        If StartPara = "" Then
            Exit Function
        End If

        mFormInfo.AcctFile = StartPara
        OnAutoSearch = True
        Exit Function

ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    '读取帐套文件
    Private Function OnLoadAcct() As DataTable
        On Error GoTo ErrorHD
        Dim tmp_CaoZuo As DataTable
        Dim CaoZuoList As New DataTable
        CaoZuoList = New DataTable
        ' This empty, column-less table is returned when ztqxb has no rows or an error is caught.
        ' OnLoadTree then adds no nodes.
        OnLoadAcct = CaoZuoList

        '从高信财务软件表--账套清单表(ztqxb) 中读取账套信息
        Dim sql As String = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "QUICCSYSTEM", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        ' The loop below reads the result by position: 0 is ztid, 1 is ztm, 2 is the year of jzrq
        ' and 3 is kjnd. Rows are sorted by ztid.
        Dim sql2 As String = "select ztid"
        sql2 += ",ztm"
        sql2 += ",year(jzrq)"
        sql2 += ",kjnd"
        sql2 += " from ztqxb"
        sql2 += " order by 1"

        '从高信财务软件表--账套清单表(ztqxb) 中读取账套信息
        mFormInfo.MyP8Client.ConnectionString = sql
        mFormInfo.MyP8Client.CommandText = sql2
        tmp_CaoZuo = mFormInfo.MyP8Client.GetDataTable

        Dim j As Integer

        Dim dt As New DataTable

        dt.TableName = "AcctData"

        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("DispName")


        If IsNothing(tmp_CaoZuo) OrElse tmp_CaoZuo.Rows.Count = 0 Then
            Call ModPub.MsgBox("无高信财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To tmp_CaoZuo.Rows.Count - 1
            ' Makes one row per year, from the jzrq year up to kjnd inclusive. Example: ztid 01
            ' with a jzrq year N and kjnd N+1 gives two rows, \quicc01N.db shown as 01|ztm(N) and
            ' the same for N+1. If kjnd is below the jzrq year the loop runs zero times, and rows
            ' with an empty ztid are skipped.
            For j = clsComm.xFormat(tmp_CaoZuo.Rows(i)(2), clsComm.iDataFormat.iInteger, Nothing, 0) To clsComm.xFormat(tmp_CaoZuo.Rows(i)(3), clsComm.iDataFormat.iInteger, Nothing, 0)
                If clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Dim newRow As DataRow
                    newRow = dt.NewRow
                    newRow("ZtBh") = clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    newRow("ZtName") = clsComm.xFormat(tmp_CaoZuo.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                    ' Database here is a bare name with a leading backslash. OnLoadAcctFile
                    ' instead puts the list file's parent path in front.
                    newRow("Database") = "\quicc" & clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & j & ".db"
                    newRow("ServerName") = cobServer.Text
                    newRow("DBType") = m_DataBaseType
                    newRow("DispName") = clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(tmp_CaoZuo.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0) & "(" & j & ")"
                    dt.Rows.Add(newRow)
                End If
            Next
        Next
        Return dt

        Exit Function
ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Lists the SQL Server databases that hold a user table named ZZPZK and turns each one into an
    ''' account row. Unlike OnLoadAcct, it returns Nothing when either query is empty.
    ''' </summary>
    Public Function OnLoadAcctMore() As DataTable
        On Error GoTo ErrorHD
        Dim tmpDs As DataTable = Nothing
        Dim tmpDs2 As DataTable = Nothing
        Dim tmpDs3 As DataTable = Nothing
        Dim CaoZuoList As DataTable = Nothing
        Dim sql As String
        Dim sSQL As String
        CaoZuoList = tmpDs

        '从高信财务软件表--账套清单表(ztqxb) 中读取账套信息
        sql = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, "master", cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        sSQL = ""
        sSQL = " Select name "
        sSQL += " from sysdatabases "
        sSQL += " Where upper(name) not in ('MASTER','PUBS','NORTHWIND','MSDB','MODEL','TEMPDB','UFSYSTEM') "
        sSQL += " Order by name "
        mFormInfo.MyP8Client.ConnectionString = sql
        mFormInfo.MyP8Client.CommandText = sSQL
        tmpDs2 = mFormInfo.MyP8Client.GetDataTable

        sSQL = ""
        If IsNothing(tmpDs2) OrElse tmpDs2.Rows.Count = 0 Then
            Call ModPub.MsgBox("无高信财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If
        ' Builds one SELECT per database, joined by UNION ALL. Each SELECT yields the database
        ' name only when that database's sysobjects has a user table ZZPZK, so the sorted result
        ' holds only the qualifying names. SqlText doubles quotes inside the literal, and ]
        ' becomes ]] inside the brackets, so a]b is written as [a]]b].
        For i As Integer = 0 To tmpDs2.Rows.Count - 1
            If sSQL <> "" Then sSQL += " Union All "
            sSQL &= " select '" & SqlText(clsComm.xFormat(tmpDs2.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)) & "' n1"
            sSQL &= " from [" & CStr(clsComm.xFormat(tmpDs2.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)).Replace("]", "]]") & "].dbo.sysobjects "
            sSQL += " where upper(name) ='ZZPZK' and type ='U'"
        Next
        If sSQL <> "" Then
            sSQL += " order by 1"
        End If
        mFormInfo.MyP8Client.ConnectionString = sql
        mFormInfo.MyP8Client.CommandText = sSQL
        tmpDs3 = mFormInfo.MyP8Client.GetDataTable

        '从高信财务软件表--账套清单表(ztqxb) 中读取账套信息
        Dim dt As New DataTable

        dt.TableName = "AcctData"

        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("DispName")

        If IsNothing(tmpDs3) OrElse tmpDs3.Rows.Count = 0 Then
            Call ModPub.MsgBox("无高信财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To tmpDs3.Rows.Count - 1
            If clsComm.xFormat(tmpDs3.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                Dim newRow As DataRow
                newRow = dt.NewRow
                ' ZtBh is the 1-based position in the sorted result, zero-padded: the third
                ' qualifying database gets 003. Database holds the database name, not a file path.
                newRow("ZtBh") = Format(i + 1, "000")
                newRow("ZtName") = clsComm.xFormat(tmpDs3.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                newRow("Database") = clsComm.xFormat(tmpDs3.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                newRow("ServerName") = cobServer.Text
                newRow("DBType") = m_DataBaseType
                newRow("DispName") = Format(i + 1, "000") & "|" & clsComm.xFormat(tmpDs3.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                dt.Rows.Add(newRow)
            End If
        Next

        Return dt
        Exit Function

ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Uses the same ztqxb query and row layout as OnLoadAcct, but connects to the given list file.
    ''' Each Database value is built from that file's parent path. An empty sFile returns the empty,
    ''' column-less table.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo ErrorHD
        Dim tmp_CaoZuo As DataTable
        Dim CaoZuoList As New DataTable
        CaoZuoList = New DataTable
        OnLoadAcctFile = CaoZuoList

        If sFile = "" Then Exit Function

        '从高信财务软件表--账套清单表(ztqxb) 中读取账套信息
        Dim sql As String = DBExpand.xGetConntionString(ModPub.ConfigData, mFormInfo.eDataBaseType, sFile, cobServer.Text, "", "", txtUID.Text, txtPWD.Text, "", "", "")

        Dim sql2 As String = "select ztid"
        sql2 += ",ztm"
        sql2 += ",year(jzrq)"
        sql2 += ",kjnd"
        sql2 += " from ztqxb"
        sql2 += " order by 1"

        '从高信财务软件表--账套清单表(ztqxb) 中读取账套信息
        mFormInfo.MyP8Client.ConnectionString = sql
        mFormInfo.MyP8Client.CommandText = sql2
        tmp_CaoZuo = mFormInfo.MyP8Client.GetDataTable

        Dim j As Integer

        Dim dt As New DataTable

        dt.TableName = "AcctData"

        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("DispName")


        If IsNothing(tmp_CaoZuo) OrElse tmp_CaoZuo.Rows.Count = 0 Then
            Call ModPub.MsgBox("无高信财务软件帐套信息!", MsgBoxStyle.Information, "")
            Exit Function
        End If

        For i As Integer = 0 To tmp_CaoZuo.Rows.Count - 1
            For j = clsComm.xFormat(tmp_CaoZuo.Rows(i)(2), clsComm.iDataFormat.iInteger, Nothing, 0) To clsComm.xFormat(tmp_CaoZuo.Rows(i)(3), clsComm.iDataFormat.iInteger, Nothing, 0)
                If clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) <> "" Then
                    Dim newRow As DataRow
                    newRow = dt.NewRow
                    newRow("ZtBh") = clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0)
                    newRow("ZtName") = clsComm.xFormat(tmp_CaoZuo.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0)
                    ' Example: ztid 01 and year N give the parent path of sFile followed by
                    ' \quicc01N.db.
                    newRow("Database") = clsFile.GetParentPath(sFile) + "\quicc" & clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & j & ".db"
                    newRow("ServerName") = cobServer.Text
                    newRow("DBType") = m_DataBaseType
                    newRow("DispName") = clsComm.xFormat(tmp_CaoZuo.Rows(i)(0), clsComm.iDataFormat.iString, Nothing, 0) & "|" & clsComm.xFormat(tmp_CaoZuo.Rows(i)(1), clsComm.iDataFormat.iString, Nothing, 0) & "(" & j & ")"
                    dt.Rows.Add(newRow)
                End If
            Next
        Next
        Return dt

        Exit Function
ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Wraps one data file as a single-row account table. ZtBh is 001, and ZtName and DispName are
    ''' both the file name without its extension.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim newRow As DataRow

        ' Returns Nothing when the file is missing, and OnLoadTree then leaves the tree empty.
        If Not File.Exists(sFile) Then Exit Function

        dt = New DataTable
        dt.TableName = "AcctData"

        dt.Columns.Add("ZtBh")
        dt.Columns.Add("ZtName")
        dt.Columns.Add("Database")
        dt.Columns.Add("ServerName")
        dt.Columns.Add("DBType")
        dt.Columns("DBType").DataType = GetType(eDataBaseType)
        dt.Columns.Add("DispName")


        If File.Exists(sFile) Then
            newRow = dt.NewRow
            newRow("ZtBh") = "001"
            newRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            newRow("Database") = sFile
            newRow("ServerName") = cobServer.Text
            newRow("DBType") = m_DataBaseType
            newRow("DispName") = clsComm.xGetFileNameWOExt(sFile)
            dt.Rows.Add(newRow)
        End If
        OnLoadDataFile = dt

    End Function

    ''' <summary>
    ''' Gets the account's year range from the distinct Year values in pzk, queried through m_sConn.
    ''' Since the rows are sorted, row 0 is the first year and the last row is the last year, so
    ''' years N to N+2 give N and N+2. If pzk has no rows, a message is shown and the base gets 0
    ''' and 0.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim iBegYear As Integer, iEndYear2 As Integer
        MyBase.OnLoadYear(0, 0)
        On Error GoTo ErrorHD
        Dim sql As String
        sql = "SELECT distinct Year"
        sql += " FROM pzk "
        sql += " order by 1"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        Dim tmpDs As DataTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(tmpDs) OrElse tmpDs.Rows.Count = 0 Then
            Call ModPub.MsgBox("该帐套年度信息已经丢失!", MsgBoxStyle.Critical, "")
        Else
            iBegYear = tmpDs.Rows(0)(0)
            iEndYear2 = tmpDs.Rows(tmpDs.Rows.Count - 1)(0)
        End If
        MyBase.OnLoadYear(iBegYear, iEndYear2)
        Exit Function
ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' Offers months 1 to 12 whatever the year. The base is called with Nothing first and then with
    ''' the list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo ErrorHD
        MyBase.OnLoadPeriod(Nothing)
        Dim vPeriod As New ArrayList
        Dim i As Integer

        Dim iYear As Integer

        iYear = mFormInfo.iBegYear
        BegPeriod = 1
        EndPeriod = 12

        For i = BegPeriod To EndPeriod
            vPeriod.Add(i)
        Next

        MyBase.OnLoadPeriod(vPeriod)
        Exit Function
ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Function

    ''' <summary>
    ''' For AnyWhere, this uses OnLoadAcctFile when the collect style is eAcct and OnLoadDataFile
    ''' with sFile otherwise. For SQL Server it uses OnLoadAcct or OnLoadAcctMore, depending on
    ''' m_eLoadType. m_DataBaseType is refreshed first because the loaders copy it into each row's
    ''' DBType.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim hNode As TreeNode
        Dim tmpDs As DataTable
        On Error GoTo ErrorHD
        Dim iRow As Integer

        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()

        tmpDs = Nothing

        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
                tmpDs = OnLoadAcctFile(mFormInfo.mAcctFile)
            Else
                tmpDs = OnLoadDataFile(sFile)
            End If
        ElseIf m_DataBaseType = eDataBaseType.eDB_SQLServer Then
            If m_eLoadType = eLoadType.Acct Then
                tmpDs = OnLoadAcct()
            ElseIf m_eLoadType = eLoadType.AcctMore Then
                tmpDs = OnLoadAcctMore()
            End If
        End If

        ' tmpDs is Nothing when the data file is missing, when a loader hits an error, or when
        ' m_eLoadType is neither value. The tree then stays cleared.
        If IsNothing(tmpDs) Then Exit Sub
        ' Each row becomes a top-level node whose text is DispName (column 5) and whose Tag is the
        ' DataRow itself. OnLoadTreeItem and GetNode recognise account nodes by that DataRow tag.
        For iRow = 0 To tmpDs.Rows.Count - 1
            hNode = TVItems.Nodes.Add(tmpDs.Rows(iRow)(5))
            hNode.Tag = tmpDs.Rows(iRow)
        Next
        TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub

ErrorHD:
        Call ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")

    End Sub


    '刷新时间段
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)

        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            txtCustName.Text = e.Text
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Walks a TreeView or a TreeNode depth first, reaching children late-bound through e.Nodes. A
    ''' checked node with no children and a DataRow tag goes to iniTranPar. Every other node is
    ''' searched recursively, so an unchecked parent does not hide checked children. The return
    ''' value covers only direct children at this level.
    ''' </summary>
    Private Function GetNode(ByVal e As Object) As Boolean
        Dim iNode As TreeNode
        Dim RtnVal As Boolean

        For Each iNode In e.Nodes
            If iNode.Checked AndAlso iNode.Nodes.Count = 0 AndAlso iNode.Tag.GetType Is GetType(DataRow) Then
                RtnVal = True
                iniTranPar(iNode)
            Else
                GetNode(iNode)
            End If
        Next
        Return RtnVal
    End Function


    ''' <summary>
    ''' Sets up one account and then runs the base batch for it. sCompanyName is the text between
    ''' the first | and any second |, so 01|Name(N) gives Name(N); text without a | is used whole.
    ''' mDBName, m_sConn and the client connection are set before OnTranBatch and stay set for the
    ''' export steps, which query through them.
    ''' </summary>
    Private Function iniTranPar(ByVal e As TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If


        ''与账套相关的数据库连接
        m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", txtUID.Text, txtPWD.Text, "", "", "")
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        MyBase.OnTranBatch()
    End Function

    ''' <summary>
    ''' Creates a one-bar progress object, registers it as TranPgr and sets its step count from
    ''' clsProStep before walking the tree. Each export step advances pAvi and checks its stop flag.
    ''' If OnCheckInput fails, nothing is exported.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean

        If OnCheckInput() = False Then Exit Function

        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi

        Dim iClsProStep As p8Form.clsProStep
        iClsProStep = New p8Form.clsProStep(Me)

        '设置进度条参数
        pAvi.xSetProgressStep(iClsProStep.OnGetSetp(), 0)

        GetNode(TVItems)

        MyBase.OnTranBatchOK()

    End Function

    ''' <summary>
    ''' True when the export file types chosen on the base form include Val of this enum value.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function

    ''' <summary>
    ''' Copies the year, periods, export path and export info from the base form into fields. The
    ''' define file gets the period count EndPeriod - BegPeriod + 1, so periods 4 to 6 give 3. Steps
    ''' run only for the selected file types, and the first one that fails or is stopped returns
    ''' False without reaching OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim RtnVal As Boolean = False

        m_dbArr = Nothing

        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod

        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo

        RtnVal = False

        pAvi.xSetTipText("正在创建主文件...")

        If mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod, "", 0, 0, "", "") = False Then
            Exit Function
        End If

        pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(eExportFileType.iExportPeriod) Then
                If Not OnTranPeriod() Then Exit Function
            End If

            ' Project types must come before accounts, balances and vouchers, because
            ' OnTranProjectType fills hTmpTable and iMaxProjectCount for them. If it is not
            ' selected, those steps use whatever values the fields already hold.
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
        RtnVal = True

        OnMyTranProc = RtnVal

    End Function

    ''' <summary>
    ''' Exports 12 monthly periods of CurYear through the shared client. Returns False if the export
    ''' fails or the progress reports a stop.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim sql As String
        sql = ""

        OnTranPeriod = False

        If mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, Me.mFormInfo.MyP8Client) = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranPeriod = True

    End Function

    ''' <summary>
    ''' Loads the fzbz codes into the shared hTmpTable first. It then exports the code and name of
    ''' each project type with a single auxiliary column.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim sql As String
        sql = ""

        OnTranProjectType = False

        '得到每个账套相应的核算项目信息
        sql = "select fzbz"
        sql += " from fzhsk "
        sql += " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sql
        hTmpTable = mFormInfo.MyP8Client.GetDataTable
        If IsNothing(hTmpTable) OrElse hTmpTable.Rows.Count = 0 Then
            Call ModPub.MsgBox("该核算项目数已经丢失!", MsgBoxStyle.Critical, "")
            iMaxProjectCount = 0
        Else
            ' Both fzhsk queries order by fzbz, so row j here lines up with auxiliary column j in
            ' the account, balance and voucher exports. If the table is empty, the message is
            ' shown, the export still goes on, and iMaxProjectCount is set to 0.
            iMaxProjectCount = hTmpTable.Rows.Count
        End If

        sql = "select fzbz"
        sql += ",fzmc"
        sql += " from fzhsk "
        sql += " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranProjectType = True
    End Function

    ''' <summary>
    ''' Exports each project item as type code, item code and name, followed by the constant columns
    ''' '', 1 and 1, ordered by type code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim sql As String
        sql = ""

        OnTranProject = False

        '得到每个账套相应的核算项目信息
        sql = "select fzbz"
        sql += ",fzdm"
        sql += ",fzmc"
        sql += ",'',1,1"
        sql += " from fzdmk "
        sql += " order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, sql, pAvi, False, 1, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranProject = True
    End Function

    Private Function OnTranAccount() As Boolean
        Dim sql As String
        sql = ""

        OnTranAccount = False

        ' Account columns are code, name, km, a direction of 1 when yefx is '0' and -1 otherwise,
        ' and then (length of fzbz - 1) / 2. AnyWhere spells the function length and SQL Server
        ' spells it len. For fzbz *A*B* this gives (5 - 1) / 2 = 2.
        sql = "SELECT kmdm"
        sql += ",kmmc"
        sql += ",km"
        sql += ",case when yefx='0' then 1 else -1 end "
        If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
            sql += ",((length(fzbz)-1) /2)"
        Else
            sql += ",((len(fzbz)-1) /2)"
        End If
        ' One column per project type: the code when fzbz contains *code*, and '' otherwise. With
        ' types A and B and fzbz *B*, the columns are '' and B.
        For j As Integer = 0 To iMaxProjectCount - 1
            sql &= ",case when fzbz like '%*" & SqlText(hTmpTable.Rows(j)(0)) & "*%' then '" & SqlText(hTmpTable.Rows(j)(0)) & "' else '' end"
        Next
        sql += " FROM kmk"
        sql += " Order by 1"

        If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranAccount = True
    End Function

    ''' <summary>
    ''' OnIsZZGLBal chooses between two layouts: per-period balances with movements, or opening
    ''' balances split by project.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim sql As String
        sql = ""

        OnTranGLBal = False

        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            ' For each period i, the inner UNION ALL takes the opening balance from yek month i-1
            ' and the movements from month i, filling the other side with zeros. GROUP BY then
            ' sums the two per account. Example i = 3: QCYE comes from month 2 and JFLJJE from
            ' month 3, so an account with rows only in month 3 gets QCYE 0. The join with kmk
            ' keeps only accounts present in kmk.
            For i As Integer = BegPeriod To EndPeriod

                sql = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJJE) , SUM(V.DFLJJE) , SUM(JFLJSL) , SUM(DFLJSL) "
                sql += " FROM ( "

                sql += " SELECT y.kmdm AS KMDM, "
                sql += i & " AS QJ "
                sql += " ,y.ye AS QCYE "
                sql += " ,y.ysl AS QCSL "
                sql += " ,0 AS JFLJJE ,0 AS DFLJJE ,0 AS JFLJSL ,0 AS DFLJSL "
                sql += " FROM yek y"
                sql += " ,kmk k"
                sql += " Where y.kmdm = k.kmdm"
                sql += " and y.month = " + CStr(i - 1)

                sql += " UNION ALL "

                sql += " SELECT y.kmdm AS KMDM, "
                sql += i & " AS QJ "
                sql += " ,0 AS QCYE "
                sql += " ,0 AS QCSL "
                sql += " ,y.jje AS JFLJJE "
                sql += ", y.dje AS DFLJJE "
                sql += " ,y.ssl AS JFLJSL "
                sql += " ,y.fsl AS DFLJSL "
                sql += " FROM yek y"
                sql += " ,kmk k"
                sql += " Where y.kmdm = k.kmdm"
                sql += " and y.month = " + CStr(i)
                sql += " )V "
                sql += " GROUP BY V.KMDM"
                sql += " order by 1,2"

                ' The boolean argument is False only for the first period and True for every later
                ' one.
                If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, i > BegPeriod, 1, "") = False Then
                    Exit Function
                End If
                If pAvi.xStoped = True Then
                    Exit Function
                End If
            Next
        Else
            ' Exports only the opening balance of month BegPeriod - 1, which is month 0 when the
            ' export starts in period 1. A project column is '' when the yek row has no fzbz or
            ' kmk.fzbz lacks *code*. Otherwise it holds y.fzdm when y.fzbz equals the code, and
            ' the literal 无 when it does not.
            sql = "select y.kmdm"
            For j As Integer = 0 To iMaxProjectCount - 1
                sql += ",case "
                sql += " when y.fzbz = '' or y.fzbz is null then ''"
                sql &= " when k.fzbz like '%*" & SqlText(hTmpTable.Rows(j)(0)) & "*%' then "
                sql &= " case when y.fzbz = '" & SqlText(hTmpTable.Rows(j)(0)) & "' then y.fzdm else '无' end"
                sql += " else '' "
                sql += " end"
            Next
            sql += ",y.ye"
            sql += ",y.ysl"
            sql += " FROM yek y"
            sql += " ,kmk k"
            sql += " Where y.kmdm = k.kmdm"
            sql += " and y.month = " + CStr(BegPeriod - 1)
            sql += " ORDER BY 1"
            ' Sorts by account and then by every project column, so two types give ORDER BY 1,2,3.
            For j As Integer = 1 To iMaxProjectCount
                sql += "," + CStr(j + 1)
            Next
            If mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            End If
            If pAvi.xStoped = True Then
                Exit Function
            End If
        End If
        pAvi.xAddStep()

        OnTranGLBal = True

    End Function

    ''' <summary>
    ''' Exports the voucher lines of CurYear from BegPeriod to EndPeriod, ordered by month, pzlh,
    ''' pzh and pzid. The first column is NULL, and the voucher type name is looked up in pzlk by
    ''' pzlh.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim sql As String, sql2 As String, sql3 As String
        sql = ""

        OnTranGLVoucher = False

        sql = ""
        sql = "SELECT NULL"
        sql += ",m.rq"
        sql += ",m.kjmonth"
        sql += ",(select pzlmc from pzlk where pzlh = m.pzlh)"
        sql += ",m.pzh"
        sql += ",m.fjs"
        sql += ",m.kmdm"

        ' Each project column is cut out of fzdm, which holds *code-value segments. sql2 finds
        ' *code-, sql3 starts at that position + 2 + code length, and the outer substring stops
        ' before the next *. Example: for fzdm *A-12*B-7* and code B, *B- is at 6, sql3 starts at
        ' 9 and gives 7*, and the column is 7. When *code- is absent the column is ''.
        For j As Integer = 0 To iMaxProjectCount - 1
            sql2 = "charindex('*" & SqlText(hTmpTable.Rows(j)(0)) & "-',fzdm)"
            ' Only the length function's name differs between AnyWhere and SQL Server. The length
            ' argument can exceed what is left, in which case substring returns the rest of the
            ' string.
            If m_DataBaseType = eDataBaseType.eDB_AnyWhere Then
                sql3 = "substring(fzdm, " + sql2 + "+" + CStr(2 + Len(hTmpTable.Rows(j)(0))) + ", length(fzdm)- " + sql2 + "+" + CStr(2 + Len(hTmpTable.Rows(j)(0))) + ")"
            Else
                sql3 = "substring(fzdm, " + sql2 + "+" + CStr(2 + Len(hTmpTable.Rows(j)(0))) + ", len(fzdm)- " + sql2 + "+" + CStr(2 + Len(hTmpTable.Rows(j)(0))) + ")"
            End If

            sql += ",case when " + sql2 + ">0"
            sql += " then substring(" + sql3 + ",1 ,charindex ('*', " + sql3 + ")-1)"
            sql += " else ''"
            sql += " end"
        Next
        sql += ",m.zy"
        sql += ",m.jje"
        sql += ",m.dje"
        sql += ",m.ssl"
        sql += ",m.fsl"
        sql += ",m.lry"
        sql += " FROM pzk m"
        sql += " Where m.kjyear=" + CStr(CurYear)
        sql += " and m.kjmonth between " + CStr(BegPeriod) + " and " + CStr(EndPeriod)

        sql += " order by m.kjmonth,m.pzlh,m.pzh,m.pzid"

        If mExportClass.xExport_ToFile(sExportPath, eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, sql, pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        End If
        If pAvi.xStoped = True Then
            Exit Function
        End If
        pAvi.xAddStep()

        OnTranGLVoucher = True
    End Function

    ''' <summary>
    ''' Prefixes the table with mDBName only for Access and appends an optional alias. On other
    ''' databases, kmk with alias k gives "kmk k".
    ''' </summary>
    Private Function fn_TBName(ByVal sTableName As String, Optional ByVal sAliasName As String = "") As String
        If mFormInfo.eDataBaseType = eDataBaseType.eDB_Access Then
            fn_TBName = mDBName + "." + sTableName
        Else
            fn_TBName = sTableName
        End If
        If sAliasName <> "" Then
            fn_TBName += " " + sAliasName
        End If

    End Function

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal: DBNull becomes an empty string and
    ''' each ' is doubled, so a'b becomes a''b.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        If IsDBNull(value) Then Return ""
        Return CStr(value).Replace("'", "''")
    End Function

End Class
