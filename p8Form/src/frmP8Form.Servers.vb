' Fills the server combo box according to the form's collection type and database type, and copies
' the connection details of the picked entry into the IP, instance, port, user and password text
' boxes. LoadItems sets the label and chooses a loader. The SQL Server, Oracle and Sybase loaders
' turn their discovery results into ClsServerData items and pass them to LoadServer, which fills
' the list. The shared flag bolLoading is raised by LoadWaitTxt and cleared by LoadOK, so the
' selection handler ignores the placeholder line and the list rebuilding. CheckIsOracleTNS reports
' whether the typed Oracle server text matches a listed entry.
Imports CommLib
Imports SysProg.TEMPLATELib
Imports SysProg.StreamLib
Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form


#Region "加载服务器"


    Private Sub LoadItems()
        ' With On Error Resume Next, a failing statement in any branch is skipped and the next
        ' statement runs, so the label may change even when loading fails.
        On Error Resume Next
        Select Case m_ClsForm.eCollectType
            Case clsComm.eCollectType.LocalFile    '本地文件
                If m_ClsForm.eCollectStyle = clsComm.eCollectStyle.p8001 Then
                    lblServer.Text = "帐套文件:"
                Else
                    lblServer.Text = "数据文件:"
                End If

            Case clsComm.eCollectType.DataBase      '数据库
                If m_ClsForm.eCollectStyle = clsComm.eCollectStyle.p8001 Then
                    lblServer.Text = "帐套文件:"
                Else
                    Select Case m_ClsForm.eDataBaseType
                        Case DBExpand.eDataBaseType.eDB_ODBC_Drv   '未知
                            cobServer.DropDownStyle = ComboBoxStyle.DropDown
                            ' This branch has no LoadWaitTxt/LoadOK pair, so bolLoading keeps
                            ' whatever value it already had.
                            OnLoadDSN(m_ClsForm.eDataBaseType, "")

                        Case DBExpand.eDataBaseType.eDB_ODBC_Dns         'ODBC
                            cobServer.DropDownStyle = ComboBoxStyle.DropDown
                            LoadWaitTxt("数据源名")
                            OnLoadDSN(m_ClsForm.eDataBaseType, "")
                            ' OnLoadDSN runs synchronously here, so the loading flag is cleared
                            ' right after it returns.
                            LoadOK()

                        Case DBExpand.eDataBaseType.eDB_SQLServer
                            cobServer.DropDownStyle = ComboBoxStyle.DropDown
                            LoadWaitTxt("服务器名")
                            LoadSQLServer()

                        Case DBExpand.eDataBaseType.eDB_Oracle      'Oracle
                            cobServer.DropDownStyle = ComboBoxStyle.DropDown
                            LoadWaitTxt("服务名")
                            LoadOracleServer()

                        Case DBExpand.eDataBaseType.eDB_Sybase      'Sybase
                            cobServer.DropDownStyle = ComboBoxStyle.DropDown
                            LoadWaitTxt("服务名")
                            LoadSybaseServer()

                        Case Else
                            lblServer.Text = "数据文件:"
                    End Select
                End If
            Case clsComm.eCollectType.WebSite   '通过Web日志
                lblServer.Text = "数据文件:"
            ' Command and syslog sources use the same database-type switch as the DataBase case,
            ' but without the account-file check.
            Case clsComm.eCollectType.ApplicationLog, clsComm.eCollectType.Syslog       '通过Command日志
                Select Case m_ClsForm.eDataBaseType
                    Case DBExpand.eDataBaseType.eDB_ODBC_Drv   '未知
                        cobServer.DropDownStyle = ComboBoxStyle.DropDown
                        OnLoadDSN(m_ClsForm.eDataBaseType, "")

                    Case DBExpand.eDataBaseType.eDB_ODBC_Dns         'ODBC
                        cobServer.DropDownStyle = ComboBoxStyle.DropDown
                        LoadWaitTxt("数据源名")
                        OnLoadDSN(m_ClsForm.eDataBaseType, "")
                        LoadOK()

                    Case DBExpand.eDataBaseType.eDB_SQLServer
                        cobServer.DropDownStyle = ComboBoxStyle.DropDown
                        LoadWaitTxt("服务器名")
                        LoadSQLServer()

                    Case DBExpand.eDataBaseType.eDB_Oracle      'Oracle
                        cobServer.DropDownStyle = ComboBoxStyle.DropDown
                        LoadWaitTxt("服务名")
                        LoadOracleServer()

                    Case DBExpand.eDataBaseType.eDB_Sybase      'Sybase
                        cobServer.DropDownStyle = ComboBoxStyle.DropDown
                        LoadWaitTxt("服务名")
                        LoadSybaseServer()

                    Case Else
                        lblServer.Text = "数据文件:"
                End Select

        End Select
    End Sub


    Private Sub LoadOK()
        bolLoading = False
    End Sub

    ''' <summary>
    ''' Must be paired with a later LoadOK. Until then, selection changes are ignored and the combo
    ''' shows one placeholder string instead of server items.
    ''' </summary>
    Private Sub LoadWaitTxt(ByVal sTxt As String)
        bolLoading = True

        ' The DataSource is cleared first because a data-bound combo box cannot have its Items
        ' edited directly.
        Me.cobServer.DataSource = Nothing
        Me.lblServer.Text = sTxt & ":"
        Me.cobServer.Items.Clear()
        Me.cobServer.Items.Add("正在加载" & sTxt & "...")
    End Sub

    Private Sub LoadSQLServer()
        Dim clsSvrData As ClsServerData
        Dim aryItems As ArrayList
        Dim iRow As Integer
        Try
            Dim dt As DataTable = DBExpand.xGetSQLInstance()
            aryItems = New ArrayList
            For iRow = 0 To dt.Rows.Count - 1
                clsSvrData = New ClsServerData
                clsSvrData.sIP = CStr(dt.Rows(iRow)("ServerName"))
                ' For ServerName "PC1", InstanceName "SQLEXPRESS" gives display "PC1\SQLEXPRESS".
                ' A DBNull instance becomes "" and the display is just "PC1".
                clsSvrData.sInstance = CStr(IIf(IsDBNull(dt.Rows(iRow)("InstanceName")), "", dt.Rows(iRow)("InstanceName")))
                clsSvrData.sDisplay = CStr(IIf(clsSvrData.sInstance = "", clsSvrData.sIP, clsSvrData.sIP & "\" & clsSvrData.sInstance))
                clsSvrData.sPort = ""
                ' The user name is left blank when the server is judged local and set to sa
                ' otherwise. The user can still change it in the text box.
                clsSvrData.sUid = CStr(IIf(clsComm.xCheckIsLocal(clsSvrData.sDisplay), "", "sa"))
                clsSvrData.sPwd = ""
                aryItems.Add(clsSvrData)
            Next

            ' Any exception skips LoadServer, so the placeholder text stays in the list. The
            ' Finally block still clears the loading flag.
            LoadServer(aryItems)

        Catch ex As Exception

        Finally
            LoadOK()
        End Try
    End Sub
    Private Sub LoadOracleServer()
        Dim clsSvrData As ClsServerData
        Dim aryItems As ArrayList
        Dim iRow As Integer
        Try

            Dim Servers As ArrayList = DBExpand.xGetOracleServer()
            aryItems = New ArrayList
            For iRow = 0 To Servers.Count - 1
                clsSvrData = New ClsServerData
                ' Each element is cast to ServerInfo, so a non-ServerInfo element raises an
                ' exception that the empty Catch swallows, and no items are shown.
                clsSvrData.sIP = CType(Servers(iRow), ServerInfo).Host
                clsSvrData.sInstance = CType(Servers(iRow), ServerInfo).Instance
                clsSvrData.sDisplay = CType(Servers(iRow), ServerInfo).ServerName
                clsSvrData.sPort = CStr(CType(Servers(iRow), ServerInfo).Port)
                ' The Oracle entries get a fixed default login name and password.
                clsSvrData.sUid = "system"
                clsSvrData.sPwd = "manager"
                aryItems.Add(clsSvrData)
            Next

            LoadServer(aryItems)

        Catch ex As Exception

        Finally
            LoadOK()
        End Try
    End Sub
    Private Sub LoadSybaseServer()
        Dim clsSvrData As ClsServerData
        Dim aryItems As ArrayList
        Dim iRow As Integer
        Try

            Dim Servers As ArrayList = DBExpand.xGetSybaseServer()
            aryItems = New ArrayList
            For iRow = 0 To Servers.Count - 1
                clsSvrData = New ClsServerData
                clsSvrData.sIP = CType(Servers(iRow), ServerInfo).Host
                clsSvrData.sInstance = CType(Servers(iRow), ServerInfo).Instance
                clsSvrData.sDisplay = CType(Servers(iRow), ServerInfo).ServerName
                clsSvrData.sPort = CStr(CType(Servers(iRow), ServerInfo).Port)
                clsSvrData.sUid = "sa"
                clsSvrData.sPwd = ""
                aryItems.Add(clsSvrData)
            Next

            LoadServer(aryItems)

        Catch ex As Exception

        Finally
            LoadOK()
        End Try
    End Sub
    ''' <summary>
    ''' When called from a thread that does not own the combo, it calls itself again through Invoke
    ''' on the owning thread and returns. The second pass does the work.
    ''' </summary>
    Private Sub LoadServer(ByVal aryItems As ArrayList)
        If Me.cobServer.InvokeRequired Then
            Dim de As degLoadServer = AddressOf LoadServer
            Invoke(de, New Object() {aryItems})
            Exit Sub
        End If
        Me.cobServer.Items.Clear()

        ' Empty or missing input leaves the combo cleared with no items, which removes the
        ' placeholder.
        If aryItems Is Nothing OrElse aryItems.Count = 0 Then Return
        For i As Integer = 0 To aryItems.Count - 1
            Me.cobServer.Items.Add(aryItems.Item(i))
        Next
        ' Nothing is preselected, so the text boxes keep their values until the user picks an
        ' entry.
        Me.cobServer.SelectedIndex = -1
    End Sub

    Private Sub cobServer_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cobServer.SelectedIndexChanged
        ' The checks run in order: the loading flag, an empty list or no selection, then empty
        ' text.
        If bolLoading Then Exit Sub
        If CType(sender, ComboBox).Items.Count = 0 OrElse CType(sender, ComboBox).SelectedItem Is Nothing Then Exit Sub
        If CType(sender, ComboBox).Text = "" Then Exit Sub
        Dim clsSvrData As ClsServerData
        ' The exact type check excludes the placeholder string and any plain strings such as DSN
        ' names.
        If CType(sender, ComboBox).SelectedItem.GetType Is GetType(ClsServerData) Then
            clsSvrData = CType(CType(sender, ComboBox).SelectedItem, ClsServerData)
            Me.txtIP.Text = clsSvrData.sIP
            Me.txtInstance.Text = clsSvrData.sInstance
            Me.txtPort.Text = clsSvrData.sPort
            Me.txtUID.Text = clsSvrData.sUid
            Me.txtPWD.Text = clsSvrData.sPwd

        End If

    End Sub


#End Region


    '检测是否是Oracle允许的TNS服务器
    Public Function CheckIsOracleTNS() As Boolean
        Dim bol As Boolean = False
        Try
            ' Exit Try serves as an early return that keeps the result False.
            If Not m_ClsForm.eDataBaseType = DBExpand.eDataBaseType.eDB_Oracle Then Exit Try
            If Not bolConWithServer Then Exit Try
            If Me.cobServer.Items.Count = 0 OrElse Me.cobServer.Text = "" Then Exit Try
            For i As Integer = 0 To Me.cobServer.Items.Count - 1
                ' The search stops with False at the first item that is not a ClsServerData, for
                ' example while the loading placeholder is still listed.
                If Not Me.cobServer.Items(i).GetType Is GetType(ClsServerData) Then Exit Try
                ' The match is an exact, case-sensitive comparison against the display name. The
                ' first equal entry gives True.
                If CType(Me.cobServer.Items(i), ClsServerData).sDisplay = Me.cobServer.Text Then
                    bol = True
                    Exit Try
                End If
            Next
        Catch ex As Exception
#If DEBUG Then
            ' Exceptions are only traced in debug builds, and the method then returns False.
            Debug.WriteLine(ex.Message)
#End If
        End Try
        Return bol
    End Function

End Class
