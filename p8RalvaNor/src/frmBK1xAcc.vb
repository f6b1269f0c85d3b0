' Collects financial data from an Access-based accounting package and writes it out through the
' shared export class. The account-set file is found through the registry; its bracketed sections
' are expanded into one row per existing yearly .mdb, or a single chosen .mdb becomes one row.
' Each row becomes a tree node whose Tag holds the DataRow. Selecting a node builds m_sConn and
' loads years and periods from BaseInf. OnTranProc walks the checked leaf nodes, rebuilding the
' connection for each and calling OnTranBatch, while OnMyTranProc writes the definition file and
' then the period, category, project, account, balance and voucher exports in that order.
Imports CommLib

Public Class frmBK1xAcc
    ''' <summary>
    ''' Holds the collector settings handed to the base form, and its MyP8Client runs every query
    ''' here; the client's ConnectionString is reassigned from m_sConn before queries.
    ''' </summary>
    Private mFormInfo As New p8Form.clsForm
    Private m_sFile As String = ""
    ''' <summary>
    ''' DataRow taken from the chosen tree node's Tag; column 2 (Database) supplies mDBName.
    ''' </summary>
    Private vAcct As DataRow
    ''' <summary>
    ''' Created in OnTranProc; every export step checks xStoped and calls xAddStep, so the steps
    ''' rely on OnTranProc having created it first.
    ''' </summary>
    Private pAvi As clsProgress
    Private lPeriodCount As Integer      '期数
    Private lDays As Integer
    ''' <summary>
    ''' Year and period range start from the shared globals and are reloaded from them at the start
    ''' of each OnMyTranProc; BegPeriod and EndPeriod bound the KJQID filters of the period, balance
    ''' and voucher queries.
    ''' </summary>
    Private CurYear As Integer = iCurYear
    Private BegPeriod As Integer = iBegPeriod
    Private EndPeriod As Integer = iEndPeriod
    ''' <summary>
    ''' Copied from mFormInfo.eDataBaseType in OnLoadTree before the loaders run, and written into
    ''' the DBType column of every loaded row.
    ''' </summary>
    Private m_DataBaseType As DBExpand.eDataBaseType = DBExpand.eDataBaseType.eDB_Access
    Private iExportInfo As ArrayList = mArrExportInfo

    ''' <summary>
    ''' Passed as the count argument to the project, account, voucher and single-query balance
    ''' exports.
    ''' </summary>
    Private iMaxProjectCount As Integer      '最大辅助核算项目个数
    Private mDBName As String = ""
    ''' <summary>
    ''' Built in OnLoadTreeItem or iniTranPar from the node's database path; OnLoadYear and
    ''' OnLoadPeriod assign it to the client, so it must be built before they run.
    ''' </summary>
    Private m_sConn As String

    ''' <summary>
    ''' The base is called once with Nothing, then mFormInfo is filled and handed over: local-file
    ''' collection, financial export info only, Access only, an account file named bkzwsys.bok and
    ''' data files matching bkzw*.MDB.
    ''' </summary>
    Public Overrides Sub OnP8Start(ByVal vClsForm As p8Form.clsForm)
        MyBase.OnP8Start(Nothing)
        mFormInfo.eCollectType = clsComm.eCollectType.LocalFile
        mFormInfo.IntArrExportInfo = {clsComm.eExportInfo.iExportInfo_Fin}
        mFormInfo.IntArrDataBaseType = {DBExpand.eDataBaseType.eDB_Access}
        mFormInfo.AcctUsePath = False
        mFormInfo.AcctFile = "bkzwsys.bok"

        mFormInfo.AcctFileCaption = "博科帐套文件 (bkzwsys.bok)"

        mFormInfo.DataUsePath = False
        mFormInfo.DataFile = "bkzw*.MDB"
        mFormInfo.DataFileCaption = "博科数据文件"
        MyBase.OnP8Start(mFormInfo)
    End Sub


    ''' <summary>
    ''' Returns an empty list unless both the install path and the version are set under the HKCU
    ''' key; otherwise it returns one Hashtable with sName as the version and sPara as the full path
    ''' to bkzwsys.bok.
    ''' </summary>
    Public Overrides Function OnP8Search() As ArrayList
        Dim htP8Search As New Hashtable
        Dim arrP8Search As New ArrayList
        Dim i As Integer
        Dim sPara As String = ""
        sPara = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\BOKE\BKZW\General", "InstallPath", "")
        sName = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\BOKE\BKZW\Version", "Version", "")
        If sPara <> "" And sName <> "" Then
            ' The trailing backslash is trimmed so the join below adds exactly one, e.g. "C:\App\"
            ' becomes "C:\App\bkzwsys.bok".
            If Microsoft.VisualBasic.Right(sPara, 1) = "\" Then
                sPara = Microsoft.VisualBasic.Left(sPara, Microsoft.VisualBasic.Len(sPara) - 1)
            End If
            sPara &= "\bkzwsys.bok"
            ' The entry is still added when the file is missing, with sPara empty, so the version
            ' is reported without a path.
            If Not System.IO.File.Exists(sPara) Then
                sPara = ""
            End If
            htP8Search.Add("sName", sName)
            htP8Search.Add("sPara", sPara)
            arrP8Search.Add(htP8Search)
        End If
        Return arrP8Search
    End Function


    ''' <summary>
    ''' An empty StartPara falls back to the registry install path plus bkzwsys.bok. The result is
    ''' True only when that file exists, in which case the path is stored as the account file and
    ''' shown in cobServer. Any runtime error jumps to L0 and returns False.
    ''' </summary>
    Public Overrides Function OnAutoSearch(ByVal StartPara As String) As Boolean
        On Error GoTo L0
        Dim pass As Byte
        Dim bEqual As Boolean
        OnAutoSearch = False
        If StartPara = "" Then
            StartPara = clsReg.RegGetValue(clsReg.eHKEY_Area.HKEY_CURRENT_USER, "Software\BOKE\BKZW\General", "InstallPath", "")
            If Microsoft.VisualBasic.Right(StartPara, 1) = "\" Then
                StartPara = Microsoft.VisualBasic.Left(StartPara, Len(StartPara) - 1)
            End If
            StartPara &= "\bkzwsys.bok"
        End If

        If StartPara <> "" Then

            If System.IO.File.Exists(StartPara) Then
                mFormInfo.mAcctFile = StartPara                    '普通会计帐套位置
                cobServer.Text = StartPara
                OnAutoSearch = True
            End If
        End If
        Exit Function
L0:
    End Function

    ''' <summary>
    ''' Reads the account-set file line by line in the system default encoding. Each "[name]" line
    ''' starts a section whose UnitName, Path, BeginYear and ThisYear keys are read with
    ''' xReadProFile. Every year in that range whose Path\bkzwNNNN.mdb exists becomes one row. For
    ''' example, section [001] with BeginYear 7 and ThisYear 9 checks bkzw0007.mdb to bkzw0009.mdb.
    ''' </summary>
    Private Function OnLoadAcctFile(ByVal sFile As String) As DataTable
        On Error GoTo L0
        Dim tmpReader As New System.IO.StreamReader(sFile, System.Text.Encoding.Default)
        Dim tmp As String
        Dim tmpZTDir As String
        Dim tmpBeginPeriod As Long '开始期数
        Dim tmpEndPeriod As Long '最后期数
        Dim i As Long
        Dim tmpDB As String
        Dim tmpZTBh As String
        Dim tmpZTName As String
        Dim tmpZTDir1 As String
        Dim dt As New DataTable
        ' The empty table is assigned first, so on an error the message is shown at L0 and this
        ' empty table is returned.
        OnLoadAcctFile = dt
        Dim tmpDt As New DataTable
        ' Column order matters: OnLoadTree reads item 5 (DispName) and OnLoadTreeItem reads item 2
        ' (Database).
        tmpDt.TableName = "AcctData"
        tmpDt.Columns.Add("ZtBh")
        tmpDt.Columns.Add("ZtName")
        tmpDt.Columns.Add("Database")
        tmpDt.Columns.Add("ServerName")
        tmpDt.Columns.Add("DBType")
        tmpDt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        tmpDt.Columns.Add("DispName")
        Do While tmpReader.Peek > -1
            tmp = tmpReader.ReadLine
            If Microsoft.VisualBasic.Left(tmp, 1) = "[" And Microsoft.VisualBasic.Right(tmp, 1) = "]" Then
                tmpZTDir = Mid(tmp, 2, Len(tmp) - 2) '帐套编号
                tmpZTName = DBExpand.xReadProFile(sFile, tmpZTDir, "UnitName") '帐套名
                tmpZTDir1 = DBExpand.xReadProFile(sFile, tmpZTDir, "Path") '帐套路径
                tmpBeginPeriod = clsComm.xFormat(DBExpand.xReadProFile(sFile, tmpZTDir, "BeginYear"), clsComm.iDataFormat.iInteger, Nothing, 0)
                tmpEndPeriod = clsComm.xFormat(DBExpand.xReadProFile(sFile, tmpZTDir, "ThisYear"), clsComm.iDataFormat.iInteger, Nothing, 0)
                ' When ThisYear is below BeginYear, only BeginYear is scanned.
                If tmpEndPeriod < tmpBeginPeriod Then
                    tmpEndPeriod = tmpBeginPeriod
                End If
                If Microsoft.VisualBasic.Right(tmpZTDir1, 1) = "\" Then
                    tmpZTDir1 = Microsoft.VisualBasic.Left(tmpZTDir1, Microsoft.VisualBasic.Len(tmpZTDir1) - 1)
                End If
                For i = tmpBeginPeriod To tmpEndPeriod
                    ' The year is zero-padded to four digits, so 7 gives bkzw0007.mdb.
                    tmpDB = tmpZTDir1 & "\bkzw" & Format(i, "0000") & ".mdb"
                    If System.IO.File.Exists(tmpDB) Then
                        Dim tmpR As DataRow = tmpDt.NewRow      '新增一行
                        tmpR("ZtBh") = tmpZTDir
                        tmpR("ZtName") = tmpZTName
                        tmpR("Database") = tmpDB
                        ' This is whatever cobServer shows, which OnAutoSearch sets to the account
                        ' file path.
                        tmpR("ServerName") = cobServer.Text '摘取服务器名称
                        tmpR("DBType") = m_DataBaseType
                        ' Gives display text such as "001|Name(8)"; iniTranPar later takes the
                        ' part after "|" as the company name.
                        tmpR("DispName") = tmpZTDir & "|" & tmpZTName & "(" & i & ")"
                        tmpDt.Rows.Add(tmpR)
                    End If
                Next
            End If
        Loop
        tmpReader.Close()
        OnLoadAcctFile = tmpDt
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Returns Nothing when the file does not exist. Otherwise it returns a one-row table with the
    ''' same columns as OnLoadAcctFile, a fixed ZtBh of "01", and the file name without extension as
    ''' the name.
    ''' </summary>
    Private Function OnLoadDataFile(ByVal sFile As String) As DataTable
        Dim dt As DataTable = Nothing
        Dim retDt As DataTable
        Dim tmpR As DataRow
        If Not System.IO.File.Exists(sFile) Then
            Exit Function
        End If

        retDt = New DataTable
        retDt.TableName = "AcctData"
        retDt.Columns.Add("ZtBh")
        retDt.Columns.Add("ZtName")
        retDt.Columns.Add("Database")
        retDt.Columns.Add("ServerName")
        retDt.Columns.Add("DBType")
        retDt.Columns("DBType").DataType = GetType(DBExpand.eDataBaseType)
        retDt.Columns.Add("DispName")
        If System.IO.File.Exists(sFile) Then
            tmpR = retDt.NewRow      '新增一行
            tmpR("ZtBh") = "01"
            tmpR("ZtName") = clsComm.xGetFileNameWOExt(sFile)
            tmpR("Database") = sFile
            tmpR("ServerName") = cobServer.Text '摘取服务器名称
            tmpR("DBType") = m_DataBaseType
            tmpR("DispName") = "01" & "|" & clsComm.xGetFileNameWOExt(sFile)
            retDt.Rows.Add(tmpR)
        End If
        dt = retDt

        OnLoadDataFile = dt
    End Function

    ''' <summary>
    ''' The base is cleared with 0,0 first. Distinct DQ_Year/KJQS pairs are read from BaseInf,
    ''' ordered by year, and the first and last years become the range; rows for years 7 and 8 give
    ''' 7 to 8.
    ''' </summary>
    Public Overrides Function OnLoadYear(ByVal iStartYear As Integer, ByVal iEndYear As Integer) As Boolean
        MyBase.OnLoadYear(0, 0)
        On Error GoTo L0
        Dim tmpSql As String
        tmpSql = "Select DISTINCT DQ_Year ,KJQS  "
        tmpSql &= " from BaseInf"
        tmpSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = tmpSql
        Dim dT As DataTable = mFormInfo.MyP8Client.GetDataTable
        ' These GoTo L1 jumps land inside the If branch, so missing rows and non-positive values
        ' share the message, and the base then receives the unchanged 0,0 arguments.
        If IsNothing(dT) OrElse dT.Rows.Count = 0 Then GoTo L1
        If dT.Rows(0).Item(0) <= 0 Then GoTo L1
        If dT.Rows(0).Item(1) <= 0 Then
L1:
            MsgBox("博科财务软件当前年度信息丢失!", MsgBoxStyle.Critical, "")
        Else
            iStartYear = dT.Rows(0).Item(0)
            iEndYear = dT.Rows(dT.Rows.Count - 1).Item(0)
        End If
        MyBase.OnLoadYear(iStartYear, iEndYear)

        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' Builds the period list from the first BaseInf row. When its current year DQ_Year equals the
    ''' start year QY_Year, periods start at QY_KJQ, otherwise at 1, and they run up to KJQS. When
    ''' data is missing, the base receives an empty list.
    ''' </summary>
    Public Overrides Function OnLoadPeriod(ByVal arrPeriod As ArrayList) As Boolean
        On Error GoTo L0
        Dim i As Integer
        Dim j As Integer
        Dim bPeriod() As Integer
        Dim tmpSql As String
        Dim dT As DataTable = Nothing
        Dim dTBegEnd As DataTable = Nothing
        MyBase.OnLoadPeriod(Nothing)
        Dim iLbound As Integer      '数组下标
        Dim iUbound As Integer      '数组上限
        Dim iBegKJQ As Integer      '起始会计期
        Dim arrKJQ As New ArrayList
        CurYear = mFormInfo.iBegYear
        tmpSql = "Select  DQ_Year ,KJQS ,QY_Year, QY_KJQ   "
        tmpSql &= " from BaseInf"
        tmpSql &= " order by 1"
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        mFormInfo.MyP8Client.CommandText = tmpSql
        dT = mFormInfo.MyP8Client.GetDataTable

        If IsNothing(dT) OrElse dT.Rows.Count = 0 Then GoTo L1
        If dT.Rows(0).Item(0) <= 0 Then GoTo L1
        If dT.Rows(0).Item(1) <= 0 Then
L1:
            MsgBox("博科财务软件当前期间信息丢失!", MsgBoxStyle.Critical, "")
        Else
            If dT.Rows(0).Item(0) = dT.Rows(0).Item(2) Then
                iBegKJQ = clsComm.xFormat(dT.Rows(0).Item(3), clsComm.iDataFormat.iInteger, Nothing, 0)
            Else
                iBegKJQ = 1
            End If
            ' With KJQS 12 and a start period of 4, iUbound is 8, giving nine periods from 4 to
            ' 12; a start period above KJQS makes the loop run zero times.
            iUbound = clsComm.xFormat(dT.Rows(0).Item(1), clsComm.iDataFormat.iInteger, Nothing, 0) - iBegKJQ
            For i = 0 To iUbound
                arrKJQ.Add(iBegKJQ + i)
            Next
        End If

        MyBase.OnLoadPeriod(arrKJQ)
        Exit Function
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Function

    ''' <summary>
    ''' In account style the rows come from mFormInfo.mAcctFile, not the passed sFile; otherwise
    ''' sFile is loaded as a single data file. Each row becomes a top-level node with DispName as
    ''' its text and the DataRow as its Tag, and the first account is then selected.
    ''' </summary>
    Public Overrides Sub OnLoadTree(ByVal sFile As Object)
        On Error GoTo L0
        ' This must come before either loader, since both write m_DataBaseType into the DBType
        ' column.
        m_DataBaseType = mFormInfo.eDataBaseType
        TVItems.Nodes.Clear()
        Dim dt As DataTable = Nothing
        m_sFile = sFile
        If mFormInfo.eCollectStyle = clsComm.eCollectStyle.eAcct Then
            dt = OnLoadAcctFile(mFormInfo.mAcctFile)
        Else
            dt = OnLoadDataFile(sFile)
        End If

        '加载TreeList控件
        Dim i As Integer
        Dim tmpNode As TreeNode
        Dim r As DataRow

        Dim S As String

        Dim R1 As DataRow
        For i = 0 To dt.Rows.Count - 1
            tmpNode = TVItems.Nodes.Add(dt.Rows(i).Item(5))
            tmpNode.Tag = dt.Rows(i)
        Next
        Me.TVItems.ExpandAll()
        OnSelectFristAcct(TVItems)
        Exit Sub
L0:
        MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub


    ''' <summary>
    ''' Acts only on nodes tagged with a DataRow. The connection string comes from the configured
    ''' account server when bolConWithServer is set, otherwise from the IP, instance and port boxes.
    ''' Years are then loaded before periods.
    ''' </summary>
    Public Overrides Sub OnLoadTreeItem(ByVal e As System.Windows.Forms.TreeNode)
        If e.Tag.GetType Is GetType(DataRow) Then
            vAcct = e.Tag
            mDBName = vAcct.Item(2)
            Me.txtCustName.Text = e.Text
            If bolConWithServer = True Then
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            Else
                m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
            End If

            mFormInfo.MyP8Client.ConnectionString = m_sConn
            '初始化年份期间
            OnLoadYear(0, 0)
            OnLoadPeriod(Nothing)
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Recursive. Each checked leaf tagged with a DataRow is exported through iniTranPar; any other
    ''' node is searched for children. The parameter is late-bound, so it accepts both the TreeView
    ''' and a TreeNode, since both expose Nodes. The result is True only when a match is found
    ''' directly at this level; results of recursive calls are ignored.
    ''' </summary>
    Private Function GetNode(ByVal e) As Boolean
        Dim nd As TreeNode
        For Each nd In e.Nodes
            If nd.Checked AndAlso nd.Nodes.Count = 0 _
            AndAlso nd.Tag.GetType Is GetType(DataRow) Then
                GetNode = True
                iniTranPar(nd)
            Else
                GetNode(nd)
            End If
        Next
    End Function

    ''' <summary>
    ''' Repeats OnLoadTreeItem's connection setup for the given node and then calls OnTranBatch, so
    ''' each checked account is exported against its own database.
    ''' </summary>
    Private Function iniTranPar(ByVal e As System.Windows.Forms.TreeNode) As Boolean
        vAcct = e.Tag
        mDBName = vAcct.Item(2)
        '获取公司名称
        If InStr(e.Text, "|") > 0 Then
            sCompanyName = Trim(Split(e.Text, "|")(1))
        Else
            sCompanyName = Trim(e.Text)
        End If
        '目标数据库
        '初始化转账参数
        If bolConWithServer = True Then
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, mFormInfo.AcctServer, "", "", mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        Else
            m_sConn = DBExpand.xGetConntionString(ConfigData, mFormInfo.eDataBaseType, mDBName, txtIP.Text, txtInstance.Text, txtPort.Text, mFormInfo.AcctUid, mFormInfo.AcctPwd, "", "", "")
        End If
        mFormInfo.MyP8Client.ConnectionString = m_sConn
        OnTranBatch()
    End Function

    ''' <summary>
    ''' Stops when OnCheckInput fails. Otherwise it creates a single-bar progress object, shares it
    ''' through mFormInfo.TranPgr, and sets the step count from clsProStep. It then exports every
    ''' checked account through GetNode before calling OnTranBatchOK.
    ''' </summary>
    Public Overrides Function OnTranProc() As Boolean
        If OnCheckInput() = False Then
            Exit Function
        End If

        '处理进度条
        pAvi = New clsProgress(clsProgress.iProgressBarType.iOneBar, Me)

        '设置收集进度接口
        mFormInfo.TranPgr = pAvi

        Dim tmpcls As New p8Form.clsProStep(Me)
        pAvi.xSetProgressStep(tmpcls.OnGetSetp, 0)
        GetNode(Me.TVItems)
        OnTranBatchOK()

    End Function

    ''' <summary>
    ''' Reloads year, period range and export settings from the globals on each call and resets
    ''' iMaxProjectCount to 1. The definition file receives EndPeriod - BegPeriod + 1 periods, so
    ''' periods 3 to 5 give 3. A failing or stopped step exits with False and skips OnExportOK. When
    ''' financial export info is absent, no step runs but OnExportOK still runs and the result is
    ''' True.
    ''' </summary>
    Public Overrides Function OnMyTranProc() As Boolean
        OnMyTranProc = False        '处理结果初始化为失败状态
        '初始化转账参数
        CurYear = iCurYear
        BegPeriod = iBegPeriod
        EndPeriod = iEndPeriod
        sExportPath = sTmpExportPath
        iExportInfo = mArrExportInfo
        iMaxProjectCount = 1
        OnMyTranProc = False        '初始化处理状态
        pAvi.xSetTipText("正在创建主文件...")
        If Not mExportClass.xExportDefineFile(m_ClsMenu, sExportPath, _
                    mFormInfo.eDataBaseType, iExportInfo, _
                     EndPeriod - BegPeriod + 1, _
                    CurYear, _
                     BegPeriod, _
                     EndPeriod, "", 0, 0, "", "") Then
            Exit Function
        Else
            pAvi.xAddStep()
            ' The steps run in a fixed order: OnTranProjectType sets iMaxProjectCount before
            ' the later steps read it. It is also set to 1 above, for when that step is not run.
            If iExportInfo.Contains(clsComm.eExportInfo.iExportInfo_Fin) Then
                If CheckExportFile(clsExportTran.eExportFileType.iExportPeriod) Then
                    If Not OnTranPeriod() Then Exit Function
                End If

                If CheckExportFile(clsExportTran.eExportFileType.iExportProjectType) Then
                    '科目类别导出
                    If Not OnTranProjectType() Then Exit Function
                End If

                If CheckExportFile(clsExportTran.eExportFileType.iExportProject) Then
                    '将辅助核算项目作为科目处理
                    If Not OnTranProject() Then Exit Function
                End If

                If CheckExportFile(clsExportTran.eExportFileType.iExportAccount) Then
                    '科目
                    If Not OnTranAccount() Then Exit Function
                End If
                If CheckExportFile(clsExportTran.eExportFileType.iExportGLBal) Then
                    '科目数据
                    If Not OnTranGLBal() Then Exit Function
                End If

                If CheckExportFile(clsExportTran.eExportFileType.iExportGLVoucher) Then
                    '凭证数据
                    If Not OnTranGLVoucher() Then Exit Function
                End If
            End If
            mExportClass.OnExportOK()
            OnMyTranProc = True
        End If
    End Function

    ''' <summary>
    ''' Exports the KJQ rows in the chosen range. Start and end dates stored as yyyymmdd text are
    ''' rebuilt as yyyy-mm-dd with LEFT/MID/RIGHT. The step counts as done only when the export
    ''' succeeds and the user has not stopped.
    ''' </summary>
    Private Function OnTranPeriod() As Boolean
        Dim tmpSQL As String = ""
        OnTranPeriod = False
        tmpSQL = "Select KJQID"
        tmpSQL &= ",LEFT(QS_Date,4)+'-'+MID(QS_Date,5,2)+'-'+RIGHT(QS_Date,2)"
        tmpSQL &= ",LEFT(JZ_Date,4)+'-'+MID(JZ_Date,5,2)+'-'+RIGHT(JZ_Date,2)"
        tmpSQL &= " from kjq"
        tmpSQL &= " where KJQID between " & BegPeriod & " and " & EndPeriod
        tmpSQL &= " order by KJQID"

        If mExportClass.xExport_ToFile( _
                sExportPath, _
                clsExportTran.eExportFileType.iExportPeriod, _
                mFormInfo.MyP8Client, _
                tmpSQL, _
                pAvi, False, 1, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
            OnTranPeriod = True
        End If
    End Function

    ''' <summary>
    ''' DISTINCT on the constant columns yields one row, category '1' labelled 往来核算, when any
    ''' FZHSWLH code other than '*' with HZBZ false exists, and no row otherwise.
    ''' </summary>
    Private Function OnTranProjectType() As Boolean
        Dim tmpSQL As String = ""
        OnTranProjectType = False
        ' OnTranProject, OnTranAccount, OnTranGLBal and OnTranGLVoucher pass this count on. It
        ' is also set to 1 in OnMyTranProc, so they get 1 when the category step does not run.
        iMaxProjectCount = 1    '最大值为辅助核算项目的个数

        tmpSQL = "SELECT distinct '1','往来核算'"
        tmpSQL &= " from FZHSWLH"
        tmpSQL &= " where trim(FZHSWLH_CodeID)<>'*' and (not HZBZ)"

        If mExportClass.xExport_ToFile( _
         sExportPath, _
             clsExportTran.eExportFileType.iExportProjectType, _
        mFormInfo.MyP8Client, _
         tmpSQL, _
          pAvi, False, 1, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
            OnTranProjectType = True
        End If
    End Function

    ''' <summary>
    ''' Emits each FZHSWLH code other than '*' with HZBZ false as a project under category '1', with
    ''' its name, an empty column and two constant 1 columns, ordered by code.
    ''' </summary>
    Private Function OnTranProject() As Boolean
        Dim tmpSQL As String = ""
        OnTranProject = False
        tmpSQL = "select distinct '1'"
        tmpSQL &= " ,FZHSWLH_CodeID"
        tmpSQL &= ",Name"
        tmpSQL &= ",''"
        tmpSQL &= ",1"
        tmpSQL &= ",1"
        tmpSQL &= " from FZHSWLH"
        tmpSQL &= " where trim(FZHSWLH_CodeID)<>'*' and (not HZBZ)"
        tmpSQL &= " order by FZHSWLH_CodeID"
        If mExportClass.xExport_ToFile( _
            sExportPath, _
                clsExportTran.eExportFileType.iExportProject, _
           mFormInfo.MyP8Client, _
            tmpSQL, _
             pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
            OnTranProject = True
        End If
    End Function

    ''' <summary>
    ''' The direction column is 1 when YEFX is '借' and -1 otherwise; the WLFZZ flag is written as
    ''' 1/0 in two consecutive columns.
    ''' </summary>
    Private Function OnTranAccount() As Boolean
        Dim tmpSQL As String = ""

        OnTranAccount = False
        tmpSQL = "SELECT distinct KM_CodeID"
        tmpSQL &= ",Name"
        tmpSQL &= ",KMLBID "
        tmpSQL &= ",iif(YEFX= '借',1,-1)"
        tmpSQL &= ",iif(WLFZZ,1,0)"
        tmpSQL &= ",iif(WLFZZ,1,0)"
        tmpSQL &= " FROM KM"
        tmpSQL &= " Order By KM_CodeID"
        If mExportClass.xExport_ToFile( _
            sExportPath, _
                clsExportTran.eExportFileType.iExportAccount, _
            mFormInfo.MyP8Client, _
            tmpSQL, _
             pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
            OnTranAccount = True
        End If
    End Function

    ''' <summary>
    ''' Uses one of two modes. When OnIsZZGLBal holds, each period from BegPeriod to EndPeriod runs
    ''' one query. It takes the previous period's balance as the opening amount plus this period's
    ''' debit and credit totals, summed per account. Otherwise a single query exports the opening
    ''' balances at period BegPeriod - 1 per account and auxiliary code.
    ''' </summary>
    Private Function OnTranGLBal() As Boolean
        Dim tmpSQL As String = ""
        Dim iPeriod As Integer '迭代期数
        OnTranGLBal = False
        '可以支持辅助科目期初
        If clsFormExpand.OnIsZZGLBal(mFormInfo) Then
            For iPeriod = BegPeriod To EndPeriod
                tmpSQL = " SELECT V.KMDM , MAX(V.QJ), SUM(V.QCYE) , SUM(V.QCSL) , SUM(V.JFLJ) , SUM(V.DFLJ) , SUM(JFLJSL) , SUM(DFLJSL) "
                tmpSQL &= " FROM ( "
                tmpSQL &= " SELECT ZZ.KM_CodeID AS KMDM, "
                tmpSQL &= iPeriod & " AS QJ "
                ' The opening balance is (debit balance - credit balance) with nulls as 0, times
                ' the account direction: JFYE 500 and DFYE 200 give 300.00 for a '借' account and
                ' -300.00 otherwise.
                tmpSQL &= ",Format((iif(isnull(ZZ.JFYE),0,ZZ.JFYE) - iif(isnull(ZZ.DFYE),0,ZZ.DFYE)) * iif(KM.YEFX = '借',1,-1),'0.00') AS QCYE "
                tmpSQL &= ",Format((iif(isnull(ZZ.SLJFYE),0,ZZ.SLJFYE) - iif(isnull(ZZ.SLDFYE),0,ZZ.SLDFYE)) * iif(KM.YEFX = '借',1,-1),'0.0000') AS QCSL "
                tmpSQL &= ",0 AS JFLJ ,0 AS DFLJ , 0 AS JFLJSL , 0 AS DFLJSL "
                tmpSQL &= " FROM ZZ,km,BZ"
                tmpSQL &= " where ZZ.KM_CodeID=KM.KM_CodeID "
                tmpSQL &= " and ZZ.BZ_FHID = BZ.BZ_FHID"
                tmpSQL &= " and BZ.BWB"
                tmpSQL &= " and ZZ.FZHSXM_CodeID='*'"
                tmpSQL &= " AND ZZ.SJBZ='1'"
                tmpSQL &= " AND ZZ.KJQID= " & iPeriod - 1
                ' Both halves emit the same QJ value, so MAX(V.QJ) is simply iPeriod, and zero
                ' columns in each half let SUM merge opening and movement into one row per
                ' account.
                tmpSQL &= " UNION ALL "
                tmpSQL &= " SELECT ZZ.KM_CodeID AS KMDM, "
                tmpSQL &= iPeriod & " AS QJ "
                tmpSQL &= ",0 AS QCYE "
                tmpSQL &= ",0 AS QCSL "
                tmpSQL &= ",ZZ.JFFS AS JFLJ ,ZZ.DFFS AS DFLJ , ZZ.SLJFFS AS JFLJSL , ZZ.SLDFFS AS DFLJSL "
                tmpSQL &= " FROM ZZ,km,BZ"
                tmpSQL &= " where ZZ.KM_CodeID=KM.KM_CodeID "
                tmpSQL &= " and ZZ.BZ_FHID = BZ.BZ_FHID"
                tmpSQL &= " and BZ.BWB"
                tmpSQL &= " and ZZ.FZHSXM_CodeID='*'"
                tmpSQL &= " AND ZZ.SJBZ='1'"
                tmpSQL &= " AND ZZ.KJQID= " & iPeriod
                tmpSQL &= " )V "
                tmpSQL &= " GROUP BY V.KMDM"
                tmpSQL &= " order by 1,2"
                ' The flag argument is False only for the first period and True for later ones.
                If mExportClass.xExport_ToFile( _
                    sExportPath, _
                        clsExportTran.eExportFileType.iExportGLBal, _
                    mFormInfo.MyP8Client, _
                    tmpSQL, _
                     pAvi, iPeriod > BegPeriod, 1, "") = False Then
                    Exit Function
                Else
                    If pAvi.xStoped Then
                        Exit Function
                    End If

                End If
            Next
            ' In the per-period mode the progress advances once after all periods, not once per
            ' period.
            pAvi.xAddStep()
        Else
            tmpSQL = "SELECT ZZ.KM_CodeID"                 '科目代码
            ' An auxiliary code of '*' is exported as empty text.
            tmpSQL &= ",iif(ZZ.FZHSWLH_CodeID='*','',ZZ.FZHSWLH_CodeID)"
            tmpSQL &= ",Format((iif(isnull(ZZ.JFYE),0,ZZ.JFYE) - iif(isnull(ZZ.DFYE),0,ZZ.DFYE)) * iif(KM.YEFX = '借',1,-1),'0.00')"    '期初余额
            tmpSQL &= ",Format((iif(isnull(ZZ.SLJFYE),0,ZZ.SLJFYE) - iif(isnull(ZZ.SLDFYE),0,ZZ.SLDFYE)) * iif(KM.YEFX = '借',1,-1),'0.0000')"    '期初数量
            tmpSQL &= " FROM ZZ,km,BZ"
            tmpSQL &= " where ZZ.KM_CodeID=KM.KM_CodeID "
            tmpSQL &= " and ZZ.BZ_FHID = BZ.BZ_FHID"
            tmpSQL &= " and BZ.BWB"
            tmpSQL &= " and ZZ.FZHSXM_CodeID='*'"
            tmpSQL &= " AND ZZ.SJBZ='1'"
            tmpSQL &= " AND ZZ.KJQID= " & BegPeriod - 1
            tmpSQL &= " order by ZZ.KM_CodeID,ZZ.FZHSWLH_CodeID"
            If mExportClass.xExport_ToFile( _
             sExportPath, _
                clsExportTran.eExportFileType.iExportGLBal, _
             mFormInfo.MyP8Client, _
             tmpSQL, _
              pAvi, False, iMaxProjectCount, "") = False Then
                Exit Function
            Else
                If pAvi.xStoped Then
                    Exit Function
                End If
                pAvi.xAddStep()
            End If
        End If
        OnTranGLBal = True
    End Function

    ''' <summary>
    ''' Exports the voucher lines in the period range, skipping lines whose ZFLBZ is set, ordered by
    ''' voucher, entry and sub-entry. Inner joins keep only vouchers whose category and operator
    ''' rows exist. PZ_Date values above 2958465 are exported as empty text, and others are
    ''' converted with CDate.
    ''' </summary>
    Private Function OnTranGLVoucher() As Boolean
        Dim tmpSQL As String = ""
        OnTranGLVoucher = False
        tmpSQL = "SELECT PZFL.PZID"                 '凭证编号
        tmpSQL &= ",iif(PZ.PZ_Date>2958465,'',CDate(PZ.PZ_Date))"
        tmpSQL &= ",Format(pz.kjqid,0)"
        tmpSQL &= ",PZLB.Name"
        tmpSQL &= ",PZ.PZBH"
        tmpSQL &= ",PZ.FJS"
        tmpSQL &= ",PZFL.KM_CodeID"
        tmpSQL &= ",PZFL.FZHSWLH_CodeID"
        tmpSQL &= ",PZFL.ZY"
        tmpSQL &= ",PZFL.BBJF"
        tmpSQL &= ",PZFL.BBDF"
        tmpSQL &= ",PZFL.SLJF"
        tmpSQL &= ",PZFL.SLDF"
        tmpSQL &= ",czy.name "
        tmpSQL &= " FROM ((pz"
        tmpSQL &= " Inner Join pzlb on pz.PZLBJC_ID = PZLB.PZLBJC_ID)"
        tmpSQL &= " Inner Join pzfl on pz.pzid = pzfl.pzid) "
        tmpSQL &= " Inner Join czy on pz.CZY_CodeID = czy.CZY_CodeID "
        tmpSQL &= " WHERE (cint(PZ.KJQID) between " & BegPeriod & " and " & EndPeriod & ")"
        tmpSQL &= " and (not pzfl.ZFLBZ)"
        tmpSQL &= " order by PZFL.PZID,PZFl.FLBH,PZFL.ZFLBH"
        If mExportClass.xExport_ToFile( _
          sExportPath, _
              clsExportTran.eExportFileType.iExportGLVoucher, _
          mFormInfo.MyP8Client, _
          tmpSQL, _
           pAvi, False, iMaxProjectCount, "") = False Then
            Exit Function
        Else
            If pAvi.xStoped Then
                Exit Function
            End If
            pAvi.xAddStep()
            OnTranGLVoucher = True
        End If
    End Function

    ''' <summary>
    ''' True when the numeric value of the given file type is in
    ''' mclsExportFileType.mArrExportFileType; OnMyTranProc uses it to skip unselected steps.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mclsExportFileType.mArrExportFileType.Contains(Val(i))
    End Function
End Class
