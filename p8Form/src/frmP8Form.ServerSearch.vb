' Handles the server and data-source part of the collection form. The browse button picks a file,
' folder, machine or ODBC data source according to the current collect type, collect style and
' database type, writes the choice into cobServer, and then reloads accounts through
' btnloadAcct_Click. A file-search form loaded from p8Tool.dll passes mSearchResult in and back,
' so an earlier search can be reused the next time it opens. OnLoadDSN fills cobServer with data
' source names and keeps their details in m_vDSN, while xGetSearchPath and xGetOpenFileName wrap
' the shared folder and open-file dialogs. The remaining handlers toggle the server settings
' panel, map the chosen collection period onto m_CurCollectFormat, and open an account view over
' the TVItems tree.
Imports System.Data
Imports CommLib
Imports CommLib.clsComm
Imports CommLib.clsFile
Imports CommLib.clsMenu
Imports CommLib.clsProgSet
Imports CommLib.ModPub
Imports CommLib.DBExpand
Imports CommLib.clsLan
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.IO


Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' A result reaches cobServer in one of two ways. File-search branches, and the machine list
    ''' for eDB_ODBC_Drv, eDB_Sybase and eDB_DB2, write cobServer.Text directly and leave ID empty;
    ''' the other branches store into ID, which is applied once at the end. Branches ending in Exit
    ''' Sub skip the account reload, but every other path still reloads with whatever cobServer
    ''' holds, even after a cancelled open-file, folder or machine dialog.
    ''' </summary>
    Private Sub cmdServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdServer.Click
        ' Stays empty unless a dialog branch returns a path or machine; while it is empty,
        ' cobServer.Text is left as it is at the end.
        Dim ID As String = ""
        Try
            Select Case m_ClsForm.eCollectType
                Case eCollectType.ACCT_TYPE
                    If m_ClsForm.eCollectStyle = eCollectStyle.ACCT_STYLE Then
                        ' The form is loaded by name from p8Tool.dll and typed as Object, so the
                        ' property accesses below are late-bound and rely on that form exposing
                        ' UsePath, File, FileCaption and SearchResult. ACCT_STYLE feeds it the
                        ' Acct settings.
                        Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                        frmFileSearch.UsePath = m_ClsForm.AcctUsePath
                        frmFileSearch.File = m_ClsForm.AcctFile
                        frmFileSearch.FileCaption = m_ClsForm.AcctFileCaption
                        ' Passing the previous mSearchResult in lets the dialog start from the
                        ' last search.
                        frmFileSearch.SearchResult = mSearchResult
                        If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                            cobServer.Text = frmFileSearch.File
                            mSearchResult = frmFileSearch.SearchResult
                        Else
                            ' SearchResult is kept even on cancel, so it is reused next time, but
                            ' the early exit skips the account reload.
                            mSearchResult = frmFileSearch.SearchResult
                            Exit Sub
                        End If

                    ElseIf m_ClsForm.eCollectStyle = eCollectStyle.DATA_STYLE Then
                        ' DATA_STYLE uses the same dialog, given the Data path, file and caption
                        ' instead of the Acct ones.
                        Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                        frmFileSearch.UsePath = m_ClsForm.DataUsePath
                        frmFileSearch.File = m_ClsForm.DataFile
                        frmFileSearch.FileCaption = m_ClsForm.DataFileCaption
                        frmFileSearch.SearchResult = mSearchResult
                        If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                            cobServer.Text = frmFileSearch.File
                            mSearchResult = frmFileSearch.SearchResult
                        Else
                            mSearchResult = frmFileSearch.SearchResult
                            Exit Sub
                        End If
                    End If

                ' DATA_TYPE always browses with the Data settings, whatever the style or database
                ' type.
                Case eCollectType.DATA_TYPE
                    Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                    frmFileSearch.UsePath = m_ClsForm.DataUsePath
                    frmFileSearch.File = m_ClsForm.DataFile
                    frmFileSearch.FileCaption = m_ClsForm.DataFileCaption
                    frmFileSearch.SearchResult = mSearchResult
                    If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                        cobServer.Text = frmFileSearch.File
                        mSearchResult = frmFileSearch.SearchResult
                    Else
                        mSearchResult = frmFileSearch.SearchResult
                        Exit Sub
                    End If


                ' GL_TYPE is decided by style first; only when the style is neither ACCT_STYLE nor
                ' DATA_STYLE does the database type choose how the server is picked.
                Case eCollectType.GL_TYPE
                    If m_ClsForm.eCollectStyle = eCollectStyle.ACCT_STYLE Then
                        Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                        frmFileSearch.UsePath = m_ClsForm.AcctUsePath
                        frmFileSearch.File = m_ClsForm.AcctFile
                        frmFileSearch.FileCaption = m_ClsForm.AcctFileCaption
                        frmFileSearch.SearchResult = mSearchResult
                        If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                            cobServer.Text = frmFileSearch.File
                            mSearchResult = frmFileSearch.SearchResult
                        Else
                            mSearchResult = frmFileSearch.SearchResult
                            Exit Sub
                        End If

                    ElseIf m_ClsForm.eCollectStyle = eCollectStyle.DATA_STYLE Then
                        Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                        frmFileSearch.UsePath = m_ClsForm.DataUsePath
                        frmFileSearch.File = m_ClsForm.DataFile
                        frmFileSearch.FileCaption = m_ClsForm.DataFileCaption
                        frmFileSearch.SearchResult = mSearchResult
                        If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                            cobServer.Text = frmFileSearch.File
                            mSearchResult = frmFileSearch.SearchResult
                        Else
                            mSearchResult = frmFileSearch.SearchResult
                            Exit Sub
                        End If
                    Else
                        Select Case m_ClsForm.eDataBaseType
                            Case eDataBaseType.eDB_ODBC_Drv, eDataBaseType.eDB_Sybase, eDataBaseType.eDB_DB2
                                ' Picks a machine through ComputersDialog and writes it straight
                                ' into cobServer; on cancel the old text stays.
                                m_ComputersDialog = New ComputersDialog
                                If m_ComputersDialog.GetComputers(Me) = Windows.Forms.DialogResult.OK Then
                                    cobServer.Text = m_ComputersDialog.Selected
                                End If
                            Case eDataBaseType.eDB_ODBC_Dns
                                ' This ODBC type is handed to OnConfigDSN and returns before the
                                ' account reload.
                                OnConfigDSN()
                                Exit Sub
                            Case eDataBaseType.eDB_Access      '判断数据库类型
                                Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                                frmFileSearch.UsePath = m_ClsForm.DataUsePath
                                frmFileSearch.File = m_ClsForm.DataFile
                                frmFileSearch.FileCaption = m_ClsForm.DataFileCaption
                                frmFileSearch.SearchResult = mSearchResult
                                If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                                    cobServer.Text = frmFileSearch.File
                                    mSearchResult = frmFileSearch.SearchResult
                                Else
                                    mSearchResult = frmFileSearch.SearchResult
                                    Exit Sub
                                End If
                            Case eDataBaseType.eDB_SQLServer
                                Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                                frmFileSearch.UsePath = m_ClsForm.DataUsePath
                                frmFileSearch.File = m_ClsForm.DataFile
                                frmFileSearch.FileCaption = m_ClsForm.DataFileCaption
                                frmFileSearch.SearchResult = mSearchResult
                                If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                                    cobServer.Text = frmFileSearch.File
                                    mSearchResult = frmFileSearch.SearchResult
                                Else
                                    mSearchResult = frmFileSearch.SearchResult
                                    Exit Sub
                                End If
                            Case eDataBaseType.eDB_InterBase
                                ' InterBase is picked as a .gdb file; a cancel gives an empty ID
                                ' and leaves cobServer unchanged.
                                ID = xGetOpenFileName("*.gdb", "InterBase文件(*.gdb)|*.gdb|所有文件(*.*)|*.*||", "InterBase")
                            Case eDataBaseType.eDB_MySQL, eDataBaseType.eDB_Oracle, eDataBaseType.eDB_FoxProv
                                ' These types are located by choosing a folder, and the chosen
                                ' path becomes the server text.
                                ID = xGetSearchPath(xGetDatabaseTypeName(m_ClsForm.eDataBaseType))
                            Case Else
                                ' Any other database type falls back to choosing a machine,
                                ' returned through ID.
                                m_ComputersDialog = New ComputersDialog
                                If m_ComputersDialog.GetComputers(Me) = Windows.Forms.DialogResult.OK Then
                                    ID = m_ComputersDialog.Selected
                                Else
                                    ID = ""
                                End If
                        End Select

                    End If
                ' BD_TYPE and BDTEMP_TYPE go straight to the database type without checking the
                ' style.
                Case eCollectType.BD_TYPE, eCollectType.BDTEMP_TYPE
                    Select Case m_ClsForm.eDataBaseType
                        Case eDataBaseType.eDB_ODBC_Dns
                            OnConfigDSN()
                            Exit Sub
                        Case eDataBaseType.eDB_Access

                            ' When both a file pattern and a caption are set, they form the filter
                            ' caption|pattern plus an all-files entry. For example, caption
                            ' "Ledger" with pattern "*.mdb" gives "Ledger|*.mdb|所有文件(*.*)|*.*".
                            ' Otherwise the default Access filter is used.
                            If m_ClsForm.DataFile <> "" And m_ClsForm.DataFileCaption <> "" Then
                                ID = xGetOpenFileName(m_ClsForm.DataFile, m_ClsForm.DataFileCaption & "|" & m_ClsForm.DataFile & "|所有文件(*.*)|*.*", "Access")
                            Else
                                ID = xGetOpenFileName("*.mdb", "Access文件(*.mdb)|*.mdb|所有文件(*.*)|*.*||", "Access")
                            End If

                        Case eDataBaseType.eDB_SQLServer
                            ' Unlike the GL_TYPE branch, this file search neither receives nor
                            ' updates mSearchResult, so each open starts without the earlier
                            ' result.
                            Dim frmFileSearch As Object = xLoadForm(AppPath() & "\p8Tool.dll", "p8Tool", "frmFileSearch")
                            frmFileSearch.UsePath = m_ClsForm.DataUsePath
                            frmFileSearch.File = m_ClsForm.DataFile
                            frmFileSearch.FileCaption = m_ClsForm.DataFileCaption
                            If frmFileSearch.ShowDialog = Windows.Forms.DialogResult.OK Then
                                cobServer.Text = frmFileSearch.File
                            Else
                                Exit Sub
                            End If
                        Case eDataBaseType.eDB_InterBase
                            ID = xGetOpenFileName("*.gdb", "InterBase文件(*.gdb)|*.gdb|所有文件(*.*)|*.*||", "InterBase")
                        Case eDataBaseType.eDB_MySQL, eDataBaseType.eDB_Oracle, eDataBaseType.eDB_FoxProv
                            ID = xGetSearchPath(xGetDatabaseTypeName(m_ClsForm.eDataBaseType))
                        Case Else
                            m_ComputersDialog = New ComputersDialog
                            If m_ComputersDialog.GetComputers(Me) = DialogResult.OK Then
                                ID = m_ComputersDialog.Selected
                            Else
                                ID = ""
                            End If
                    End Select

            End Select

            ' Only a non-empty ID overwrites cobServer, so branches that already set the text
            ' directly are not cleared here.
            If ID <> "" Then cobServer.Text = ID
            ' Reloads accounts for the current server text, passing no sender or event arguments.
            ' An exception from this call or from any dialog above ends in the message box below.
            btnloadAcct_Click(Nothing, Nothing)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "")
        End Try
    End Sub

    ''' <summary>
    ''' Lists ODBC data sources in cobServer and records three comma-separated fields for each
    ''' listed source in m_vDSN, in the same order as the combo items, so row i of m_vDSN describes
    ''' cobServer.Items(i). When sDSN matches an item, that item becomes the selection.
    ''' </summary>
    Private Sub OnLoadDSN(ByVal iDB As eDataBaseType, Optional ByVal sDSN As String = "")
        Dim iIndex As Integer = 0
        Dim iIndex2 As Integer = 0
        lblServer.Text = "数据源名:"
        cobServer.Items.Clear()
        Dim DSN() As String = Nothing
        ' xGetDSNs fills DSN and returns a count; when it returns none, the combo stays empty and
        ' m_vDSN is not resized.
        If xGetDSNs(DSN) > 0 Then
            Dim DSNItem() As String
            ' One row is reserved per returned source even though filtering may list fewer; rows
            ' from iIndex2 onward stay empty.
            ReDim m_vDSN(UBound(DSN) - LBound(DSN), 2)
            For iIndex = LBound(DSN) To UBound(DSN)
                Dim bolAddDsn As Boolean
                ' Fields 0 to 2 are read, so each entry must split into at least three
                ' comma-separated parts.
                DSNItem = Split(DSN(iIndex), ",")
                bolAddDsn = False
                If iDB = eDataBaseType.eDB_DB2 Then             '如果用户所选的是DB2数据源
                    ' UCase makes the match case-insensitive. For example, "ibm db2 odbc driver"
                    ' becomes "IBM DB2 ODBC DRIVER" and matches *DB2*, while "SQL Server" does not
                    ' and is skipped.
                    If UCase(DSNItem(1)) Like "*DB2*" Then bolAddDsn = True         '需要检查是否与DB2有关(例: "IBM DB2 ODBC DRIVER")
                Else
                    bolAddDsn = True
                End If

                If bolAddDsn = True Then
                    ' iIndex2 packs accepted sources at the front of m_vDSN, at the same index
                    ' each one gets in cobServer.
                    m_vDSN(iIndex2, 0) = DSNItem(0)
                    m_vDSN(iIndex2, 1) = DSNItem(1)
                    m_vDSN(iIndex2, 2) = DSNItem(2)
                    cobServer.Items.Add(DSNItem(0))
                    iIndex2 += 1
                End If
            Next iIndex
            ' After the loop, iIndex is one past the last source, so this holds whenever sources
            ' were read from a zero-based array.
            If iIndex > 0 Then
                For iIndex = 0 To cobServer.Items.Count - 1
                    ' Every item is checked, so with duplicate names the last match stays
                    ' selected; with no match, including the empty default, nothing is selected.
                    If cobServer.Items(iIndex) = sDSN Then
                        cobServer.SelectedIndex = iIndex
                    End If
                Next
            End If
        End If

    End Sub


    ''' <summary>
    ''' Shows the shared folder dialog fbd and returns the chosen folder, or an empty string on
    ''' cancel, which callers treat as no change.
    ''' </summary>
    Private Function xGetSearchPath(ByVal sTitle As String) As String
        If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Return fbd.SelectedPath
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Reuses the shared ofd dialog, resetting its file name, filter and title on each call;
    ''' returns the full chosen path, or an empty string on cancel.
    ''' </summary>
    Private Function xGetOpenFileName(ByVal sDefauleName As String, ByVal sFilter As String, ByVal sTitle As String) As String
        ofd.FileName = sDefauleName
        ofd.Filter = sFilter
        ofd.Title = sTitle
        If ofd.ShowDialog = Windows.Forms.DialogResult.OK Then
            Return ofd.FileName
        Else
            Return ""
        End If
    End Function

    Private Sub cmbDisplayCheck_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbDisplayCheck.Click
        ' bolConWithServer tracks whether pnCtrlServerSet2 is shown; each click flips the flag and
        ' the panel's visibility together so the two stay in step.
        If bolConWithServer Then
            bolConWithServer = False
            Me.cmbDisplayCheck.BackgroundImage = My.Resources.press.ToBitmap
            pnCtrlServerSet2.Visible = False

        Else
            bolConWithServer = True
            Me.cmbDisplayCheck.BackgroundImage = My.Resources.press.ToBitmap
            pnCtrlServerSet2.Visible = True

        End If
    End Sub

    Private Sub cobCollectType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cobCollectType.SelectedIndexChanged
        ' The combo text decides the collection format. A specified period hides the year panel
        ' and labels the year as the data year, while yearly, monthly and quarterly collection
        ' show the panel and label it as the starting year. Any other text leaves the label, panel
        ' and format unchanged.
        If Me.cobCollectType.Text = "指定期间" Then
            Me.lblYear.Text = "数据年度:"
            Me.pnYear.Visible = False
            m_CurCollectFormat = eCollectFormat.Period
        ElseIf Me.cobCollectType.Text = "按年" Then
            Me.lblYear.Text = "起始年度:"
            Me.pnYear.Visible = True
            m_CurCollectFormat = eCollectFormat.Year
        ElseIf Me.cobCollectType.Text = "按月" Then
            Me.lblYear.Text = "起始年度:"
            Me.pnYear.Visible = True
            m_CurCollectFormat = eCollectFormat.Month
        ElseIf Me.cobCollectType.Text = "按季" Then
            Me.lblYear.Text = "起始年度:"
            Me.pnYear.Visible = True
            m_CurCollectFormat = eCollectFormat.Quarter
        End If

    End Sub


    Private Sub btnSearchMachine_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearchMachine.Click

    End Sub


    Private Sub btnAcctView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAcctView.Click
        ' With an empty tree there is nothing to show, so no view form is created.
        If TVItems.Nodes.Count = 0 Then
            Exit Sub
        End If
        Dim fAccountView As New frmAcctView
        ' The view is started from the live TVItems tree, and focus then returns to the tree.
        fAccountView.OnStart(TVItems)
        TVItems.Select()
    End Sub


End Class
