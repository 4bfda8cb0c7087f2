' Loads a bitmap-font description made of info, common, page, char and kerning lines, and draws
' strings with it as one textured quad per glyph. LoadFont fills the shared Charset table and the
' Pages texture handles. Every render method then reads both, so LoadFont must run before any
' drawing. Each render method walks the string with a pen position: the previous glyph's xadvance
' moves the pen, the current glyph's offsets place its box, and its atlas rectangle divided by the
' atlas size gives texture coordinates. Glyph metrics are scaled by the requested size over the
' size the font was rendered at, and the centered, rotated and wrapped variants first call
' GetStringDimensions to shift the start point.
Imports AdvanceMath

Public Class FontRenderer
    ''' <summary>
    ''' Drawing target: its Device is passed to TMan when page textures load, and its draw calls
    ''' receive each glyph.
    ''' </summary>
    Dim Grafix As DX_Grafix
    Dim TMan As TextureManager
    ''' <summary>
    ''' Metrics of the loaded font; Characters is indexed by character code from 0 to 256.
    ''' </summary>
    Dim Charset As Charset_Struc
    ''' <summary>
    ''' Texture handles returned by TMan.AddTexture, indexed by page id and sized from the common
    ''' line's pages count.
    ''' </summary>
    Dim Pages() As Integer
    ''' <summary>
    ''' Loop counter the single-line render methods use in their For loops; GetStringDimensions and
    ''' RenderfontRect declare their own local i instead.
    ''' </summary>
    Dim i As Integer
    ''' <summary>
    ''' Graf and TexMan are kept for later calls. ReDim with upper bound 256 makes 257 entries, 0 to
    ''' 256, and each gets an empty kerning list so LoadFont can append pairs without a null check.
    ''' </summary>
    Sub New(ByRef Graf As DX_Grafix, ByRef TexMan As TextureManager)
        Grafix = Graf
        TMan = TexMan
        ReDim Charset.Characters(256)
        For a = 0 To 256
            Charset.Characters(a).KerningList = New List(Of Kerning_Struc)
        Next
    End Sub
    ''' <summary>
    ''' Reads the file line by line and splits each line on spaces and '=', so a key is followed by
    ''' its value: "char id=65 x=0" gives char, id, 65, x, 0, and row(a + 1) is the value of key
    ''' row(a). Unknown keys and line types are ignored, and repeated spaces give empty tokens that
    ''' match no key. A missing file throws before the reader opens, and the Finally closes the
    ''' reader even when Integer.Parse throws on a non-numeric value.
    ''' </summary>
    Public Sub LoadFont(ByVal path As String)
        If IO.File.Exists(path) = False Then Throw New Exception(String.Format("File does not exist : {0}", path))
        Dim fs As New IO.StreamReader(path)
        Dim ReadLine As String
        Dim Splitchars() As Char = {" ", "="}
        Dim row() As String
        Dim temppage As Integer
        Try
            While fs.EndOfStream = False
                ReadLine = fs.ReadLine()
                row = ReadLine.Split(Splitchars)
                If row(0) = "info" Then
                    For a = 1 To row.Length - 1
                        ' The size the glyphs were rendered at; render methods divide the
                        ' requested size by it to get their scale.
                        If row(a) = "size" Then Charset.RenderedSize = Integer.Parse(row(a + 1))
                    Next
                ElseIf row(0) = "common" Then
                    For a = 1 To row.Length - 1
                        If row(a) = "lineHeight" Then
                            Charset.LineHeight = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "base" Then
                            Charset.Base = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "scaleW" Then
                            ' scaleW and scaleH are the atlas size in pixels, the divisors that
                            ' turn glyph pixel rectangles into 0-to-1 texture coordinates.
                            Charset.Width = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "scaleH" Then
                            Charset.Height = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "pages" Then
                            Charset.Pages = Integer.Parse(row(a + 1))
                            ' Pages gets one slot per page, so page lines must come after this
                            ' common line or Pages is still unsized; pages=2 gives slots 0 and 1.
                            ReDim Pages(Charset.Pages - 1)
                        End If
                    Next
                ElseIf row(0) = "page" Then
                    temppage = 0
                    Dim s As String
                    For a = 1 To row.Length - 1
                        If row(a) = "id" Then
                            ' temppage starts at 0 on each page line, so id must precede file: the
                            ' texture is stored at whatever temppage holds when file is met.
                            temppage = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "file" Then
                            s = row(a + 1)
                            ' The file value is quoted in the descriptor; trimming the quote
                            ' characters leaves the bare name, which is loaded from the fonts
                            ' folder.
                            s = s.Trim(CType("""", Char))
                            Pages(temppage) = TMan.AddTexture(Grafix.Device, "fonts\" & s)
                        End If
                    Next
                ElseIf row(0) = "char" Then
                    ' temppage holds the character id here; keys met before id write into entry 0,
                    ' so id is expected first on the line.
                    temppage = 0
                    For a = 1 To row.Length - 1
                        If row(a) = "id" Then
                            temppage = Integer.Parse(row(a + 1))
                            ' Asc gives no code past the table, so a glyph with a higher id is
                            ' skipped.
                            If temppage > 256 Then Exit For
                        ElseIf row(a) = "x" Then
                            Charset.Characters(temppage).x = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "y" Then
                            Charset.Characters(temppage).y = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "width" Then
                            Charset.Characters(temppage).width = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "height" Then
                            Charset.Characters(temppage).height = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "xoffset" Then
                            Charset.Characters(temppage).xoffset = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "yoffset" Then
                            Charset.Characters(temppage).yoffset = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "xadvance" Then
                            Charset.Characters(temppage).xadvance = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "page" Then
                            ' page selects which Pages handle the glyph is textured from when
                            ' drawn.
                            Charset.Characters(temppage).page = Integer.Parse(row(a + 1))
                        End If
                    Next
                ElseIf row(0) = "kerning" Then
                    ' first picks which character's list receives the pair, while second and
                    ' amount fill kern.
                    temppage = 0
                    Dim kern As Kerning_Struc
                    For a = 1 To row.Length - 1
                        If row(a) = "first" Then
                            temppage = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "second" Then
                            kern.Second = Integer.Parse(row(a + 1))
                        ElseIf row(a) = "amount" Then
                            kern.Amount = Integer.Parse(row(a + 1))
                        End If
                    Next
                    ' The pair is stored on the first character's list. Repeated pairs are appended
                    ' again, not merged. A pair whose first id is past the table is skipped, as that
                    ' glyph is.
                    If temppage <= 256 Then Charset.Characters(temppage).KerningList.Add(kern)
                End If
            End While
        Finally
            fs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Per-letter record used only by RenderfontRect, which fills letter from each character code.
    ''' </summary>
    Private Structure Font_Rect
        Dim Pos As Vector2D
        Dim Width As Integer
        Dim Height As Integer
        Dim letter As Integer
    End Structure
    ''' <summary>
    ''' Draws s left-aligned with the first glyph's pen at pos. Nothing or an empty string exits
    ''' early, since VB compares Nothing as equal to an empty string. Example: size 16 with
    ''' RenderedSize 32 gives Scaling 0.5, so a glyph with xadvance 20 moves the next pen by 10.
    ''' </summary>
    Public Sub Renderfont(ByVal s As String, ByVal pos As Vector2D, ByVal size As Integer)
        If s = Nothing Then Exit Sub
        Dim Scaling As Single = size / Charset.RenderedSize
        Dim temppos As Vector2D = pos
        For i = 0 To s.Length - 1
            ' The pen moves by the previous glyph's advance before the current glyph is placed, so
            ' the first glyph sits at pos.
            If i > 0 Then
                temppos.X += (Charset.Characters(Asc(s(i - 1))).xadvance * Scaling)
            End If
            Dim Offsettedpos As Vector2D = temppos
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).xoffset * Scaling)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).yoffset * Scaling)

            Dim startpoint As Vector2D
            Dim endpoint As Vector2D

            ' A glyph at x 64 with width 16 in a 256-wide atlas spans u from 0.25 to 0.3125.
            startpoint = New Vector2D(Charset.Characters(Asc(s(i))).x / Charset.Width, Charset.Characters(Asc(s(i))).y / Charset.Height)
            endpoint = New Vector2D((Charset.Characters(Asc(s(i))).x + Charset.Characters(Asc(s(i))).width) / Charset.Width, (Charset.Characters(Asc(s(i))).y + Charset.Characters(Asc(s(i))).height) / Charset.Height)
            ' The box is the glyph's pixel size times Scaling, textured from the page the glyph
            ' lives on.
            Grafix.DrawTexturedBox(Offsettedpos, Charset.Characters(Asc(s(i))).width * Scaling, Charset.Characters(Asc(s(i))).height * Scaling, startpoint, endpoint, Pages(Charset.Characters(Asc(s(i))).page), True)
        Next i
    End Sub
    ''' <summary>
    ''' Same layout as Renderfont, but pos marks the horizontal middle of the string: a measured
    ''' width of 120 starts the pen 60 left of pos.
    ''' </summary>
    Public Sub RenderfontCenteredX(ByVal s As String, ByVal pos As Vector2D, ByVal size As Integer)
        If s = Nothing Then Exit Sub
        Dim Scaling As Single = size / Charset.RenderedSize
        Dim sWidth, sHeight As Integer
        GetStringDimensions(s, size, sWidth, sHeight)
        Dim temppos As Vector2D = pos
        temppos.X -= sWidth * 0.5
        For i = 0 To s.Length - 1
            If i > 0 Then
                temppos.X += (Charset.Characters(Asc(s(i - 1))).xadvance * Scaling)
            End If
            Dim Offsettedpos As Vector2D = temppos
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).xoffset * Scaling)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).yoffset * Scaling)

            Dim startpoint As Vector2D
            Dim endpoint As Vector2D

            startpoint = New Vector2D(Charset.Characters(Asc(s(i))).x / Charset.Width, Charset.Characters(Asc(s(i))).y / Charset.Height)
            endpoint = New Vector2D((Charset.Characters(Asc(s(i))).x + Charset.Characters(Asc(s(i))).width) / Charset.Width, (Charset.Characters(Asc(s(i))).y + Charset.Characters(Asc(s(i))).height) / Charset.Height)
            Grafix.DrawTexturedBox(Offsettedpos, Charset.Characters(Asc(s(i))).width * Scaling, Charset.Characters(Asc(s(i))).height * Scaling, startpoint, endpoint, Pages(Charset.Characters(Asc(s(i))).page), True)
        Next i
    End Sub
    ''' <summary>
    ''' Centers the string on pos in both axes, moving the start left by half the measured width and
    ''' up by half the scaled line height.
    ''' </summary>
    Public Sub RenderfontCenteredXY(ByVal s As String, ByVal pos As Vector2D, ByVal size As Integer)
        Dim Scaling As Single = size / Charset.RenderedSize
        Dim sWidth, sHeight As Integer
        GetStringDimensions(s, size, sWidth, sHeight)
        Dim temppos As Vector2D = pos
        temppos.X -= sWidth * 0.5
        temppos.Y -= sHeight * 0.5
        For i = 0 To s.Length - 1
            If i > 0 Then
                temppos.X += (Charset.Characters(Asc(s(i - 1))).xadvance * Scaling)
            End If
            Dim Offsettedpos As Vector2D = temppos
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).xoffset * Scaling)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).yoffset * Scaling)

            Dim startpoint As Vector2D
            Dim endpoint As Vector2D

            startpoint = New Vector2D(Charset.Characters(Asc(s(i))).x / Charset.Width, Charset.Characters(Asc(s(i))).y / Charset.Height)
            endpoint = New Vector2D((Charset.Characters(Asc(s(i))).x + Charset.Characters(Asc(s(i))).width) / Charset.Width, (Charset.Characters(Asc(s(i))).y + Charset.Characters(Asc(s(i))).height) / Charset.Height)
            Grafix.DrawTexturedBox(Offsettedpos, Charset.Characters(Asc(s(i))).width * Scaling, Charset.Characters(Asc(s(i))).height * Scaling, startpoint, endpoint, Pages(Charset.Characters(Asc(s(i))).page), True)
        Next i
    End Sub
    ''' <summary>
    ''' Lays the string out centered on pos as RenderfontCenteredXY does, then turns each glyph
    ''' about pos by a, which is passed unchanged to RotatePointAroundPoint and to the draw call.
    ''' </summary>
    Public Sub RenderfontCenteredRotated(ByVal s As String, ByVal pos As Vector2D, ByVal a As Integer, ByVal size As Integer)
        If s = Nothing Then Exit Sub
        Dim Scaling As Single = size / Charset.RenderedSize
        Dim sWidth, sHeight As Integer
        GetStringDimensions(s, size, sWidth, sHeight)
        Dim temppos As Vector2D = pos
        temppos.X -= sWidth * 0.5
        temppos.Y -= sHeight * 0.5
        For i = 0 To s.Length - 1
            If i > 0 Then
                temppos.X += (Charset.Characters(Asc(s(i - 1))).xadvance * Scaling)
            End If
            Dim Offsettedpos As Vector2D = temppos
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).xoffset * Scaling)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).yoffset * Scaling)

            Dim startpoint As Vector2D
            Dim endpoint As Vector2D

            startpoint = New Vector2D(Charset.Characters(Asc(s(i))).x / Charset.Width, Charset.Characters(Asc(s(i))).y / Charset.Height)
            endpoint = New Vector2D((Charset.Characters(Asc(s(i))).x + Charset.Characters(Asc(s(i))).width) / Charset.Width, (Charset.Characters(Asc(s(i))).y + Charset.Characters(Asc(s(i))).height) / Charset.Height)
            ' The point is moved to the glyph's center before rotating, so the draw call gets that
            ' center plus the same angle; each glyph turns in place while its center orbits pos.
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).width * Scaling * 0.5)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).height * Scaling * 0.5)
            Offsettedpos = RotatePointAroundPoint(Offsettedpos, pos, a)
            Grafix.DrawintTexturedBoxTextureCoord(Offsettedpos, a, Charset.Characters(Asc(s(i))).width * Scaling, Charset.Characters(Asc(s(i))).height * Scaling, startpoint, endpoint, Pages(Charset.Characters(Asc(s(i))).page), True)
        Next i
    End Sub
    ''' <summary>
    ''' Adds a separate X and Y stretch on top of the size scale. GetStringDimensions applies only
    ''' size, so the centering shift multiplies its width and height by Scaling here: width 100 with
    ''' Scaling.X 2 moves the start 100 left.
    ''' </summary>
    Public Sub RenderfontCenteredRotatedScaled(ByVal s As String, ByVal pos As Vector2D, ByVal a As Integer, ByVal size As Integer, ByVal Scaling As Vector2D)
        If s = Nothing Then Exit Sub
        Dim charsize As Single = size / Charset.RenderedSize
        Dim sWidth, sHeight As Integer
        GetStringDimensions(s, size, sWidth, sHeight)
        Dim temppos As Vector2D = pos
        temppos.X -= sWidth * 0.5 * Scaling.X
        temppos.Y -= sHeight * 0.5 * Scaling.Y
        For i = 0 To s.Length - 1
            If i > 0 Then temppos.X += (Charset.Characters(Asc(s(i - 1))).xadvance * charsize * Scaling.X)
            Dim Offsettedpos As Vector2D = temppos
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).xoffset * charsize * Scaling.X)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).yoffset * charsize * Scaling.Y)

            Dim startpoint As Vector2D
            Dim endpoint As Vector2D

            startpoint = New Vector2D(Charset.Characters(Asc(s(i))).x / Charset.Width, Charset.Characters(Asc(s(i))).y / Charset.Height)
            endpoint = New Vector2D((Charset.Characters(Asc(s(i))).x + Charset.Characters(Asc(s(i))).width) / Charset.Width, (Charset.Characters(Asc(s(i))).y + Charset.Characters(Asc(s(i))).height) / Charset.Height)
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).width * charsize * 0.5 * Scaling.X)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).height * charsize * 0.5 * Scaling.Y)
            Offsettedpos = RotatePointAroundPoint(Offsettedpos, pos, a)
            Grafix.DrawintTexturedBoxTextureCoord(Offsettedpos, a, Charset.Characters(Asc(s(i))).width * charsize * Scaling.X, Charset.Characters(Asc(s(i))).height * charsize * Scaling.Y, startpoint, endpoint, Pages(Charset.Characters(Asc(s(i))).page), True)
        Next i
    End Sub
    ''' <summary>
    ''' Same layout as RenderfontCenteredRotatedScaled; only the draw call differs, and col is
    ''' passed to it as well.
    ''' </summary>
    Public Sub RenderfontCenteredRotatedScaledColored(ByVal s As String, ByVal pos As Vector2D, ByVal a As Integer, ByVal size As Integer, ByVal Scaling As Vector2D, ByVal col As Drawing.Color)
        If s = Nothing Then Exit Sub
        Dim charsize As Single = size / Charset.RenderedSize
        Dim sWidth, sHeight As Integer
        GetStringDimensions(s, size, sWidth, sHeight)
        Dim temppos As Vector2D = pos
        temppos.X -= sWidth * 0.5 * Scaling.X
        temppos.Y -= sHeight * 0.5 * Scaling.Y
        For i = 0 To s.Length - 1
            If i > 0 Then
                temppos.X += (Charset.Characters(Asc(s(i - 1))).xadvance * charsize * Scaling.X)
            End If
            Dim Offsettedpos As Vector2D = temppos
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).xoffset * charsize * Scaling.X)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).yoffset * charsize * Scaling.Y)

            Dim startpoint As Vector2D
            Dim endpoint As Vector2D

            startpoint = New Vector2D(Charset.Characters(Asc(s(i))).x / Charset.Width, Charset.Characters(Asc(s(i))).y / Charset.Height)
            endpoint = New Vector2D((Charset.Characters(Asc(s(i))).x + Charset.Characters(Asc(s(i))).width) / Charset.Width, (Charset.Characters(Asc(s(i))).y + Charset.Characters(Asc(s(i))).height) / Charset.Height)
            Offsettedpos.X += (Charset.Characters(Asc(s(i))).width * charsize * 0.5 * Scaling.X)
            Offsettedpos.Y += (Charset.Characters(Asc(s(i))).height * charsize * 0.5 * Scaling.Y)
            Offsettedpos = RotatePointAroundPoint(Offsettedpos, pos, a)
            Grafix.DrawintTexturedBoxTextureCoordColored(Offsettedpos, a, Charset.Characters(Asc(s(i))).width * charsize * Scaling.X, Charset.Characters(Asc(s(i))).height * charsize * Scaling.Y, startpoint, endpoint, Pages(Charset.Characters(Asc(s(i))).page), col, True)
        Next i
    End Sub
    ''' <summary>
    ''' Measures s at the given size. Width is the first glyph's absolute xoffset, plus each scaled
    ''' xadvance except the last, plus the last glyph's scaled width and xoffset; height is one
    ''' scaled line height. Each term is rounded to Integer on its own. Example with Scaling 0.5:
    ''' for "AB", A has xoffset 1 and xadvance 20, and B has width 18 and xoffset 2, so width is 1 +
    ''' 10 + 10 = 21; with LineHeight 32, height is 16. Nothing or empty gives 0 by 0.
    ''' </summary>
    Public Sub GetStringDimensions(ByVal s As String, ByVal size As Integer, ByRef width As Integer, ByRef height As Integer)
        If s = Nothing Then
            width = 0
            height = 0
            Exit Sub
        End If
        Dim i As Integer
        Dim Scaling As Single = size / Charset.RenderedSize
        ' i is still 0 here, so this reads the first glyph.
        Dim w As Integer = Charset.Characters(Asc(s(i))).xoffset
        If w < 0 Then w *= -1
        ' For a one-character string this loop runs zero times, and only the first and last terms
        ' count.
        For i = 0 To s.Length - 2
            w += CInt(Charset.Characters(Asc(s(i))).xadvance * Scaling)
        Next i
        w += CInt(Charset.Characters(Asc(s(s.Length - 1))).width * Scaling + Charset.Characters(Asc(s(s.Length - 1))).xoffset * Scaling)
        Dim h As Integer = Charset.LineHeight * Scaling
        width = w
        height = h
    End Sub
    ''' <summary>
    ''' Wraps sText into lines that fit Width, then draws them in the box at pos of size Width by
    ''' Height. Each line is centered horizontally and the whole block is centered vertically.
    ''' </summary>
    Public Sub RenderfontRect(ByVal sText As String, ByRef pos As Vector2D, ByVal Width As Integer, ByVal Height As Integer, ByVal size As Integer)
        Dim Rect(sText.Length - 1) As Font_Rect
        Dim Lines(-1) As String
        Dim LineCount As Integer = -1
        Dim i As Integer
        For i = 0 To sText.Length - 1
            Rect(i).letter = Asc(sText(i))
        Next
        Dim words() As Char = {" ", "="}
        ' Words split on spaces and also on '=', so an '=' in the text is dropped and its pieces
        ' are joined by a space in the output.
        Dim groupe() As String = sText.Split(words)
        Dim Group_Max As Integer = groupe.Length - 1
        Dim Scaling As Single = size / Charset.RenderedSize
        Dim lineEnd As Integer = -1
        Dim s As String
        Dim w_Max As Integer
        Dim w As Integer
        Dim h As Integer
        Dim currentgroupe As Integer = 0
        ' Greedy wrap: lineEnd is the index of the last group placed so far. Each pass fills one
        ' line.
        While lineEnd < Group_Max
            w_Max = 0
            ' Example: Width 100 and word widths 40, 50, 30. The 40 is taken as the line's first
            ' word, 40 + 50 = 90 fits, and 90 + 30 = 120 does not, so the first line holds two
            ' words and the next pass starts at the third.
            For i = lineEnd + 1 To Group_Max
                GetStringDimensions(groupe(i), size, w_Max, h)
                ' Only word widths are summed. The spaces inserted between words are not counted
                ' against Width. A line's first word is placed even when it alone is wider than
                ' Width, so each pass moves on.
                If w + w_Max < Width Or i = currentgroupe Then
                    w += w_Max
                    lineEnd += 1
                Else : Exit For
                End If
            Next i
            ' One line is added per pass, and Lines grows by one slot to hold it.
            LineCount += 1
            ReDim Preserve Lines(LineCount)
            ' Keeps lineEnd inside the groupe array before the line is built.
            If lineEnd > Group_Max Then lineEnd = Group_Max
            For i = currentgroupe To lineEnd
                ' A space goes between words but not before a line's first word.
                If i <> 0 And i <> currentgroupe Then Lines(LineCount) &= " "
                Lines(LineCount) &= groupe(i)
            Next i
            ' The next line begins after the last placed group, and the width sum restarts from
            ' zero.
            currentgroupe = lineEnd + 1
            w = 0
        End While
        Dim currentline As Integer = -1
        ' Line spacing is the scaled line height, converted to Integer.
        Dim linebreak As Integer = Charset.LineHeight * Scaling
        Dim pos2 As Vector2D = pos
        pos2.Y += (Height - linebreak * (LineCount + 1)) * 0.5
        pos2.Y -= linebreak
        For Each s In Lines
            currentline += 1
            GetStringDimensions(s, size, w_Max, h)
            pos2.Y += linebreak
            ' Each line is centered in Width using its own measured width.
            pos2.X = pos.X + Width * 0.5
            pos2.X -= w_Max * 0.5
            For i = 0 To s.Length - 1

                If i > 0 Then pos2.X += (Charset.Characters(Asc(s(i - 1))).xadvance * Scaling)

                Dim Offsettedpos As Vector2D = pos2
                Offsettedpos.X += (Charset.Characters(Asc(s(i))).xoffset * Scaling)
                Offsettedpos.Y += (Charset.Characters(Asc(s(i))).yoffset * Scaling)

                Dim startpoint As Vector2D
                Dim endpoint As Vector2D

                startpoint = New Vector2D(Charset.Characters(Asc(s(i))).x / Charset.Width, Charset.Characters(Asc(s(i))).y / Charset.Height)
                endpoint = New Vector2D((Charset.Characters(Asc(s(i))).x + Charset.Characters(Asc(s(i))).width) / Charset.Width, (Charset.Characters(Asc(s(i))).y + Charset.Characters(Asc(s(i))).height) / Charset.Height)
                Grafix.DrawTexturedBox(Offsettedpos, Charset.Characters(Asc(s(i))).width * Scaling, Charset.Characters(Asc(s(i))).height * Scaling, startpoint, endpoint, Pages(Charset.Characters(Asc(s(i))).page), True)
            Next i

        Next s
    End Sub
    ''' <summary>
    ''' Font-wide metrics from the info and common lines, plus the per-character table indexed by
    ''' character code.
    ''' </summary>
    Public Structure Charset_Struc
        Dim LineHeight As Integer
        Dim [Base] As Integer
        Dim Width As Integer
        Dim Height As Integer
        Dim Pages As Integer
        Dim RenderedSize As Integer
        Dim Characters() As CharDescriptor
    End Structure
    ''' <summary>
    ''' One glyph: x, y, width and height give its rectangle in the atlas in pixels. xoffset and
    ''' yoffset move the box from the pen, xadvance moves the pen to the next glyph, and page picks
    ''' the texture.
    ''' </summary>
    Public Structure CharDescriptor
        Dim x As Integer
        Dim y As Integer
        Dim width As Integer
        Dim height As Integer
        Dim xoffset As Integer
        Dim yoffset As Integer
        Dim xadvance As Integer
        Dim page As Integer
        Dim KerningList As List(Of Kerning_Struc)
    End Structure
    ''' <summary>
    ''' A kerning pair held in the first character's list: Second is the following character's id
    ''' and Amount the value read from the file.
    ''' </summary>
    Public Structure Kerning_Struc
        Dim Second As Integer
        Dim Amount As Integer
    End Structure
End Class
