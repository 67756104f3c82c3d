Public Class XmlUtils

    '--------------------------------------------------------------------------
    ' Returns what stands between <tag> and </tag> in s, less surrounding
    ' spaces, or "" when the tag is not there. s may hold several top-level
    ' tags, so it is read as text, not as one XML document.
    '--------------------------------------------------------------------------
    Function extract(ByVal s As String, ByVal tag As String) As String

        Dim startTag As String = "<" + tag + ">"
        Dim startPos As Integer = s.IndexOf(startTag)
        Dim endPos As Integer

        If startPos < 0 Then Return ""
        startPos = startPos + startTag.Length
        endPos = s.IndexOf("</" + tag + ">", startPos)
        If endPos < 0 Then Return ""

        Return s.Substring(startPos, endPos - startPos).Trim

    End Function

End Class
