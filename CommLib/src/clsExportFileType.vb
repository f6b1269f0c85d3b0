Imports CommLib.DBExpand
''' <summary>
''' Decides which export file types are enabled and shows or hides a group of module checkboxes to
''' match. The constructor fills the per-module groups, the configured enabled list and the full
''' lists; SetExportInfo then adjusts the form.
''' </summary>
Public Class clsExportFileType
    ''' <summary>
    ''' Holds every eExportFileType value. Each list in this class stores values passed through Val,
    ''' which are Doubles, so ArrayList.Contains matches only lookups that have also gone through
    ''' Val. An Integer added without Val would never match.
    ''' </summary>
    Public mArrAllExportFileType As ArrayList
    ''' <summary>
    ''' Holds the enabled export types, taken from the configuration; it stays empty when ConfigData
    ''' is Nothing.
    ''' </summary>
    Public mArrExportFileType As ArrayList
    Public mArrCurExportInfo As ArrayList
    Private mArrAllArrExportInfo As ArrayList
    ''' <summary>
    ''' Accessed late-bound. initExportInfo requires this object to expose IntArrExportInfo as an
    ''' Integer array.
    ''' </summary>
    Private m_ClsForm As Object
    ''' <summary>
    ''' Per-module groups of export types. SetExportInfo uses them to decide which module checkbox
    ''' to show.
    ''' </summary>
    Private mArrExport_Fin As ArrayList
    Private mArrExport_FA As ArrayList
    Private mArrExport_Wag As ArrayList
    Private mArrExport_Inv As ArrayList
    Public Sub New(ByVal Curclsform As Object)
        m_ClsForm = Curclsform
        initExport_()
        iniExportFileType()
        initExportInfo()
    End Sub
    ''' <summary>
    ''' When the setting is blank, every enum value is enabled. Otherwise it is parsed as
    ''' comma-separated numbers: for example "3,,7" yields 3 and 7, because empty entries are
    ''' skipped. Val turns a non-numeric entry into 0.
    ''' </summary>
    Private Sub iniExportFileType()
        Dim sArrExportFileType As String = ""
        Dim sarrNo() As String
        Dim i, j As Integer
        mArrExportFileType = New ArrayList
        If Not (IsNothing(ConfigData)) Then
            sArrExportFileType = xReadSystemProFile(ConfigData, "FormFormat", "ExportFileType")
            If sArrExportFileType = "" Then
                mArrExportFileType = New ArrayList
                For Each i In [Enum].GetValues(GetType(clsExportTran.eExportFileType))
                    mArrExportFileType.Add(Val(i))
                Next
            Else
                sarrNo = Split(sArrExportFileType, ",", -1, CompareMethod.Binary)
                For j = 0 To sarrNo.Length - 1
                    If sarrNo(j) <> "" Then mArrExportFileType.Add(Val(sarrNo(j)))
                Next
            End If
        End If
    End Sub
    Private Sub initExportInfo()
        ' A late-bound read from the form object; it fails at run time if that member is missing.
        Dim tmpArr() As Integer = m_ClsForm.IntArrExportInfo
        Dim i As Integer
        Dim j As Integer
        mArrAllArrExportInfo = New ArrayList
        For i = 0 To tmpArr.Length - 1
            mArrAllArrExportInfo.Add(Val(tmpArr(i)))
        Next
        mArrAllExportFileType = New ArrayList
        For Each j In [Enum].GetValues(GetType(clsExportTran.eExportFileType))
            mArrAllExportFileType.Add(Val(j))
        Next
    End Sub
    Private Sub initExport_()
        mArrExport_Fin = New ArrayList
        Dim tmp As clsExportTran.eExportFileType
        tmp = clsExportTran.eExportFileType.iExportPeriod : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportAccount : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportGLBal : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportGLVoucher : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportAccount2 : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportProject : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportProjectType : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportGLBalFull : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportAccountNoProj : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportAccountNoProj2 : mArrExport_Fin.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportGLVoucherNoProj : mArrExport_Fin.Add(Val(tmp))

        mArrExport_Inv = New ArrayList
        tmp = clsExportTran.eExportFileType.iExportICCate : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportICType : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportICItem : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportICBussType : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportICStock : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportICBal : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportICList : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportICCate2 : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportIC_Buy : mArrExport_Inv.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportIC_Sale : mArrExport_Inv.Add(Val(tmp))

        mArrExport_Wag = New ArrayList
        tmp = clsExportTran.eExportFileType.iExportWage : mArrExport_Wag.Add(Val(tmp))

        mArrExport_FA = New ArrayList
        tmp = clsExportTran.eExportFileType.iExportFA_Cate : mArrExport_FA.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportFA_ChangeType : mArrExport_FA.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportFA_State : mArrExport_FA.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportFA_Card : mArrExport_FA.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportFA_Change : mArrExport_FA.Add(Val(tmp))
        tmp = clsExportTran.eExportFileType.iExportFA_Depreciation : mArrExport_FA.Add(Val(tmp))
    End Sub
    ''' <summary>
    ''' Returns True when the type is in the configured enabled list.
    ''' </summary>
    Public Function CheckExportFile(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' Tests membership in the same configured list that CheckExportFile uses.
    ''' </summary>
    Public Function CheckExportInfo(ByVal i As clsExportTran.eExportFileType) As Boolean
        Return mArrExportFileType.Contains(Val(i))
    End Function
    ''' <summary>
    ''' A module's checkbox is shown and checked when at least one enabled type belongs to that
    ''' module; otherwise it is hidden and unchecked. ctrlGB must contain the four checkboxes named
    ''' below, or the CType lines fail. The function never assigns a return value.
    ''' </summary>
    Public Function SetExportInfo(ByVal ctrlGB As System.Windows.Forms.GroupBox) As Boolean
        Dim GB_Fin As Boolean = False, GB_Inv As Boolean = False, GB_Wag As Boolean = False, GB_FA As Boolean = False
        Dim i As Integer
        For i = 0 To mArrExportFileType.Count - 1
            If mArrExport_Fin.Contains(mArrExportFileType(i)) Then GB_Fin = True
            If mArrExport_FA.Contains(mArrExportFileType(i)) Then GB_FA = True
            If mArrExport_Inv.Contains(mArrExportFileType(i)) Then GB_Inv = True
            If mArrExport_Wag.Contains(mArrExportFileType(i)) Then GB_Wag = True
        Next
        ' Counts the checkboxes shown so far, which gives each visible box a slot from 1 to 4 in
        ' the order Fin, Inv, Wag, FA.
        Dim g As Integer = 0
        If GB_Fin Then
            g = g + 1
            checkLocation(ctrlGB.Controls("chkExportInfo_Fin"), g)
            CType(ctrlGB.Controls("chkExportInfo_Fin"), CheckBox).Visible = True
            CType(ctrlGB.Controls("chkExportInfo_Fin"), CheckBox).Checked = True
        Else
            CType(ctrlGB.Controls("chkExportInfo_Fin"), CheckBox).Visible = False
            CType(ctrlGB.Controls("chkExportInfo_Fin"), CheckBox).Checked = False
        End If

        If GB_Inv Then
            g = g + 1
            checkLocation(ctrlGB.Controls("chkExportInfo_Inv"), g)
            CType(ctrlGB.Controls("chkExportInfo_Inv"), CheckBox).Visible = True
            CType(ctrlGB.Controls("chkExportInfo_Inv"), CheckBox).Checked = True
        Else
            CType(ctrlGB.Controls("chkExportInfo_Inv"), CheckBox).Visible = False
            CType(ctrlGB.Controls("chkExportInfo_Inv"), CheckBox).Checked = False
        End If

        If GB_Wag Then
            g = g + 1
            checkLocation(ctrlGB.Controls("chkExportInfo_Wag"), g)
            CType(ctrlGB.Controls("chkExportInfo_Wag"), CheckBox).Visible = True
            CType(ctrlGB.Controls("chkExportInfo_Wag"), CheckBox).Checked = True
        Else
            CType(ctrlGB.Controls("chkExportInfo_Wag"), CheckBox).Visible = False
            CType(ctrlGB.Controls("chkExportInfo_Wag"), CheckBox).Checked = False
        End If

        If GB_FA Then
            g = g + 1
            checkLocation(ctrlGB.Controls("chkExportInfo_FA"), g)
            CType(ctrlGB.Controls("chkExportInfo_FA"), CheckBox).Visible = True
            CType(ctrlGB.Controls("chkExportInfo_FA"), CheckBox).Checked = True
        Else
            CType(ctrlGB.Controls("chkExportInfo_FA"), CheckBox).Visible = False
            CType(ctrlGB.Controls("chkExportInfo_FA"), CheckBox).Checked = False
        End If


        Dim u As Integer
        ' Runs after the checks above, so a disabled checkbox ends up unchecked even if its module
        ' is enabled.
        For u = 0 To ctrlGB.Controls.Count - 1
            If Not (ctrlGB.Controls(u).Enabled) AndAlso _
                ctrlGB.Controls(u).GetType Is GetType(CheckBox) Then
                CType(ctrlGB.Controls(u), CheckBox).Checked = False
            End If
        Next
        ' When no module has any enabled type, the whole container is hidden and its parent
        ' shrinks by the container's height. This requires ctrlGB to have a parent and a
        ' grandparent.
        If Not (GB_Fin) AndAlso Not (GB_FA) AndAlso _
            Not (GB_Inv) AndAlso Not (GB_Wag) Then
            ctrlGB.Parent.Visible = False
            ctrlGB.Parent.Parent.Height = ctrlGB.Parent.Parent.Height - ctrlGB.Parent.Height
        End If
    End Function
    ''' <summary>
    ''' Moves ctrl to the Left position currently held by the checkbox for slot x (1 Fin, 2 Inv, 3
    ''' Wag, 4 FA); any other x leaves ctrl where it is.
    ''' </summary>
    Private Sub checkLocation(ByVal ctrl As System.Windows.Forms.Control, ByVal x As Integer)
        If x = 1 Then ctrl.Left = ctrl.Parent.Controls("chkExportInfo_Fin").Left
        If x = 2 Then ctrl.Left = ctrl.Parent.Controls("chkExportInfo_Inv").Left
        If x = 3 Then ctrl.Left = ctrl.Parent.Controls("chkExportInfo_Wag").Left
        If x = 4 Then ctrl.Left = ctrl.Parent.Controls("chkExportInfo_FA").Left
    End Sub
End Class
