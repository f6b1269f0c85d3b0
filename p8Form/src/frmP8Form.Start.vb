' Startup, transfer and shutdown logic for the collection form. OnStart stores the caption, export
' path and menu, then runs initbaseform to map the menu's collect format and set up the UI, then
' OnP8Start, and, when bIsSaveConfig is "Y", initsaveform to restore saved server settings,
' checked tree nodes and export options. The Load event separately restores the saved year and
' period ranges. btnTran_Click checks the tree, rebuilds mDictAcct through OnInitDictAcct, and
' calls initTranPara to copy the combo values and export choices into shared fields before
' OnTranProc runs. AnyWhere engines started by OnLoadANY are recorded in mANYServices, so
' DisposeCon and OnCloseANY can stop each one when the form closes.
Imports CommLib
Imports System.IO
Imports System.IO.File
Imports CommLib.ModPub
Imports CommLib.clsComm
Imports System.Data
Imports System.Data.OleDb
Imports System.Text
Imports CommLib.clsDoExcelVBA


Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' On Error Resume Next means a failing xFormat or file step is skipped and the remaining lines
    ''' still run, so the shared fields are always refreshed as far as possible.
    ''' </summary>
    Private Sub initTranPara()
        On Error Resume Next
        iBegYear = xFormat(cobYear.Text)
        iEndYear = xFormat(cobEndYear.Text)
        iBegPeriod = xFormat(cobBegPeriod.Text)
        iEndPeriod = xFormat(cobEndPeriod.Text)
        'init ExportInfo
        mArrExportInfo = New ArrayList
        If chkExportInfo_Fin.Checked = True Then mArrExportInfo.Add(clsComm.eExportInfo.iExportInfo_Fin)
        If chkExportInfo_FA.Checked = True Then mArrExportInfo.Add(clsComm.eExportInfo.iExportInfo_FA)
        If chkExportInfo_Inv.Checked = True Then mArrExportInfo.Add(clsComm.eExportInfo.iExportInfo_Inv)
        If chkExportInfo_Wag.Checked = True Then mArrExportInfo.Add(clsComm.eExportInfo.iExportInfo_Wag)
        ' arrAll holds positions rather than enum values: ticking Fin and Inv gives mArrExportInfo
        ' [Fin, Inv] and arrAll [0, 1]. Val returns Double, so the entries are Doubles.
        Dim arrAll As New ArrayList
        Dim i As Integer
        For i = 0 To mArrExportInfo.Count - 1
            arrAll.Add(Val(i))
        Next
        mclsExportFileType.mArrCurExportInfo = arrAll
        ' This runs after arrAll is built, so with nothing ticked mArrCurExportInfo stays empty
        ' while mArrExportInfo carries iExportInfo_Fin.
        If mArrExportInfo.Count = 0 Then mArrExportInfo.Add(clsComm.eExportInfo.iExportInfo_Fin)
        '删除日志信息
        If System.IO.File.Exists(txtExportPath.Text + "\Export.log") Then System.IO.File.Delete(txtExportPath.Text + "\Export.log")
    End Sub
    ''' <summary>
    ''' 检查用户是否选择了需要采集的项目
    ''' </summary>
    ''' <returns>False-没有勾选
    '''          True-勾选了项目 </returns>
    ''' <remarks></remarks>
    Public Function initCheckDb() As Boolean
        ' Returns False only for an empty tree, or when CheckDb fails and no node is selected.
        ' When CheckDb fails but a node is selected, that node is ticked and the function still
        ' returns True.
        initCheckDb = False
        If TVItems.Nodes.Count = 0 Then
            MsgBox("当前没有需要采集的信息 ! ", MsgBoxStyle.Exclamation)
            Exit Function
            '检查数据库是否正确连接上
        ElseIf Not CheckDb(TVItems) Then
            If Not IsNothing(TVItems.SelectedNode) Then
                TVItems.SelectedNode.Checked = True
            Else
                MsgBox("请勾选需要采集的信息 ! ", MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If
        initCheckDb = True
    End Function
    ''' <summary>
    ''' 选择第一个科目，用于同步显示帐套应收帐套应付的基本数据
    ''' </summary>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnSelectFristAcct(ByVal e) As Boolean
        OnSelectFristAcct = False
        Dim mTmp As TreeNode
        For Each mTmp In e.Nodes
            ' A childless node whose Tag is some other type goes to the Else branch, where the
            ' recursive call has no children to visit and returns False.
            If mTmp.Nodes.Count = 0 AndAlso mTmp.Tag.GetType Is GetType(DataRow) Then
                ' The table name is compared in lower case, so "AcctData" also matches. The first
                ' matching leaf in depth-first order is selected and loaded, and True propagates
                ' up through the recursive calls so every outer loop stops.
                If CType(mTmp.Tag, DataRow).Table.TableName.ToLower = "acctdata" Then
                    OnSelectFristAcct = True
                    TVItems.Select()
                    TVItems.SelectedNode = mTmp
                    OnLoadTreeItem(mTmp)
                    Exit For
                End If
            Else
                If OnSelectFristAcct(mTmp) Then
                    OnSelectFristAcct = True
                    Exit Function
                End If
            End If
        Next
    End Function
    ''' <summary>
    ''' 提交数据
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnTran_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTran.Click
        ' Any runtime error in the steps below, including inside OnTranProc, is shown as a message
        ' box instead of escaping the click handler.
        On Error GoTo ErrHand
        '先检查 有没有勾选项目
        If Not initCheckDb() Then Exit Sub
        ' The bold font is stored in mModifyNodeFont for other code in the class to use when
        ' drawing nodes.
        mModifyNodeFont = New System.Drawing.Font("宋体", 9, FontStyle.Bold, GraphicsUnit.Point, CType(134, Byte))
        ' Cleared first so OnInitDictAcct rebuilds the account set from the current ticks instead
        ' of adding to the previous run's entries.
        mDictAcct.Clear()
        '检查要采集的项目需要的科目
        If Not OnInitDictAcct(TVItems) Then Exit Sub
        '判断科目表中科目是否为空
        If mDictAcct.Count = 0 Then
            MsgBox("请勾选需要采集的信息 ! ", MsgBoxStyle.Exclamation)
        Else
            '初始化转换信息
            initTranPara()
            '文件转换总控
            OnTranProc()
        End If
        ' Puts the form back into a usable state after whichever branch ran above.
        If Me.Enabled = False Then Me.Enabled = True
        Exit Sub
ErrHand:
        MsgBox(Err.Description, MsgBoxStyle.Exclamation)
    End Sub
    ''' <summary>
    ''' 退出
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        '退出
        Me.Close()
    End Sub
    ''' <summary>
    ''' 选择数据源文件
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExportPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportPath.Click
        ' Cancelling the dialog keeps the previously entered path.
        If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtExportPath.Text = fbd.SelectedPath
        End If
    End Sub
    ''' <summary>
    ''' 初始化
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub initbaseform()
        clsComm.mEncoding = ""
        ' This is a shared property of Control, so the cross-thread check is turned off for every
        ' control in the process, not just this form.
        Control.CheckForIllegalCrossThreadCalls = False
        ' Values are compared in lower case, so "Year" and "YEAR" both match. An unrecognised
        ' value leaves m_CurCollectFormat unchanged.
        If m_ClsMenu.fCollectFormat.ToLower = "year" Then
            m_CurCollectFormat = clsMenu.eCollectFormat.Year
        ElseIf m_ClsMenu.fCollectFormat.ToLower = "quarter" Then
            m_CurCollectFormat = clsMenu.eCollectFormat.Quarter
        ElseIf m_ClsMenu.fCollectFormat.ToLower = "month" Then
            m_CurCollectFormat = clsMenu.eCollectFormat.Month
        ElseIf m_ClsMenu.fCollectFormat.ToLower = "period" Then
            m_CurCollectFormat = clsMenu.eCollectFormat.Period
        End If

        ' The third "#"-separated field becomes m_Code: "a#b#c" gives "c". Without a "#" the field
        ' is left as it was.
        If m_ClsMenu.fClass.IndexOf("#") > -1 Then m_Code = (Split(m_ClsMenu.fClass, "#"))(2)
        ConfigData = m_ClsMenu.fConfigData

        If IsNothing(m_CurCollectFormat) Then m_CurCollectFormat = clsMenu.eCollectFormat.Year

        AddHandler Me.HelpRequested, AddressOf OnLinkToHelp '绑定帮助文件

'-----------------初始化窗体功能-----------------------------------
        '设置底色、标志、标题、底边
        clsFormExpand.setFormBackgroundImage(pnRight) ' 右边panel
        clsFormExpand.setNavigateImage(picTop)  '顶边panel
        clsFormExpand.setNavigateImage(picTop.Parent)  '顶边panel
        clsFormExpand.setBottomPanel(pnBottom)  '底边panel
        clsFormExpand.setAppIcon(Me)
        cmbDisplayCheck.BackgroundImage = My.Resources.Resources.press.ToBitmap

        ' Each tool strip button is stored with its caption at this moment. setControlChecked and
        ' setClickItem later find buttons by that stored text, not by the current Text.
        m_CtrlItemHas.Add(tsItemAuto, tsItemAuto.Text)
        m_CtrlItemHas.Add(tsItemhand, tsItemhand.Text)
        txtExportPath.Text = sExportPath

        '设置标题
        lblCaption.Text = Me.Text
        clsFormExpand.setVerticalString(lblCaption)

        ' The four entries line up with cobCollectType.SelectedIndex below, which takes the enum's
        ' numeric value as the list index. Their order must therefore follow the numeric order of
        ' Year, Quarter, Month and Period.
        cobCollectType.Items.Clear()
        cobCollectType.Items.Add("按年")
        cobCollectType.Items.Add("按季")
        cobCollectType.Items.Add("按月")
        cobCollectType.Items.Add("指定期间")
        lblYear.Text = "起始年度:"
        pnYear.Visible = True

        cobCollectType.SelectedIndex = m_CurCollectFormat
        OnLoadToolControl(Nothing)

        setToolHide("")
    End Sub
    ''' <summary>
    ''' The fields must be set before initbaseform, which reads m_ClsMenu and copies sExportPath
    ''' into txtExportPath.
    ''' </summary>
    Public Sub OnStart(ByVal _sCaptionName As String, ByVal _sExportPath As String, ByVal _sStartPara As String, ByVal _clsMenu As CommLib.clsMenu)
        sCaptionName = _sCaptionName
        sExportPath = _sExportPath
        m_ClsMenu = _clsMenu

        ' initExpandObject is called only when no export class exists yet. Otherwise the existing
        ' m_CurPath is reused as sExecPath.
        If m_CureExportClass Is Nothing Then
            MyClass.initExpandObject()
        Else
            sExecPath = m_CurPath
        End If
        initbaseform()
        OnP8Start(Nothing)
        If bIsSaveConfig = "Y" Then
            initsaveform()
        End If
    End Sub
    ''' <summary>
    ''' 加载配置信息
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub initsaveform()
        ' Restores settings only in Period mode, and only when a FormFormat entry exists for this
        ' menu ID. Each key is read on its own, and an empty value leaves its control untouched.
        Dim s As String = ""
        '类型，账套，采集信息，年，期间
        Dim checkNode As TreeNode = Nothing

        If m_CurCollectFormat <> clsMenu.eCollectFormat.Period Then
            Exit Sub
        End If

        s = DBExpand.xReadSystemProFile(ConfigData, "FormFormat", m_ClsMenu.fID)
        If s = "" Then
            Exit Sub
        End If
        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "collecttype")
        If s <> "" Then
            ' The stored value is a button caption. setClickItem replays a click on the matching
            ' button.
            Me.setClickItem(s)
        End If
        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "server")
        If s <> "" Then cobServer.Text = s

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "ip")
        If s <> "" Then txtIP.Text = s

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "instance")
        If s <> "" Then txtInstance.Text = s

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "port")
        If s <> "" Then txtPort.Text = s

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "userid")
        If s <> "" Then txtUID.Text = s

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "pwd")
        If s <> "" Then txtPWD.Text = s

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "connecttype")
        ' "1" replays a click on cmbDisplayCheck, switching the connection mode the same way the
        ' user would.
        If s = "1" Then cmbDisplayCheck_Click(Nothing, Nothing)

        ' Accounts are loaded before checked nodes are restored, because xLoadcheckedNode can only
        ' tick nodes that already exist in the tree.
        btnloadAcct_Click(Nothing, Nothing)
        If TVItems.Nodes.Count > 0 Then OnLoadTreeItem(xFindNode(TVItems))

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "checkednode")
        Dim strItemArrs() As String
        Dim arrNodeNames As ArrayList = Nothing
        Dim i As Integer
        If s <> "" Then
            ' Node paths are stored "#"-separated: "A\B#A\C" restores two nodes, matched by
            ' FullPath.
            strItemArrs = Split(s, "#")
            arrNodeNames = New ArrayList
            For i = 0 To strItemArrs.Length - 1
                arrNodeNames.Add(strItemArrs(i))
            Next
            ' Detaching AfterCheck keeps TVItems_AfterCheck from running once per restored node.
            ' It is reattached straight after.
            RemoveHandler TVItems.AfterCheck, AddressOf TVItems_AfterCheck
            xLoadcheckedNode(TVItems, arrNodeNames)
            AddHandler TVItems.AfterCheck, AddressOf TVItems_AfterCheck
        End If

        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "ExportInfo")
        If s <> "" Then
            strItemArrs = Split(s, "#")
            ' The flags are ordered Fin, Inv, Wag, FA: "1#0#1#0" ticks Fin and Wag. A value with
            ' fewer than four fields is ignored entirely.
            If strItemArrs.Length >= 4 Then
                chkExportInfo_Fin.Checked = Val(strItemArrs(0)) <> 0
                chkExportInfo_Inv.Checked = Val(strItemArrs(1)) <> 0
                chkExportInfo_Wag.Checked = Val(strItemArrs(2)) <> 0
                chkExportInfo_FA.Checked = Val(strItemArrs(3)) <> 0
            End If
        End If
        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "CustName")
        If s <> "" Then txtCustName.Text = s
        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "ExportPath")
        If s <> "" Then txtExportPath.Text = s
    End Sub
    ''' <summary>
    ''' 启动ANY服务数据库
    ''' </summary>
    ''' <param name="sFile"></param>
    ''' <param name="sUid"></param>
    ''' <param name="sPwd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OnLoadANY(ByVal sFile As String, ByVal sUid As String, ByVal sPwd As String) As Boolean
        ' Each database file is registered once, keyed by its path. The value
        ' "name<TAB>uid<TAB>pwd" is what OnCloseANY splits later. The entry is added even when the
        ' file is missing, but the engine is launched only for an existing file.
        If m_ClsForm.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere Then
            ' "C:\d\acct.db" gives "acct", which OnCloseANY passes as the eng= name to dbstop.
            Dim servicesName As String = Path.GetFileNameWithoutExtension(sFile)
            If Not mANYServices.ContainsKey(sFile) Then
                mANYServices.Add(sFile, servicesName & vbTab & sUid & vbTab & sPwd)
                If File.Exists(sFile) Then
                    ' Shell waits up to 8000 ms for the engine process before returning.
                    Shell(clsFile.SupportPath() & "Anywhere\dbeng9.exe """ & sFile & """ -hi -c 200M -gm 100 -x tcpip", AppWinStyle.Hide, True, 8000)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Called from FormClosing. The empty ErrHand discards any error so the form can still close.
    ''' </summary>
    Private Sub DisposeCon()
        On Error GoTo ErrHand
        If m_ClsForm.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere Then
            OnCloseANY()
        ElseIf m_ClsForm.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_InterBase Then
            m_ClsForm.MyP8Client.DisposeCon()
        End If
        Exit Sub
ErrHand:
    End Sub
    ''' <summary>
    ''' Stops every registered engine, then clears mANYServices. Explicit UID or PWD arguments
    ''' override the stored credentials. An empty user id falls back to dba/sql. A timeout of -1
    ''' makes Shell wait until each dbstop exits.
    ''' </summary>
    Private Function OnCloseANY(Optional ByVal UID As String = "", Optional ByVal PWD As String = "") As Boolean
        If m_ClsForm.eDataBaseType = CommLib.DBExpand.eDataBaseType.eDB_AnyWhere Then
            For Each key As String In mANYServices.Keys
                Dim servicesName As String = Split(mANYServices(key), vbTab)(0)
                Dim sUid As String
                Dim sPwd As String
                If UID <> "" Or PWD <> "" Then
                    sUid = UID
                    sPwd = PWD
                Else
                    sUid = Split(mANYServices(key), vbTab)(1)
                    sPwd = Split(mANYServices(key), vbTab)(2)
                End If
                If sUid = "" Then
                    Shell(clsFile.SupportPath() & "Anywhere\dbstop.exe -c ""eng=" + servicesName + ";uid=" + "dba" + ";pwd=sql"" -y", AppWinStyle.Hide, True, -1)
                Else
                    Shell(clsFile.SupportPath() & "Anywhere\dbstop.exe -c ""eng=" + servicesName + ";uid=" + xEscapeArg(sUid, False) + ";pwd=" + xEscapeArg(sPwd, True) + """ -y", AppWinStyle.Hide, True, -1)

                End If
            Next
            mANYServices.Clear()
        End If
    End Function
    ''' <summary>
    ''' 转义命令行参数中引号内的文本
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="bBeforeQuote">文本后紧跟引号</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function xEscapeArg(ByVal s As String, ByVal bBeforeQuote As Boolean) As String
        ' Applies Windows command-line quoting, where backslashes are literal except before a
        ' quote. For a\"b, at the quote iSlash is 1, so 2 plus 1 backslashes are written before
        ' it, giving a\\\"b.
        Dim sb As New StringBuilder
        Dim iSlash As Integer = 0
        ' Appending "" turns Nothing into an empty string, so the loop also works for a missing
        ' value.
        For Each ch As Char In s & ""
            If ch = "\"c Then
                iSlash += 1
            Else
                If ch = """"c Then sb.Append("\"c, iSlash + 1)
                sb.Append("\"c, iSlash)
                sb.Append(ch)
                iSlash = 0
            End If
        Next
        ' With bBeforeQuote, trailing backslashes are doubled so the closing quote that follows is
        ' not escaped: p\ becomes p\\. The password sits just before the closing quote, while the
        ' user id is followed by ";", so it passes False.
        sb.Append("\"c, If(bBeforeQuote, iSlash * 2, iSlash))
        Return sb.ToString
    End Function
    Private Sub frmP8Form_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Stops any AnyWhere engines, or the InterBase client connection, before the form goes
        ' away.
        DisposeCon()
    End Sub
    Private Sub frmP8From_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Without ConfigData there is nothing to restore.
        If ConfigData Is Nothing Then Exit Sub
        If Me.Owner Is Nothing Then
            Me.Activate()
        End If
        mFormInitFlag = True

        ' "year" is stored as "begin#end". A value with fewer than two fields is ignored.
        Dim s As String = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "year")
        If s <> "" Then
            If Split(s, "#").Length > 1 Then
                cobYear.Text = Split(s, "#")(0)
                cobEndYear.Text = Split(s, "#")(1)
            End If
        End If
        ' "1#12" sets the begin period to 1 and the end period to 12.
        s = DBExpand.xReadFormProFile(ConfigData, "FormFormat", m_ClsMenu.fID, "Period")
        If s <> "" Then
            If Split(s, "#").Length > 1 Then
                cobBegPeriod.Text = Split(s, "#")(0)
                cobEndPeriod.Text = Split(s, "#")(1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recurses through every level, ticking each node whose FullPath is in arr. The late-bound
    ''' parameter accepts either the TreeView or a TreeNode, since both expose Nodes.
    ''' </summary>
    Private Sub xLoadcheckedNode(ByVal e As Object, ByVal arr As ArrayList)
        Dim tmp As TreeNode
        For Each tmp In e.Nodes
            If arr.Contains(tmp.FullPath) Then
                tmp.Checked = True
            End If
            xLoadcheckedNode(tmp, arr)
        Next
    End Sub

    ''' <summary>
    ''' Produces the FullPath strings that xLoadcheckedNode matches. It appends to checkedNodeName
    ''' without clearing it, so repeated calls accumulate entries.
    ''' </summary>
    Private Sub xGetCheckedNode(ByVal e)
        Dim tmp As TreeNode
        For Each tmp In e.Nodes
            If tmp.Checked = True Then
                checkedNodeName.Add(tmp.FullPath)
            End If
            xGetCheckedNode(tmp)
        Next
    End Sub
    ''' <summary>
    ''' Returns the first leaf in depth-first order, or Nothing when no leaf is found.
    ''' </summary>
    Private Function xFindNode(ByVal e) As TreeNode
        Dim tmp As TreeNode = Nothing
        Dim tmpRet As TreeNode
        For Each tmp In e.Nodes
            If tmp.Nodes.Count = 0 Then
                Return tmp
            End If
            tmpRet = xFindNode(tmp)
            If Not IsNothing(tmpRet) Then
                Return tmpRet
            End If
        Next
    End Function
    ''' <summary>
    ''' Sets cmbDisplayCheck's visibility from the collect type, collect style and database type.
    ''' Combinations not listed leave the visibility as it was.
    ''' </summary>
    Private Sub initserverbtn()
        Select Case m_ClsForm.eCollectType
            Case clsComm.eCollectType.eIntoServer
                If m_ClsForm.eCollectStyle = clsComm.eCollectStyle.eNotDesignOnlySysDb Then
                    cmbDisplayCheck.Visible = False
                ElseIf m_ClsForm.eCollectStyle = clsComm.eCollectStyle.eStandardAndDesignInOneDb Then
                    cmbDisplayCheck.Visible = False
                End If
            Case clsComm.eCollectType.eFileCollect
                cmbDisplayCheck.Visible = False
            Case clsComm.eCollectType.eGetValueByFactory
                If m_ClsForm.eCollectStyle = clsComm.eCollectStyle.eNotDesignOnlySysDb Then
                    cmbDisplayCheck.Visible = False
                ElseIf m_ClsForm.eCollectStyle = clsComm.eCollectStyle.eStandardAndDesignInOneDb Then
                    cmbDisplayCheck.Visible = False
                Else
                    Select Case m_ClsForm.eDataBaseType
                        Case CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Sybase
                            cmbDisplayCheck.Visible = True
                        Case CommLib.DBExpand.eDataBaseType.eDB_Access
                            cmbDisplayCheck.Visible = True
                        Case Else
                            cmbDisplayCheck.Visible = False
                    End Select
                End If
            Case clsComm.eCollectType.eFileCollectByTB, clsComm.eCollectType.eSpibule
                Select Case m_ClsForm.eDataBaseType
                    Case CommLib.DBExpand.eDataBaseType.eDB_Oracle, CommLib.DBExpand.eDataBaseType.eDB_SQLServer, CommLib.DBExpand.eDataBaseType.eDB_Sybase
                        cmbDisplayCheck.Visible = True
                    Case CommLib.DBExpand.eDataBaseType.eDB_Access
                        cmbDisplayCheck.Visible = True
                    Case Else
                        cmbDisplayCheck.Visible = False
                End Select
        End Select
        ' When the button is hidden, the connection flag is forced off and the click handler runs
        ' once to put the form into that mode.
        If cmbDisplayCheck.Visible = False Then
            bolConWithServer = False
            cmbDisplayCheck_Click(Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Makes the buttons mutually exclusive: only the button whose stored caption equals strTxt is
    ''' checked, and its current Text goes into clickTabItem.
    ''' </summary>
    Private Sub setControlChecked(ByVal strTxt As String)
        Dim kvit As DictionaryEntry
        Dim Iter As IDictionaryEnumerator = m_CtrlItemHas.GetEnumerator()
        Do While Iter.MoveNext
            kvit = Iter.Current
            If kvit.Value.ToString = strTxt Then
                DirectCast(kvit.Key, ToolStripButton).Checked = True
                clickTabItem = DirectCast(kvit.Key, ToolStripButton).Text
            Else
                DirectCast(kvit.Key, ToolStripButton).Checked = False
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Replays a click on the first button whose stored caption equals strTxt, using synthesized
    ''' event args. No match does nothing.
    ''' </summary>
    Public Sub setClickItem(ByVal strTxt As String)
        Dim kvit As DictionaryEntry
        Dim Iter As IDictionaryEnumerator = m_CtrlItemHas.GetEnumerator()
        Dim strClickBtn As String
        Do While Iter.MoveNext
            kvit = Iter.Current
            strClickBtn = kvit.Value.ToString
            If strClickBtn = strTxt Then
                tsTab_ItemClicked(tsTab, New System.Windows.Forms.ToolStripItemClickedEventArgs(kvit.Key))
                Exit Sub
            End If
        Loop
    End Sub
End Class
