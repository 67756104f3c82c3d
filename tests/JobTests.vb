Imports System.IO
Imports System.Drawing
Imports System.Threading
Imports Xunit

'--------------------------------------------------------------------------
' Plays the calling program: starts the built program under Mono in its own
' folder, writes each command to commandFile.txt and reads replyFile.txt.
'--------------------------------------------------------------------------
Public Class JobTests
    Implements IDisposable

    '-----the program and its templates are copied beside this test assembly
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Started once per test by the constructor; xUnit builds a new JobTests for each test, so
    ''' every test gets its own run of the program.
    ''' </summary>
    Private ReadOnly program As Process

    Sub New()

        ' Clears both exchange files before the program starts, so it cannot act on a stale
        ' command and no stale reply is taken for a fresh one.
        delete("commandFile.txt", "replyFile.txt")
        Dim info As New ProcessStartInfo("mono", "WindowsApplication1.exe")
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        program = Process.Start(info)

    End Sub

    Sub Dispose() Implements IDisposable.Dispose

        ' Asks a still-running program to stop through the normal command path; send waits up to
        ' 30 seconds for its reply.
        If Not program.HasExited Then send("exit")
        ' If the program has not ended within 10 seconds, it is killed so that it cannot outlive
        ' the test.
        If Not program.WaitForExit(10000) Then program.Kill()

    End Sub

    Private Function inFolder(ByVal fileName As String) As String

        Return Path.Combine(folder, fileName)

    End Function

    '-----write the command under another name and rename it, so that a half
    '-----written file is never read, then wait for the reply
    Private Function send(ByVal command As String, Optional ByVal parm As String = Nothing) As String

        Dim text As String = "<COMMAND>" + command + "</COMMAND>"
        Dim reply As String = ""
        Dim waited As Stopwatch = Stopwatch.StartNew

        If parm IsNot Nothing Then text = text + "<PARM>" + parm + "</PARM>"
        delete("replyFile.txt")
        File.WriteAllText(inFolder("command.tmp"), text)
        ' File.Move throws when commandFile.txt already exists, so the program must have removed
        ' the previous command before the next is sent.
        File.Move(inFolder("command.tmp"), inFolder("commandFile.txt"))

        ' An empty or missing reply file counts as no reply, so polling goes on every 50 ms until
        ' text appears.
        Do While reply = ""
            ' Fails the test with the command text once 30 seconds pass without a reply.
            Assert.True(waited.ElapsedMilliseconds < 30000, "no reply to " + text)
            Thread.Sleep(50)
            If File.Exists(inFolder("replyFile.txt")) Then reply = File.ReadAllText(inFolder("replyFile.txt"))
        Loop
        Return reply

    End Function

    '-----remove an output file so that one left by an earlier run cannot pass
    Private Sub delete(ByVal ParamArray fileNames() As String)

        For Each fileName As String In fileNames
            File.Delete(inFolder(fileName))
        Next

    End Sub

    Private Function darkPixels(ByVal fileName As String) As Integer

        Dim count As Integer = 0
        Using picture As New Bitmap(inFolder(fileName))
            For x As Integer = 0 To picture.Width - 1
                For y As Integer = 0 To picture.Height - 1
                    ' GetBrightness runs from 0 to 1: black (0,0,0) gives 0 and counts, white
                    ' gives 1 and does not.
                    If picture.GetPixel(x, y).GetBrightness < 0.5 Then count = count + 1
                Next
            Next
        End Using
        Return count

    End Function

    <Fact>
    Sub StartWaitsForCommandsAndExitEndsIt()

        '-----no command file, then one holding only a line end: both get no
        '-----reply, and the second is left alone
        Thread.Sleep(1000)
        ' After a second with no command file, the program must not have written a reply.
        Assert.False(File.Exists(inFolder("replyFile.txt")))
        File.WriteAllText(inFolder("commandFile.txt"), vbCrLf)
        Thread.Sleep(1000)
        ' The file holding only a line end must still be there, not consumed.
        Assert.True(File.Exists(inFolder("commandFile.txt")))
        Assert.False(File.Exists(inFolder("replyFile.txt")))
        delete("commandFile.txt")

        Assert.Equal("OK", send("exit"))
        Assert.True(program.WaitForExit(10000))
        ' The handled exit command is expected to have been removed by the program.
        Assert.False(File.Exists(inFolder("commandFile.txt")))

    End Sub

    <Fact>
    Sub ListFonts()

        For Each command As String In {"getFontList", "debugGetFontList"}
            delete("fontList.txt", "debugfontList.txt")
            Assert.Equal("OK", send(command))

            Dim fontList As String = File.ReadAllText(inFolder("fontList.txt"))
            ' Lines must be split by vbNewLine, CrLf here, and one of them must be exactly DejaVu
            ' Sans.
            Assert.Contains("DejaVu Sans", fontList.Split({vbNewLine}, StringSplitOptions.None))
            ' The list must not end with a line end, so no empty last line follows.
            Assert.False(fontList.EndsWith(vbLf))

            Dim debugLines() As String = File.ReadAllText(inFolder("debugfontList.txt")).Split({vbNewLine}, StringSplitOptions.None)
            For i As Integer = 0 To debugLines.Length - 1
                ' Each debug line starts with its 1-based number and a space, then text without a
                ' pipe, a pipe, and five 0 or 1 digits, as in "1 DejaVu Sans|01001".
                Assert.Matches("^" + (i + 1).ToString + " [^|]+\|[01]{5}$", debugLines(i))
            Next
        Next

    End Sub

    <Fact>
    Sub ChooseFontAndDrawText()

        delete("displayedFont.bmp")
        ' The parameter with ~1 is accepted, while the same name without it is expected to give
        ' ERROR.
        Assert.Equal("OK", send("setFont", "DejaVu Sans~1"))
        Assert.Equal("OK", send("displayText", "Hello"))

        Using template As New Bitmap(inFolder("displayedFontERASED.bmp")), drawn As New Bitmap(inFolder("displayedFont.bmp"))
            ' The drawn picture must have the same size as the template.
            Assert.Equal(template.Size, drawn.Size)
        End Using
        Assert.True(darkPixels("displayedFont.bmp") > 0)

        Assert.Equal("ERROR", send("setFont", "DejaVu Sans"))

    End Sub

    <Fact>
    Sub OutlinePoints()

        delete("fontData.txt")
        Assert.Equal("OK", send("setFont", "DejaVu Sans~0"))
        Assert.Equal("OK", send("getPathData", "Hi"))

        ' TrimEnd drops a trailing ~, so "10,20,0~30,40,1~" splits into two entries, not three
        ' with an empty last one.
        Dim entries() As String = File.ReadAllText(inFolder("fontData.txt")).TrimEnd("~"c).Split("~"c)
        ' The first point's third field must be 0.
        Assert.Equal("0", entries(0).Split(","c)(2))
        For Each entry As String In entries
            Dim parts() As String = entry.Split(","c)
            Assert.Equal(3, parts.Length)
            Assert.InRange(Double.Parse(parts(0)), 0, 400)
            Assert.InRange(Double.Parse(parts(1)), 0, 200)
        Next

    End Sub

    <Fact>
    Sub FontSample()

        delete("selectedFont.bmp")
        Assert.Equal("OK", send("getSelectedFontPic", "DejaVu Serif"))
        Assert.True(darkPixels("selectedFont.bmp") > 0)
        ' The ERASED picture must hold no dark pixel at all.
        Assert.Equal(0, darkPixels("selectedFontERASED.bmp"))

    End Sub

    <Fact>
    Sub FontPage()

        delete("fontListing.bmp")
        Assert.Equal("OK", send("getFontList"))
        ' getFontList runs first so the page is built from a fresh list.
        Assert.Equal("OK", send("createFontPage", "0,1,2,2"))
        Assert.True(darkPixels("fontListing.bmp") > 0)
        Assert.Equal(0, darkPixels("fontListingErased.bmp"))

        Assert.Equal("ERROR", send("createFontPage", "0,1,0,2"))
        Assert.Equal("ERROR", send("createFontPage", "0,100000,2,2"))

    End Sub

    <Fact>
    Sub SetDimensions()

        Assert.Equal("OK", send("setDims", "640,480"))
        Assert.Equal("ERROR", send("setDims", "640"))

    End Sub

    <Fact>
    Sub UnknownCommand()

        ' An unknown command still gets OK, not ERROR.
        Assert.Equal("OK", send("noSuchCommand"))

    End Sub

End Class

Public Class SerializerTests

    <Fact>
    Sub WritesAnObjectAndReadsItBack()

        Dim mySerializer As New WindowsApplication1.Serializer
        ' GetTempFileName creates an empty file and returns its path.
        Dim fileName As String = Path.GetTempFileName
        Dim readBack As Object = New Point

        mySerializer.serializeObject(fileName, New Point(3, 4))
        mySerializer.deSerializeObject(fileName, readBack)
        ' The file is deleted before the asserts, so a failing assert leaves nothing behind.
        File.Delete(fileName)

        ' Passes only if deSerializeObject replaces readBack with the stored Point.
        Assert.Equal(New Point(3, 4), readBack)
        Assert.Contains("<X>3</X>", mySerializer.toXMLString(New Point(3, 4)))

    End Sub

End Class
