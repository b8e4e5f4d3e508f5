Namespace Models
    ''' <summary>
    ''' One time-in-range row (above, in target or below) of a window.
    ''' </summary>
    Public Class TargetModel
        Public Property ID As Integer
        Public Property Target As String
        Public Property Value As Double
        Public Property MinValue As Double
        Public Property MaxValue As Double
        Public Property AvgValue As Double
        Public Property HbA1c As Double
    End Class
End Namespace
