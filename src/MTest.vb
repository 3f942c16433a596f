' Builds one framed JPEG from a source picture. main reads a style number and an install folder
' from the command line, fills a shared cPic record from createpic.xml in that folder, and hands
' the picture path to makeDVDFrame. makeDVDFrame crops and scales the picture into a box chosen by
' style, places it on a 427x440 canvas over an optional background, adds outlines, then calls
' drawCaption and drawTitle to draw on that same canvas. When no rotation is asked for, the canvas
' is saved as newPic.jpg at falling JPEG quality until the file is at most 25000 bytes. The record
' and the module fields style, InstallDir, imgh and cm are shared state, so loadData must run
' before makeDVDFrame, and imgh must be set before the two text routines run.
Imports System.Drawing

Module MTest
    Dim srcPath As String
    Dim srcExt As String
    Dim newFile As String
    '
    Dim oBitmap As System.Drawing.Bitmap
    ''' <summary>
    ''' The canvas and its Graphics live in module fields so all drawing and the final saves in
    ''' makeDVDFrame share one surface; on the drawing path both are created and disposed inside
    ''' makeDVDFrame.
    ''' </summary>
    Dim oGraphics As System.Drawing.Graphics
    Dim imgh As Integer
    Dim titleText As String
    Dim captionText As String
    '
    Dim cm As Integer
    ''' <summary>
    ''' Height of the measured title text, set by drawTitle and used there for vertical placement.
    ''' </summary>
    Dim txth As Integer

    ''' <summary>
    ''' Record filled by loadData and read by makeDVDFrame, drawCaption and drawTitle; makeDVDFrame
    ''' may also write the crop fields back into it.
    ''' </summary>
    Dim prec As cPic
    ''' <summary>
    ''' Layout style 0 to 5 after main folds larger values: 0 and 3 use a 320x240 box, 1 and 4 a
    ''' 417x240 box, 2 and 5 the full 427x440; 3, 4 and 5 also outline the picture.
    ''' </summary>
    Dim style As Integer
    Dim InstallDir As String

    ''' <summary>
    ''' Set by main for style arguments above 5; draws a 5-pixel frame around the whole canvas.
    ''' </summary>
    Dim border As Boolean
    ''' <summary>
    ''' Default settings path; main always replaces it with InstallDir plus createpic.xml before
    ''' loadData reads it.
    ''' </summary>
    Dim glb_XML = "E:\vbCreatePic\createpic.xml"
    ''' <summary>
    ''' Order matters here: InstallDir must be settled before glb_XML is built, loadData must fill
    ''' prec before the background path and texts are taken from it, and makeDVDFrame must run
    ''' before prec is released.
    ''' </summary>
    Sub main(ByVal args() As String)
        Dim pfile As Object
        Dim h As Integer

        System.Console.WriteLine(" *******************************************************")
        System.Console.WriteLine(" *** BWmakepic (c) 2004-2007 Nortedor vrs. 1.0     ***")
        System.Console.WriteLine(" ***              www.nortedor.example             ***")
        System.Console.WriteLine(" ***          Putting teacher's on the web.          ***")
        System.Console.WriteLine(" *******************************************************")

        If args.Length < 1 Then
            style = 0
        Else
            ' Val reads the leading number and yields 0 for text that doesn't start with one, so a
            ' missing or non-numeric argument both give style 0.
            style = Val(args(0))
        End If

        border = False
        ' Values above 5 turn on the canvas border and map back by 3, e.g. 7 becomes style 4 with
        ' border, so 6, 7 and 8 mirror 3, 4 and 5.
        If style > 5 Then
            border = True
            style = style - 3
        End If

        If args.Length < 2 Then
            ' Without a second argument the fixed default folder is used as is; it already ends
            ' with a separator.
            InstallDir = "E:\vbBWWebCenter\MILELOR Create Web Picture\"
        Else
            InstallDir = args(1)
            ' Paths below are built by plain concatenation, so InstallDir must end with the
            ' platform's directory separator.
            If Right(InstallDir, 1) <> IO.Path.DirectorySeparatorChar Then
                InstallDir = InstallDir & IO.Path.DirectorySeparatorChar
            End If
            'clean path.
            InstallDir = Replace(InstallDir, """", "")
        End If
        '
        glb_XML = InstallDir & "createpic.xml"


        ' A fresh record; any field loadData fails to read keeps its default, Nothing or 0.
        prec = New cPic()
        loadData(prec)

        Dim srcPath = prec.picfile
        ' Quotes are stripped so a path stored quoted in the XML still resolves.
        srcPath = Replace(srcPath, """", "")

        Dim bkgFile As String = prec.bkg
        ' A bkg of 0 means no background. Otherwise the number picks a file, e.g. 3 gives
        ' InstallDir/bkgs/bkg3.jpg.
        If bkgFile = 0 Then
            bkgFile = ""
        Else
            bkgFile = InstallDir & "bkgs" & IO.Path.DirectorySeparatorChar & "bkg" & prec.bkg & ".jpg"
        End If
        ' A caret in the XML text stands for a space, e.g. "My^Trip" is drawn as "My Trip".
        titleText = Replace(prec.ttl_text, "^", " ")

        captionText = Replace(prec.cap_text, "^", " ")

        ' cm picks the text mode in drawCaption and drawTitle: 0 draws in the XML colours with a
        ' shadow, 1 uses fixed colours. No shown code sets it to anything but 0.
        cm = 0

        ' A directory path falls through with no output and no message; only an existing file is
        ' framed.
        If IO.Directory.Exists(srcPath) Then
        Else
            If IO.File.Exists(srcPath) Then
                '
                makeDVDFrame(srcPath, bkgFile)
            Else
                Console.WriteLine("Bad File.")
                Exit Sub
            End If
        End If
        ' Released only after makeDVDFrame returns, since it and its text routines read the
        ' record.
        prec = Nothing

    End Sub
    ''' <summary>
    ''' Returns True only after the framed JPEG is written; on the rotation path it writes the
    ''' rotated source to ~newPic.jpg instead and the result stays False.
    ''' </summary>
    Function makeDVDFrame(ByVal s As String, ByVal bkgFile As String) As Boolean
        Dim pxrect As Rectangle
        Dim ImgName As String
        Dim ft As Single
        Dim ht As Integer

        Dim wd As Integer
        Dim ht2 As Integer

        Dim mg As Integer
        Dim r As RectangleF
        Dim wt As Integer
        Dim ds As Decimal
        Dim qstr As String

        ' The source is loaded whole; cropping happens later through the DrawImage source
        ' rectangle, not by copying pixels.
        Dim xPic As New System.Drawing.Bitmap(s)
        Dim myEncoderParameters As System.Drawing.Imaging.EncoderParameters
        '

        Dim myImageCodecInfos As System.Drawing.Imaging.ImageCodecInfo()
        Dim myImageCodecInfo As System.Drawing.Imaging.ImageCodecInfo
        Dim myEncoderParameter As System.Drawing.Imaging.EncoderParameter
        Dim j As Integer

        Dim fileSize As Long

        ' Box in which the scaled picture must fit; the canvas itself is 427x440 for every style.
        If style = 0 Or style = 3 Then
            wt = 320
            ht = 240
        ElseIf style = 1 Or style = 4 Then
            wt = 417
            ht = 240
        ElseIf style = 2 Or style = 5 Then
            wt = 427
            ht = 440
        End If

        Dim uFile As String
        ' Fixed output name, so each run overwrites the previous newPic.jpg in the install folder.
        uFile = InstallDir & "newPic.jpg"

        Dim xresize As Decimal
        Dim oWdth As Integer
        Dim oHght As Integer


        ' Crop rectangle in source pixels, taken from the pic attributes of the XML.
        Dim cropRect As RectangleF = New RectangleF(prec.pic_left, prec.pic_top, prec.pic_width, prec.pic_height)

        ' Width and height both 0 mean the whole image: its bounds become the crop and are written
        ' back into prec, so the DrawImage call below copies the full source.
        If prec.pic_width = 0 And prec.pic_height = 0 Then
            r = xPic.GetBounds(GraphicsUnit.World)
            prec.pic_left = 0
            prec.pic_top = 0
            prec.pic_width = r.Width
            prec.pic_height = r.Height
        Else
            r = cropRect
        End If

        Dim dest_x As Integer
        Dim dest_y As Integer
        Dim StartY As Integer
        ' For styles 0 to 5 both limits are nonzero, so the ByRef wt and ht come back unchanged
        ' and ds only shrinks the crop to fit, e.g. 640x480 in 320x240 gives 0.5.
        ds = computeScaleFactor(r, wt, ht)
        wd = r.Width * ds
        ht2 = r.Height * ds

        ' The picture is centred in its box, and the box is shifted right by 54 for styles 0 and 3
        ' and by 5 for 1 and 4; boxes of styles 0, 1, 3 and 4 start 100 pixels down. Example: a
        ' 1000x900 crop in style 1 scales to 267x240, so dest_x = (417 - 267) / 2 + 5 = 80 and
        ' dest_y = 0 + 100 = 100.
        dest_x = ((wt - wd) / 2) + (If(style = 0 Or style = 3, 54, If(style = 1 Or style = 4, 5, 0)))
        dest_y = ((ht - ht2) / 2) + (If(style = 2 Or style = 5, 0, 100))

        ' drawCaption and drawTitle read imgh to place the caption below the picture and the title
        ' above it.
        imgh = ht2

        ImgName = System.IO.Path.GetFileName(s)
        ' The canvas size doesn't depend on style; only the box and offsets above do.
        oBitmap = New System.Drawing.Bitmap(427, 440)
        'create new Bitmap
        'create new Graphic
        oGraphics = Graphics.FromImage(oBitmap)

        If bkgFile <> "" Then
            Dim bkgPic As New System.Drawing.Bitmap(bkgFile)
            ' The background is stretched to fill the canvas whatever its own size, and disposed
            ' at once since it has been painted.
            oGraphics.DrawImage(bkgPic, 0, 0, 427, 440)
            bkgPic.Dispose()
        End If
        '
        pxrect = New Rectangle(dest_x, dest_y, wd, ht2)

        'Rotate and Flip
        If prec.pic_rot = 1 Then
            ' Rotation values 1, 2 and 3 turn the source 90, 180 and 270 degrees clockwise and
            ' save it at quality 100 through savePic; none of these paths draws the canvas or
            ' writes newPic.jpg. Any other value, including 0, takes the drawing path below.
            xPic.RotateFlip(RotateFlipType.Rotate90FlipNone)
            savePic(xPic, InstallDir & "~newPic.jpg")
            xPic.Dispose()
        ElseIf prec.pic_rot = 2 Then
            xPic.RotateFlip(RotateFlipType.Rotate180FlipNone)
            savePic(xPic, InstallDir & "~newPic.jpg")
            xPic.Dispose()
        ElseIf prec.pic_rot = 3 Then
            xPic.RotateFlip(RotateFlipType.Rotate270FlipNone)
            savePic(xPic, InstallDir & "~newPic.jpg")
            xPic.Dispose()
        Else
            ' This overload scales the source rectangle pic_left, pic_top, pic_width, pic_height
            ' (in pixels) into pxrect, so cropping and scaling happen in one call.
            oGraphics.DrawImage(xPic, pxrect, prec.pic_left, prec.pic_top, prec.pic_width, prec.pic_height, GraphicsUnit.Pixel)


            'Style 5, 4 and 3 draw a border on the picture.
            If style = 5 Then
                Dim objpen1 As New Pen(System.Drawing.Color.Black)

                objpen1.Width = 1
                objpen1.LineJoin = Drawing2D.LineJoin.Round

                ' Width and height less 1 keep the 1-pixel outline on the picture's own edge
                ' pixels: a 320-wide picture at x 54 gets lines at columns 54 and 373.
                oGraphics.DrawRectangle(objpen1, dest_x + 0, dest_y + 0, wd - 1, ht2 - 1)

                objpen1 = Nothing
            ElseIf style = 4 Or style = 3 Then
                Dim objpen As New Pen(System.Drawing.Color.Black)
                objpen.Width = 1 'Fix Size of Border
                objpen.LineJoin = Drawing2D.LineJoin.Round
                oGraphics.DrawRectangle(objpen, dest_x + 0, dest_y + 0, wd - 1, ht2 - 1)
                objpen = Nothing
            End If

            If border Then
                Dim obr As New Pen(System.Drawing.Color.Black)
                obr.Width = 5
                obr.LineJoin = Drawing2D.LineJoin.Miter
                ' A 5-pixel pen is centred on its path, so the rectangle at 2,2 sized 422x435
                ' covers columns 0 to 4 and 422 to 426 and rows 0 to 4 and 435 to 439, exactly the
                ' outer 5 pixels of the 427x440 canvas.
                oGraphics.DrawRectangle(obr, 2, 2, 427 - 5, 440 - 5)
                obr = Nothing
            End If

            ' The caption and title are drawn once, before the quality loop; each pass saves the
            ' same canvas.
            If captionText <> "" Then
                drawCaption(oBitmap, captionText)
            End If

            drawTitle(oBitmap, titleText)
            '

            Dim lquality As Long = 85 'Quality starts at 85%
            ' The parameterless EncoderParameters holds one slot, refilled with the current
            ' quality on each pass.
            myEncoderParameters = New System.Drawing.Imaging.EncoderParameters()
            ' Each pass re-encodes the same canvas one quality step lower, starting at 85; it
            ' stops at the first file of 25000 bytes or less, and after 85 passes the file saved
            ' at quality 1 stays whatever its size.
            For j = 1 To 85
                myEncoderParameter = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, lquality)
                myEncoderParameters.Param(0) = myEncoderParameter

                ' The encoder used is the one whose FormatDescription is "JPEG"; if several match,
                ' the last one wins.
                myImageCodecInfos = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
                For ii = 0 To myImageCodecInfos.Length - 1
                    If myImageCodecInfos(ii).FormatDescription.Equals("JPEG") Then
                        myImageCodecInfo = myImageCodecInfos(ii)
                    End If
                Next ii

                ' Save overwrites uFile on each pass, so the size check below reads the file just
                ' written.
                oBitmap.Save(uFile, myImageCodecInfo, myEncoderParameters)

                fileSize = New IO.FileInfo(uFile).Length
                If fileSize <= 25000 Then Exit For 'save file
                lquality = lquality - 1
            Next j
            '
            xPic.Dispose()
            oGraphics.Dispose()
            oBitmap.Dispose()

            Console.WriteLine("File: '" & uFile & "' was saved successfully.")
            makeDVDFrame = True
        End If

    End Function
    ''' <summary>
    ''' A width or height of 0 means that side is not limited, and the other side is then written
    ''' back through ByRef. Example: wdth 0, hght 240 and a 640x480 source give ds 0.5 and set
    ''' wdth to 320. A source that already fits gets 1, so it is never enlarged.
    ''' </summary>
    Function computeScaleFactor(ByRef r As RectangleF, ByRef wdth As Integer, ByRef hght As Integer) As Decimal
        ' Negative limits count as 0, that is, unlimited. With only one limit set, the fit test
        ' below can't pass for a source of positive size, so that side's ratio is used even above
        ' 1: hght 480 on a 320x240 source gives ds 2 and sets wdth to 640.
        If wdth < 0 Then wdth = 0
        If hght < 0 Then hght = 0
        Dim ds As Decimal
        ' Both limits 0 means there is no box at all, so the scale stays 1.
        If ((wdth = 0) And (hght = 0)) Or ((r.Width <= wdth) And (r.Height <= hght)) Then
            'no scaling
            ds = 1
        Else
            If wdth = 0 Then
                ds = hght / r.Height
                wdth = r.Width * ds
            ElseIf hght = 0 Then
                ds = wdth / r.Width
                hght = r.Height * ds
            Else
                ' With both limits set, the smaller of the two ratios is taken, so both sides fit.
                ' Example: a 1000x900 source in 417x240 gives ds 240/900 and a 267x240 picture.
                If hght / r.Height < wdth / r.Width Then
                    ds = hght / r.Height
                Else
                    ds = wdth / r.Width
                End If
            End If
        End If
        computeScaleFactor = ds

    End Function
    ''' <summary>
    ''' Draws the caption centred under the picture with a shadow. The passed xc and yc are replaced
    ''' by computed values, so the position comes only from the text size, imgh and style. The text
    ''' is drawn on a small copy of the canvas patch, which is then pasted back at the same place.
    ''' </summary>
    Public Function drawCaption(ByRef bs As System.Drawing.Bitmap, ByVal t As String, Optional ByVal xc As Integer = -1, Optional ByVal yc As Integer = -1) As Boolean

        Dim i As Integer
        Dim k As Integer
        Dim w As Integer
        Dim cs As System.Drawing.Color
        Dim bx As System.Drawing.Bitmap
        Dim r As Integer
        Dim g1 As Integer
        Dim b1 As Integer

        Dim tstr As String
        Dim fnt As String

        Dim ak As Object
        Dim md As Integer

        Dim rv As Single
        Dim gr As System.Drawing.Graphics
        Dim gbx As System.Drawing.Graphics
        Dim rr As Integer
        Dim gr1 As Integer
        Dim br1 As Integer
        Dim tbg As System.Drawing.Bitmap
        Dim textBrush As System.Drawing.SolidBrush
        Dim shadowBrush As System.Drawing.SolidBrush


        Dim pntf As System.Drawing.Font
        Dim sfmt As System.Drawing.StringFormat
        Dim sfz As System.Drawing.SizeF
        Dim ddx As Integer
        Dim wr As System.Drawing.RectangleF
        Dim wdth As Integer
        Dim hght As Integer

        Dim rr1 As Integer
        Dim gr11 As Integer
        Dim rb11 As Integer
        Dim locrec As New RectangleF
        Dim dx As Integer
        Dim dy As Integer
        Dim screc As RectangleF
        Dim gm As GraphicsUnit
        Dim pwd As Integer
        Dim phgt As Integer
        Dim currtx As Single
        Dim currty As Single

        Dim ar As Integer
        Dim ag As Integer
        Dim ab As Integer
        Dim fsiz As Single
        Dim mydim As Single

        '
        Dim hsb As Integer
        Dim cx As Color

        Dim ar1 As Integer
        Dim ag1 As Integer
        Dim ab1 As Integer
        Dim gm1 As GraphicsUnit

        'Caption color and caption shadow color.
        rr = CType("&H" & Left(prec.cap_clr, 2), Integer)
        ' Each colour string is six hex digits read as red, green and blue pairs, e.g. "FF8000"
        ' gives 255, 128, 0.
        g1 = CType("&H" & Mid(prec.cap_clr, 3, 2), Integer)
        b1 = CType("&H" & Right(prec.cap_clr, 2), Integer)
        '
        rr1 = CType("&H" & Left(prec.cap_clrsh, 2), Integer)
        gr1 = CType("&H" & Mid(prec.cap_clrsh, 3, 2), Integer)
        br1 = CType("&H" & Right(prec.cap_clrsh, 2), Integer)
        '
        If bs.Width < 1000 Then

            ' mydim scales sizes only for canvases 1000 pixels wide or more; for the 427-wide
            ' canvas from makeDVDFrame it is 1.
            mydim = 1
        Else

            mydim = bs.Width / 427.0
        End If

        ' This default position is replaced below once the text is measured, so the final yc
        ' depends only on style, imgh and text height.
        If xc < 0 Or yc < 0 Then
            yc = bs.Height - (50 * mydim + 30)
        End If

        gm1 = GraphicsUnit.World
        screc = bs.GetBounds(gm1)

        pwd = screc.Width
        phgt = screc.Height

        textBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(rr, g1, b1))
        shadowBrush = New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(rr1, gr1, br1))

        ' cap_fattr 1 is bold, 2 italic, 3 both and 0 regular; the point size from the XML is
        ' scaled by mydim.
        If prec.cap_fattr = 3 Then
            pntf = New Font(prec.cap_fname, prec.cap_fsize * mydim, FontStyle.Bold Or FontStyle.Italic)
        ElseIf prec.cap_fattr = 1 Then
            pntf = New Font(prec.cap_fname, prec.cap_fsize * mydim, FontStyle.Bold)
        ElseIf prec.cap_fattr = 2 Then
            pntf = New Font(prec.cap_fname, prec.cap_fsize * mydim, FontStyle.Italic)
        ElseIf prec.cap_fattr = 0 Then
            pntf = New Font(prec.cap_fname, prec.cap_fsize * mydim)
        End If

        Dim a As Double

        ' a is half the height the picture leaves free, so a + imgh is the picture's bottom edge
        ' for styles 0, 1, 3 and 4: with dest_y = (240 - imgh) / 2 + 100, that bottom is 220 +
        ' imgh / 2, the same value.
        a = 440 - imgh
        a = a / 2

        '
        gr = System.Drawing.Graphics.FromImage(bs)
        '
        sfz = gr.MeasureString(t, pntf)

        ' Centred on the canvas width, e.g. text 201 pixels wide gives (427 - 201) / 2 = 113.
        xc = (427 - sfz.Width) / 2
        '

        If style = 2 Or style = 5 Then
            yc = 385
        Else
            ' The caption starts a fifth of the way into the gap below the picture, after its own
            ' height is taken off. Example: imgh 240 and text 30 high give a = 100, so yc = 340 +
            ' 0.2 × 70 = 354.
            yc = (a + imgh) + (0.2 * (a - sfz.Height))
        End If
        '

        Dim xpt As Single
        Dim ypt As Single

        Dim rw As Rectangle
        Dim xpt1 As Integer
        Dim ypt1 As Integer


        k = 0
        ak = ""
        ' The patch is 10 pixels wider and higher than the text at mydim 1, leaving room for the
        ' shadow at offset 5 and the text at 6.
        wdth = sfz.Width + 10 * mydim + (mydim - 1) * 40
        hght = sfz.Height + 10 * mydim + (mydim - 1) * 40

        bx = New Bitmap(wdth, hght)
        xpt = 0
        ypt = 0

        wr = New RectangleF(xc, yc, wdth, hght)
        gm = GraphicsUnit.Pixel

        gbx = Graphics.FromImage(bx)
        ' Copies the canvas area starting at (xc, yc) into bx at 0,0, so the text lands on the
        ' real background; the patch is pasted back at that same spot at the end, so only the text
        ' changes on the canvas.
        gbx.DrawImage(bs, xpt, ypt, wr, gm)
        '
        tbg = bx


        If k <= 0 Then k = 0

        '
        ar = 0
        ag = 0
        ab = 0

        k = 0

        Try
            For i = 1 To k

                'z stands for blur from .
                For z = 2 To tbg.Height - 2
                    For w = 2 To tbg.Width - 2
                        For dist = 1 To 1
                            ar += tbg.GetPixel(w, z - dist).R
                            ar += tbg.GetPixel(w, z + dist).R

                            ar += tbg.GetPixel(w, z).R
                            ar += tbg.GetPixel(w + dist, z).R
                            ar += tbg.GetPixel(w - dist, z).R


                        Next
                        ar = ar / 5
                        '
                        For dist = 1 To 1
                            ag += tbg.GetPixel(w, z - dist).G
                            ag += tbg.GetPixel(w, z + dist).G

                            ag += tbg.GetPixel(w, z).G
                            ag += tbg.GetPixel(w + dist, z).G
                            ag += tbg.GetPixel(w - dist, z).G


                        Next
                        ag = ag / 5
                        For dist = 1 To 1
                            ab += tbg.GetPixel(w, z - dist).B
                            ab += tbg.GetPixel(w, z + dist).B

                            ab += tbg.GetPixel(w, z).B
                            ab += tbg.GetPixel(w + dist, z).B
                            ab += tbg.GetPixel(w - dist, z).B
                        Next

                        ab = ab / 5
                        '
                        tbg.SetPixel(w, z, Color.FromArgb(ar, ag, ab))

                        ar = 0
                        ag = 0
                        ab = 0

                    Next
                Next
            Next i
        Catch
        End Try

        gbx.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
        ' With cm 0 the shadow is drawn first at (5,5) and the text over it at (6,6), so the
        ' shadow shows one pixel up and left of the text.
        If cm = 0 Then
            gbx.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            gbx.DrawString(t, pntf, shadowBrush, 5, 5)
            gbx.DrawString(t, pntf, textBrush, 6, 6)
            '
        End If

        ' cm 1 draws white then black with ClearType and ignores the XML colours.
        If cm = 1 Then
            gbx.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            gbx.DrawString(t, pntf, Drawing.Brushes.White, 5, 5)
            gbx.DrawString(t, pntf, Drawing.Brushes.Black, 6, 6)
        End If
        '

        gr.DrawImage(tbg, xc, yc)
        tbg.Dispose()
        gbx.Dispose()
        gr.Dispose()
        pntf.Dispose()
        textBrush.Dispose()
        shadowBrush.Dispose()
        drawCaption = True
    End Function

    ''' <summary>
    ''' Draws the title across the full canvas width above the picture with a shadow one pixel
    ''' lower, then stamps the red TRIAL text. The font, size and colour arguments are overwritten
    ''' from prec at once and yc is always recomputed; makeDVDFrame passes only the bitmap and text,
    ''' so md 2 centres the title.
    ''' </summary>
    Public Function drawTitle(ByRef bs As System.Drawing.Bitmap, ByVal t As String, _
    Optional ByVal fname As String = "Belwe Cn BT", _
    Optional ByVal md As Integer = 2, _
    Optional ByVal xc As Integer = -1, _
    Optional ByVal yc As Integer = -1, _
    Optional ByVal clr As String = "FFFF00", _
    Optional ByVal fsize As Integer = 20) As Boolean

        Dim k As Integer
        Dim bx As System.Drawing.Bitmap

        Dim tstr As String
        Dim fss As String
        Dim rv As Single
        Dim gr As Graphics
        Dim rr As Integer
        Dim gr1 As Integer
        Dim br1 As Integer
        Dim tbg As Bitmap
        Dim textBrush As SolidBrush
        Dim shadowBrush As SolidBrush


        Dim pntf As Font
        Dim sfmt As StringFormat
        Dim sfz As SizeF
        Dim ddx As Integer
        Dim wr As RectangleF
        Dim wdth As Integer
        Dim hght As Integer

        Dim rr1 As Integer
        Dim gr11 As Integer
        Dim rb11 As Integer
        Dim locrec As New RectangleF
        Dim dx As Integer
        Dim dy As Integer
        Dim screc As RectangleF
        Dim pwd As Integer
        Dim phgt As Integer
        Dim currtx As Single
        Dim currty As Single

        Dim ar As Integer
        Dim ag As Integer
        Dim ab As Integer
        Dim fsiz As Single 'Integer
        Dim mydim As Single
        Dim sc As Integer
        '
        Dim hsb As Integer
        Dim cx As Color
        Dim tca As String
        Dim tring As String

        Dim ar1 As Integer
        Dim ag1 As Integer
        Dim ab1 As Integer
        Dim gm1 As GraphicsUnit

        Dim msca As String

        ' The XML settings win over any passed font name, size or colour.
        fname = prec.ttl_fname
        fsize = prec.ttl_fsize
        clr = prec.ttl_clr
        Dim shcolor As String
        shcolor = prec.ttl_clrsh


        ' As in drawCaption, mydim is 1 for the 427-wide canvas.
        If bs.Width < 1000 Then

            mydim = 1

        Else

            mydim = bs.Width / 427

        End If


        If xc <= -1 Or yc <= -1 Then

            xc = 0

        End If

        tstr = ""
        If tstr = "" Then
            dx = 0
        Else
            dx = Val(tstr)
        End If
        tstr = ""
        If tstr = "" Then
            dy = 0
        Else
            dy = Val(tstr)
        End If

        Dim r1 As New RectangleF
        Dim gm As GraphicsUnit
        gm = GraphicsUnit.World
        r1 = bs.GetBounds(gm)


        wdth = r1.Width
        hght = r1.Height

        tca = ""

        If tca = "" Then

            tca = "FFFF00"

        End If

        If cm = 1 Then
            clr = "660000"
        End If

        tring = ""
        tstr = ""

        If tring <> "" Then

            fsize = tring

        End If

        If tstr <> "" Then

            fname = tstr

        End If

        ' ttl_clr and ttl_clrsh are parsed as RRGGBB hex like the caption colours; with cm 1, clr
        ' was already replaced by 660000 above.
        ar = CType("&H" & Left(clr, 2), Integer) 'red
        ag = CType("&H" & Mid(clr, 3, 2), Integer) 'green
        ab = CType("&H" & Right(clr, 2), Integer) 'blue
        '
        ar1 = CType("&H" & Left(shcolor, 2), Integer)
        ag1 = CType("&H" & Mid(shcolor, 3, 2), Integer)
        ab1 = CType("&H" & Right(shcolor, 2), Integer)
        '
        textBrush = New SolidBrush(System.Drawing.Color.FromArgb(ar, ag, ab))
        shadowBrush = New SolidBrush(System.Drawing.Color.FromArgb(ar1, ag1, ab1))


        'This rectangle begins printing the text 60 pixels from the left.
        screc = New RectangleF(60 * mydim, 0, bs.Width - (60 * mydim), bs.Height)
        sfmt = New StringFormat
        ' ttl_fattr uses the caption's codes: 1 bold, 2 italic, 3 both, 0 regular.
        If prec.ttl_fattr = 3 Then
            pntf = New Font(fname, fsize * mydim, FontStyle.Bold Or FontStyle.Italic)
        ElseIf prec.ttl_fattr = 1 Then
            pntf = New Font(fname, fsize * mydim, FontStyle.Bold)
        ElseIf prec.ttl_fattr = 2 Then
            pntf = New Font(fname, fsize * mydim, FontStyle.Italic)
        ElseIf prec.ttl_fattr = 0 Then
            pntf = New Font(fname, fsize * mydim)
        End If


        ' md 2 centres the title in its layout rectangle, 1 right-aligns it, and any other value
        ' left-aligns it.
        If md = 2 Then
            sfmt.Alignment = StringAlignment.Center
        ElseIf md = 1 Then
            sfmt.Alignment = StringAlignment.Far
        Else
            sfmt.Alignment = StringAlignment.Near
        End If

        Dim xpt As Single
        Dim ypt As Single

        Dim rw As Rectangle
        Dim xpt1 As Integer
        Dim ypt1 As Integer
        k = 0
        '
        gr = Graphics.FromImage(bs)
        sfz = gr.MeasureString(t, pntf)
        ' Stored in the module field txth and used just below for placement.
        txth = sfz.Height

        If style = 2 Or style = 5 Then
            yc = 20
        Else
            ' The title sits two thirds of the way from the top to the point one text height above
            ' the picture. Example: imgh 240 and txth 30 give (2/3) × (100 - 30) ≈ 46.7, stored as
            ' 47, so the text spans 47 to 77 and leaves 23 pixels above the picture top at 100.
            yc = (2 / 3) * (((440 - imgh) / 2) - txth)
        End If

        wdth = bs.Width
        hght = sfz.Height * 2 + 10

        bx = New Bitmap(wdth, hght)
        xpt = 0
        ypt = 0

        wr = New RectangleF(xc, yc, wdth, hght)
        gm1 = GraphicsUnit.Pixel
        Dim mfont As New Font("Arial", 90)

        '
        tbg = bx
        gr.DrawImage(tbg, xc, yc)
        '
        gr.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        If cm = 0 Then

            ' The shadow goes in a full-width rectangle one pixel (times mydim) lower than the
            ' text; with cm 1 a white copy goes one pixel higher instead.
            gr.DrawString(t, pntf, shadowBrush, New RectangleF((0 + dx) * mydim, yc + (1 + dy) * mydim, bs.Width - 0 * mydim, bs.Height), sfmt)
        Else
            gr.DrawString(t, pntf, System.Drawing.Brushes.White, New RectangleF((0 + dx) * mydim, yc + (-1 + dy) * mydim, bs.Width - 0 * mydim, bs.Height), sfmt)
        End If
        ' This rectangle is 2 pixels narrower than the shadow's, so with centred alignment the
        ' text sits 1 pixel left of the shadow, which thus shows 1 pixel right of and 1 below the
        ' text.
        gr.DrawString(t, pntf, textBrush, New RectangleF((0 + dx) * mydim, yc + (0 + dy) * mydim, bs.Width - 0 * mydim - 2, bs.Height - (2 * mydim)), sfmt)
        ' A red "TRIAL" in Arial 90 is stamped after the title.
        gr.DrawString("TRIAL", mfont, System.Drawing.Brushes.Red, New RectangleF(20, 160, 427, 440))

        tbg.Dispose()
        gr.Dispose()
        pntf.Dispose()
        mfont.Dispose()
        sfmt.Dispose()
        textBrush.Dispose()
        shadowBrush.Dispose()
        drawTitle = True

    End Function

    ''' <summary>
    ''' Reads the file at glb_XML into prec through the late-bound MSXML DOM. Elements pic, bkg,
    ''' title and caption are taken by first occurrence and attributes by position, not name: title
    ''' and caption need colour, shadow colour, font name, font size and font style in that order,
    ''' and pic needs left, top, width, height and rotation.
    ''' </summary>
    Function loadData(ByRef prec As cPic) As Boolean

        ' Any failure, such as a missing file, element or attribute, jumps to exitline; fields
        ' read before it keep their values and the rest stay at their defaults. Both exits return
        ' True, so the result doesn't show whether loading worked.
        On Error GoTo exitline

        Dim xmlapath As Object
        xmlapath = CreateObject("microsoft.XMLDOM")
        ' With resolveExternals False, MSXML doesn't resolve external definitions while parsing.
        xmlapath.resolveExternals = False
        xmlapath.Load(glb_XML)

        With prec

            ' Text is converted to the field type on assignment, so a non-numeric bkg raises an
            ' error that ends loading at exitline; the pic attributes go through Val, which gives
            ' 0 for non-numeric text.
            .picfile = xmlapath.getElementsByTagName("pic")(0).Text
            .bkg = xmlapath.getElementsByTagName("bkg")(0).Text
            '
            .ttl_text = xmlapath.getElementsByTagName("title")(0).Text
            .ttl_clr = xmlapath.getElementsByTagName("title")(0).Attributes(0).NodeValue
            .ttl_clrsh = xmlapath.getElementsByTagName("title")(0).Attributes(1).NodeValue
            .ttl_fname = xmlapath.getElementsByTagName("title")(0).Attributes(2).NodeValue
            .ttl_fsize = xmlapath.getElementsByTagName("title")(0).Attributes(3).NodeValue
            .ttl_fattr = xmlapath.getElementsByTagName("title")(0).Attributes(4).NodeValue
            '
            .cap_text = xmlapath.getElementsByTagName("caption")(0).Text
            .cap_clr = xmlapath.getElementsByTagName("caption")(0).Attributes(0).NodeValue
            .cap_clrsh = xmlapath.getElementsByTagName("caption")(0).Attributes(1).NodeValue
            .cap_fname = xmlapath.getElementsByTagName("caption")(0).Attributes(2).NodeValue
            .cap_fsize = xmlapath.getElementsByTagName("caption")(0).Attributes(3).NodeValue
            .cap_fattr = xmlapath.getElementsByTagName("caption")(0).Attributes(4).NodeValue
            '
            .pic_left = Val(xmlapath.getElementsByTagName("pic")(0).Attributes(0).NodeValue)
            .pic_top = Val(xmlapath.getElementsByTagName("pic")(0).Attributes(1).NodeValue)
            .pic_width = Val(xmlapath.getElementsByTagName("pic")(0).Attributes(2).NodeValue)
            .pic_height = Val(xmlapath.getElementsByTagName("pic")(0).Attributes(3).NodeValue)
            .pic_rot = Val(xmlapath.getElementsByTagName("pic")(0).Attributes(4).NodeValue)


        End With
        '
        xmlapath = Nothing
        Return True
        '
exitline:
        Err.Clear()
        Return True

    End Function
    'save  file
    Function savePic(ByRef obmp As System.Drawing.Bitmap, ByVal fn As String) As Boolean
        ' Writes obmp as JPEG at quality 100 to fn, with the same encoder lookup as makeDVDFrame,
        ' and reports the path; makeDVDFrame uses it for the rotated source.
        Dim myImageCodecInfos As System.Drawing.Imaging.ImageCodecInfo()
        Dim myEncoderParameters As New System.Drawing.Imaging.EncoderParameters()
        Dim lQuality As Long = 100
        Dim myEncoderParameter As System.Drawing.Imaging.EncoderParameter = New System.Drawing.Imaging.EncoderParameter(System.Drawing.Imaging.Encoder.Quality, lQuality)
        Dim myImageCodecInfo As System.Drawing.Imaging.ImageCodecInfo
        myEncoderParameters.Param(0) = myEncoderParameter
        myImageCodecInfos = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders()
        For ii = 0 To myImageCodecInfos.Length - 1
            If myImageCodecInfos(ii).FormatDescription.Equals("JPEG") Then
                myImageCodecInfo = myImageCodecInfos(ii)
            End If
        Next ii

        obmp.Save(fn, myImageCodecInfo, myEncoderParameters)

        Console.WriteLine("File: '" & fn & "' was saved successfully.")
        Return True

    End Function
    '
    Public Class cPic
        ''' <summary>
        ''' Settings from the XML: picture path, background number, title and caption text with
        ''' RRGGBB colours, font name, point size and style code, plus the crop rectangle in source
        ''' pixels and a rotation code.
        ''' </summary>
        Public picfile As String
        Public bkg As Integer
        '
        Public ttl_clr As String
        Public ttl_clrsh As String
        Public ttl_fname As String
        Public ttl_fsize As Integer
        Public ttl_fattr As Integer
        Public ttl_text As String

        '
        Public cap_clr As String
        Public cap_clrsh As String
        Public cap_fname As String
        Public cap_fsize As Integer
        Public cap_fattr As Integer
        Public cap_text As String
        'pnt
        Public pic_left As Integer
        Public pic_top As Integer
        Public pic_width As Integer
        Public pic_height As Integer
        ''' <summary>
        ''' 1, 2 and 3 rotate 90, 180 and 270 degrees clockwise; other values leave the picture
        ''' unrotated and let makeDVDFrame draw it.
        ''' </summary>
        Public pic_rot As Integer
    End Class
End Module
