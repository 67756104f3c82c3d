Module ModGlobal

    Public myFontName As String
    Public myFontStyle As Integer
    Public myDispWidth As Integer
    Public myDispHeight As Integer


    ''' <summary>
    ''' Only CR and LF are trimmed, so a command file holding just spaces is not treated as empty.
    ''' </summary>
    Public TRIMS() As Char = {ControlChars.Lf, ControlChars.Cr}
    Public Const DL = "~"


    '-----utility to concat with a delimiter,
    '-----if first string is empty return the appendedString only 
    '-----else return bodyString delim appendedString
    Function appendString(ByVal bodyString As String,
                          ByVal appendedString As String,
                          ByVal delim As String) As String

        '-----if the first parameter is empty, append new string without delimiter
        '-----no delimiter needed on the first entry
        '-----append the delimiter and the new string if the entry is not the first
        If bodyString = "" Then
            ' No leading delimiter is added, so splitting the result puts the first item at index
            ' 0.
            bodyString = appendedString
        Else
            bodyString = bodyString + delim + appendedString
        End If

        Return bodyString

    End Function

End Module
