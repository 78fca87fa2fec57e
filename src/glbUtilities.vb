Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic.Interaction

Friend Module glbUtilities
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Private Const MSGBOX_TITLE As String = "Agilent CD Test System"
    ''' <summary>
    ''' The Win32 tick count in milliseconds. As a signed Integer it turns negative after about 24.9
    ''' days of uptime and wraps after about 49.7.
    ''' </summary>
    Declare Function GetTickCount Lib "Kernel32" () As Integer
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function Mean(ByVal adArray() As Double) As Double
        ' Population mean: {1, 2, 3} gives 2. An empty array gives 0 and Nothing throws. The loop
        ' runs from the lower bound to count - 1, so the array must be zero-based.
        Dim iLoop As Integer, iCount As Integer
        iCount = adArray.GetLength(0)
        If iCount <= 0 Then
            Return 0
        End If
        For iLoop = adArray.GetLowerBound(0) To iCount - 1
            Mean += adArray(iLoop)
        Next iLoop
        Mean = Mean / iCount
    End Function

    ''' <summary>
    ''' Divides by n, not n - 1, so {1, 3} gives 1. dMean receives the mean; for an empty array it
    ''' is left as is and 0 is returned.
    ''' </summary>
    Public Function StdDev(ByVal adArray() As Double, Optional ByRef dMean As Double = 0) As Double
        Dim iLoop As Integer, iCount As Integer
        iCount = adArray.GetLength(0)
        If iCount <= 0 Then
            Return 0
        End If
        dMean = Mean(adArray)
        For iLoop = adArray.GetLowerBound(0) To iCount - 1
            StdDev += ((adArray(iLoop) - dMean) ^ 2)
        Next iLoop
        StdDev = Math.Sqrt(StdDev / iCount)
    End Function
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public Function LinearInterpolation( _
                  ByVal aAxis1() As Double, _
                  ByVal dAxis1Start As Double, _
                  ByVal dAxis1Stop As Double, _
                  ByVal dAxis1StepSize As Double, _
                  ByVal dAxis2Search As Double) As Double

        ' aAxis1 holds samples at dAxis1Start + k * dAxis1StepSize. Start 100, step 0.5, search
        ' 101.25 gives position 2.5, halfway between elements 2 and 3. If the position falls in
        ' the final interval and the last element is NaN, the element before it is returned.
        Dim iBeforePtr As Integer
        Dim iAfterPtr As Integer
        Dim dAxis1Before As Double
        Dim dAxis1After As Double
        Dim dAxis1PointerReal As Double

        If IsNothing(aAxis1) Then Return 0
        ' A single-element array or a NaN first element gives 0.
        If aAxis1.GetUpperBound(0) = 0 Or Double.IsNaN(aAxis1(0)) Then Return 0

        ' Searches at or beyond either end return the end element without interpolating.
        If dAxis2Search <= dAxis1Start Then Return aAxis1(aAxis1.GetLowerBound(0))
        If dAxis2Search >= dAxis1Stop Then Return aAxis1(aAxis1.GetUpperBound(0))

        ' The -0.00000000001 added to the end is designed to prevent a rounding up due to 13th decimal place 'noise'
        ' Because dAxis1PointerReal was rounded to an inprecise number, Microsoft's Math.Round() algorithm
        ' would not be able to decide correctly what to round it to.
        ' It is safe to assume that no interval's edge will ever be less than a difference of 0.00000000001 of the requested value. ODANORM-2000
        dAxis1PointerReal = System.Math.Round(System.Math.Abs((dAxis1Start - dAxis2Search) / dAxis1StepSize), 10)

        ' Possibly added now that the ODA may use NaN trace elements to signify invalid data.
        ' It is safe to mistaken the upper bound value to approximately equal to the value below it.
        If dAxis1PointerReal <= aAxis1.GetUpperBound(0) And _
        dAxis1PointerReal > aAxis1.GetUpperBound(0) - 1 Then

            ' Marked for future deletion: currently ODANORM-2000 behaves this way when the CW Sweep veers out of the NA CW limits.
            ' This should always return the value at the upper bound of the array!
            If Double.IsNaN(aAxis1(aAxis1.GetUpperBound(0))) Then Return aAxis1(aAxis1.GetUpperBound(0) - 1)
        End If

        ' A perfect match exists.
        ' Must double check that condition to ensure equals exact
        If dAxis1PointerReal Mod 1 = 0 Then Return aAxis1(CInt(dAxis1PointerReal))

        ' Can't real off the end of the array - this should have been caught above
        iBeforePtr = CInt(dAxis1PointerReal - (dAxis1PointerReal Mod 1))
        ' The position was rounded to 10 decimals, so near-integer positions already returned
        ' their element directly. Here iBeforePtr is the whole part and the fraction weights the
        ' next element.
        iAfterPtr = iBeforePtr + 1

        dAxis1Before = dAxis1Start + (dAxis1StepSize * iBeforePtr)
        dAxis1After = dAxis1Start + (dAxis1StepSize * iAfterPtr)

        'If we get here, we're just interpolating between the bordering element.
        If iBeforePtr > aAxis1.GetUpperBound(0) Or iAfterPtr > aAxis1.GetUpperBound(0) Then
            ' Positions past the last index, possible when dAxis1Stop reaches beyond the data,
            ' return the last element.
            Return aAxis1(aAxis1.GetUpperBound(0))
        Else
            Return aAxis1(iBeforePtr) + ((aAxis1(iAfterPtr) - aAxis1(iBeforePtr)) * (dAxis1PointerReal Mod 1))
        End If

    End Function

    ''' <summary>
    ''' When bEnable, the port's PDA flag and a PDA table are all set, the table's gain-dependent
    ''' phase is subtracted from each point; otherwise adPhaseData is copied unchanged.
    ''' adCorrectedPhase is always reallocated, and adGainData needs at least as many points as
    ''' adPhaseData.
    ''' </summary>
    Public Function PDA_CorrectPhaseArray( _
                                 ByVal bEnable As Boolean, _
                                 ByVal oNorm As Agilent.RALVITRA.Solnono.InstrumentObjects.ODANormPort, _
                                 ByVal adGainData() As Double, _
                                 ByVal adPhaseData() As Double, _
                                 ByRef adCorrectedPhase() As Double, _
                                 Optional ByVal bNoiseCorrection As Boolean = False, _
                                 Optional ByRef dGainNoise As Double = Double.NaN, _
                                 Optional ByRef dGDNoise As Double = Double.NaN) As Double
        Dim uPtr As Integer, iPDAMax As Integer, uMax As Integer
        Dim dGDMean As Double

        ' This routine uses the beginning and ending arrays in ODANORM knowing that the last
        ' element in array should be (iPDAMax - 1) - 1 - 0 is the 0 indexing compensation

        ' Nota Bene: the gain in decreasing!

        If bEnable And oNorm.PDA.Enabled And Not IsNothing(oNorm.PDA.PDAArray) Then
            uMax = adPhaseData.GetUpperBound(0)                ' Get highest index to the frequncy arrays
            ' iPDAMax is the table's last index, not its count.
            iPDAMax = oNorm.PDA.PDAArray(0).PDAElements.GetUpperBound(0) ' No sense bumping the first point every time

            ReDim adCorrectedPhase(0 To uMax)
            For uPtr = 0 To uMax
                adCorrectedPhase(uPtr) = adPhaseData(uPtr) - PDA_CorrectPhasePoint(oNorm.PDA.PDAArray(0).PDAElements, iPDAMax, adGainData(uPtr))
            Next uPtr

            ' Call this code if needed
            PDA_NoiseCorrection(oNorm.PDA.PDAArray(0).PDAElements, adGainData, iPDAMax, bNoiseCorrection, dGainNoise, dGDNoise)
        Else
            ' Do not alter the original array
            ReDim adCorrectedPhase(0 To adPhaseData.GetUpperBound(0))
            adPhaseData.CopyTo(adCorrectedPhase, 0)

            ' If just noise correction enabled, set the returned noise values to zero instead
            If bNoiseCorrection Then
                dGainNoise = 0
                dGDNoise = 0
            End If
        End If

        Return dGDMean

    End Function

    ''' <summary>
    ''' Looks noise up at the mean of adGainData. Any exception during the lookup sets both noise
    ''' outputs to 0.
    ''' </summary>
    Private Function PDA_NoiseCorrection( _
        ByVal oPDAElements() As Agilent.RALVITRA.Solnono.InstrumentObjects.ODAPdaDataElement, _
        ByVal adGainData() As Double, _
        ByVal iPDAMax As Integer, _
        ByVal bNoiseCorrection As Boolean, _
        ByRef dGainNoise As Double, _
        ByRef dGDNoise As Double) As Object

        Dim dGainAvg As Double
        Dim dPhaseAvg As Double

        Try
            ' ======= Code added 2/17/2000 to add data and error bars =========        
            If bNoiseCorrection Then
                dGainAvg = Mean(adGainData)                                ' Get the average gain array
                dPhaseAvg = PDA_CorrectPhasePoint(oPDAElements, iPDAMax, dGainAvg, bNoiseCorrection, dGainNoise, dGDNoise)
            Else ' Set the noise terms to 0
                dGainNoise = 0
                dGDNoise = 0
            End If
            ' ======= End of Code added 2/17/2000 to add data and error bars =========
        Catch
            dGainNoise = 0
            dGDNoise = 0
        End Try

    End Function

    ''' <summary>
    ''' The table runs in decreasing gain. Gains above element 0 take its phase and sigmas; gains
    ''' below element iPDAMax take its phase. The noise paths read element 39, so the table needs at
    ''' least 40 entries when bNoiseCorrection is set. A gain that matches no interval, such as NaN,
    ''' returns 0 and leaves the noise outputs unchanged.
    ''' </summary>
    Private Function PDA_CorrectPhasePoint( _
                         ByVal oPDAElements() As Agilent.RALVITRA.Solnono.InstrumentObjects.ODAPdaDataElement, _
                         ByVal iPDAMax As Integer, _
                         ByVal dGainData As Double, _
                         Optional ByVal bNoiseCorrection As Boolean = False, _
                         Optional ByRef dGainNoise As Double = Double.NaN, _
                         Optional ByRef dGDNoise As Double = Double.NaN) As Double

        Dim iPtr As Integer

        Dim dGainStdDev As Double

        If dGainData >= oPDAElements(0).Gain Then
            'Gain is greater than the first element in the Gain array then return the corresponding
            'element in the phase array
            PDA_CorrectPhasePoint = oPDAElements(0).Phase
            ' ======= Code added 2/17/2000 to add data and error bars =========
            If bNoiseCorrection Then
                dGainNoise = oPDAElements(0).SigmaGain
                dGDNoise = oPDAElements(0).SigmaGD
            End If
            ' ======= End of Code added 2/17/2000 to add data and error bars =========
        ElseIf dGainData <= oPDAElements(iPDAMax).Gain Then
            'Gain is less than the last element in the Gain array then return the corresponding
            'last element in the phase array
            PDA_CorrectPhasePoint = oPDAElements(iPDAMax).Phase
            ' ======= Code added 2/17/2000 to add data and error bars =========
            ' gain is less than the last element of the array, so use the last element of noise table.

            ' Might be uninitialized pointers

            If bNoiseCorrection Then
                ' The slope works out to 1 / 10 per unit of gain, so noise is sigma * 10 ^ ((gain
                ' - Gain39) / 10). A gain 10 below element 39 divides its sigma by 10.
                dGainStdDev = (Math.Log10(oPDAElements(39).SigmaGD * 10) - Math.Log10(oPDAElements(39).SigmaGD)) / ((oPDAElements(39).Gain + 10) - oPDAElements(39).Gain)
                dGDNoise = 10 ^ (Math.Log10(oPDAElements(39).SigmaGD) + ((dGainData - oPDAElements(39).Gain) * dGainStdDev))

                dGainStdDev = (Math.Log10(oPDAElements(39).SigmaGain * 10) - Math.Log10(oPDAElements(39).SigmaGain)) / ((oPDAElements(39).Gain + 10) - oPDAElements(39).Gain)
                dGainNoise = 10 ^ (Math.Log10(oPDAElements(39).SigmaGain) + ((dGainData - oPDAElements(39).Gain) * dGainStdDev))
            End If
            ' ======= End of Code added 2/17/2000 to add data and error bars =========
        Else
            'Loop through PDA array to match m_dGainData(ucm) to PDA_gain value in table.
            'Then perform linear interpolation using corresponding PDA_gain and PDA_phase values for
            'that index in the table  (in the variables (iPDA-1) and (iPDA) ).
            For iPtr = 0 To iPDAMax - 1
                ' The first pair whose gains bracket dGainData wins, and phase is taken as linear
                ' in gain.
                If dGainData <= oPDAElements(iPtr).Gain And dGainData >= oPDAElements(iPtr + 1).Gain Then
                    'Interpolate data: y = mx + b
                    PDA_CorrectPhasePoint = oPDAElements(iPtr).Phase - ((oPDAElements(iPtr).Gain - dGainData) _
                                        * (oPDAElements(iPtr).Phase - oPDAElements(iPtr + 1).Phase) _
                                        / (oPDAElements(iPtr).Gain - oPDAElements(iPtr + 1).Gain))
                    ' ======= Code added 2/17/2000 to add data and error bars =========
                    If bNoiseCorrection Then
                        ' gain is outside the range of the array, so use the last element of noise table.
                        If iPtr >= 39 Then
                            ' Same extrapolation from element 39 once the bracket index reaches
                            ' 39.
                            dGainStdDev = (System.Math.Log10(oPDAElements(39).SigmaGD * 10) - System.Math.Log10(oPDAElements(39).SigmaGD)) / ((oPDAElements(39).Gain + 10) - oPDAElements(39).Gain)
                            dGDNoise = 10 ^ (System.Math.Log10(oPDAElements(39).SigmaGD) + ((dGainData - oPDAElements(39).Gain) * dGainStdDev))

                            dGainStdDev = (System.Math.Log10(oPDAElements(39).SigmaGain * 10) - System.Math.Log10(oPDAElements(39).SigmaGain)) / ((oPDAElements(39).Gain + 10) - oPDAElements(39).Gain)
                            dGainNoise = 10 ^ (System.Math.Log10(oPDAElements(39).SigmaGain) + ((dGainData - oPDAElements(39).Gain) * dGainStdDev))
                        Else
                            ' Interpolates log10 of sigma linearly in gain: sigmas 1 and 100 at
                            ' gains 0 and -2 give 10 at gain -1.
                            dGainStdDev = (System.Math.Log10(oPDAElements(iPtr + 1).SigmaGD) - System.Math.Log10(oPDAElements(iPtr).SigmaGD)) / (oPDAElements(iPtr + 1).Gain - oPDAElements(iPtr).Gain)
                            dGDNoise = 10 ^ (System.Math.Log10(oPDAElements(iPtr).SigmaGD) + ((dGainData - oPDAElements(iPtr).Gain) * dGainStdDev))

                            dGainStdDev = (System.Math.Log10(oPDAElements(iPtr + 1).SigmaGain) - System.Math.Log10(oPDAElements(iPtr).SigmaGain)) / (oPDAElements(iPtr + 1).Gain - oPDAElements(iPtr).Gain)
                            dGainNoise = 10 ^ (System.Math.Log10(oPDAElements(iPtr).SigmaGain) + ((dGainData - oPDAElements(iPtr).Gain) * dGainStdDev))
                        End If
                    End If
                    ' ======= End of Code added 2/17/2000 to add data and error bars =========
                    Exit For
                End If
            Next iPtr
        End If

    End Function

    ''' <summary>
    ''' Least squares over UBound(InputYData) + 1 points, so InputXData needs at least that many.
    ''' Points (0,1), (1,3), (2,5) give slope 2 and intercept 1. If all X values are equal the
    ''' shared denominator is zero and the results are NaN or Infinity.
    ''' </summary>
    Public Sub LinearCurveFit(ByRef InputXData() As Double, _
    ByRef InputYData() As Double, ByRef Slope As Double, _
    ByRef Intercept As Double)

        Dim uPtr As Integer
        Dim iMax As Integer
        Dim SumX As Double
        Dim SumXsqrd As Double
        Dim SumY As Double
        Dim SumXY As Double

        iMax = UBound(InputYData) + 1

        For uPtr = 0 To (iMax - 1)
            SumX = SumX + InputXData(uPtr)
            SumXsqrd = SumXsqrd + (InputXData(uPtr) * InputXData(uPtr))
            SumY = SumY + InputYData(uPtr)
            SumXY = SumXY + (InputXData(uPtr) * InputYData(uPtr))
        Next uPtr

        'linear curve fit line y = mx + b
        'm = slope
        Slope = ((iMax * SumXY) - (SumX * SumY)) / ((iMax * SumXsqrd) - (SumX * SumX))
        'b = intercept
        Intercept = ((SumY * SumXsqrd) - (SumX * SumXY)) / ((iMax * SumXsqrd) - (SumX * SumX))

    End Sub

    ''' <summary>
    ''' Returns each Y minus the fitted line at its X. Any exception returns Nothing.
    ''' </summary>
    Public Function SubtractLinearCurveFit(ByRef InputXData() As Double, _
    ByRef InputYData() As Double) As Double()

        Dim uMax As Integer
        Dim uPtr As Integer
        Dim dSlope As Double
        Dim dIntercept As Double
        Dim adCorrectedYAxis() As Double

        uMax = UBound(InputYData) + 1
        Try
            Call LinearCurveFit(InputXData, InputYData, dSlope, dIntercept)

            ReDim adCorrectedYAxis(0 To (uMax - 1))
            For uPtr = 0 To (adCorrectedYAxis.GetUpperBound(0))      'compatible with 4.5
                'just do a linear subtraction
                adCorrectedYAxis(uPtr) = InputYData(uPtr) - ((dSlope * InputXData(uPtr)) + dIntercept)
            Next uPtr

            Return adCorrectedYAxis

        Catch

        Finally
            ' Return has already taken the array reference, so clearing the local does not change
            ' the caller's result.
            adCorrectedYAxis = Nothing
        End Try

    End Function

End Module
