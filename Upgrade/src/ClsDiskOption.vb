Imports System.Reflection
Public Class ClsDiskOption

    Private Shared mDistObject As Object

    Public Shared Function OnSetProtect(ByVal iProtect As Integer, ByRef sErr As String) As Boolean
        Dim b As Boolean = False
        On Error GoTo L0
        Dim c As Reflection.Assembly
        Dim bResult As Boolean = False
        If mDistObject Is Nothing Then
            c = System.Reflection.Assembly.LoadFrom(System.Windows.Forms.Application.StartupPath & "\SysAccredit.dll")
            mDistObject = Activator.CreateInstance(c.GetType("WriterBase.WriterMgr"))
        End If

        ' A missing writer counts as success.
        If mDistObject.GetWriter Is Nothing = False Then

            b = mDistObject.GetWriter.SetProtect(iProtect, sErr)
            If b = False Then
                sErr = "升级失败 ！ "
                Return bResult
                Exit Function
            End If
        End If

        Return True
        Exit Function
' Any error also returns True.
L0:
        Return True
    End Function
End Class
