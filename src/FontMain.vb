Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Xml.Serialization
Imports WindowsApplication1.ModGlobal
Imports System.Text.RegularExpressions

Module FontMain

    '-------------polling timer
    Friend WithEvents commandPoller As New Timer

    '-------------entry point to programme
    Sub main()

        ' Tick is raised by the message loop that Application.Run starts, on the same thread, so
        ' commands are handled one at a time and a slow command delays the next poll.
        commandPoller.Enabled = True
        commandPoller.Interval = 100

        ' No form is passed, so the loop runs until exitMain calls Application.Exit.
        Application.Run()

    End Sub

    '-------------exits the programme
    Sub exitMain()

        Application.Exit()

    End Sub

    '-------------read the command from the interface into an
    '-------------an appropriate object
    Sub readCommand()

    End Sub

    '-------------send the response back to the interface
    Sub sendResponse()

    End Sub

    Private Sub commandPoller_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles commandPoller.Tick

        Dim cmdFileManager As New fileManager
        Dim cmdString As String

        '-----------deal with no file present error
        On Error Resume Next

        cmdString = cmdFileManager.fileRead(commandFileName)

        '-----------if there is no command, just return
        If cmdString.Trim(TRIMS) = "" Then Exit Sub

        '-----------erase the command file immediately to avoid losing any
        '-----------command (i.e. race condition).
        '-----------read and erase functions lock the file until completed
        cmdFileManager.fileDelete(commandFileName)

        '-----------process the command
        processCommand(cmdString)

    End Sub

    Private Sub processCommand(ByVal s As String)

        Dim command As String
        Dim parmString As String
        Dim XmlUtils As New XmlUtils
        Dim fileManager As New fileManager

        '-----------command is an XML file, for now just a simple tag like:
        '-----------<COMMAND> exit </COMMAND>
        On Error GoTo mainErr
        command = XmlUtils.extract(s, "COMMAND")
        parmString = XmlUtils.extract(s, "PARM")

        '-----------process the command
        Select Case command

            Case "exit"
                ' Application.Exit returns here, so OK is still written before the message loop
                ' ends.
                exitMain()

            Case "setFont"
                setFont(parmString)

            Case "setDims"
                setDims(parmString)

            Case "displayText"
                displayText(parmString)

            Case "getFontList"
                getFontList()

            Case "debugGetFontList"
                getFontList(True)

            Case "getSelectedFontPic"
                getSelectedFont(parmString)

            Case "getPathData"
                displayText(parmString, True)

            Case "createFontPage"
                createFontPage(parmString)

        End Select

        ' Reached for every command name, including ones that match no Case, so an unknown command
        ' still gets OK. Errors raised in a handler, or passed on by its own error trap, land at
        ' mainErr and give ERROR.
        fileManager.fileWrite(replyFileName, "OK")

        Exit Sub

mainErr:
        fileManager.fileWrite(replyFileName, "ERROR")

    End Sub

    ''' <summary>
    ''' Writes fontList.txt, holding names that pass isValid and have all five styles, one per line
    ''' with no trailing line end. Also writes debugfontList.txt, holding every valid name numbered
    ''' from 1 and followed by its style code, for example '4 Name|11100'.
    ''' </summary>
    Private Sub getFontList(Optional ByVal debugflag As Object = False)

        'This function reads the font collection installed on this machine
        'and writes the list of fonts to a text file that is read by the
        'calling module. A debug list with styling information is also written.
        'Font names that are not simple strings of a-z 0-9 are rejected

        Dim myFonts As New Drawing.Text.InstalledFontCollection
        Dim myFamiliesArray() As System.Drawing.FontFamily = myFonts.Families
        Dim myFamily As System.Drawing.FontFamily
        Dim myFontName As String
        Dim myFileManager As New fileManager
        Dim gotAnError As Boolean = False
        Dim fontListString As String = ""
        Dim debugFontListString As String = ""
        Dim mySerializer As New Serializer
        Dim keysArrayNo As Integer = 1
        Dim myErr As Exception

        '-----write all fonts into file
        For Each myFamily In myFamiliesArray

            With myFamily

                Try
                    '------------if possible, set the font name to the family
                    myFontName = myFamily.Name

                    '------------if the fontname is simple, write it
                    If isValid(myFontName) Then
                        ' Only names with every style reach fontList.txt, so positions there, as
                        ' used by createFontPage, count only those fonts, while keysArrayNo counts
                        ' every valid name.
                        If hasAllStyles(myFamily.Name) Then fontListString = appendString(fontListString, myFamily.Name, vbNewLine)
                        debugFontListString = appendString _
                                (debugFontListString, keysArrayNo.ToString + " " + myFamily.Name + getStylesString(myFamily.Name), vbNewLine)
                        keysArrayNo = keysArrayNo + 1
                    End If

                Catch myErr
                    ' A family that throws here is left out of both lists and does not use up a
                    ' number.
                    gotAnError = True
                End Try

            End With
        Next


        '---write the file
        myFileManager.fileWrite(fontListFile, fontListString)
        myFileManager.fileWrite(debugFontListFile, debugFontListString)

    End Sub

    ''' <summary>
    ''' Accepts only ASCII letters, digits, space, underscore and dot. An empty string returns True,
    ''' since the loop never runs.
    ''' </summary>
    Private Function validName(ByVal s As String) As Boolean

        Dim i As Integer
        Dim c As String

        For i = 0 To s.Length - 1
            c = s.Substring(i, 1)
            If (c >= "a" AndAlso c <= "z") _
               OrElse _
               (c >= "A" AndAlso c <= "Z") _
               OrElse _
               (c >= "0" AndAlso c <= "9") _
               OrElse _
               (c = " ") _
               OrElse _
               (c = "_") _
               OrElse _
               (c = ".") _
               Then Continue For
            Return False
        Next

        Return True

    End Function

    ''' <summary>
    ''' Also allows '+', '-' and any whitespace, and needs at least one character, so an empty name
    ''' is rejected. '~' never passes, which keeps the names in fontList.txt splittable on '~'.
    ''' </summary>
    Private Function isValid(ByVal s As String)

        Dim sr As String = "^[a-zA-Z0-9_.\+\-\s]+$"

        Dim r = New Regex(sr)
        Return r.IsMatch(s)

    End Function

    ''' <summary>
    ''' Draws onto a copy of selectedFontERASED.bmp, so the template's size sets the canvas, and the
    ''' result goes to selectedFont.bmp, leaving the template unchanged. An uninstalled font name
    ''' throws from the FontFamily constructor and the reply becomes ERROR.
    ''' </summary>
    Private Sub getSelectedFont(ByVal fontName As String)

        'Function reacts to user clicking on a font in the font list and then
        'draws up to 4 samples of the available styles for the java module

        Dim myFontFamily As New FontFamily(fontName)
        Dim myBitmap As New Bitmap(selectedFontFileErased)
        Dim myFileManager As fileManager
        Dim myStringFormat As StringFormat
        Dim myBrush As SolidBrush
        Dim testSize As Integer
        Dim myFontSize As Integer
        Dim myLabelOffsetX As Double
        Dim myLabelOffsetY As Double
        Dim styleExists As Boolean
        Dim myStyleFont As Font
        Dim myPoint As Point
        Dim myStyleCount As Integer
        Dim myFontStyle As FontStyle
        Dim myStringSize As SizeF
        Dim myGraphics As Graphics
        Dim myNameFont As Font

        '---get the graphics object from the bitmap
        myGraphics = Graphics.FromImage(myBitmap)
        On Error GoTo mainErr
        myFileManager = New fileManager
        myStringFormat = New StringFormat

        '---set string format
        myStringFormat.LineAlignment = StringAlignment.Center
        myStringFormat.Alignment = StringAlignment.Center

        '---find an appropriate font size, start at 32
        myFontSize = 32

        '---set font cut off, we do not display sizes less than this value
        Const myFontCutOff As Integer = 10

        '-----step down from the initial font until we get one that fits our 
        '-----space available in the drawing area
        For testSize = myFontSize To myFontCutOff Step -1

            ' Sizes step down one point at a time from 32 and never go below 10. If no size fits
            ' inside 95% of the bitmap, the name is drawn at 10 and may spill past the edge.
            myNameFont = New Font(fontName, myFontSize)
            myStringSize = myGraphics.MeasureString(fontName, myNameFont)
            myNameFont.Dispose()

            If myStringSize.Width < 0.95 * myBitmap.Width And myStringSize.Height < 0.95 * myBitmap.Height Then

                '------we have met the criteria
                Exit For

            Else

                '------get another font size
                myFontSize = testSize

            End If

        Next

        '-----work out the offsets that would centre the name in the upper part of the
        '-----bitmap, then start the name at the left edge
        myLabelOffsetX = myBitmap.Width / 2 - myStringSize.Width / 2 + 2
        ' The name is centred on an eighth of the bitmap height, so in a 200 pixel high bitmap its
        ' middle sits at y = 25.
        myLabelOffsetY = ((myBitmap.Height / 2) / 4) - (myStringSize.Height / 2)
        myLabelOffsetX = 2

        myBrush = New SolidBrush(Color.Black)

        '-----draw the font name in its own font
        myNameFont = New Font(fontName, myFontSize)
        myGraphics.DrawString(fontName, myNameFont, myBrush, _
                              New Point(myLabelOffsetX, myLabelOffsetY))
        myNameFont.Dispose()

        '-----we draw one string for every style we find available in the font. At most
        '-----four styles are drawn, in the order regular, regular bold, italic, italic bold.
        '-----bold on its own is drawn only if neither regular nor italic was drawn
        styleExists = True
        ' Starting at -1 makes the first drawn style slot 0. At most four styles can be drawn, so
        ' the index stays within slots 0 to 3 of getPlacementPoint.
        myStyleCount = -1
        If myFontFamily.IsStyleAvailable(FontStyle.Regular) Then

            myStyleCount = myStyleCount + 1
            myPoint = getPlacementPoint(myStyleCount, myBitmap.Height / 4, myBitmap.Width / 2)

            styleExists = False
            myFontStyle = FontStyle.Regular
            myStyleFont = New Font(myFontFamily, 11, myFontStyle)

            '-----draw regular - render the regular font to the image
            myGraphics.DrawString("Regular", myStyleFont, myBrush, myPoint.X, myPoint.Y)
            myStyleFont.Dispose()
            If myFontFamily.IsStyleAvailable(FontStyle.Bold) Then
                '-----draw regular bold
                myStyleCount = myStyleCount + 1
                myPoint = getPlacementPoint(myStyleCount, myBitmap.Height / 4, myBitmap.Width / 2)
                myFontStyle = FontStyle.Bold
                myStyleFont = New Font(myFontFamily, 11, myFontStyle)
                myGraphics.DrawString("Reg. Bold", myStyleFont, myBrush, myPoint.X, myPoint.Y)
                myStyleFont.Dispose()
            End If
        End If

        '-----draw italic
        If myFontFamily.IsStyleAvailable(FontStyle.Italic) Then
            myStyleCount = myStyleCount + 1
            myPoint = getPlacementPoint(myStyleCount, myBitmap.Height / 4, myBitmap.Width / 2)
            styleExists = False
            myFontStyle = FontStyle.Italic
            myStyleFont = New Font(myFontFamily, 11, myFontStyle)
            myGraphics.DrawString("Italic", myStyleFont, myBrush, myPoint.X, myPoint.Y)
            myStyleFont.Dispose()
            If myFontFamily.IsStyleAvailable(FontStyle.Bold) Then
                myStyleCount = myStyleCount + 1
                myPoint = getPlacementPoint(myStyleCount, myBitmap.Height / 4, myBitmap.Width / 2)
                myFontStyle = FontStyle.Bold + FontStyle.Italic
                myStyleFont = New Font(myFontFamily, 11, myFontStyle)
                myGraphics.DrawString("It. Bold", myStyleFont, myBrush, myPoint.X, myPoint.Y)
                myStyleFont.Dispose()
            End If
        End If
        '-----draw bold if neither regular nor italic was drawn
        If styleExists Then
            If myFontFamily.IsStyleAvailable(FontStyle.Bold) Then
                myStyleCount = myStyleCount + 1
                myPoint = getPlacementPoint(myStyleCount, myBitmap.Height / 4, myBitmap.Width / 2)
                myFontStyle = FontStyle.Bold
                myStyleFont = New Font(myFontFamily, 12, myFontStyle)
                myGraphics.DrawString("Bold", myStyleFont, myBrush, myPoint.X, myPoint.Y)
                myStyleFont.Dispose()
            End If
        End If

        myBitmap.Save(selectedFontFile)
        myGraphics.Dispose()
        myBitmap.Dispose()
        myBrush.Dispose()

        ' This OK is written before processCommand writes its own OK.
        myFileManager.fileWrite(replyFileName, "OK")

        Exit Sub

mainErr:
        myGraphics.Dispose()
        myBitmap.Dispose()
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    ''' <summary>
    ''' Slots 0 and 1 go in the left half and slots 2 and 3 in the right, at one and a half and two
    ''' and a half row heights. With rowHeight 50 and colWidth 150, slot 3 is at (155, 125). Any
    ''' other index returns (0, 0).
    ''' </summary>
    Private Function getPlacementPoint(ByVal idx As Integer, _
                                      ByVal rowHeight As Integer, _
                                      ByVal colWidth As Integer _
                                       ) As Point

        Dim myPoint As New Point

        '-----find the point to write by using the index
        Select Case idx
            Case 0
                myPoint.X = 5
                myPoint.Y = 3 * rowHeight / 2
            Case 1
                myPoint.X = 5
                myPoint.Y = 5 * rowHeight / 2
            Case 2
                myPoint.X = colWidth + 5
                myPoint.Y = 3 * rowHeight / 2
            Case 3
                myPoint.X = colWidth + 5
                myPoint.Y = 5 * rowHeight / 2
        End Select
        Return myPoint
    End Function

    ''' <summary>
    ''' True only if all five styles are available. getFontList uses this to decide which names
    ''' reach fontList.txt.
    ''' </summary>
    Private Function hasAllStyles(ByVal fontName As String) As Boolean
        '-----check that all styles are available
        Dim myFontFamily As New FontFamily(fontName)

        hasAllStyles = myFontFamily.IsStyleAvailable(FontStyle.Regular)
        hasAllStyles = hasAllStyles And myFontFamily.IsStyleAvailable(FontStyle.Italic)
        hasAllStyles = hasAllStyles And myFontFamily.IsStyleAvailable(FontStyle.Bold)
        hasAllStyles = hasAllStyles And myFontFamily.IsStyleAvailable(FontStyle.Underline)
        hasAllStyles = hasAllStyles And myFontFamily.IsStyleAvailable(FontStyle.Strikeout)

    End Function

    Private Function getStylesString(ByVal fontName As String) As String
        '-----create styles string
        Dim myFontFamily As New FontFamily(fontName)
        ' Gives '|' followed by five digits, 1 for available, in the order regular, italic, bold,
        ' underline, strikeout. For example, '|10100' means regular and bold only.
        Dim myStylesString As String = "|"

        '-----append availability codes to string
        If myFontFamily.IsStyleAvailable(FontStyle.Regular) _
          Then myStylesString = myStylesString + "1" Else myStylesString = myStylesString + "0"

        If myFontFamily.IsStyleAvailable(FontStyle.Italic) _
          Then myStylesString = myStylesString + "1" Else myStylesString = myStylesString + "0"

        If myFontFamily.IsStyleAvailable(FontStyle.Bold) _
          Then myStylesString = myStylesString + "1" Else myStylesString = myStylesString + "0"

        If myFontFamily.IsStyleAvailable(FontStyle.Underline) _
          Then myStylesString = myStylesString + "1" Else myStylesString = myStylesString + "0"

        If myFontFamily.IsStyleAvailable(FontStyle.Strikeout) _
          Then myStylesString = myStylesString + "1" Else myStylesString = myStylesString + "0"

        Return myStylesString

    End Function

    Private Sub setFont(ByVal fontParmString As String)

        'Function receives a font name and a style no as a string from the java module.
        'It splits the string into fontname and styleno. It saves the values in public variables
        'so that any subsequent displayText calls use the new font and style.

        Dim bits() As String


        ' A parameter without '~' has no bits(1) and raises an error, which processCommand reports
        ' as ERROR. The style number is a bit mask decoded in displayText, for example 'Name~3'
        ' for bold italic.
        bits = fontParmString.Split("~")
        myFontName = bits(0)
        myFontStyle = Val(bits(1))



    End Sub

    Private Sub setDims(ByVal dimString As Object)

        'This function receives a string from the java module that is the
        'x and y dimensions of the app table cell. It extracts the dims and  
        'assigns them to myDispWidth and myDispHeight


        Dim bits() As String = dimString.split(",")

        ' Val reads the leading number of each part and gives 0 for text that is not a number. A
        ' missing comma raises an error that is reported as ERROR.
        myDispWidth = Val(bits(0))
        myDispHeight = Val(bits(1))

    End Sub

    ''' <summary>
    ''' Draws the text outline onto a copy of displayedFontERASED.bmp, scaled to fill 90% of it and
    ''' centred, and saves it to displayedFont.bmp. With savePointsData the outline points are also
    ''' written to fontData.txt. An uninstalled font name throws and gives ERROR.
    ''' </summary>
    Private Sub displayText(ByVal dispText As String, Optional ByVal savePointsData As Boolean = False)

        'This function creates a bitmap of the text passed to it using the fonts
        'stored in the public variables.

        Dim displayBitmap As New Bitmap(displayedFontFileErased)
        Dim myGraphics As Graphics = Graphics.FromImage(displayBitmap)
        Dim displayRegion As GraphicsPath
        Dim displayRectangle As Rectangle
        Dim scale As Single
        Dim myOrigin As New Point(20, 20)
        Dim myStringFormat As StringFormat
        Dim myFontSize As Single
        Dim myEmSize As Integer
        Dim r As RectangleF
        Dim myFamily As FontFamily

        On Error GoTo mainErr

        '-----get font and set up font measuring
        myStringFormat = StringFormat.GenericTypographic
        myFontSize = myGraphics.DpiY
        myEmSize = 200


        myFamily = New FontFamily(myFontName)

        '----map the font styling vals to font styling.
        '----Normal = 0, Bold = 1, Italic = 2, Underline = 4, Strikeout = 8
        '--- BitwiseOR
        Dim myFontStyle As FontStyle
        myFontStyle = FontStyle.Regular
        ' The mask bits equal the FontStyle values, so 3 gives bold italic and 12 gives underline
        ' and strikeout. Adding works because each flag is added at most once.
        If (ModGlobal.myFontStyle And FontStyle.Italic) = FontStyle.Italic Then myFontStyle = myFontStyle + FontStyle.Italic
        If (ModGlobal.myFontStyle And FontStyle.Bold) = FontStyle.Bold Then myFontStyle = myFontStyle + FontStyle.Bold
        If (ModGlobal.myFontStyle And FontStyle.Underline) = FontStyle.Underline Then myFontStyle = myFontStyle + FontStyle.Underline
        If (ModGlobal.myFontStyle And FontStyle.Strikeout) = FontStyle.Strikeout Then myFontStyle = myFontStyle + FontStyle.Strikeout

        Dim myFontPath As New GraphicsPath
        ' The outline is built at an em size of 200 from (20, 20). Its absolute size and position
        ' do not matter, because the transform below rescales and recentres it.
        myFontPath.AddString(dispText, myFamily, myFontStyle, myEmSize, myOrigin, myStringFormat)
        displayRegion = New GraphicsPath

        '-----scale it all
        displayRectangle = New Rectangle(100, 100, 200, 100)
        displayRegion.AddRectangle(displayRectangle)
        r = myFontPath.GetBounds



        'Scale is the ratio of the bitmap to the size of the text.
        'If the scale is greater than 1 the font will be enlarged
        'If the scale is less than 1 the font will be made smaller

        '-----scaling font out
        If r.Width <> 0 Then scale = displayBitmap.Width / r.Width
        ' Example: a bitmap of 400 by 200 and text bounds of 800 by 100 give a scale of 0.5. 100
        ' times 0.5 fits the height, so 0.5 stays and becomes 0.45 after the margin. Empty text
        ' has zero width, so scale stays 0 and nothing visible is drawn.
        If r.Height * scale > displayBitmap.Height Then scale = displayBitmap.Height / r.Height

        '-----getting back 10% of the size for the empty area round the font
        scale = 0.9 * scale

        '-----move it up and scale it
        Dim myTransform As New Matrix
        myTransform.Translate(-r.Left - (r.Width / 2), (-r.Top - (r.Height / 2)), MatrixOrder.Append)
        myTransform.Scale(scale, scale, MatrixOrder.Append)

        '-----move it to the centre of the bitmap
        myTransform.Translate(displayBitmap.Width / 2, displayBitmap.Height / 2, MatrixOrder.Append)

        '-----transform path
        myFontPath.Transform(myTransform)

        '-----draw the image
        myGraphics.DrawPath(Pens.Black, myFontPath)

        ' The bitmap is saved before Flatten, so the drawn outline keeps its curves while the
        ' exported points are straight segments.
        displayBitmap.Save(displayedFontFile)

        '------------write the point and type data for each point into a file
        '------------for pick up by the calling module, for displays that
        '------------support a graphics mode

        Dim myPathData As PathData

        If savePointsData = True Then

            '------------set up for path and path point analysis
            Dim myStringBuilder As New StringBuilder
            Dim myFileManager As New fileManager
            Dim myPoints() As PointF
            Dim myTypes() As Byte
            Dim i As Long

            '-----------flatten the path
            myFontPath.Flatten()

            '-----------get the points as a point array
            myPathData = myFontPath.PathData
            ' Points are already in bitmap pixels because the path was transformed earlier. After
            ' flattening, each type is 0 for a figure start or 1 for a line point, with flag 0x80
            ' set on the point that closes a figure.
            myPoints = myPathData.Points
            myTypes = myPathData.Types

            '-----------produce a string of x,y,type values separated by ~
            For i = 0 To myPoints.LongCount - 1
                ' Every entry, including the last, ends with '~', for example '12,40,0~13,41,1~'.
                myStringBuilder.Append(myPoints(i).X.ToString + "," + myPoints(i).Y.ToString + "," + myTypes(i).ToString + "~")
            Next

            '-----------write to file
            myFileManager.fileWrite(fontDataFile, myStringBuilder.ToString)

        End If

        myGraphics.Dispose()
        displayBitmap.Dispose()
        myFontPath.Dispose()
        displayRegion.Dispose()
        myTransform.Dispose()

        Exit Sub

mainErr:
        myGraphics.Dispose()
        displayBitmap.Dispose()
        Err.Raise(Err.Number, , Err.Description)
    End Sub

    ''' <summary>
    ''' Expects 'first,last,columns,rows'. first and last are zero-based, inclusive indexes into the
    ''' lines of fontList.txt. Names are drawn left to right, row by row, into cells on a copy of
    ''' fontListingErased.bmp and saved to fontListing.bmp.
    ''' </summary>
    Sub createFontPage(ByVal parm As String)

        'This function creates a fontPage bitmap. It uses the font list file as
        'its source for drawing each of the fonts

        Dim parms() As String
        Dim displayBitmap As Bitmap
        Dim blockWidth As Integer
        Dim errorString As String
        Dim myFileManager As fileManager
        Dim fontName As String
        Dim blockHeight As Integer
        Dim startFontPage As Integer
        Dim finishFontPage As Integer
        Dim gr As Graphics
        Dim myFont As Font
        Dim posX As Integer
        Dim posY As Integer
        Dim posCol As Integer
        Dim posRow As Integer
        Dim nrCols As Integer
        Dim nrRows As Integer
        Dim fontList As String
        Dim fonts() As String
        Dim fontIdx As Integer
        Dim myPen As Pen

        '-----separate the parameter string

        parms = parm.Split(",")
        startFontPage = Val(parms(0))
        finishFontPage = Val(parms(1))
        nrCols = Val(parms(2))
        nrRows = Val(parms(3))
        myFileManager = New fileManager

        fontList = myFileManager.fileRead(fontListFile)

        '-----line ends are replaced with ~ signs which are used to
        '-----extract the font names into an array
        fontList = fontList.Replace(vbNewLine, "~")
        ' fontList.txt has no trailing line end, so fonts(0) is the first name and no empty entry
        ' follows the last. Names that pass isValid never contain '~'.
        fonts = fontList.Split("~")

        '--create a bitmap from the erased font listing
        displayBitmap = New Bitmap(fontListingErased)
        gr = Graphics.FromImage(displayBitmap)

        ' From here any error, such as zero columns or rows or last pointing past the end of the
        ' list, jumps to mainErr, which frees the bitmap and passes the error on: no bitmap is
        ' saved and processCommand replies ERROR.
        On Error GoTo mainErr

        ' Integer assignment rounds, so 500 pixels over 3 columns gives 167. Zero columns or rows
        ' overflows the Integer here.
        blockWidth = displayBitmap.Width / nrCols
        blockHeight = displayBitmap.Height / nrRows

        '-----create a string format object and set to center the string in the 
        '-----available space that the font is placed in
        Dim myStringFormat As New StringFormat
        myStringFormat.LineAlignment = StringAlignment.Center
        myStringFormat.Alignment = StringAlignment.Center

        'for each font do the following
        '----if past the last column, increment the row number and reset the col number
        '----write the font name to the current col using the font itself
        '----increment the column

        posRow = 0
        posCol = 0

        '---for each font name write the name to the page

        For fontIdx = startFontPage To finishFontPage
            fontName = fonts(fontIdx)

            ' Empty names are skipped without taking a cell.
            If fontName <> "" Then

                ' Wrapping happens before drawing, so the row moves only when a further name needs
                ' a cell. With 3 columns the fourth drawn name goes to column 0 of row 1. Names
                ' beyond columns times rows fall below the bitmap and are clipped.
                If posCol = nrCols Then posCol = 0 : posRow = posRow + 1

                posX = posCol * blockWidth
                posY = posRow * blockHeight
                myFont = New Font(New FontFamily(fontName), 13, FontStyle.Regular)
                myPen = New Pen(Brushes.LightGray)

                gr.DrawRectangle(myPen, posX, posY, blockWidth, blockHeight)
                gr.DrawString(fontName, myFont, Brushes.Black, _
                              New Point(posX + 2, posY + (blockHeight / 4)))
                myFont.Dispose()
                myPen.Dispose()

                posCol = posCol + 1
            End If
        Next

        displayBitmap.Save(fontListing)
        gr.Dispose()
        displayBitmap.Dispose()

        myFileManager.fileWrite(replyFileName, "OK")

        Exit Sub

mainErr:
        errorString = Err.Description
        gr.Dispose()
        displayBitmap.Dispose()
        Err.Raise(Err.Number, , errorString)
    End Sub

    '-----file paths
    Function commandFileName() As String

        ' All exchange files sit in the application folder, so the calling application must use
        ' the same folder.
        Return fontPath() & "commandFile.txt"

    End Function

    Function replyFileName() As String

        Return fontPath() & "replyFile.txt"

    End Function

    Function fontListFile() As String

        Return fontPath() & "fontList.txt"

    End Function

    Function debugFontListFile() As String

        Return fontPath() & "debugfontList.txt"


    End Function

    Function debugDir() As String

        Return fontPath() & "debug\"
    End Function

    Function selectedFontFile() As String

        Return fontPath() & "selectedFont.bmp"

    End Function

    Function selectedFontFileErased() As String

        Return fontPath() & "selectedFontERASED.bmp"

    End Function

    Function displayedFontFileErased() As String

        Return fontPath() & "displayedFontERASED.bmp"


    End Function

    Function displayedFontFile() As String

        Return fontPath() & "displayedFont.bmp"

    End Function

    Function fontDataFile() As String

        Return fontPath() & "fontData.txt"

    End Function

    Function fontListingErased() As String

        Return fontPath() & "fontListingErased.bmp"

    End Function

    Function fontListing() As String

        Return fontPath() & "fontListing.bmp"

    End Function

    Function fontPath() As String

        '---the folder the application runs from

        Return AppDomain.CurrentDomain.BaseDirectory

    End Function

End Module
