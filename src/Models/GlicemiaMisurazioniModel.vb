Namespace Models
    ''' <summary>
    ''' One row of the headerless Dropbox CSV: date, raw value and sgv, in that column order.
    ''' </summary>
    Public Class GlicemiaMisurazioniModel
        <CsvHelper.Configuration.Attributes.Index(0)>
        Public Property Tagdate As String
        <CsvHelper.Configuration.Attributes.Index(1)>
        Public Property Rawbg As String
        <CsvHelper.Configuration.Attributes.Index(2)>
        Public Property Sgv As String
    End Class
End Namespace
