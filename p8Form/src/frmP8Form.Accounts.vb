' Holds the account-selection side of the form: tab clicks pick a collection style or database
' type and fill default credentials, the load buttons build a P8Client connection string and fill
' the account tree, and the check handlers keep tree check marks consistent. State is shared
' through m_ClsForm, mDictAcct and the form controls. A typical pass is tab click, then load
' accounts, then check nodes, then OnCheckInput before export. OnInitDictAcct turns the checked
' tree into mDictAcct, which OnCheckInput reads to build the first output file path.
Option Explicit On

Imports System.IO
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.ModPub
Imports CommLib.SysPub
Imports CommLib.DBAccess
Imports CommLib.DBExpand
Imports System.Collections.Generic
Imports System.Data.SqlClient

Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set to Nothing on every tab click, so no search result outlives a switch of collection style
    ''' or database type.
    ''' </summary>
    Private mSearchResult As Object

    ''' <summary>
    ''' Raised by the tab strip and also called with Nothing arguments, which selects the "acct" tab
    ''' by default. A String tag sets the collection style, and any other tag is taken as a database
    ''' type. The form is reset before the switch and items are loaded after it, except when the
    ''' collect type is eFNClass and the server list already has entries. For example, eFNClass with
    ''' three servers listed skips both ResetForm and LoadItems.
    ''' </summary>
    Private Sub tsTab_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles tsTab.ItemClicked
        Dim iCommandFlag As Integer
        Dim vSelValue As Object
        Dim eDBType As DBExpand.eDataBaseType

        ' VB's And evaluates both sides here; the integer flag is then tested as a Boolean, so any
        ' nonzero value counts as True.
        If m_ClsForm.eCollectType = clsComm.eCollectType.eFNClass And cobServer.Items.Count <> 0 Then
            iCommandFlag = 0
        Else
            iCommandFlag = 1
        End If


        If iCommandFlag Then
            ResetForm()
        End If

        mSearchResult = Nothing

        ' Or evaluates both operands, so either argument being Nothing takes the default path, and
        ' setControlChecked is not called then.
        If IsNothing(sender) Or IsNothing(e) Then
            vSelValue = "acct"
        Else
            vSelValue = e.ClickedItem.Tag
            setControlChecked(e.ClickedItem.Text)
        End If

        ' "acct" maps to the account style; every other string tag maps to the period style.
        If vSelValue.GetType Is GetType(String) Then
            If vSelValue = "acct" Then
                m_ClsForm.eCollectStyle = clsComm.eCollectStyle.eAcct
            Else
                m_ClsForm.eCollectStyle = clsComm.eCollectStyle.ePeriod
            End If

            If m_ClsForm.eCollectType = clsComm.eCollectType.eFNClass Then
                eDBType = m_ClsForm.eDataBaseType
                Select Case eDBType
                    Case DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Sybase
                        ' IIf evaluates both branches: a local server gets an empty user name and
                        ' a remote one gets "sa".
                        txtUID.Text = IIf(xCheckIsLocal(cobServer.Text), "", "sa")
                        txtPWD.Text = ""
                    Case DBExpand.eDataBaseType.eDB_Oracle
                        txtUID.Text = "system"
                        txtPWD.Text = "manager"
                    Case Else
                        ' An unsupported database type leaves before initserverbtn and LoadItems
                        ' run.
                        Exit Sub
                End Select
            End If
        Else
            ' -1 marks that no collection style applies when the tab picks a database type
            ' instead.
            m_ClsForm.eCollectStyle = -1
            m_ClsForm.eDataBaseType = vSelValue
            Select Case vSelValue
                Case DBExpand.eDataBaseType.eDB_SQLServer, DBExpand.eDataBaseType.eDB_Sybase
                    txtUID.Text = IIf(xCheckIsLocal(cobServer.Text), "", "sa")
                    txtPWD.Text = ""
                Case DBExpand.eDataBaseType.eDB_Oracle
                    txtUID.Text = "system"
                    txtPWD.Text = "manager"
                ' DB2 and ODBC DSN leave the credential boxes untouched but still go on to
                ' initserverbtn, unlike the Case Else that exits.
                Case DBExpand.eDataBaseType.eDB_DB2
                Case DBExpand.eDataBaseType.eDB_ODBC_Dns
                Case Else
                    Exit Sub
            End Select
        End If

        initserverbtn()

        ' The flag is worked out again here from the server combo's current item count rather than
        ' reusing the value from the start of the handler.
        If m_ClsForm.eCollectType = clsComm.eCollectType.eFNClass And cobServer.Items.Count <> 0 Then
            iCommandFlag = 0
        Else
            iCommandFlag = 1
        End If


        If iCommandFlag Then
            LoadItems()
        End If
    End Sub


    Private Sub TVItems_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVItems.AfterSelect
        ' Selection events that fire before mFormInitFlag is set, such as during form setup, do
        ' not load tree items.
        If Not mFormInitFlag Then
            Exit Sub
        End If

        OnLoadTreeItem(e.Node)
    End Sub

    Public Sub TVItems_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVItems.AfterCheck

        ' Only user-driven changes are handled; the Checked assignments made below raise
        ' AfterCheck with an Unknown action and end here, which stops the handler from recursing
        ' into itself.
        If e.Action = TreeViewAction.ByKeyboard Or e.Action = TreeViewAction.ByMouse Then
        Else
            Exit Sub
        End If

        Dim ParentNode As TreeNode

        TVItems.BeginUpdate()

        Try
            ' Checking a node checks all its descendants and every ancestor; checking a leaf under
            ' A > B checks both B and A.
            If e.Node.Checked Then
                SyncChild(e.Node)
                ParentNode = e.Node.Parent
                While Not ParentNode Is Nothing
                    If ParentNode.Checked = False Then
                        ParentNode.Checked = True
                    End If
                    ParentNode = ParentNode.Parent
                End While
            Else
                ' Unchecking clears all descendants, and each ancestor is cleared only when none
                ' of its direct children is still checked. If A has checked children B and C,
                ' unchecking B leaves A checked.
                SyncChild(e.Node)
                ParentNode = e.Node.Parent
                While Not ParentNode Is Nothing
                    If HasCheckedChild(ParentNode) = False Then
                        ParentNode.Checked = False
                    End If
                    ParentNode = ParentNode.Parent
                End While
            End If
        Catch ex As Exception
        Finally
            ' Finally always ends the update batch, even when the empty Catch swallows an
            ' exception.
            TVItems.EndUpdate()
        End Try

    End Sub

    ''' <summary>
    ''' Copies n.Checked depth-first to every descendant, assigning only where the value differs.
    ''' </summary>
    Private Sub SyncChild(ByVal n As TreeNode)
        Dim I As Integer
        For I = 0 To n.Nodes.Count - 1
            If n.Nodes(I).Checked <> n.Checked Then n.Nodes(I).Checked = n.Checked
            SyncChild(n.Nodes(I))
        Next
    End Sub

    ''' <summary>
    ''' Looks at direct children only; a checked grandchild under an unchecked child does not count.
    ''' </summary>
    Private Function HasCheckedChild(ByVal tn As TreeNode) As Boolean
        Dim I As Integer

        For I = 0 To tn.Nodes.Count - 1
            If tn.Nodes(I).Checked Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Shared by both load buttons: a Nothing sender or btnloadAcct gives Acct, the other button
    ''' gives AcctMore. A new P8Client is created on every click, and its connection string is
    ''' chosen from the form fields or the stored account settings before the tree is loaded.
    ''' </summary>
    Private Sub btnloadAcct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnloadAcct.Click, btnloadAcctMore.Click

        On Error GoTo errHandle

        If sender Is Nothing Then
            m_eLoadType = eLoadType.Acct
        Else
            If CType(sender, Control).Name = btnloadAcct.Name Then
                m_eLoadType = eLoadType.Acct
            Else
                m_eLoadType = eLoadType.AcctMore
            End If
        End If

        Dim sDataBase As String

        sDataBase = ""

        m_ClsForm.MyP8Client = New CommLib.P8Client(m_ClsForm.eDataBaseType)

        ' Goes on if either the connection or the expand object exists, and returns silently when
        ' both are Nothing.
        If Not IsNothing(m_ClsForm.MyP8Client.P8Connection) Or _
            Not IsNothing(m_ClsForm.MyP8Client.ExpandObject) Then
        Else
            Exit Sub
        End If

        ' For SQL Server the database argument is always "master"; other types pass the server combo
        ' text.
        If m_ClsForm.eDataBaseType = DBExpand.eDataBaseType.eDB_SQLServer Then
            sDataBase = "master"
        Else
            sDataBase = cobServer.Text
        End If

        If CheckIsOracleTNS() Then
            ' Called with Nothing arguments before the visibility test below reads
            ' cmbDisplayCheck.
            cmbDisplayCheck_Click(Nothing, Nothing)
        End If

        If cmbDisplayCheck.Visible Then
            ' With the display check visible, no database argument is passed; bolConWithServer
            ' chooses between the server combo text and the IP, instance and port fields.
            If bolConWithServer Then
                m_ClsForm.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, , cobServer.Text, , , txtUID.Text, txtPWD.Text)
            Else
                m_ClsForm.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, , txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
        Else
            ' No stored file or server, and no stored user or password, means the typed fields are
            ' used with sDataBase. Stored credentials use AcctServer, AcctUid and AcctPwd, with
            ' the server combo text as the database argument.
            If m_ClsForm.AcctFile = "" And m_ClsForm.AcctServer = "" Then
                If m_ClsForm.AcctUid = "" And m_ClsForm.AcctPwd = "" Then
                    m_ClsForm.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, sDataBase, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
                Else
                    ' For SQL Anywhere, no connection string is set on this path.
                    If m_ClsForm.eDataBaseType <> DBExpand.eDataBaseType.eDB_AnyWhere Then
                        m_ClsForm.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, cobServer.Text, m_ClsForm.AcctServer, txtInstance.Text, txtPort.Text, m_ClsForm.AcctUid, m_ClsForm.AcctPwd)
                    End If
                End If
            Else
                m_ClsForm.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, sDataBase, txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
        End If

        ' For Oracle the string is built again after setOracleCharset, replacing whatever the
        ' branches above assigned.
        If m_ClsForm.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then
            m_ClsForm.MyP8Client.setOracleCharset()
            If bolConWithServer Then
                m_ClsForm.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, , cobServer.Text, , , txtUID.Text, txtPWD.Text)
            Else
                m_ClsForm.MyP8Client.ConnectionString = DBExpand.xGetConntionString(ConfigData, m_ClsForm.eDataBaseType, , txtIP.Text, txtInstance.Text, txtPort.Text, txtUID.Text, txtPWD.Text)
            End If
        End If

        If CheckIsOracleTNS() Then
            ' A TNS setup loads the tree with Nothing instead of the server combo text.
            OnLoadTree(Nothing)
        Else
            OnLoadTree(cobServer.Text)
        End If

        Exit Sub

errHandle:
        ' Any runtime error in the steps above lands here and is shown in a message box; the tree
        ' is then not loaded.
        MsgBox(Err.Description, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)

    End Sub

    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Enter in a text box is turned into Tab, which moves focus on; returning True stops the
        ' Enter from being handled further.
        If Me.ActiveControl.GetType Is GetType(TextBox) And _
                 keyData = Keys.Enter Then
            SendKeys.Send("{Tab}")
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Returns True once a chain of checked nodes reaches a checked leaf; unchecked subtrees are
    ''' never searched. A checked parent whose children are all unchecked does not count. If no
    ''' match is found the function falls off the end, which returns False.
    ''' </summary>
    Public Function CheckDb(ByVal e As Object) As Boolean
        Dim n As TreeNode
        For Each n In e.Nodes
            If n.Checked Then
                If n.Nodes.Count = 0 Then
                    Return True
                Else
                    If CheckDb(n) = True Then
                        Return True
                    End If
                End If
            End If
        Next
    End Function

    Private Sub OnSetNodeFont(ByVal n As TreeNode, ByVal bDefault As Boolean)
    End Sub

    ''' <summary>
    ''' Fills mDictAcct from the tree in two modes. With iCompanyLevel at -1 it collects checked
    ''' leaves whose tag row comes from the "acctdata" table. Otherwise it collects nodes at that
    ''' level that are checked or have any checked descendant. A repeated text is stored again under
    ''' "text|{guid}", so two "001" nodes give the keys "001" and "001|{...}". The result only
    ''' becomes False when a recursive call returns False.
    ''' </summary>
    Private Function OnInitDictAcct(ByVal e As Object) As Boolean
        Dim n As TreeNode
        Dim strAcct As String
        Dim myKey As String

        OnInitDictAcct = True

        For Each n In e.Nodes
            OnSetNodeFont(n, True)

            If iCompanyLevel = -1 Then
                ' AndAlso ensures the tag's type is only read for checked leaf nodes.
                If n.Checked AndAlso n.Nodes.Count = 0 AndAlso n.Tag.GetType Is GetType(DataRow) Then
                    If CType(n.Tag, DataRow).Table.TableName.ToLower = "acctdata" Then
                        If mDictAcct.ContainsKey(n.Text) Then
                            ' Finds the earlier node stored under the same plain text so that both
                            ' duplicates get the same font call.
                            For Each myKey In mDictAcct.Keys
                                If myKey = n.Text Then
                                    OnSetNodeFont(mDictAcct.Item(myKey), False)
                                    Exit For
                                End If
                            Next
                            OnSetNodeFont(n, False)
                            mDictAcct.Add(n.Text & "|" & Guid.NewGuid.ToString("B"), n)
                        Else
                            mDictAcct.Add(n.Text, n)
                        End If
                    End If
                Else
                    If OnInitDictAcct(n) = False Then
                        OnInitDictAcct = False
                        Exit Function
                    End If
                End If
            Else
                ' Or evaluates both sides, so ChildNodeChecked walks the whole subtree even when n
                ' itself is checked.
                If n.Checked Or ChildNodeChecked(n) = True Then
                    If n.Level = iCompanyLevel Then
                        If mDictAcct.ContainsKey(n.Text) Then
                            For Each myKey In mDictAcct.Keys
                                If myKey = n.Text Then
                                    OnSetNodeFont(mDictAcct.Item(myKey), False)
                                    Exit For
                                End If
                            Next
                            OnSetNodeFont(n, False)
                            mDictAcct.Add(n.Text & "|" & Guid.NewGuid.ToString("B"), n)
                        Else
                            mDictAcct.Add(n.Text, n)
                        End If
                    Else
                        If OnInitDictAcct(n) = False Then
                            OnInitDictAcct = False
                            Exit Function
                        End If
                    End If
                Else
                    If OnInitDictAcct(n) = False Then
                        OnInitDictAcct = False
                        Exit Function
                    End If
                End If
            End If

        Next

        Return OnInitDictAcct
    End Function

    ''' <summary>
    ''' Searches descendants at any depth, unlike HasCheckedChild, which looks at direct children
    ''' only; it falls off the end and returns False when nothing is checked.
    ''' </summary>
    Private Function ChildNodeChecked(ByVal e As Object) As Boolean
        Dim n As TreeNode

        For Each n In e.Nodes
            If n.Checked Then Return True
            If ChildNodeChecked(n) = True Then
                Return True
            End If
        Next

    End Function
    ''' <summary>
    ''' Runs the checks in a fixed order, and the first failure shows a message, focuses the
    ''' matching control and returns False. Year, quarter and month formats need non-zero iBegYear
    ''' and iEndYear with begin no later than end. Other formats need a year and a period range,
    ''' compared as integers, so 3 to 12 passes where a text comparison would fail. True is returned
    ''' only after the user confirms.
    ''' </summary>
    Public Function OnCheckInput() As Boolean
        Dim c As Control
        Dim iCheckCount As Integer
        Dim strCheck As String
        iCheckCount = 0

        Dim cEnum As IEnumerator
        Dim strAcctFile As String
        Dim strAcct As String

        OnCheckInput = False

        If txtCustName.Text = "" Then
            MsgBox("请输入单位名称!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            txtCustName.Focus()
            Exit Function
        End If

        If txtExportPath.Text = "" Then
            MsgBox("请选择导出数据路径!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            txtExportPath.Focus()
            Exit Function
        End If

        If TVItems.Nodes.Count = 0 Or Not CheckDb(TVItems) Then
            MsgBox("请选择要导出的帐套!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            btnloadAcct.Focus()
            Exit Function
        End If

        If m_ClsMenu.fCollectFormat = clsMenu.eCollectFormat.Year.ToString Or _
            m_ClsMenu.fCollectFormat = clsMenu.eCollectFormat.Quarter.ToString Or _
            m_ClsMenu.fCollectFormat = clsMenu.eCollectFormat.Month.ToString Then

            If cobYear.Text = "" Then
                MsgBox("请选择导出数据的起始年度!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobYear.Focus()
                Exit Function
            End If

            If cobEndYear.Text = "" Then
                MsgBox("请选择导出数据的截止年度!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobEndYear.Focus()
                Exit Function
            End If

            If iBegYear = 0 Then
                MsgBox("起始年度输入格式不正确!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobYear.Focus()
                Exit Function
            End If

            If iEndYear = 0 Then
                MsgBox("截止年度输入格式不正确!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobEndYear.Focus()
                Exit Function
            End If

            If iBegYear > iEndYear Then
                MsgBox("起始年度不能大于截止年度!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobEndYear.Focus()
                Exit Function
            End If
        Else
            If cobYear.Text = "" Then
                MsgBox("请选择导出数据年度!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobYear.Focus()
                Exit Function
            End If
            If cobBegPeriod.Text = "" Or cobEndPeriod.Text = "" Then
                MsgBox("请选择起始期间和截止期间!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobEndPeriod.Focus()
                Exit Function
            End If
            If xFormat(cobBegPeriod.Text, clsComm.iDataFormat.iInteger, 0, 0) > xFormat(cobEndPeriod.Text, clsComm.iDataFormat.iInteger, 0, 0) Then
                MsgBox("起始期间不能大于截止期间!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                cobEndPeriod.Focus()
                Exit Function
            End If
        End If

        ' Every control in gbExport is cast to CheckBox, so the group must hold only check boxes;
        ' the loop stops at the first checked one.
        For Each c In gbExport.Controls
            If CType(c, CheckBox).Checked Then
                iCheckCount = iCheckCount + 1
                Exit For
            End If
        Next

        If iCheckCount = 0 Then
            MsgBox("请选择导入数据类型!", MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            chkExportInfo_Fin.Focus()
            Exit Function
        End If

        If MsgBox("是否确认开始导出数据?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Function

        If m_CureExportClass Is Nothing Then
            ' The first entry in mDictAcct names the account folder; for a key containing a bar,
            ' the text after the bar is used. Export path C:\out, key "A01" and year Y give
            ' C:\out\A01\Y.dat.
            cEnum = mDictAcct.GetEnumerator()
            cEnum.MoveNext()
            If InStr(cEnum.Current.Key, "|") > 0 Then
                strAcct = Trim(Split(cEnum.Current.Key, "|")(1))
            Else
                strAcct = Trim(cEnum.Current.Key)
            End If
            strAcctFile = txtExportPath.Text & "\" & strAcct & "\" & xFormat(cobYear.Text, clsComm.iDataFormat.iInteger, Nothing, 0) & ".dat"

            If File.Exists(strAcctFile) Then
                If MsgBox("文件已经存在，是否覆盖?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit Function
            End If
        End If

        OnCheckInput = True
    End Function

    Private Sub cobYear_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cobYear.SelectedIndexChanged
        ' CInt throws on text that is not numeric; the period list is reloaded for the new year.
        m_ClsForm.iBegYear = CInt(cobYear.Text)
        OnLoadPeriod(Nothing)
    End Sub

    Private Sub ResetForm()
        mEncoding = ""
        cobServer.Text = ""
        ' The data source is cleared first because a bound ComboBox does not allow changes to its
        ' Items collection.
        cobServer.DataSource = Nothing
        cobServer.Items.Clear()
        txtIP.Text = ""
        txtPort.Text = ""
        txtInstance.Text = ""
        txtUID.Text = ""
        txtPWD.Text = ""

        TVItems.Nodes.Clear()

        cobYear.Items.Clear()
        cobEndYear.Items.Clear()
        cobBegPeriod.Items.Clear()
        cobEndPeriod.Items.Clear()

        cobYear.Text = ""
        cobEndYear.Text = ""
        cobBegPeriod.Text = ""
        cobEndPeriod.Text = ""

        txtCustName.Text = ""

    End Sub

End Class
