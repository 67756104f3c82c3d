Imports System.IO


Public Class fileManager

    '--------------------------------------------------------------------------
    ' Utility to :
    ' read the whole text of a file
    ' delete a file
    ' write a text to a file, replacing what it held
    ' Read and delete lock the file until they are completed. Reading a file
    ' that is not there raises an error for the caller to trap.
    '--------------------------------------------------------------------------
    Function fileRead(ByVal fileName As String) As String

        ' Open the file, locked against other readers and writers
        Dim sr As New StreamReader(New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.None))
        Dim s As String = sr.ReadToEnd

        ' Close the file
        sr.Close()

        Return s

    End Function

    Sub fileDelete(ByVal fileName As String)

        File.Delete(fileName)

    End Sub

    Sub fileWrite(ByVal fileName As String, ByVal text As String)

        ' Open the file, emptying it, and write the text
        Dim sw As New StreamWriter(fileName, False)
        sw.Write(text)

        ' Close the file
        sw.Close()

    End Sub

End Class
