' Decodes a signature stored as printable bytes into a list of points, then optionally crops it,
' scales it and renders it to a bitmap or an image file. Every public method reads or rewrites the
' one shared _sigPtData instance, so results always reflect the most recent Load and any Crop or
' Resize applied since. Load must run first because it is the only place that creates the points
' array and the bounds. Points of (-1, -1) mark pen lifts and are skipped by cropping, scaling and
' drawing.
Imports System.Drawing.Drawing2D

Public NotInheritable Class xThreeByteAscii
    ''' <summary>
    ''' Width and height take the absolute difference, so they work whichever edge holds the larger
    ''' value.
    ''' </summary>
    Private Class Rect
        Public Property left As Integer
        Public Property top As Integer
        Public Property right As Integer
        Public Property bottom As Integer

        Public Function width() As Integer
            Return Math.Abs(left - right)
        End Function
        Public Function height() As Integer
            Return Math.Abs(top - bottom)
        End Function
    End Class
    ''' <summary>
    ''' After Load, numPoints equals the length of points, and the loops elsewhere rely on that.
    ''' </summary>
    Private Class SigPtData
        Public Property numPoints As Integer
        Public Property points() As Point()
        Public Property bounds As Rect
    End Class

    ''' <summary>
    ''' Shared by all calls, so loading a second signature discards the first.
    ''' </summary>
    Shared _sigPtData As New SigPtData

    ''' <summary>
    ''' Loads with cropping enabled.
    ''' </summary>
    Public Shared Sub Load(ByVal sigData3BA As [Byte](), ByVal sigLen As Integer)
        xThreeByteAscii.Load(sigData3BA, sigLen, True)
    End Sub

    ''' <summary>
    ''' Loads a signature from 3BA format to internal storage format
    ''' </summary>
    ''' <param name="sigData3BA">Buffer containing 3BA format data</param>
    ''' <param name="sigLen">Length ND_ASCII signature string</param>
    ''' <param name="crop">True to crop the signature when loading, otherwise False</param>
    Public Shared Sub Load(ByVal sigData3BA As [Byte](), ByVal sigLen As Integer, ByVal crop As Boolean)


        ' The byte count is clamped to the buffer, so a null buffer or an oversized sigLen reads
        ' nothing past the data.
        Dim dataLen As Integer = Math.Max(0, Math.Min(sigLen, If(sigData3BA Is Nothing, 0, sigData3BA.Length)))
        ' Sized dataLen + 1: one slot for the leading marker, plus at most one point per byte,
        ' because every record consumes at least one byte.
        Dim pt(dataLen) As Point
        Dim leftMost As Integer = Int32.MaxValue
        Dim rightMost As Integer = Int32.MinValue
        Dim topMost As Integer = Int32.MaxValue
        Dim bottomMost As Integer = Int32.MinValue
        Dim i As Integer
        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim j As Integer
        Dim nextIndex As Integer = 0
        Dim dx As Int16
        Dim dy As Int16

        ' A leading marker means Draw starts the first stroke without drawing a line from (0, 0).
        pt(nextIndex).X = -1
        pt(nextIndex).Y = -1
        nextIndex += 1

        For i = 0 To dataLen - 1
            If sigData3BA(i) = &H70 Then
                ' pen lifted
                pt(nextIndex).X = -1
                pt(nextIndex).Y = -1
                nextIndex += 1
                ' Delta records that follow a lift are taken relative to (0, 0) until a full point
                ' sets an absolute position.
                x = 0     ' reset position
                y = 0
            ElseIf sigData3BA(i) >= &H60 AndAlso sigData3BA(i) <= &H6F Then
                ' next point is full point
                If i + 3 > dataLen - 1 Then Exit For
                ' A full point is a 4-byte record and needs all four bytes, otherwise decoding
                ' stops. The first byte gives bits 9-10 of x and y, the second and third give the
                ' middle bits, and the fourth gives the low three bits of x and of y.
                x = ((sigData3BA(i) - &H60) And &HC) << 7 Or (sigData3BA(i + 1) - &H20) << 3 Or ((sigData3BA(i + 3) - &H20) And &H38) >> 3
                y = ((sigData3BA(i) - &H60) And &H3) << 9 Or (sigData3BA(i + 2) - &H20) << 3 Or (sigData3BA(i + 3) - &H20) And &H7
                i += 3
                pt(nextIndex).X = x
                pt(nextIndex).Y = y
                nextIndex += 1

                If x < leftMost Then leftMost = x
                If x > rightMost Then rightMost = x
                If y < topMost Then topMost = y
                If y > bottomMost Then bottomMost = y
            Else
                ' first byte has x, second byte has y
                If i + 2 > dataLen - 1 Then Exit For
                ' A delta is a 3-byte record: bytes i and i+1 give the high bits of dx and dy, and
                ' byte i+2 supplies the low three bits of each.
                dx = ((sigData3BA(i) - &H20) << 3) Or (((sigData3BA(i + 2) - &H20) And &H38) >> 3)
                ' Shifting left then right by 7 within Int16 sign-extends a 9-bit value; for
                ' example 504 (binary 111111000) becomes 504 - 512 = -8.
                dx = (dx << 7) >> 7
                i += 1
                dy = ((sigData3BA(i) - &H20) << 3) Or ((sigData3BA(i + 1) - &H20) And &H7)
                dy = (dy << 7) >> 7
                i += 1
                x += dx
                y += dy
                pt(nextIndex).X = x
                pt(nextIndex).Y = y
                nextIndex += 1
                If x < leftMost Then leftMost = x
                If x > rightMost Then rightMost = x
                If y < topMost Then topMost = y
                If y > bottomMost Then bottomMost = y
            End If
        Next i
        ' The array is trimmed to the slots actually filled.
        _sigPtData.points = New Point(nextIndex - 1) {}

        For j = 0 To nextIndex - 1
            _sigPtData.points(j).X = pt(j).X
            If pt(j).Y = -1 Then
                _sigPtData.points(j).Y = pt(j).Y
            Else
                ' Mirrors y within its range; with topMost 10 and bottomMost 50, a y of 20 becomes
                ' 40. Markers keep their -1.
                _sigPtData.points(j).Y = topMost + (bottomMost - pt(j).Y)
            End If
        Next j
        _sigPtData.bounds = New Rect()
        _sigPtData.numPoints = nextIndex
        _sigPtData.bounds.left = leftMost
        _sigPtData.bounds.top = topMost
        _sigPtData.bounds.right = rightMost + leftMost
        _sigPtData.bounds.bottom = bottomMost + topMost

        ' Crop works on the shared data that was just stored.
        If crop Then
            xThreeByteAscii.Crop()
        End If

    End Sub

    ''' <summary>
    ''' Places the signature as the top-left origin while preserving size. This reduces the size of the resulting signature image.
    ''' </summary>
    Public Shared Sub Crop()
        ' Min of each pair is used because the Rect edges are not guaranteed to be ordered.
        Dim offsetX As Integer = Math.Min(_sigPtData.bounds.left, _sigPtData.bounds.right)
        Dim offsetY As Integer = Math.Min(_sigPtData.bounds.top, _sigPtData.bounds.bottom)
        Dim i As Integer

        For i = 0 To _sigPtData.numPoints - 1
            If _sigPtData.points(i).X <> -1 AndAlso _sigPtData.points(i).Y <> -1 Then
                _sigPtData.points(i).X -= offsetX
                _sigPtData.points(i).Y -= offsetY
            End If
        Next i
        ' The bounds are rebased so the box starts at the origin, matching the shifted points.
        _sigPtData.bounds.right -= (_sigPtData.bounds.left + offsetX)
        _sigPtData.bounds.bottom -= (_sigPtData.bounds.top + offsetY)
        _sigPtData.bounds.left = 0
        _sigPtData.bounds.top = 0
    End Sub

    Public Shared Sub Draw(ByVal fileName As String, ByVal imageType As Drawing.Imaging.ImageFormat)
        Using Bmp = Draw()
            Bmp.Save(fileName, imageType)
        End Using
    End Sub

    Public Shared Function Draw() As Bitmap
        'We want to draw the image on an image whose width and height are multiples of 16 pixels
        Dim width As Integer = (_sigPtData.bounds.width() \ 16) * 16
        Dim height As Integer = (_sigPtData.bounds.height() \ 16) * 16
        'If width and height are not evenly divisible, add another 16 pixels
        width += If(_sigPtData.bounds.width() Mod 16 > 0, 16, 0)
        height += If(_sigPtData.bounds.height() Mod 16 > 0, 16, 0)

        ' Rounded up to multiples of 16; a width of 33 gives 32 + 16 = 48.
        Dim Bmp = New Bitmap(width, height)

        Dim gDest As Drawing.Graphics
        gDest = Drawing.Graphics.FromImage(Bmp)
        Dim pn As New Pen(Color.Black)

        gDest.Clear(Color.White)

        ' Set just after a marker, so the next point only becomes prevPoint and opens a new stroke
        ' without a connecting line.
        Dim pendown As Boolean = False
        Dim prevPoint As New Point(0, 0)
        Dim i As Int32
        For i = 0 To _sigPtData.numPoints - 1
            If _sigPtData.points(i).X = -1 AndAlso _sigPtData.points(i).Y = -1 Then
                pendown = True
            Else
                If Not pendown Then
                    gDest.DrawLine(pn, prevPoint, _sigPtData.points(i))
                End If

                prevPoint = _sigPtData.points(i)
                pendown = False
            End If
        Next i

        gDest.Save()
        gDest.Dispose()
        pn.Dispose()
        ' The caller owns the returned bitmap; the file-saving overload disposes it after saving.
        Draw = Bmp

    End Function

    ''' <summary>
    ''' Resize the signature data after it is loaded
    ''' </summary>
    ''' <param name="height">Target height</param>
    ''' <param name="width">Target width</param>
    Public Shared Sub Resize(ByVal height As Integer, ByVal width As Integer)

        Dim xFactor As Double = 0
        Dim yFactor As Double = 0
        Dim i As Int32

        'find scaling factor
        If width > 0 Then
            ' The factor is the current size divided by the target size, so dividing coordinates
            ' by it scales them; a width of 200 with a target of 100 gives 2.
            xFactor = _sigPtData.bounds.width() / width
        End If
        If height > 0 Then
            yFactor = _sigPtData.bounds.height() / height
            ' When only one dimension is given, the other reuses its factor, which keeps the
            ' aspect ratio.
            If width < 1 Then xFactor = yFactor
        Else
            yFactor = xFactor
        End If

        'resize points
        For i = 0 To _sigPtData.numPoints - 1
            If _sigPtData.points(i).X <> -1 OrElse _sigPtData.points(i).Y <> -1 Then
                ' Rounds half up: 15 / 2 = 7.5 has a fraction of 0.5, so the result is 7 + 1 = 8.
                If ((_sigPtData.points(i).X / xFactor) Mod 1) >= 0.5 Then
                    _sigPtData.points(i).X = CUShort(Int(_sigPtData.points(i).X / xFactor)) + 1
                Else
                    _sigPtData.points(i).X = CUShort(_sigPtData.points(i).X / xFactor)
                End If
                If ((_sigPtData.points(i).Y / yFactor) Mod 1) >= 0.5 Then
                    _sigPtData.points(i).Y = CUShort(Int(_sigPtData.points(i).Y / yFactor)) + 1
                Else
                    _sigPtData.points(i).Y = CUShort(_sigPtData.points(i).Y / yFactor)
                End If
            End If
        Next i


        ' The bounds are scaled by the same factors so that Draw sizes its bitmap to the resized
        ' points.
        _sigPtData.bounds.left = CInt(_sigPtData.bounds.left / xFactor)
        _sigPtData.bounds.top = CInt(_sigPtData.bounds.top / yFactor)
        _sigPtData.bounds.right = CInt(_sigPtData.bounds.right / xFactor)
        _sigPtData.bounds.bottom = CInt(_sigPtData.bounds.bottom / yFactor)
    End Sub

  End Class
