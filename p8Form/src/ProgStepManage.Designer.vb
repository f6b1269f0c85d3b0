Public Class ProgStepManage

    Public Shared Function GetStep(ByVal _baseForm As Object) As Integer
        Dim Setep As New clsProStep(_baseForm)
        Return Setep.OnGetSetp
    End Function
End Class
