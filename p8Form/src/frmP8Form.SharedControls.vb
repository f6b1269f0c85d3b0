' Declares the form's text box, combo box, tree view, panel and button fields as WithEvents, so
' that event handlers with Handles clauses in any part of this partial class can bind to them.
Imports CommLib
Imports SysProg.Public
Partial Public Class frmP8Form
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Protected fields are reachable from forms derived from frmP8Form, and WithEvents moves any
    ''' Handles-clause handler to a new control if the field is reassigned.
    ''' </summary>
    Protected WithEvents txtPWD As System.Windows.Forms.TextBox
    Protected WithEvents txtUID As System.Windows.Forms.TextBox
    Protected WithEvents txtIP As System.Windows.Forms.TextBox
    Protected WithEvents txtPort As System.Windows.Forms.TextBox
    Protected WithEvents txtInstance As System.Windows.Forms.TextBox
    Protected WithEvents TVItems As System.Windows.Forms.TreeView
    Protected WithEvents cobEndPeriod As System.Windows.Forms.ComboBox
    Protected WithEvents cobBegPeriod As System.Windows.Forms.ComboBox
    Protected WithEvents cobYear As System.Windows.Forms.ComboBox
    Protected WithEvents cobEndYear As System.Windows.Forms.ComboBox
    Protected WithEvents cobCollectType As System.Windows.Forms.ComboBox
    Protected WithEvents cobServer As System.Windows.Forms.ComboBox
    Protected WithEvents txtCustName As System.Windows.Forms.TextBox
    ''' <summary>
    ''' These three are Public, so code outside the form can reach the panels and button directly,
    ''' not only derived forms.
    ''' </summary>
    Public WithEvents pnOp As System.Windows.Forms.Panel
    Public WithEvents pnCtrlKind As System.Windows.Forms.Panel
    Public WithEvents cmdServer As System.Windows.Forms.Button
#End Region

End Class
