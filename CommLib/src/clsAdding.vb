' Loads a type from an assembly file by reflection, gives the new object this instance as its
' owner and an export folder, then starts it.
Option Explicit On

Imports System.Data.OleDb

Public Class clsAdding
    Public Sub New()
    End Sub
    Private Sub OnExport(ByVal iCurYear As Integer, ByVal iBegPeriod As Integer, ByVal iEndPeriod As Integer, ByVal sTmpExportPath As String, ByVal m_DataBaseType As DBExpand.eDataBaseType, ByVal mArrExportInfo() As Integer, _
    ByVal vP8Client As P8Client, ByVal vClsMenu As clsMenu)


    End Sub
    Private Sub loadform(ByVal vDll As String, ByVal vType As String)
        Dim uAddIn As Object
        On Error GoTo er1
        Dim A As Reflection.Assembly = Reflection.Assembly.LoadFrom(vDll)
        Dim t As Type = A.GetType(vType)
        ' uAddIn is declared As Object, so Owner, sExportPath and OnStart are late-bound and only
        ' resolve at run time on the loaded type.
        uAddIn = Activator.CreateInstance(t)

        uAddIn.Owner = Me

        ' For the listed drive types the folder sits at the root of the startup drive; any other
        ' drive type puts it on the desktop.
        Select Case clsComm.xGetDriverType(Application.StartupPath)
            Case IO.DriveType.CDRom, IO.DriveType.Fixed, IO.DriveType.Removable, IO.DriveType.RAM, IO.DriveType.Network
                uAddIn.sExportPath = IO.Path.GetPathRoot(Application.StartupPath) & "数据导出"
            Case Else
                uAddIn.sExportPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop) & "\数据导出"
        End Select

        uAddIn.OnStart()

        Exit Sub
' Any error, from loading the assembly through OnStart, lands here and is reported in a critical
' message box.
er1:
        ModPub.MsgBox(Err.Description, MsgBoxStyle.Critical, "")
    End Sub
End Class
