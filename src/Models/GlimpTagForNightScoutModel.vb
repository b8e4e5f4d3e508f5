Namespace Models
    ''' <summary>
    ''' One sensor reading as both controllers return it.
    ''' </summary>
    Public Class GlimpTagForNightScoutModel
        Public Property ID As Integer
        Public Property Tagdate As DateTime
        Public Property Direction As String
        Public Property Rawbg As String
        Public Property Sgv As Integer
        Public Property Search As String
    End Class
End Namespace
