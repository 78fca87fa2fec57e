' Measures the offset between the wavelength set on a tunable laser and the wavelength a
' wavelength meter reads, averages it over five points across the normalization sweep, and stores
' the result in the normalization object. Setup copies the sweep range and power settings, and
' Initiate chooses the first state. The caller then calls Run repeatedly; each call does at most
' one state's work and stores the next state in NextState, until Run returns True. The laser is
' shared, so each state that drives it first acquires its thread protection and retries on a later
' call if that fails. Any exception in Run zeroes the stored offset before it is rethrown.
Imports System.Math
Imports Agilent.RALVITRA.Solnono.InstrumentObjects.ODACommon

Partial Friend Class tstWavelengthCorrection
    Inherits tstObject

#Region " Class Declarations "

    Private m_oTLS As instAg816x
    Private m_oMWM As instAg86122x
    Private m_oNorm As InstrumentObjects.ODANormal
    Private m_oMeas As InstrumentObjects.ODAMeasure

    Private Enum enumWLCorrState As Integer
        eDemoMode = 100
        eInit = 101
        eInitTLS = 102
        eSetWL = 103
        eReadWMM = 104
        eCleanUp = 105
    End Enum
    ''' <summary>
    ''' The state the next Run call executes; Initiate sets it, then Run moves it forward.
    ''' </summary>
    Private NextState As enumWLCorrState

    Private m_TLS_WaveLength As Double
    Private m_TLS_WaveLength_Start As Double
    Private m_TLS_WaveLength_Stop As Double
    Private m_TLS_PowerLevel As Double
    Private m_TLSPowerSelect As instAg816x.eOutputPath
    Private m_EnablePort1 As Boolean

    ''' <summary>
    ''' Error number given to exceptions that Run and the eInit state wrap without a more specific
    ''' number of their own.
    ''' </summary>
    Private Const UN_ERROR As Integer = 1467
    Private Const MAX_NOISE_STEP As Integer = 25

    Private m_DemoMode As Boolean
    Private m_Repeat As Boolean
    Private m_RunCount As Integer
    Private m_Port As tstObject.enumTestPort
    Private m_TestName As String
    Private m_TestType As ODACommon.enumTestType
    Private m_EstimatedTestTime As Double

#End Region

#Region " Implement tstObject Interface "

    Public Overrides Property DemoMode() As Boolean
        Get
            Return m_DemoMode
        End Get
        Set(ByVal Value As Boolean)
            m_DemoMode = Value
        End Set
    End Property

    Public Overrides ReadOnly Property EstimatedTestTime() As System.TimeSpan
        Get
            Return TimeSpan.FromSeconds(Me.m_EstimatedTestTime)
        End Get
    End Property

    Public Overrides Property Port() As tstObject.enumTestPort
        Get
            Return m_Port
        End Get
        Set(ByVal Value As tstObject.enumTestPort)
            m_Port = Value
            ' Only ePort1 and eAllPorts enable port 1.
            If m_Port = enumTestPort.eAllPorts Or m_Port = enumTestPort.ePort1 Then
                m_EnablePort1 = True
            Else
                m_EnablePort1 = False
            End If
        End Set
    End Property

    Public Overrides Property Repeat() As Boolean
        Get
            Return m_Repeat
        End Get
        Set(ByVal Value As Boolean)
            m_Repeat = Value
        End Set
    End Property

    Public Overrides Property RunCount() As Integer
        Get
            Return m_RunCount
        End Get
        Set(ByVal Value As Integer)
            m_RunCount = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter rewrites the field on every read, so the name is always this literal.
    ''' </summary>
    Public Overrides ReadOnly Property TestName() As String
        Get
            m_TestName = "Normalization - Wavelength Correction"
            Return m_TestName
        End Get
    End Property

    Public Overrides Property TestType() As ODACommon.enumTestType
        Get
            Return m_TestType
        End Get
        Set(ByVal Value As ODACommon.enumTestType)
            m_TestType = Value
        End Set
    End Property

    Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)


        ' This assigns the field directly rather than going through the Port setter, so
        ' m_EnablePort1 is not updated here.
        m_Port = tstObject.enumTestPort.ePort1


        Dim oNormResults As InstrumentObjects.ODANormResults = m_oNorm.Results

        m_TLS_WaveLength_Start = oNormResults.XStart
        m_TLS_WaveLength_Stop = oNormResults.XStop
        m_TLS_WaveLength = m_TLS_WaveLength_Start

        Dim oMeasSettings As InstrumentObjects.ODASettings = m_oMeas.Settings
        ' The power level chosen here is replaced in the eInitTLS state by the maximum power the
        ' laser reports for the current wavelength.
        If (oMeasSettings.TLSParams.TLSPowerSelect = InstrumentObjects.ODATLS.eTLSPowerSelect.eLow_SSE) Then
            m_TLSPowerSelect = instAg816x.eOutputPath.eLowSSE
            m_TLS_PowerLevel = oMeasSettings.TLSParams.TLSLowSSEPower
        Else
            m_TLSPowerSelect = instAg816x.eOutputPath.eHigh
            m_TLS_PowerLevel = oMeasSettings.TLSParams.TLSHighPower
        End If
    End Sub

    Public Overrides Sub Initiate()


        ' Counts every Initiate call, including calls in demo mode.
        Me.m_RunCount += 1

        If m_DemoMode = True Then
            NextState = enumWLCorrState.eDemoMode
        Else
            NextState = enumWLCorrState.eInit
        End If

    End Sub

    Public Overloads Overrides Function Run(ByRef NewData_P1 As tstObject.structUpdateData, ByRef NewData_P2 As tstObject.structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean

        ' Static locals keep their values between Run calls on this instance; the eInit state
        ' resets all four at the start of each run.
        Static sm_FirstTimeTLS As Boolean
        Static sm_WLCounts As Integer
        Static sm_AvgWLCorr As Double
        Static sm_StepsCompleted As Integer

        Dim bErrorOccurred As Boolean = False

        Try

            ' Cleared on every call; only the eInit state sets it, together with the 12-second
            ' estimate.
            NewData_P1.bTimeEstimateReady = False

            Select Case NextState
                Case enumWLCorrState.eDemoMode
                    Return True

                Case enumWLCorrState.eInit
                    sm_FirstTimeTLS = False

                    sm_StepsCompleted = 0
                    sm_AvgWLCorr = 0.0
                    sm_WLCounts = 0

                    NewData_P1.bTimeEstimateReady = True
                    Me.m_EstimatedTestTime = 12

                    Try
                        ' If the meter does not answer Preset, the test ends successfully without
                        ' a correction: the offset is zeroed and the caller is asked to wait 3000
                        ' before the next call. NextState stays eInit.
                        m_oMWM.Preset()
                    Catch VISAEx As ODA_VISAException
                        CheckStatusMsg = True
                        Me.StatusMsg = New StatusEntry(EventLogEntryType.Warning, "Unable to perform Wavelength Corrections", _
                        "The Wavelength MultiMeter is not responding.  Check to make sure that all cables are securely fastened and that the Wavelength Mulitmeter is set to address 10.  Normalization will continue without Wavelength Corrections.")
                        m_oNorm.WavelengthOffset.RawDataValue = 0.0
                        SleepInterval = 3000
                        Return True
                    Catch Ex As System.Exception
                        ' Other failures are wrapped here and rethrown by the outer handler, which
                        ' then zeroes the offset.
                        Throw New ODA_Exception(UN_ERROR, Ex.Message)
                    End Try

                    NextState = enumWLCorrState.eInitTLS

                Case enumWLCorrState.eInitTLS
                    If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                        m_oTLS.SetOutputPath(instAg816x.eOutputPath.eBHR)
                        m_oTLS.AttenuationAuto = False
                        ' Asks for the highest power available within ±0.1 of the current
                        ' wavelength, then sets that power on the BHR path.
                        m_TLS_PowerLevel = m_oTLS.GetMaxPowerForRange(m_TLS_WaveLength - 0.1, m_TLS_WaveLength + 0.1, 40)
                        m_oTLS.Power = m_TLS_PowerLevel
                        m_oTLS.OutputState = True
                        m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        NextState = enumWLCorrState.eSetWL
                    End If

                Case enumWLCorrState.eSetWL
                    If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then

                        'We need to wait for the autorange to occur so read the ESB to make sure the operation is complete
                        If Not sm_FirstTimeTLS Then
                            ' First call at a new wavelength: start the move and keep the thread
                            ' protection held while the laser settles.
                            m_oTLS.SetWavelength(m_TLS_WaveLength, True)
                            sm_FirstTimeTLS = True
                        ElseIf (m_oTLS.Reg_STB And &H20) = &H20 Then

                            ' Later calls check status-byte bit &H20 until it is set; only then is
                            ' the lock released and a meter reading requested.
                            sm_FirstTimeTLS = False
                            m_oTLS.GetWavelength()
                            m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                            sm_WLCounts = 0
                            NextState = enumWLCorrState.eReadWMM
                        End If
                    End If

                Case enumWLCorrState.eReadWMM
                    Dim WavelengthOffset As Double
                    Dim WLDifference As Double
                    ' The meter's reading is written into WavelengthOffset, so that variable holds
                    ' the measured wavelength and not an offset.
                    m_oMWM.ReadWavelength(WavelengthOffset)

                    WLDifference = m_TLS_WaveLength - WavelengthOffset

                    'If WLDifference is small then good to go. Otherwise the WW is not active and we need to start over with
                    If Abs(WLDifference) < 0.01 Then
                        ' The reading is accepted when the set and measured wavelengths differ by
                        ' less than 0.01. The signed difference is added to the sum and the retry
                        ' counter is reset.
                        sm_WLCounts = 0
                        sm_AvgWLCorr += WLDifference
                        sm_StepsCompleted += 1
                        ' The next point is Start plus one quarter of the span for each accepted
                        ' step. With Start 1520 and Stop 1560 the points are 1520, 1530, 1540,
                        ' 1550 and 1560; the fifth step gives 1570, which is past Stop and ends
                        ' the loop.
                        m_TLS_WaveLength = m_TLS_WaveLength_Start + (sm_StepsCompleted * ((m_TLS_WaveLength_Stop - m_TLS_WaveLength_Start) / 4))

                        'Change this so that its just 5 readings rather than one for each DPSK step
                        If (m_TLS_WaveLength > m_TLS_WaveLength_Stop) Then
                            ' Exactly five readings have been summed by this point, so dividing by
                            ' 5 gives their mean, which is stored rounded to 9 decimals.
                            sm_AvgWLCorr /= 5
                            m_oNorm.WavelengthOffset.RawDataValue = Round(sm_AvgWLCorr, 9)
                            NextState = enumWLCorrState.eCleanUp

                        Else
                            NextState = enumWLCorrState.eSetWL

                        End If
                    Else
                        ' A rejected reading leaves the state at eReadWMM, so the meter is read
                        ' again without setting the laser again. The 21st consecutive rejection
                        ' aborts the test.
                        sm_WLCounts += 1

                        If sm_WLCounts > 20 Then

                            Throw New ODA_ConnectionException(UN_ERROR, "The Wavemeter is unable to get a stable reading from the TLS Low SSE or there is no signal present.", ODA_ConnectionException.enumCEType.NoSignalDetected)

                        End If
                    End If


                ' Switches the laser back to the High output path with its output on, releases the
                ' lock, and reports the test finished.
                Case enumWLCorrState.eCleanUp
                    If m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eAcquire) Then
                        m_oTLS.OutputState = False
                        m_oTLS.SetOutputPath(instAg816x.eOutputPath.eHigh)
                        m_oTLS.OutputState = True

                        m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
                        Return True
                    End If
            End Select

        Catch Ex As ODA_VISAException

            ' Each handler rethrows a new exception of the same kind with the same number and
            ' message; unexpected exceptions carry their full ToString text.
            bErrorOccurred = True
            Throw New ODA_VISAException(Ex.Number, Ex.Message)

        Catch Ex As ODA_ConnectionException

            bErrorOccurred = True
            Throw New ODA_ConnectionException(Ex.Number, Ex.Message, Ex.CEType)

        Catch Ex As ODA_Exception

            bErrorOccurred = True
            Throw New ODA_Exception(Ex.Number, Ex.Message)

        Catch Ex As System.Exception

            bErrorOccurred = True
            Throw New ODA_Exception(UN_ERROR, Ex.ToString)

        Finally

            ' Ensures a failed run never leaves a partial or stale correction in the normalization
            ' results.
            If bErrorOccurred Then
                m_oNorm.WavelengthOffset.RawDataValue = 0.0
            End If

        End Try

    End Function

    ''' <summary>
    ''' Releases the laser's thread protection whether or not this test holds it, then drops all
    ''' instrument references.
    ''' </summary>
    Public Overrides Sub Dispose()
        Try

            If Not m_DemoMode Then


            End If

        Catch VISAEx As ODA_VISAException
            'Just means that some of the subsys are busy

        Finally

            ' m_oTLS is Nothing when the object was built with SimulateData set, so the release is
            ' skipped in that case.
            If Not m_oTLS Is Nothing Then
                m_oTLS.ThreadProtection(Me.GetType.Name, instAg816x.eThreadProtection.eRelease)
            End If
            m_oMeas = Nothing
            m_oNorm = Nothing
            m_oTLS = Nothing
            m_oMWM = Nothing


            System.GC.SuppressFinalize(Me)
        End Try
    End Sub


#End Region

#Region " Public Methods "

    Public Sub New(ByRef oMeas As InstrumentObjects.ODAMeasure, ByRef oNorm As InstrumentObjects.ODANormal, ByRef oTLS As instAg816x, ByRef oWMM As instAg86122x, Optional ByVal SimulateData As Boolean = False)
        m_oMeas = oMeas
        m_oNorm = oNorm
        ' With SimulateData True only the measurement and normalization objects are kept; the
        ' laser and meter fields stay Nothing.
        If SimulateData = False Then
            m_oTLS = oTLS
            m_oMWM = oWMM
        End If

    End Sub



#End Region

End Class
