' Geometry, number-parsing, sorting and unit-formatting helpers exposed as module-level functions.
' Rectangle normalisation and the sorts exchange values through Swap. The string parsers all end
' in myVal, which turns both '.' and ',' into the current culture's decimal separator and yields 0
' on any failure. Frequency formatting uses GetDecimals to test whether a scaled value still has a
' fraction, and kHzMhzToHz parses such text back into hertz. MathTrapezoidClass derives height,
' area and base angles from the four side lengths.
Imports System.Math
Namespace TB.Math
Public Module modMath

#Region "Converter"

    ''' <summary>
    ''' Returns a RectagleF that is always x1<x2 and y1<y2
    ''' </summary>
    ''' <param name="X1"></param>
    ''' <param name="Y1"></param>
    ''' <param name="X2"></param>
    ''' <param name="Y2"></param>
    ''' <returns></returns>
    Public Function RectToPositiveRect(ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single) As RectangleF
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function

    ''' <summary>
    ''' Each coordinate goes through myVal, so unparsable text becomes 0; ("10", "x", "4", "8")
    ''' gives corners (10, 0) and (4, 8), normalised to left 4, top 0, width 6, height 8.
    ''' </summary>
    Public Function RectToPositiveRect(ByVal sX1 As String, ByVal sY1 As String, ByVal sX2 As String, ByVal sY2 As String) As RectangleF
        Dim X1, Y1, X2, Y2 As Single
        X1 = CSng(myVal(sX1))
        Y1 = CSng(myVal(sY1))
        X2 = CSng(myVal(sX2))
        Y2 = CSng(myVal(sY2))
        Return RectToPositiveRect(RectangleF.FromLTRB(X1, Y1, X2, Y2))
    End Function

    ''' <summary>
    ''' A negative width or height puts Right left of X or Bottom above Y; swapping each pair
    ''' restores a positive size. Example: X 10, Width -4 gives Right 6, so the result spans 6 to 10
    ''' with width 4.
    ''' </summary>
    Public Function RectToPositiveRect(ByVal R As RectangleF) As RectangleF
        Dim X1, Y1, X2, Y2 As Single
        X1 = R.X
        Y1 = R.Y
        X2 = R.Right
        Y2 = R.Bottom

        If X1 > X2 Then
            ' Swap takes Object ByRef parameters, so VB copies the Single values into temporaries
            ' and writes the exchanged values back after the call.
            Swap(X1, X2)
        End If
        If Y1 > Y2 Then
            Swap(Y1, Y2)
        End If

        Return RectangleF.FromLTRB(X1, Y1, X2, Y2)
    End Function

    Public Function RectToPositiveRect(ByVal R As Rectangle) As Rectangle
        Dim X1, Y1, X2, Y2 As Integer
        X1 = R.X
        Y1 = R.Y
        X2 = R.Right
        Y2 = R.Bottom

        If X1 > X2 Then
            Swap(X1, X2)
        End If
        If Y1 > Y2 Then
            Swap(Y1, Y2)
        End If

        Return Rectangle.FromLTRB(X1, Y1, X2, Y2)
    End Function

    ''' <summary>
    ''' Calculates the Angle between two PointF.
    ''' </summary>
    ''' <param name="ptFrom"></param>
    ''' <param name="ptTo"></param>
    ''' <returns></returns>
    Public Function GetAngle(ByVal ptFrom As PointF, ByVal ptTo As PointF) As Double
        '                                       - Π/2
        '                           Π - Asin y)  |  Asin y
        '   - Π      -------------------+-------------------  + Π
        '                               |
        '                             Π/2
        ptTo -= New SizeF(ptFrom)
        ' The target has been shifted so ptFrom is the origin, and the result is in radians. With
        ' X > 0 the arcsine lies between -π/2 and π/2; otherwise π minus the arcsine covers π/2 to
        ' 3π/2, so (-1, 0) gives π and (0, -1) gives 3π/2.
        Dim Strecke As Double = Sqrt(ptTo.X * ptTo.X + ptTo.Y * ptTo.Y)
        ' When both points coincide no Return runs and the function yields the Double default 0.
        If Strecke > 0 Then
            If ptTo.X > 0 Then
                Return Asin(ptTo.Y / Strecke)
            Else
                Return PI - Asin(ptTo.Y / Strecke)
            End If

        End If
    End Function

    ' Angles:
    ' 0° = Top
    ' 90° = right
    ' 180°= bottom
    ' 270° = left
    ''' <summary>
    ''' converts angle to point
    ''' </summary>
    ''' <param name="Alpha">Angles are organized clockwise 0° top, 90° right, 180° bottom, 270° left</param>
    ''' <param name="Radius"></param>
    ''' <param name="ptFrom">start point</param>
    ''' <returns></returns>
    Public Function AngleToPoint(ByVal Alpha As Double, ByVal Radius As Single, ByVal ptFrom As PointF) As PointF
        ' Degrees become radians; the sine scales the X offset and the cosine the Y offset.
        ' Example: Alpha 90, Radius 10 from (5, 5) gives about (15, 5), while Alpha 0 gives (5,
        ' 15).
        Alpha *= PI / 180

        Dim xSin As Single = Sin(Alpha) * Radius
        Dim yCos As Single = Cos(Alpha) * Radius
        Return New PointF(ptFrom.X + xSin, ptFrom.Y + yCos)
    End Function

#End Region

#Region "Basic Funtions"

    ''' <summary>
    ''' Returns the decimal point for the current culture
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DecimalPoint() As String
        Dim NumberFormat As System.Globalization.NumberFormatInfo
        NumberFormat = Globalization.CultureInfo.CurrentCulture.NumberFormat
        Return NumberFormat.NumberDecimalSeparator
    End Function

#End Region

#Region "Byte Converter"

    ''' <summary>
    ''' Converts a string to a number, optionally removing all characters that are not part of a number
    ''' </summary>
    ''' <param name="Wort"></param>
    ''' <param name="RemoveLetters"></param>
    ''' <returns></returns>
    Public Function myVal(ByVal Wort As String, ByVal RemoveLetters As Boolean) As Single
        ' With RemoveLetters, characters outside this set are dropped, so "12.5 kHz" becomes
        ' "12.5"; signs survive, so "1-2" still fails to parse and yields 0.
        Dim sAllowedNumbers As String = "0123456789.,-+"
        If Wort Is Nothing Then Return 0

        If RemoveLetters Then
            Dim i As Integer = 0
            Do While i <= Wort.Length - 1
                If sAllowedNumbers.Contains(Wort.Substring(i, 1)) = False Then
                    Wort = Wort.Substring(0, i) & Wort.Substring(i + 1)
                    ' Stepping back makes the next increment revisit this index, which now holds
                    ' the character that slid into place.
                    i -= 1
                End If
                i += 1
            Loop
        End If
        Return CSng(myVal(Wort))
    End Function

    ''' <summary>
    ''' Nothing, empty and unparsable text all give 0 because every conversion exception is caught.
    ''' In a ',' culture "3.5" becomes "3,5" and parses as 3.5; "1.234,5" ends up with two
    ''' separators and gives 0.
    ''' </summary>
    Public Function myVal(ByVal Wort As String) As Double
        Try
            If Wort Is Nothing Then Return 0
            If Wort.Length = 0 Then Return 0

            Wort = Wort.Replace(".", DecimalPoint)
            Wort = Wort.Replace(",", DecimalPoint)
            Return Convert.ToDouble(Wort)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns true if V1>V2 in lexicographic order
    ''' </summary>
    ''' <param name="V1"></param>
    ''' <param name="V2"></param>
    ''' <returns></returns>
    Public Function IsLarger(ByVal V1 As String, ByVal V2 As String) As Boolean
        ' Only the shared length is compared, with 1-based Mid; "abc" against "abd" stops at the
        ' third character and returns False. A Nothing argument fails on Length.
        Dim MaxLen As Integer = V1.Length
        If V2.Length < MaxLen Then MaxLen = V2.Length
        Dim i As Integer
        For i = 1 To MaxLen
            ' Compares character codes with Asc. Equal strings give False, and a string is larger
            ' than its own prefix.
            If Asc(Mid(V1, i, 1)) > Asc(Mid(V2, i, 1)) Then Return True
            If Asc(Mid(V1, i, 1)) < Asc(Mid(V2, i, 1)) Then Return False
        Next
        Return V1.Length > V2.Length
    End Function

    Public Sub Swap(ByRef V1 As Object, ByRef V2 As Object)
        Dim Hilf As Object
        Hilf = V1
        V1 = V2
        V2 = Hilf
    End Sub

    ''' <summary>
    ''' Orders SortKeyArray in place and repeats every exchange on myArray, so myArray follows the
    ''' key order. Each position i is compared with every later j and swapped when out of order.
    ''' Example ascending, keys {3, 1, 2}, items {10, 20, 30}: i 0 swaps with j 1, giving {1, 3, 2}
    ''' and {20, 10, 30}; i 1 swaps with j 2, giving {1, 2, 3} and {20, 30, 10}.
    ''' </summary>
    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As Double, Optional ByVal ASC As Boolean = True)
        'myArray and SortKeyArray should have same dimensions
        ReDim Preserve myArray(UBound(SortKeyArray))
        ' myArray has just been resized to the key count, dropping extra items or padding with 0;
        ' an empty key array has UBound -1, so nothing runs. SortKeyArray is ByVal, but being an
        ' array its reordering is seen by the caller.
        For i = 0 To UBound(SortKeyArray)
            For j = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If SortKeyArray(i) > SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If SortKeyArray(i) < SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' String keys compare through IsLarger; the descending branch swaps whenever the earlier key
    ''' is not larger, including equal keys, so items with equal keys can change places.
    ''' </summary>
    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As String, Optional ByVal ASC As Boolean = True)
        'myArray and SortKeyArray should have same dimensions
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i = 0 To UBound(SortKeyArray)
            For j = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If IsLarger(SortKeyArray(i), SortKeyArray(j)) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If IsLarger(SortKeyArray(i), SortKeyArray(j)) = False Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next
        Next
    End Sub

    Public Sub BubbleSort(ByRef myArray() As Integer, ByVal SortKeyArray() As Date, Optional ByVal ASC As Boolean = True)
        'myArray and SortKeyArray should have same dimensions
        ReDim Preserve myArray(UBound(SortKeyArray))
        For i = 0 To UBound(SortKeyArray)
            For j = i + 1 To UBound(SortKeyArray)
                If ASC Then
                    If SortKeyArray(i) > SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                Else
                    If SortKeyArray(i) < SortKeyArray(j) Then
                        Swap(myArray(i), myArray(j))
                        Swap(SortKeyArray(i), SortKeyArray(j))
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Divides by 1024 until below 1024, counting steps to pick the suffix: 1536 gives "1.5KB"
    ''' (separator per culture), 2048 gives "2KB", 1023 gives "1023B". Negative sizes skip the loop;
    ''' Long.MaxValue reaches EB, the last entry.
    ''' </summary>
    Public Function BytesToKbMbGb(ByVal ByteSize As Long) As String
        Dim Groessen() As String = New String() {"B", "KB", "MB", "GB", "TB", "PB", "EB"}
        Dim counter As Integer = 0
        Dim size As Double = CDbl(ByteSize)

        While size >= 1024
            size /= 1024
            counter += 1
        End While

        If System.Math.Truncate(size) = size Then
            Return String.Format("{0:0}", size) & Groessen(counter)
        Else
            Return String.Format("{0:0.0}", size) & Groessen(counter)
        End If
    End Function

    ''' <summary>
    ''' Two-argument form formats with 0 digits; the one-argument form below uses 1 digit with
    ''' rounding.
    ''' </summary>
    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal AllowRound As Boolean) As String
        Return HzToKhzMhz(Hertz, 0, AllowRound)
    End Function

    Public Function HzToKhzMhz(ByVal Hertz As Single) As String
        Return HzToKhzMhz(Hertz, 1, True)
    End Function

    Public Function HzToKhzMhz(ByVal Hertz As Single, ByVal Digits As Integer, ByVal AllowRound As Boolean) As String

        Dim Groessen() As String = New String() {"Hz", "KHz", "MHz", "GHz", "THz", "PHz", "EHz"}
        Dim size As Single = Hertz
        Dim base As Integer = 1000
        Dim counter As Integer = 0
        While size >= base
            ' Without rounding, scaling stops at the first step that would leave a fraction, so
            ' 1500 stays in Hz. With rounding, the fraction is kept and rounded to Digits when
            ' formatted, so 1500 gives 1.5KHz.
            If AllowRound = False AndAlso GetDecimals(size / base) > 0 Then Exit While
            size = size / base
            counter += 1
        End While
        Try
            ' Unscaled values with a fraction and no rounding print as plain Single text, so 440.5
            ' gives "440.5Hz"; other cases use a pattern built from Digits. If formatting throws,
            ' the raw Hertz value is returned with an Hz suffix.
            If counter = 0 And GetDecimals(size) > 0 And AllowRound = False Then
                Return size.ToString & Groessen(counter)
            Else
                Return String.Format("{0:0." & In_DirectShow.TB.String.modString.StringDub(Digits, "0") & "}" & Groessen(counter), size)
            End If
        Catch ex As Exception
            Return Hertz & "Hz"
        End Try
    End Function

    ''' <summary>
    ''' Truncate rounds toward zero, so the fraction keeps V's sign: 2.75 gives 0.75, -2.75 gives
    ''' -0.75. The whole part goes through CInt and must fit an Integer.
    ''' </summary>
    Public Function GetDecimals(ByVal V As Single) As Single
        Dim Y As Integer = CInt(System.Math.Truncate(V))
        Return V - Y
    End Function

    Public Function GetDecimals(ByVal V As Double) As Double
        Dim Y As Integer = CInt(System.Math.Truncate(V))
        Return V - Y
    End Function

    ''' <summary>
    ''' Scans backwards for the last character IsNumeric accepts; text up to it is parsed by myVal
    ''' and the rest is the unit. "2.4GHz" gives 2.4E9. Unknown units, including " kHz" with a
    ''' leading space, return the number unscaled; text without digits returns 0.
    ''' </summary>
    Public Function kHzMhzToHz(ByVal ValueString As String) As Single
        Dim i As Int16
        Dim size As Single = 0
        Dim Unit As String = ""
        For i = CShort(ValueString.Length) To 1 Step -1
            If IsNumeric(Mid(ValueString, i, 1)) Then
                Unit = Mid(ValueString, i + 1)
                size = CSng(myVal(Left(ValueString, i)))
                Exit For
            End If
        Next
        Select Case Unit.ToLower
            Case "" : Return size
            Case "hz" : Return size
            Case "khz" : Return size * 1000
            Case "mhz" : Return size * 1000000
            Case "ghz" : Return size * 1000000000
        End Select
        Return size
    End Function

    ''' <summary>
    ''' Max is applied first and Min last, so if Min exceeds Max the result is Min. Example: (300,
    ''' 0, 255) gives 255 and (-5, 0, 255) gives 0.
    ''' </summary>
    Public Function myTrim(ByVal Val As Integer, ByVal Min As Byte, ByVal Max As Byte) As Byte
        Return Convert.ToByte(System.Math.Max(System.Math.Min(Val, Max), Min))
    End Function

    Public Function myTrim(ByVal Val As Integer, ByVal Min As Integer, ByVal Max As Integer) As Integer
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function

    Public Function myTrim(ByVal Val As Single, ByVal Min As Single, ByVal Max As Single) As Single
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function

    Public Function myTrim(ByVal Val As Double, ByVal Min As Double, ByVal Max As Double) As Double
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function

    Public Function myTrim(ByVal Val As Int64, ByVal Min As Int64, ByVal Max As Int64) As Int64
        Return System.Math.Max(System.Math.Min(Val, Max), Min)
    End Function


    ''' <summary>
    ''' Trapezoid from two parallel bases and two legs, signs dropped in the constructor. Worked
    ''' example: long base 10, short base 4, both legs 5, giving right projection 3, height 4, area
    ''' 28 and base angles of about 0.93 radians.
    ''' </summary>
    Public Class MathTrapezoidClass

        Private m_longBase As Double
        Private m_shortBase As Double
        Private m_leftLeg As Double
        Private m_rightLeg As Double

        Public Sub New(ByVal longbase As Double, ByVal shortbase As Double, ByVal leftLeg As Double, ByVal rightLeg As Double)
            m_longBase = System.Math.Abs(longbase)
            m_shortBase = System.Math.Abs(shortbase)
            m_leftLeg = System.Math.Abs(leftLeg)
            m_rightLeg = System.Math.Abs(rightLeg)
        End Sub

        Private Function GetRightSmallBase() As Double
            ' Computes q, the right leg's horizontal projection. With d = long base minus short
            ' base, r² - q² = l² - (d - q)² solves to q = (r² - l² + d²) / (2d), with d² expanded
            ' as a² + c² - 2ac. Example: (25 - 25 + 36) / 12 = 3.
            Return (((m_rightLeg ^ 2) - (m_leftLeg ^ 2) + (m_longBase ^ 2) + (m_shortBase ^ 2) - (2 * m_shortBase * m_longBase)) / (2 * (m_longBase - m_shortBase)))
        End Function

        Public Function GetHeight() As Double
            Dim BsRight As Double = GetRightSmallBase()
            ' Pythagoras on the right leg: √(25 - 9) = 4. Sides that cannot form a trapezoid give
            ' a negative radicand and NaN.
            Return System.Math.Sqrt((m_rightLeg ^ 2) - (BsRight ^ 2))
        End Function

        Public Function GetSquare() As Double
            ' Mean of the bases times the height: 4 × 14 / 2 = 28.
            Return ((GetHeight() * (m_longBase + m_shortBase)) / 2)
        End Function

        Public Function GetLeftBaseRadianAngle() As Double
            Dim VH As Double = GetHeight()
            ' The left leg's projection, d - q; it is negative where the left angle is obtuse.
            Dim wR As Double = m_longBase - m_shortBase - GetRightSmallBase()
            ' Radians are rounded to two places. In the example above, Atan2(4, 3) gives 0.93.
            Return System.Math.Round(System.Math.Atan2(VH, wR), 2)
        End Function

        Public Function GetRightBaseRadianAngle() As Double
            Dim VH As Double = GetHeight()
            Dim BsRight As Double = GetRightSmallBase()
            ' Law of cosines on the right leg, its projection and the height: (25 + 9 - 16) / 30 =
            ' 0.6, and Acos rounded gives 0.93.
            Dim wB As Double = ((m_rightLeg ^ 2) + (BsRight ^ 2) - (VH ^ 2)) / (2 * BsRight * m_rightLeg)
            Return System.Math.Round(System.Math.Acos(wB), 2)
        End Function

        Public Function GetLeftBaseDegreeAngle() As Double
            ' Converts the unrounded radians, so the example gives 53.13 degrees.
            Dim x As Double = System.Math.Atan2(GetHeight(), m_longBase - m_shortBase - GetRightSmallBase()) * 180 / System.Math.PI
            Return System.Math.Round(x, 2)
        End Function

        Public Function GetRightBaseDegreeAngle() As Double
            ' Cosine of the right angle is projection over leg: Acos(3 / 5) gives 53.13 degrees.
            Dim x As Double = System.Math.Acos(GetRightSmallBase() / m_rightLeg) * 180 / System.Math.PI
            Return System.Math.Round(x, 2)
        End Function

    End Class

#End Region

End Module
End Namespace
