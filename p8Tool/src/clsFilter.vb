''' <summary>
''' Holds filter settings: extensions, a size range and a date range, each range paired with a
''' Boolean flag.
''' </summary>
Public Class clsFilter
    Public vExt() As String 'extension
    Public bSize As Boolean, iMin As Double, iMax As Double
    Public bDate As Boolean, dBeg, dEnd
End Class
