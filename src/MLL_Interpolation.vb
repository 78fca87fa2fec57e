Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic.Interaction, System.Math

Friend Module MLL_Interpolation

    ''' <summary>
    ''' Works in two stages: each y sample gets an x value by interpolating inXAxis at time index *
    ''' yAxisDeltaT * clockFactor, then both y arrays are interpolated against those x values.
    ''' </summary>
    Public Sub MiniLLInterpolate( _
    ByRef inXAxis() As Double, _
    ByVal xAxisLength As Integer, _
    ByRef inYAxis() As Double, ByRef inYAxis2() As Double, ByVal yAxisLength As Integer, _
    ByVal xAxisDeltaT As Double, ByVal yAxisDeltaT As Double, _
    ByVal startX As Double, ByVal stopX As Double, ByVal traceLength As Integer, _
    ByRef outXAxis() As Double, ByRef outYAxis() As Double, ByRef outYAxis2() As Double, _
    Optional ByVal clockFactor As Double = 1)

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        '   PURPOSE :   This routine performs a linear interpolation (lin_interp) for
        '               y-axis data vs. x-axis data at an another set of x-axis data points
        '               (interp) defined by ns, dns, startx, stopx
        '   ALGORITHM:  Looks for x-interval which interp(i) lies within (i.e. xin(j) < interp(i) < xin(j+1))
        '               Calculates y(i), using a linear interpolation between the two adjacent
        '               points relevant to interp(i):    the relevant two points being xin(j),xin(j+1)
        '               and yin(j),yin(j+1)
        '   INPUTS:     Arguments:
        '               inXAxis() - COMPLETE x-axis data array
        '               xAxisLength - integer containing the array length of xin
        '               inYAxis() - COMPLETE y-axis data array
        '               inYAxis2() - COMPLETE 2nd y-axis data array
        '               yAxisLength - integer containing the array length of yin and yin2
        '               xAxisDeltaT - double containing the datapoint spacing of xin
        '               yAxisDeltaT - double containing the datapoint spacing of yin and yin2
        '               startX - the first x-axis point (no y-axis value of course)
        '               stopX - the final x-axis point (no y-axis value of course)
        '               traceLength - the LENGTH of the array to be returned to user (noting that the array's 1st point is zero)
        '               clockFactor: basically ==1 (default) only used in SCAN code
        '
        '               NOTE: Both xin() and ns must be positive arguments due to the laws
        '               of the elements – or so it says in the original documentation!!!!
        '
        '               Return Value:
        '               double array yout() - y-axis data (the original y-axis data points have
        '               been interpolated at the x-axis intervals defined as input variable
        '   DATE:       11/11/98
        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        Dim xInternal() As Double

        Dim yInternal1() As Double
        Dim yInternal2() As Double

        Dim count As Integer = 0           ' Loop counter for data arrays
        Dim iLeftOfStart As Integer        ' The index of the INPUT x-axis array's element immediately one-before the new array's first point.
        Dim dTest As Double             ' A temp value used for the comparrison

        Dim deltaX As Double
        Dim dDeltaScanT As Double

        Dim InternalXAxisVal As Double

        Try
            ' A length of 2 or less, a spacing of 0 or below, or stopX <= startX throws
            ' ODA_InvalidSettingException. inXAxis must hold xAxisLength values and each y array
            ' yAxisLength values.
            If xAxisLength > 2 And yAxisLength > 2 And xAxisDeltaT > 0 And yAxisDeltaT > 0 And stopX - startX > 0 And traceLength > 2 Then
                '
                'NOTE: the array InternalXAxis is to NOT BEGIN at a zero point -- rather the internal ODANORM procedure where this code was copied from starts at 1
                '
                ReDim xInternal(0 To xAxisLength)
                ' xInternal is one slot longer than the data, and that slot stays 0. The And in
                ' the scan below evaluates both sides, so it reads that slot once iLeftOfStart
                ' reaches xAxisLength - 1.
                For count = 0 To (xAxisLength - 1)                              'Each array point has an 'Equivalent x-axis point'
                    xInternal(count) = count * xAxisDeltaT                      ' This produces the original x-axis by looking for the x-axis differential
                Next

                Dim iCountYAxis As Integer = 0
                ' Sized one past yAxisLength for the same reason: the And in the output scan reads
                ' yInternal1(yAxisLength).
                ReDim yInternal1(0 To yAxisLength)
                'OK, make a new array the SAME size as the yInternal
                'this will be waiting for the new x-axis values, per stopX
                dDeltaScanT = 0

                ' dDeltaScanT stays 0, so sample i sits at i * yAxisDeltaT * clockFactor, e.g. 3 *
                ' 0.5 * 1 = 1.5. iLeftOfStart starts at 0 and only moves forward.
                For iCountYAxis = 0 To (yAxisLength - 1)                               'Each array point has an 'Equivalent y-axis point'
                    '   the X-axis value (stopX), plus
                    '   where we are in the array (point ID * the datapoint interval)
                    '   plus the deltaT from the last step (the cumulative deltaT)
                    InternalXAxisVal = ((iCountYAxis * yAxisDeltaT) + dDeltaScanT) * clockFactor

                    'A problem arose with my assumption that the yAxis would always be shorter than the xAxis
                    'Dont know if this situation should ever occur, but after the safe side, AND SEE
                    Do While ((iLeftOfStart < (xAxisLength - 1)) And (InternalXAxisVal >= xInternal(iLeftOfStart + 1)))
                        iLeftOfStart = iLeftOfStart + 1
                    Loop

                    ' Times past the last x sample are held at the last inXAxis value, so trailing
                    ' entries of yInternal1 can be equal.
                    If iLeftOfStart < (xAxisLength - 1) Then

                        ' The slope divides by xAxisDeltaT because xInternal is evenly spaced.
                        ' With spacing 1, inXAxis(2) = 10 and inXAxis(3) = 14, time 2.5 maps to
                        ' 12.
                        yInternal1(iCountYAxis) = inXAxis(iLeftOfStart) + ((InternalXAxisVal - xInternal(iLeftOfStart)) * ((inXAxis(iLeftOfStart + 1) - inXAxis(iLeftOfStart)) / xAxisDeltaT))
                    Else

                        'With the internal loop corrected, yout() will now contain the correct result
                        'it wont go off the end of the original X-Axis
                        'Just put in the last array element ... as it says!
                        '(it can overrun because of odd bins)
                        yInternal1(iCountYAxis) = inXAxis(xAxisLength - 1)
                    End If

                Next
                ' ByRef ReDim replaces the caller's arrays rather than filling them in place.
                ReDim outXAxis(0 To traceLength - 1)                           ' Recall: the array's 1st point is zero -- outYAxis(0) is thus defined
                ReDim outYAxis(0 To traceLength - 1)                           ' Recall: the array's 1st point is zero -- outYAxis(0) is thus defined
                ReDim outYAxis2(0 To traceLength - 1)                           ' Recall: the array's 1st point is zero -- outYAxis(0) is thus defined

                ' The difference in the points is thus ...
                ' Round to the 9th decimnal point -- this is important for the rest of the algorythm.
                deltaX = Round((stopX - startX) / (traceLength - 1), 9)

                ' Locate the index of the element immediately one-before the new array's first point.
                ' Because xin() can be a negative bin, we look in mirror-space if the array contains a negative bin
                ' call locate with the mirror x-axis

                'according to Mini-LL the ODA use of Locate to give ( ) -1 to element and have to add 1 to it!!! yuch??!
                Locate(yInternal1, yAxisLength, startX, iLeftOfStart)

                ' Create Points for the output array and fill the first part with negative numbers.
                ' The new x-axis difference MUST be used again if there were a boundary between

                ' Fill the first part of the array with negative numbers.
                count = 0
                ' Locate leaves yInternal1(iLeftOfStart) <= startX, or 0 when startX lies below
                ' yInternal1(0). Only that second case enters this loop, which copies the first y
                ' values for every point below yInternal1(0).
                InternalXAxisVal = startX
                Do While count < traceLength And InternalXAxisVal < yInternal1(iLeftOfStart)
                    outYAxis(count) = inYAxis(iLeftOfStart)                         ' Recall: yin(iLeftOfStart) is immediately below xin(0)
                    outYAxis2(count) = inYAxis2(iLeftOfStart)
                    outXAxis(count) = InternalXAxisVal
                    count += 1
                    InternalXAxisVal = startX + (count * deltaX)
                Loop

                ' Create Output Array (combined with negative delta array)
                Do While count < traceLength
                    '   New x value = startX + (point location * differential) + (the NEW start value - the ORIGINAL start value)
                    '   Note the code above assumes that startX < 0 in the case of a negative difference
                    '   Note the old code called for the original XAxis or xIn for the equivalent value at the latest index
                    '   What about tweaked bins for exact frequency results? Do tweaked bins account for the requested XAxis?
                    '   Becauase of where the parameters come from (from trace length, etc), these points MUST be a direct mapping
                    '   off the output traceLength and start and stop positions ... right ?
                    InternalXAxisVal = startX + (count * deltaX)

                    ' For non-NaN values, after this loop yInternal1(iLeftOfStart) <= x <
                    ' yInternal1(iLeftOfStart + 1).
                    Do While (iLeftOfStart < (yAxisLength - 1) And InternalXAxisVal >= yInternal1(iLeftOfStart + 1))    ' If startX is 5 and yin(iLeftOfStart) is 3, then we want to increment iLeftOfStart
                        iLeftOfStart = iLeftOfStart + 1
                    Loop

                    If iLeftOfStart < (yAxisLength - 1) Then
                        ' That bracket keeps dTest positive, so equal neighbouring entries are
                        ' stepped over rather than divided by.
                        dTest = yInternal1(iLeftOfStart + 1) - yInternal1(iLeftOfStart)
                        ' yInternal1 values 2 and 4 with inYAxis values 10 and 20 give 15 at x =
                        ' 3.
                        outYAxis(count) = inYAxis(iLeftOfStart) + ((InternalXAxisVal - yInternal1(iLeftOfStart)) * ((inYAxis(iLeftOfStart + 1) - inYAxis(iLeftOfStart)) / dTest))
                        outYAxis2(count) = inYAxis2(iLeftOfStart) + ((InternalXAxisVal - yInternal1(iLeftOfStart)) * ((inYAxis2(iLeftOfStart + 1) - inYAxis2(iLeftOfStart)) / dTest))
                    Else
                        ' At or past the last mapped x, both outputs hold their last input value.
                        outYAxis(count) = inYAxis(yAxisLength - 1)              ' With the internal loop corrected, yout() will now contain the correct result
                        outYAxis2(count) = inYAxis2(yAxisLength - 1)
                    End If
                    outXAxis(count) = InternalXAxisVal
                    count += 1
                Loop
                ' Only the x value is overwritten. The y values of this point were computed at
                ' startX + (traceLength - 1) * deltaX, which rounding can leave just below stopX.
                outXAxis(traceLength - 1) = stopX
            Else
                Console.WriteLine("Invalid parameters passed to MiniLLInterpolate")
                Throw New ODA_InvalidSettingException("1500 - Invalid parameters passed to MiniLLInterpolate")
            End If
        Catch ex1 As ODA_InvalidSettingException
            Throw ex1
        Catch ex As Exception
            Throw (ex)
        Finally
            xInternal = Nothing
            yInternal1 = Nothing
            yInternal2 = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Binary search over ascending data. It gives data(index) &lt;= key &lt; data(index + 1), with
    ''' 0 when length &lt;= 1 or key &lt;= data(0), and length - 1 when key &gt;= data(length - 1).
    ''' {0, 1, 2, 3} with key 1.5 gives 1.
    ''' </summary>
    Private Sub Locate(ByRef data() As Double, ByVal length As Integer, ByVal key As Double, ByRef index As Integer)

        'Given an array data() of size length, and given a value key, this routine returns 
        'an index such that key is between data(index) and data(index+1). The data array 
        'must be presorted in either 
        'ascending or descending order for this algorithm to work. 

        ' Also, if key is out of range (outside data's boundaries), then index = 0 or 
        ' index = length - 1, depending on which bound is broken. 
        Dim middle As Integer
        Dim low As Integer
        Dim up As Integer

        Dim found As Boolean

        index = 0
        If length > 1 Then
            If key <= data(0) Then
                index = 0
            ElseIf key >= data(length - 1) Then
                index = length - 1
            Else
                low = 0
                up = length - 1
                found = False
                ' Keeps data(low) <= key < data(up), and stops early when key equals data(low).
                Do While ((up - low) > 1 And Not found)
                    middle = (up + low) \ 2
                    If key >= data(middle) Then
                        low = middle
                        If key = data(low) Then
                            found = True
                        End If
                    Else
                        up = middle
                    End If
                Loop
                index = low
            End If
        End If

    End Sub

End Module
