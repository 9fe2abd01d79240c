Imports System.Globalization

Namespace Utils

    ''' <summary>
    ''' Small text helpers for values read from files.
    ''' </summary>
    Public Class BaseUtility

        ''' <summary>
        ''' Returns the text with every space taken out, so "share - single" becomes "share-single".
        ''' </summary>
        Public Shared Function RemoveSpace(ByVal Text As String) As String
            If Text Is Nothing Then
                Return ""
            End If
            Return Text.Replace(" ", "")
        End Function

        ''' <summary>
        ''' True when the text is a whole number from Min to Max; a blank or non-numeric text is not.
        ''' </summary>
        Public Shared Function isNumber(ByVal Text As String, ByVal Min As Long, ByVal Max As Long) As Boolean
            Dim Value As Long
            If Not Long.TryParse(Text, NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, Value) Then
                Return False
            End If
            Return Value >= Min AndAlso Value <= Max
        End Function

    End Class

End Namespace
