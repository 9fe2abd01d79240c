Imports System.IO

Namespace Utils

    ''' <summary>
    ''' Reads fields of an INI file: "[Section]" lines open a section and "Key = Value" lines hold its
    ''' fields. Section and key names may hold spaces and are matched without regard to case; lines
    ''' starting with ";" or "#" are comments.
    ''' </summary>
    Public Class IniParser

        Private ReadOnly Fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal FileName As String)
            If String.IsNullOrEmpty(FileName) OrElse Not File.Exists(FileName) Then
                Return
            End If

            Dim Section As String = ""
            For Each RawLine As String In File.ReadAllLines(FileName)
                Dim Line As String = RawLine.Trim()
                If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                    Section = Line.Substring(1, Line.Length - 2).Trim()
                ElseIf Line <> "" AndAlso Not Line.StartsWith(";") AndAlso Not Line.StartsWith("#") Then
                    Dim Equal As Integer = Line.IndexOf("="c)
                    If Equal > 0 Then
                        Fields(FieldKey(Section, Line.Substring(0, Equal).Trim())) = Line.Substring(Equal + 1).Trim()
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the value of Key in Section, or "" when the file, the section or the key is missing.
        ''' </summary>
        Public Function GetField(ByVal Section As String, ByVal Key As String) As String
            Dim Value As String = Nothing
            If Fields.TryGetValue(FieldKey(Section, Key), Value) Then
                Return Value
            End If
            Return ""
        End Function

        Private Shared Function FieldKey(ByVal Section As String, ByVal Key As String) As String
            Return Section & ControlChars.NullChar & Key
        End Function

    End Class

End Namespace
