' Converts strings to and from Base64, using UTF-8 for the text bytes.
Imports System.Text

Namespace Common
Public Class Base64
    Public Shared Function Base64Decode(encodedString As String) As String
        ' Throws FormatException when the input is not valid Base64.
        Dim base64EncodedBytes = System.Convert.FromBase64String(encodedString)
        Return System.Text.Encoding.UTF8.GetString(base64EncodedBytes)
    End Function

    ''' <summary>
    ''' Decoding this result returns the original text.
    ''' </summary>
    Public Shared Function Base64Encode(plainText As String) As String
        Dim plainTextBytes = System.Text.Encoding.UTF8.GetBytes(plainText)
        Return System.Convert.ToBase64String(plainTextBytes)
    End Function

End Class

End Namespace
