' Reads accounting sets from a desktop bookkeeping package's Access databases and writes their
' financial data through the shared export class. OnP8Search and OnAutoSearch find the install
' folder from Windows Installer registry entries. OnLoadTree fills the tree from an account ini
' file or from one data file. Picking a node builds m_sConn and runs OnLoadYear, then
' OnLoadPeriod; that order matters because OnLoadPeriod reads the year and month fields that
' OnLoadYear fills from SYS000. OnTranProc walks the checked nodes, and iniTranPar reloads each
' set before its batch. OnMyTranProc then exports the tables in a fixed order, sharing m_Table,
' sExportPath, BegPeriod, EndPeriod and pAvi.
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.DBExpand
Imports CommLib.ModPub
Imports CommLib.ModFoxPro
Imports CommLib.clsFormExpand
Imports p8Form.clsForm

Public Class frmMFY4
    Inherits p8Form.frmP8Form

    ''' <summary>
    ''' Settings handed to the base form; later code reads back mAcctFile, iBegYear, eCollectStyle,
    ''' eDataBaseType and MyP8Client from it.
    ''' </summary>
    Private mFormInfo As p8Form.clsForm = New p8Form.clsForm
    Private m_sFile As String = ""
    Private vAcct As DataRow

    Private pAvi As clsProgress
    Private lPeriodCount As Integer
    Private lDays As Integer
    ''' <summary>
    ''' Start from the base form's values; OnMyTranProc copies them again before each export, and
    ''' OnLoadPeriod replaces CurYear with mFormInfo.iBegYear.
    ''' </summary>
    Private CurYear As Integer = iCurYear, BegPeriod As Integer = iBegPeriod, EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Defaults to Access. OnLoadTree replaces it with mFormInfo.eDataBaseType before any rows are
    ''' built, so every row's DBType column carries that value.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access

    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Number of project slots passed to the project, account, balance and voucher exports;
    ''' OnMyTranProc sets it to 3.
    ''' </summary>
    Private iMaxProjectCount As Integer
    ''' <summary>
    ''' mDBName is the Database column of the chosen row, which is a full file path; m_sConn is the
    ''' connection string built from it and shared by all queries.
    ''' </summary>
    Private mDBName As String = "", m_sConn As String

    ''' <summary>
    ''' Filled by OnLoadYear from the first SYS000 row: iUse_Year from Use_Year, iCur_Year from
    ''' NIAN, iBegPrd from Use_Month and iEndPrd from YUE.
    ''' </summary>
    Dim iUse_Year As Integer
    Dim iCur_Year As Integer
    Dim iBegPrd As Integer
    Dim iEndPrd As Integer

    ''' <summary>
    ''' Table name prefix: CurYear formatted as 0000 followed by sID formatted as 000; every export
    ''' query appends a suffix such as K8 or P1 to it.
    ''' </summary>
    Private m_Table As String
    ''' <summary>
    ''' ID of the first SYS000 row with ID above zero, set by OnLoadYear and used for m_Table.
    ''' </summary>
    Dim sID As String = ""

    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        ' The base is started once with no settings, and again at the end after mFormInfo is
        ' filled.
        MyBase.OnP8Start(Nothing)

        ' Data comes only from local files, only financial data is offered, and only Access
        ' databases.
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = New Integer() {CommLib.clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = New Integer() {DBExpand.eDataBaseType.eDB_Access}

        ' The account source is an ini file matched by a file pattern; the data source is a single
        ' .BAC file.
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "BeeAccount*.ini"
        mFormInfo.AcctFileCaption = "蜜蜂源帐套文件(BeeAccount*.ini)"
        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "*.BAC"
        mFormInfo.DataFileCaption = "蜜蜂源数据文件(*.BAC)"


        mFormInfo.AcctUid = "BeeSource" : mFormInfo.AcctPwd = "`yaB\缎UlUdC罓~0WA\J]徉"
        ' A workgroup file under the support folder. OnLoadDataFile stores it as ServerName, and
        ' with bolConWithServer it is passed as the server to xGetConntionString.
        mFormInfo.AcctServer = clsFile.SupportPath & "\Access\mfyv4.mdw"

        MyBase.OnP8Start(mFormInfo)
    End Sub
    Public Overrides Function OnP8Search() As ArrayList
        '搜索帐套所在的默认路径
        Dim Start As Long
        Dim sKey, sName As String
        Dim V As Long
        Dim SK() As String, SK1() As String
        Dim skey1 As String
        Dim htPrintPara As New Hashtable, arrQueryInfo As New ArrayList
        Dim sPath As String = ""
        Dim strNext As String = ""
        Dim SkeyBase As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer"

        ' Walks HKLM Installer\UserData\<user key>\Products\<product key>\InstallProperties. A
        ' product is kept only when its DisplayName contains the package text, its DisplayVersion
        ' starts with "4." and its folder exists. Each kept product becomes a hashtable with sName
        ' (name@version) and sPara (folder). The list is empty when nothing matches.
        SK = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, SkeyBase & "\UserData", "")
        For Start = 0 To SK.Length - 1
            skey1 = SkeyBase & "\UserData\" & SK(Start)
            SK1 = clsReg.RegEnumKey(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, skey1 & "\Products", "")
            For V = 0 To SK1.Length - 1
                sKey = skey1 & "\Products\" & SK1(V)
                sName = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sKey & "\InstallProperties", "DisplayName", "")) '获取displayname值
                If sName Like "*蜜蜂源*" Then
                    strNext = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, sKey & "\InstallProperties", "DisplayVersion", "")) '获取displayversion值
                    If strNext <> "" Then
                        sName &= "@" & strNext
                    End If
                    ' An empty DisplayVersion fails this test, so such a product is skipped even
                    ' though its name matched.
                    If strNext Like "4.*" Then
                        ' The install folder is read from a value named after the product key,
                        ' under a Components key of the same name.
                        sPath = clsComm.OnlyText(clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_LOCAL_MACHINE, skey1 & "\Components\" & SK1(V), SK1(V), "")) '获取路径信息
                        If Strings.Right(sPath, 1) = "\" Then
                            sPath = Strings.Left(sPath, Len(sPath) - 1)
                        End If
                        ' A trailing backslash is removed first so that OnAutoSearch can append
                        ' "\BeeAccount2004.ini" without doubling it.
                        If IO.Directory.Exists(sPath) Then
                            htPrintPara = New Hashtable
                            htPrintPara.Add("sName", sName)
                            htPrintPara.Add("sPara", sPath)
                            arrQueryInfo.Add(htPrintPara)
                        End If
                    End If
                End If
            Next
        Next
        Return arrQueryInfo
    End Function
    ''' <summary>
    ''' StartPara is a folder from OnP8Search. Returns True only when the fixed ini file exists
    ''' there; the file is then stored as mAcctFile and shown in cobServer. An empty folder, a
    ''' missing file or any error returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo err_Renamed
        Dim sStr As String = ""
        Dim lRet As Boolean = False

        If StartPara <> "" Then
            sStr = StartPara & "\BeeAccount2004.ini"
            If IO.File.Exists(sStr) Then
                mFormInfo.mAcctFile = sStr
                cobServer.Text = sStr
                lRet = True
            End If
        End If
err_Renamed:
        Return lRet
    End Function

    ''' <summary>
    ''' Builds one row per distinct database named in the account ini file. Sections named like
    ''' "账套库*" give DataBaseName, Path and Name. The "Init" section gives DataBaseName and
    ''' PublicPath, and its key is the database file name without extension. Other sections are
    ''' ignored. On any error a message box is shown and the empty table created at the start is
    ''' returned.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo err_Renamed

        Dim i As Long, l As Long, iCount As Long, t As Long

        Dim mDataTable As DataTable, gvZtRow As DataRow

        Dim vDataBaseName As String, vPath As String, vKey As String, vDispName As String

        OnLoadAcctFile = New DataTable
        If Not IO.File.Exists(sFile) Then Exit Function

        mDataTable = New DataTable
        mDataTable.TableName = "AcctData"
        mDataTable.Columns.Add("ZtBh")
        mDataTable.Columns.Add("ZtName")
        mDataTable.Columns.Add("Database")
        mDataTable.Columns.Add("ServerName")
        mDataTable.Columns.Add("DBType")
        mDataTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)

        mDataTable.Columns.Add("DispName")
        gvZtRow = mDataTable.NewRow

        ' The parameter is replaced by mFormInfo.mAcctFile here; the existence check above used
        ' the value that was passed in, which OnLoadTree takes from the same field.
        sFile = mFormInfo.mAcctFile
        iCount = 0
        l = xReadProFileSectionNames(sFile, vRet) '给所有的段名赋值给vRet()
        For i = 0 To l - 1
            vDataBaseName = ""
            vPath = ""
            vKey = ""
            vDispName = ""
            If vRet(i) Like "账套库*" Then '1999内地账套
                vDataBaseName = clsComm.OnlyText(xReadProFile(sFile, vRet(i), "DataBaseName")) '账套库名
                vPath = clsComm.OnlyText(xReadProFile(sFile, vRet(i), "Path")) '账套库所在目录
                vKey = clsComm.OnlyText(xReadProFile(sFile, vRet(i), "Name")) '账套编号
            ElseIf vRet(i) = "Init" Then
                vDataBaseName = clsComm.OnlyText(xReadProFile(sFile, vRet(i), "DataBaseName")) '账套库名
                vPath = Trim(clsComm.OnlyText(xReadProFile(sFile, vRet(i), "PublicPath"))) '账套库所在目录
                vKey = xGetFileNameWOExt(vDataBaseName)
            Else
                vDataBaseName = ""
            End If
            If Strings.Right(vPath, 1) = "\" Then
                vPath = Strings.Left(vPath, Len(vPath) - 1)
            End If
            ' Both values are upper-cased so the duplicate test below ignores case; DataBaseName
            ' values "a.bac" and "A.BAC" count as one database.
            vPath = UCase(vPath) : vDataBaseName = UCase(vDataBaseName)
            If vDataBaseName <> "" Then
                ' Linear scan of the rows added so far. If no row matches, the loop ends with t
                ' equal to iCount. With no rows yet (iCount 0) the loop body never runs and t
                ' stays 0, so the first database is always added.
                For t = 0 To iCount - 1
                    If mDataTable.Rows(t)("ZtName") <> "" AndAlso mDataTable.Rows(t)("ZtName") = vDataBaseName Then
                        Exit For
                    End If
                Next
                If t = iCount Then
                    ' A database with no folder gets no row.
                    If vPath <> "" Then
                        gvZtRow = mDataTable.NewRow
                        gvZtRow("ZtBh") = vKey '1
                        gvZtRow("ZtName") = vDataBaseName '2
                        gvZtRow("Database") = vPath & "\" & vDataBaseName '3
                        gvZtRow("ServerName") = vPath & "\" & vDataBaseName '4
                        gvZtRow("DBType") = m_DataBaseType
                        ' Column 5, DispName, becomes the tree node text; iniTranPar splits it on
                        ' "|" to take the part after the key as the company name.
                        gvZtRow("DispName") = vKey & "|" & vDataBaseName '6
                        mDataTable.Rows.Add(gvZtRow)
                        iCount = iCount + 1
                    End If
                End If
            End If
        Next i

        Return mDataTable

err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return OnLoadAcctFile
    End Function
    ''' <summary>
    ''' A single data file gives exactly one row: key 1, name without extension, Database set to the
    ''' full path and ServerName set to the workgroup file path.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim mDataTable As DataTable = Nothing, gvZtRow As DataRow

        ' When the file does not exist, this returns an empty table.
        If Not IO.File.Exists(sFile) Then Return New DataTable

        mDataTable = New DataTable
        mDataTable.TableName = "AcctData"
        mDataTable.Columns.Add("ZtBh")
        mDataTable.Columns.Add("ZtName")
        mDataTable.Columns.Add("Database")
        mDataTable.Columns.Add("ServerName")
        mDataTable.Columns.Add("DBType")
        mDataTable.Columns("DBType").DataType = GetType(CommLib.DBExpand.eDataBaseType)
        mDataTable.Columns.Add("DispName")
        If IO.File.Exists(sFile) Then
            gvZtRow = mDataTable.NewRow
            gvZtRow("ZtBh") = 1
            gvZtRow("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            gvZtRow("Database") = sFile
            gvZtRow("ServerName") = mFormInfo.AcctServer
            gvZtRow("DBType") = m_DataBaseType
            gvZtRow("DispName") = 1 & "|" & clsComm.xGetFileNameWOExt(sFile)
            mDataTable.Rows.Add(gvZtRow)
        End If
        Return mDataTable
    End Function
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        Dim mStartYear As Integer, mEndYear As Integer
        Dim lRet As Boolean
        ' The base is first reset with zero years, before the error handler is set.
        Call MyBase.OnLoadYear(0, 0)
        On Error GoTo err_Renamed
        Dim sSql As String = ""

        ' Column order matters because values are read by index: 0 ID, 1 Name, 2 the quoted
        ' mDBName, 3 BWB, 4 Use_Month, 5 Use_Year, 6 NIAN, 7 YUE. Only the first row by ID is
        ' used.
        sSql = "select ID"
        sSql &= ",Name"
        sSql &= "," & "'" & mDBName & "'"
        sSql &= ",BWB"
        sSql &= ",Use_Month"
        sSql &= ",Use_Year"
        sSql &= ",NIAN"
        sSql &= ",YUE"
        sSql &= " from SYS000 "
        sSql &= " where ID > 0"
        sSql &= " order by ID"

        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = sSql
        Dim mDataTable As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' With no row, the base is called again with years 0 and 0, because mEndYear and
        ' mStartYear were never set.
        If IsNothing(mDataTable) OrElse mDataTable.Rows.Count = 0 Then
            CommLib.ModPub.MsgBox("小蜜蜂3x财务软件帐套信息丢失!", MsgBoxStyle.Critical, "")
            GoTo l_exit
        End If

        sID = clsComm.xFormat(mDataTable.Rows(0)(0), clsComm.iDataFormat.iString)
        mEndYear = CInt(clsComm.xFormat(mDataTable.Rows(0)(5), clsComm.iDataFormat.iString))
        mStartYear = CInt(clsComm.xFormat(mDataTable.Rows(0)(6), clsComm.iDataFormat.iString))

        ' Values are converted implicitly to Integer; a non-numeric value raises an error and goes
        ' to the handler, which skips the final base call.
        iUse_Year = clsComm.xFormat(mDataTable.Rows(0)(5), clsComm.iDataFormat.iString)
        iCur_Year = clsComm.xFormat(mDataTable.Rows(0)(6), clsComm.iDataFormat.iString)
        iBegPrd = clsComm.xFormat(mDataTable.Rows(0)(4), clsComm.iDataFormat.iString)
        iEndPrd = clsComm.xFormat(mDataTable.Rows(0)(7), clsComm.iDataFormat.iString)
        Me.txtCustName.Text = clsComm.xFormat(mDataTable.Rows(0)(1), clsComm.iDataFormat.iString) '账套名称
l_exit:
        ' The base receives Use_Year as its first year argument and NIAN as its second. lRet is
        ' never set, so this function returns False on every path.
        MyBase.OnLoadYear(mEndYear, mStartYear)
        Return lRet
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return lRet
    End Function
    ''' <summary>
    ''' The argument is ignored. The period list depends on mFormInfo.iBegYear: it starts at
    ''' Use_Month only in the Use_Year year, otherwise at 1, and ends at YUE only in the NIAN year,
    ''' otherwise at 12. For example, with both years equal to the chosen year, Use_Month 3 and YUE
    ''' 7, the list is 3 to 7; a year between them gives 1 to 12.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        Dim i As Integer
        Dim lRet As Boolean
        On Error GoTo err_Renamed
        Call MyBase.OnLoadPeriod(Nothing)

        Dim dt1 As DataTable = Nothing
        Dim arrPeriod1 As New ArrayList

        CurYear = mFormInfo.iBegYear : Me.iEndPeriod = iEndPrd

        If CurYear = iUse_Year Then
            Me.iBegPeriod = iBegPrd
        Else
            Me.iBegPeriod = 1
        End If

        If CurYear = iCur_Year Then
            Me.iEndPeriod = iEndPrd
        Else
            Me.iEndPeriod = 12
        End If

        ' If the start ends up above the end, the loop adds nothing and the base gets an empty
        ' list.
        For i = iBegPeriod To iEndPeriod
            Call arrPeriod1.Add(i)
        Next i

        Call MyBase.OnLoadPeriod(arrPeriod1)
        Return lRet
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
        Return lRet
    End Function
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        Dim i As Integer
        On Error GoTo err_Renamed

        ' Set before the loaders run so each row's DBType matches the selected database type.
        m_DataBaseType = mFormInfo.eDataBaseType
        Call TVItems.Nodes.Clear()
        Dim dt1 As DataTable = Nothing
        m_sFile = CType(sFile, String)

        If mFormInfo.eCollectStyle = CommLib.clsComm.eCollectStyle.eAcct Then
            dt1 = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dt1 = OnLoadDataFile(CType(sFile, String))
        End If

        Dim gvTmpNode As TreeNode
        ' Each node's Tag holds its DataRow; OnLoadTreeItem and GetNode act only on nodes tagged
        ' this way.
        For i = 0 To dt1.Rows.Count - 1
            gvTmpNode = TVItems.Nodes.Add(dt1.Rows(i)(5))
            gvTmpNode.Tag = dt1.Rows(i)
        Next i

        Call TVItems.ExpandAll()
        Me.OnSelectFristAcct(Me.TVItems)
        Return
err_Renamed:
        CommLib.ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
    ''' <summary>
    ''' Runs when a node is chosen. It rebuilds m_sConn from the row's Database column and the
    ''' server settings, then loads years and periods for that set. Nodes without a DataRow tag are
    ''' ignored.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct(2)
            Me.txtCustName.Text = e.Text
            ' When bolConWithServer is set, the server argument is the workgroup file path;
            ' otherwise it comes from the IP, instance and port boxes.
            If bolConWithServer Then
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If
            mFormInfo.MyP8Client.ConnectionString = m_sConn

            Call OnLoadYear(0, 0)
            Call OnLoadPeriod(Nothing)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Recursive walk of the tree. A checked leaf with a DataRow tag is exported at once through
    ''' iniTranPar. Any other node is descended, so a checked node that has children is not itself
    ''' exported. The parameter is untyped, so Nodes is resolved at run time. Results of nested
    ''' calls are discarded.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim c As TreeNode
        For Each c In e.Nodes
            If c.Checked AndAlso c.Nodes.Count = 0 AndAlso c.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                Call iniTranPar(c)
            Else
                Call GetNode(c)
            End If
        Next
    End Function
    ''' <summary>
    ''' Prepares one checked set for export. It takes the company name from the node text after "|"
    ''' (for example "001|A.BAC" gives "A.BAC"), rebuilds the connection string and reloads years
    ''' and periods. It then runs the batch for that set.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct(2)
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        If bolConWithServer Then
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = xGetConntionString(CommLib.ModPub.ConfigData, mFormInfo.eDataBaseType, mDBName, Me.txtIP.Text, Me.txtInstance.Text, Me.txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn

        ' OnLoadYear reads this set's table prefix and years; it and OnLoadPeriod also show the
        ' set's name and periods, so the name and the periods chosen for the export are put back.
        Dim sCust As String = sCompanyName, iBegP As Integer = iBegPeriod, iEndP As Integer = iEndPeriod
        Call OnLoadYear(0, 0)
        Call OnLoadPeriod(Nothing)
        sCompanyName = sCust : iBegPeriod = iBegP : iEndPeriod = iEndP
        Call OnTranBatch()
    End Function

    Public Overrides Function OnTranProc() As Boolean
        ' Nothing is exported when the input check fails.
        If Me.OnCheckInput = False Then Exit Function
        ' pAvi is created here, before GetNode; OnMyTranProc and the OnTran functions use it
        ' without creating it. It is also stored as mFormInfo.TranPgr.
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)
        mFormInfo.TranPgr = pAvi
        Dim iStepArr As New p8Form.clsProStep(Me)

        Call pAvi.xSetProgressStep(iStepArr.OnGetSetp, 0)
        Call GetNode(Me.TVItems)
        ' Runs after every checked set has been passed to iniTranPar.
        Call OnTranBatchOK()
    End Function

    ''' <summary>
    ''' Exports one set. Each step runs only if CheckExportFile lists its file type, in this order:
    ''' periods, project types, projects, accounts, balances, vouchers. A failing or stopped step
    ''' returns at once without OnExportOK. Returns True only after OnExportOK.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        Dim mExports As Boolean = False
        CurYear = iCurYear : BegPeriod = iBegPeriod : EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 3

        mExports = False
        pAvi.xSetTipText("正在创建主文件...")
        ' sID comes from the latest OnLoadYear, which iniTranPar runs for this set just before the
        ' batch.
        m_Table = Format(CurYear, "0000") & Format(xFormat(sID, clsComm.iDataFormat.iString), "000")

        '创建主文件
        If mExportClass.xExportDefineFile(Me.m_ClsMenu, sExportPath, mFormInfo.eDataBaseType, iExportInfo, EndPeriod - BegPeriod + 1, CurYear, BegPeriod, EndPeriod) = False Then
            GoTo l_exit
        End If

        Call pAvi.xAddStep()

        If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
            If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then '期间表    '101
                If Not OnTranPeriod() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then '核算类型表    '109
                If Not OnTranProjectType() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then '项目信息表    '108
                If Not OnTranProject() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then '会计科目表    '104
                If Not OnTranAccount() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then '科目余额表    '105
                If Not OnTranGLBal() Then Exit Function
            End If

            If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then '凭证分录表    '106
                If Not OnTranGLVoucher() Then Exit Function
            End If
        End If

        Call mExportClass.OnExportOK()
        mExports = True

        Return mExports
l_exit:
    End Function

    '期间表
    Private Function OnTranPeriod() As Boolean
        Dim str1 As String = ""
        OnTranPeriod = False
        ' Always writes 12 monthly periods for CurYear, whatever the chosen period range.
        If Not mExportClass.xExportPeriod(sExportPath, clsComm.ePeriodType.iPeriodMonth, 12, 0, CurYear, pAvi, mFormInfo.MyP8Client) Then
            GoTo l_exit
        End If
        ' A stop request from the progress bar makes the step return False, which ends
        ' OnMyTranProc.
        If pAvi.xStoped Then GoTo l_exit
        pAvi.xAddStep()
        Return True
l_exit:
    End Function

    '项目类型
    Private Function OnTranProjectType() As Boolean
        Dim str1 As String = ""
        OnTranProjectType = False

        ' iMaxProjectCount is the three project columns that OnTranProject, OnTranAccount,
        ' OnTranGLBal and OnTranGLVoucher also pass.
        iMaxProjectCount = 3
        ' Three fixed project types with codes W, B and G; DISTINCT over sys000 gives one row each
        ' only if sys000 has at least one row. The same codes are used in OnTranProject and
        ' OnTranAccount.
        str1 = "SELECT distinct 'W'"
        str1 &= ",'往来核算' from sys000"
        str1 &= " Union All"
        str1 &= " SELECT distinct 'B'"
        str1 &= ",'部门核算' from sys000"
        str1 &= " Union All"
        str1 &= " SELECT distinct 'G'"
        str1 &= ",'个人核算' from sys000"
        str1 &= " ORDER BY 1"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProjectType, mFormInfo.MyP8Client, str1, pAvi) Then
            GoTo l_exit
        End If
        If pAvi.xStoped Then GoTo l_exit
        pAvi.xAddStep()

        Return True
l_exit:
    End Function
    Private Function OnTranProject() As Boolean
        '项目信息表
        Dim str1 As String = ""
        OnTranProject = False

        ' Union of the three tables with suffixes K4, K1 and K2, tagged W, B and G. Each row is
        ' type, code, name, an empty field and two 1s, sorted by type and then code.
        str1 = "select 'W',KHBH"
        str1 &= ",KHName,'',1,1"
        str1 = str1 & " from " & m_Table & "K4"
        str1 &= " Union All"
        str1 &= " select 'B',bm"
        str1 &= ",mc,'',1,1"
        str1 = str1 & " from " & m_Table & "K1"
        str1 &= " Union All"
        str1 &= " select 'G',bm"
        str1 &= ",mc,'',1,1"
        str1 = str1 & " from " & m_Table & "K2"
        str1 &= " order by 1,2"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportProject, mFormInfo.MyP8Client, str1, pAvi, False, iMaxProjectCount) Then
            GoTo l_exit
        End If
        If pAvi.xStoped Then GoTo l_exit
        pAvi.xAddStep()

        Return True
l_exit:
    End Function
    Private Function OnTranAccount() As Boolean
        '会计科目代码表
        Dim str1 As String = ""
        Dim str2 As String = ""
        OnTranAccount = False

        str1 = "SELECT a.kmbm"
        str1 &= ",a.kmmc"
        str1 &= ",b.ID"
        ' Direction is 1 when YEFX is 'J', otherwise -1. The next expression counts the project
        ' flags that are set. The three columns after it fill slots W, B and G in that fixed
        ' position, or leave them empty. For example, USE_KH 'Y' and USE_ZY 'Y' give 2, 'W', ''
        ' and 'G'.
        str1 &= ",iif(YEFX= 'J',1,-1)"
        str1 &= ",iif(USE_KH= 'Y',1,0)+iif(USE_BM= 'Y',1,0)+iif(USE_ZY= 'Y',1,0)"
        str1 &= ",iif(USE_KH= 'Y','W','')"
        str1 &= ",iif(USE_BM= 'Y','B','')"
        str1 &= ",iif(USE_ZY= 'Y','G','')"

        str1 &= " FROM " & m_Table & "K8 as a"
        ' Left join, so an account whose KMLB has no match in K0 still exports, with a null type
        ' ID.
        str1 &= " Left Join " & m_Table & "K0 as b"
        str1 &= " On a.KMLB = b.dm"
        str1 &= " Order By a.kmbm"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportAccount, mFormInfo.MyP8Client, str1, pAvi, False, iMaxProjectCount) Then
            GoTo l_exit
        End If
        If pAvi.xStoped Then GoTo l_exit
        pAvi.xAddStep()

        Return True
l_exit:
    End Function
    Private Function OnTranGLBal() As Boolean
        '科目余额表
        Dim str1 As String = ""
        Dim i As Integer
        OnTranGLBal = False
        ' Per-period form: one query per period, with column names built from the period number.
        ' Period 3 reads opening ZYE2 and SYE2 and movements ZYJ3, ZYD3, SYJ3 and SYD3. The
        ' opening values are multiplied by the account's direction.
        If OnIsZZGLBal(mFormInfo) Then
            For i = BegPeriod To EndPeriod
                str1 = "SELECT y.KMBM, "
                str1 = str1 & i
                '期初
                str1 = str1 & ",iif(b.YEFX='J',1,-1) * y.ZYE" & i - 1 & " as Bal"
                str1 = str1 & ",iif(b.YEFX='J',1,-1) * s.SYE" & i - 1 & " as Qty"
                '本期
                str1 = str1 & ",y.ZYJ" & i
                str1 = str1 & ",y.ZYD" & i
                str1 = str1 & ",s.SYJ" & i
                str1 = str1 & ",s.SYD" & i

                str1 = str1 & " FROM (" & m_Table & "KB as y "
                str1 = str1 & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm ) "
                str1 = str1 & " LEFT JOIN " & m_Table & "KA as s on s.KMBM=y.KMBM "
                str1 &= " where y.ZWBZL = '$$$'"
                str1 &= " order by 1,2"

                ' The sixth argument is False only for the first period and True for the later
                ' ones.
                If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, str1, pAvi, i > BegPeriod) Then
                    GoTo l_exit
                End If
                If pAvi.xStoped Then GoTo l_exit
            Next
            ' Only one progress step is added for all periods.
            pAvi.xAddStep()
        Else
            ' Single-query form: opening balances at period BegPeriod - 1 (BegPeriod 1 reads ZYE0,
            ' KZYE0, BZYE0 and ZZYE0). The four unioned parts give totals (KB/KA), customer
            ' (KE/KD), department (KH/KG) and personal (KK/KJ) rows. In each part the two unused
            ' project columns hold '无', and in the total rows all three are empty.
            str1 = "SELECT y.KMBM "
            str1 = str1 & ",'' as fCustID"
            str1 = str1 & ",'' as fBMID"
            str1 = str1 & ",'' as fZYID"
            '期初
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * y.ZYE" & BegPeriod - 1 & " as Bal"
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * s.SYE" & BegPeriod - 1 & " as Qty"

            str1 = str1 & " FROM (" & m_Table & "KB as y "
            str1 = str1 & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm ) "
            str1 = str1 & " LEFT JOIN " & m_Table & "KA as s on s.KMBM=y.KMBM "
            str1 &= " where y.ZWBZL = '$$$'"

            str1 &= " Union All"

            str1 &= " SELECT y.KMBM "
            str1 = str1 & ",y.KHBM as fCustID"
            str1 = str1 & ",'无' as fBMID"
            str1 = str1 & ",'无' as fZYID"
            '期初
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * y.KZYE" & BegPeriod - 1 & " as Bal"
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * s.KSYE" & BegPeriod - 1 & " as Qty"

            str1 = str1 & " FROM (" & m_Table & "KE as y"
            str1 = str1 & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm )"
            str1 = str1 & " LEFT JOIN " & m_Table & "KD as s on y.KMBM=s.KMBM and y.KHBM=s.KHBM"
            str1 &= " where y.KZWBZL = '$$$'"

            str1 &= " Union All"

            str1 &= " SELECT y.KMBM "
            str1 = str1 & ",'无' as fCustID"
            str1 = str1 & ",y.BMBM as fBMID"
            str1 = str1 & ",'无' as fZYID"
            '期初
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * y.BZYE" & BegPeriod - 1 & " as Bal"
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * s.BSYE" & BegPeriod - 1 & " as Qty"

            str1 = str1 & " FROM (" & m_Table & "KH as y"
            str1 = str1 & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm )"
            str1 = str1 & " LEFT JOIN " & m_Table & "KG as s on y.KMBM=s.KMBM and y.BMBM=s.BMBM"
            str1 &= " where y.BZWBZL = '$$$'"

            str1 &= " Union All"

            str1 &= " SELECT y.KMBM "
            str1 = str1 & ",'无' as fCustID"
            str1 = str1 & ",'无' as fBMID"
            str1 = str1 & ",y.ZYBM as fZYID"
            '期初
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * y.ZZYE" & BegPeriod - 1 & " as Bal"
            str1 = str1 & ",iif(b.YEFX='J',1,-1) * s.ZSYE" & BegPeriod - 1 & " as Qty"

            str1 = str1 & " FROM (" & m_Table & "KK as y"
            str1 = str1 & " left join " & m_Table & "K8 as b on y.KMBM=b.kmbm )"
            str1 = str1 & " LEFT JOIN " & m_Table & "KJ as s on y.KMBM=s.KMBM and y.ZYBM=s.ZYBM"
            str1 &= " where y.ZZWBZL = '$$$'"

            str1 &= " order by 1,2"
            If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLBal, mFormInfo.MyP8Client, str1, pAvi, False, iMaxProjectCount) Then
                GoTo l_exit
            End If
            If pAvi.xStoped Then GoTo l_exit
            pAvi.xAddStep()
        End If

        Return True
l_exit:
    End Function
    Private Function OnTranGLVoucher() As Boolean
        '凭证分录表
        Dim str1 As String = ""
        OnTranGLVoucher = False
        ' The first column is always NULL. The date text is CurYear followed by a two-digit month
        ' and day, so yue 3 and ri 5 give the year then "-03-05".
        str1 = "SELECT iif(1=1,NULL,0)"
        str1 = str1 & ",'" & CurYear & "-' + Format(m.yue,'00') + '-' + Format(m.ri,'00')"
        str1 &= ",m.Yue"
        str1 &= ",p.mc"
        str1 &= ",m.pdh"
        str1 &= ",b.fjzs"
        str1 &= ",m.kmh"

        str1 &= ",m.khbm"
        str1 &= ",m.bmbm"
        str1 &= ",m.zybm"
        str1 &= ",m.zy"
        ' Amount and quantity are split into debit and credit columns by jd: 'J' puts the value in
        ' the debit column and 0 in the credit column, and any other value does the reverse.
        str1 &= ",iif(m.jd = 'J',m.je,0)"
        str1 &= ",iif(m.jd = 'J',0,m.je)"
        str1 &= ",iif(m.jd = 'J',m.sl,0)"
        str1 &= ",iif(m.jd = 'J',0,m.sl)"
        str1 &= ",b.jzr"

        str1 = str1 & " from (" & m_Table & "P2 AS b "
        ' Lines are joined to their voucher header on number, category and month, and to P0 for
        ' the category name.
        str1 = str1 & " INNER JOIN " & m_Table & "P1 AS m ON b.pdh = m.pdh AND b.lb = m.lb AND b.yue = m.yue)"
        str1 = str1 & " INNER JOIN " & m_Table & "P0 AS p ON p.dm = m.lb"

        ' Only months from BegPeriod to EndPeriod, both included, are exported.
        str1 &= " where m.yue between " & BegPeriod & " and " & EndPeriod
        str1 &= " order by m.yue,m.lb,m.pdh,m.bh"

        If Not mExportClass.xExport_ToFile(sExportPath, clsExportTran.eExportFileType.iExportGLVoucher, mFormInfo.MyP8Client, str1, pAvi, False, iMaxProjectCount) Then
            GoTo l_exit
        End If
        If pAvi.xStoped Then GoTo l_exit
        pAvi.xAddStep()

        Return True
l_exit:
    End Function

#Region "公共应用程序"
    ''' <summary>
    ''' True when the file type is in the list of chosen export file types; each export step in
    ''' OnMyTranProc runs only when this returns True.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
#End Region

End Class
