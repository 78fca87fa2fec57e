' Group delay (GD) and chromatic dispersion (CD) are computed on top of a gain/phase test that
' does the instrument work. tstGD_CD_SWEPT wraps tstSWEPTGainPhase and corrects a whole port's GD
' array once that port's gain is flagged valid. tstGD_CD_Stepped wraps tstSteppedGainPhase and
' corrects one point each time a new point arrives. Both share one call order: set Port, call
' Setup (it forwards port and mode to the inner test and caches the wavelength grid), call
' Initiate, then call Run repeatedly. Run steps through a small state machine, init then
' gain/phase run. In measurement mode, normalization GD is interpolated at each measured
' wavelength and subtracted, and CD is the difference between neighbouring corrected GD values
' divided by the wavelength step.
Option Strict On
Option Explicit On

Imports System.Math

'*********************************************************************************
'*********************************************************************************
' Measurement Routine Group Delay and Chromatic Dispersion (GD/CD)
'*********************************************************************************
'*********************************************************************************
Friend Class tstGD_CD_SWEPT
   Inherits tstObject

   ''' <summary>
   ''' States for Run. Values start at 700, so eInit is 701 and eGPRun is 702. Initiate picks the
   ''' first state.
   ''' </summary>
   Private Enum enumGD_CDState
      eDemoMode = 700
      eInit
      eGPRun
   End Enum

   ''' <summary>
   ''' The default is 0, which matches no Case in Run. Called before Initiate, Run only clears the
   ''' valid flags and returns False.
   ''' </summary>
   Private NextState As enumGD_CDState

   Private m_oMeas As InstrumentObjects.ODAMeasure
   Private m_oNorm As InstrumentObjects.ODANormal
   ''' <summary>
   ''' Inner gain/phase test that performs the sweep. The constructor creates it only when
   ''' SimulateData is False.
   ''' </summary>
   Private m_otstSWEPTGP As tstSWEPTGainPhase

   ''' <summary>
   ''' Measurement grid start and step, cached by Setup. CalculateGDandCD re-reads the step from the
   ''' measurement results before using it.
   ''' </summary>
   Private m_TLS_StartWavelength As Double
   Private m_TLS_StepWavelength As Double
   Private m_Normalize As Boolean            'Normalize Data Flag
   ''' <summary>
   ''' Holds a reference to the normalization GD array of the port being corrected, taken fresh on
   ''' each calculation.
   ''' </summary>
   Private m_aNorm() As Double
   Private m_EnablePort1 As Boolean
   Private m_EnablePort2 As Boolean
   Private m_EnableDispersion As Boolean           'Measuring CD

   ''' <summary>
   ''' Error number used when unexpected exceptions are wrapped into ODA_Exception.
   ''' </summary>
   Private Const UN_ERROR As Integer = 1463

   Private m_DemoMode As Boolean
   Private m_Repeat As Boolean
   Private m_RunCount As Integer
   Private m_Port As enumTestPort
   Private m_TestName As String
   Private m_TestType As InstrumentObjects.ODACommon.enumTestType
   ''' <summary>
   ''' Estimate in seconds, copied from the inner test whenever either port reports its time
   ''' estimate as ready.
   ''' </summary>
   Private m_EstimatedTestTime As Double


   '******************************************************************
   Public Overrides ReadOnly Property EstimatedTestTime() As TimeSpan
      Get
         Return TimeSpan.FromSeconds(m_EstimatedTestTime)
      End Get
   End Property

   Public Overrides ReadOnly Property TestName() As String
      Get
         ' The name is fixed for this class and rewritten on each read.
         m_TestName = "SWEPT GD/CD Measurement"
         Return m_TestName
      End Get
   End Property

   Public Overrides Property TestType() As InstrumentObjects.ODACommon.enumTestType
      Get
         Return m_TestType
      End Get
      Set(ByVal Value As InstrumentObjects.ODACommon.enumTestType)
         m_TestType = Value
      End Set
   End Property

   Public Overrides Property DemoMode() As Boolean
      Get
         Return m_DemoMode
      End Get
      Set(ByVal Value As Boolean)
         m_DemoMode = Value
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

   Public Overrides Property Port() As enumTestPort
      Get
         Return m_Port
      End Get
      Set(ByVal Value As enumTestPort)
         m_Port = Value
         ' eAllPorts enables both ports. Any value other than ePort1, ePort2 or eAllPorts disables
         ' both.
         If m_Port = enumTestPort.eAllPorts Or m_Port = enumTestPort.ePort1 Then
            m_EnablePort1 = True
         Else
            m_EnablePort1 = False
         End If
         If m_Port = enumTestPort.eAllPorts Or m_Port = enumTestPort.ePort2 Then
            m_EnablePort2 = True
         Else
            m_EnablePort2 = False
         End If
      End Set
   End Property

   ''' <summary>
   ''' Port must be set first, because it is copied to the inner test here before the inner Setup
   ''' runs.
   ''' </summary>
   Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)

      m_Normalize = Normalize
      ' Always on for this class, so each gain-valid port in Run also gets GD/CD.
      m_EnableDispersion = True

      m_otstSWEPTGP.Port = m_Port
      m_otstSWEPTGP.Setup(m_Normalize, CheckStatusMsg)
      ' A status message is copied only when the inner Setup sets CheckStatusMsg.
      If CheckStatusMsg Then StatusMsg = m_otstSWEPTGP.StatusMsg

      ' The grid is read after the inner Setup returns. Normalization runs take it from the
      ' normalization results and measurement runs from the measurement results.
      If m_Normalize Then
         m_TLS_StartWavelength = m_oNorm.Results.XStart
         m_TLS_StepWavelength = m_oNorm.Results.XIncrement
      Else
         With m_oMeas.Results
            m_TLS_StartWavelength = .XStart
            m_TLS_StepWavelength = .XIncrement
         End With
      End If

   End Sub

   '******************************************************************
   Public Overrides Sub Initiate()
      ' Each Initiate counts one run, before the start state is chosen.
      m_RunCount = m_RunCount + 1
      If m_DemoMode Then
         NextState = enumGD_CDState.eDemoMode
      Else
         NextState = enumGD_CDState.eInit
      End If
   End Sub

   '******************************************************************
   ' Returns True if interrupted
   Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean

      Try

         ' GD/CD data available only in variable wavelength sweep sweep
         NewData_P1.CD.bValid = False
         ' Flags are cleared on every call, so a caller sees GD/CD as valid only on the call that
         ' computed them.
         NewData_P1.GD.bValid = False
         NewData_P1.bTimeEstimateReady = False
         NewData_P2.CD.bValid = False
         NewData_P2.GD.bValid = False
         NewData_P2.bTimeEstimateReady = False

         Select Case NextState
            Case enumGD_CDState.eDemoMode
               ' Demo mode reports an interrupt at once and measures nothing.
               Return True

            Case enumGD_CDState.eInit
               ' The inner test is started, and the state advances, within this same call. The
               ' sweep itself begins on the next call.
               m_otstSWEPTGP.Initiate()

               ' if sweeping normalization record data and time
               '***************************************************************************************
               '********      MEMO - This needs to be conditional on which ports are enabled      *****
               '********      as well as if we are making a measurement or a normalization.       *****
               '********      This is the nature of the threaded design is has to consider        *****
               '********      THREADs.  Port 1 could have been swept earlier then port 2.         *****
               '***************************************************************************************
               If m_Normalize Then
                  'this assures that port 1 time is the first time marked in the waveform
                  If m_EnablePort1 Then m_oNorm.Results.Port1.Time = Now()
                  ' The port 1 stamp is written first, so when both ports are enabled it is the
                  ' earlier time.
                  If m_EnablePort2 Then m_oNorm.Results.Port2.Time = Now()
               End If
               '***************************************************************************************
               '********   MEMO -  End of this needs to be conditional on which ports updates    *****
               '***************************************************************************************
               NextState = enumGD_CDState.eGPRun

            Case enumGD_CDState.eGPRun
               ' True from the inner test means interrupted. It becomes this Run's result, but the
               ' GD/CD block below still executes on that call.
               If m_otstSWEPTGP.Run(NewData_P1, NewData_P2, CheckStatusMsg) Then
                  Run = True
               Else
                  ' Update time estimate of GD/CD measurement progress
                  If NewData_P1.bTimeEstimateReady Or NewData_P2.bTimeEstimateReady Then
                     m_EstimatedTestTime = m_otstSWEPTGP.EstimatedTestTime.TotalSeconds
                  End If
               End If

               ' if measuring GD then calculate
               If m_EnableDispersion Then
                  ' Computed only for enabled ports whose gain the inner test has flagged valid on
                  ' this call. The whole array is recalculated each time that happens.
                  If m_EnablePort1 And NewData_P1.Gain.bValid Then
                     NewData_P1.CD.bValid = True
                     NewData_P1.GD.bValid = True
                     CalculateGDandCD(enumTestPort.ePort1)
                  End If
                  If m_EnablePort2 And NewData_P2.Gain.bValid Then
                     NewData_P2.CD.bValid = True
                     NewData_P2.GD.bValid = True
                     CalculateGDandCD(enumTestPort.ePort2)
                  End If
               End If

               If CheckStatusMsg Then StatusMsg = m_otstSWEPTGP.StatusMsg

         End Select


      Catch exODA As ODA_VISAException
         ' VISA errors 1000 and 1001 are swallowed. Run then returns False unless it had already
         ' been set to True.
         Select Case exODA.Number
            Case 1000, 1001
            Case Else
               Throw exODA
         End Select

      Catch exODASC As ODA_SettingsConflictException
         ' Rebuilt with the same number and message.
         Throw New ODA_SettingsConflictException(exODASC.Number, exODASC.Message)

      Catch exODASC As ODA_TLSMaxSweepsException
         ' Passed up unchanged.
         Throw

      Catch ex As Exception
         ' Anything else is wrapped with UN_ERROR and the full exception text.
         Throw New ODA_Exception(UN_ERROR, ex.ToString)

      End Try

   End Function

   '******************************************************************
   Public Overrides Sub Dispose()
      Try
         ' Errors from disposing the inner test are ignored. The references are dropped in Finally
         ' either way.
         m_otstSWEPTGP.Dispose()

      Catch ex As Exception

      Finally
         m_otstSWEPTGP = Nothing
         m_oMeas = Nothing
         m_oNorm = Nothing

         GC.SuppressFinalize(Me)

      End Try
   End Sub

   '******************************************************************

   Public Sub New(ByRef oMeas As InstrumentObjects.ODAMeasure, ByRef oNorm As InstrumentObjects.ODANormal, ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, Optional ByVal SimulateData As Boolean = False)
      ' The measurement and normalization result objects are shared with the inner test, which
      ' fills them.
      m_oMeas = oMeas
      m_oNorm = oNorm
      If Not SimulateData Then
         m_otstSWEPTGP = New tstSWEPTGainPhase(m_oMeas, m_oNorm, oPNA, oTLS, SimulateData)
      End If
   End Sub

   '******************************************************************
   Private Sub CalculateGDandCD(ByVal ePort As enumTestPort)
      ' Only measurement mode does work. In normalization mode the method leaves the results
      ' untouched.
      Dim dTempWavelength As Double
      Dim dSubtractValue As Double
      Dim dTLSStartWavelength As Double
      Dim dTLSStopWavelength As Double
      Dim dTLSStepWavelength As Double
      Dim index As Integer
      Dim dRawData() As Double
      Dim dCD() As Double
      Try
         If Not m_Normalize Then
            Select Case ePort
               Case enumTestPort.ePort2
                  ' The measured GD is copied into a new array of the same length, so the result
                  ' arrays are replaced only at the end.
                  dRawData = New Double(m_oMeas.Results.Port2.GD.RawData.GetUpperBound(0)) {}
                  m_oMeas.Results.Port2.GD.RawData.CopyTo(dRawData, 0)
                  m_aNorm = m_oNorm.Results.Port2.GD.RawData
               Case Else
                  dRawData = New Double(m_oMeas.Results.Port1.GD.RawData.GetUpperBound(0)) {}
                  m_oMeas.Results.Port1.GD.RawData.CopyTo(dRawData, 0)
                  m_aNorm = m_oNorm.Results.Port1.GD.RawData
            End Select
            ' Measurement step from the results. The start is still the value cached by Setup.
            m_TLS_StepWavelength = m_oMeas.Results.XIncrement
            ' The normalization grid is passed separately to the interpolation, so the two grids
            ' need not match.
            dTLSStartWavelength = m_oNorm.Results.XStart
            dTLSStopWavelength = m_oNorm.Results.XStop
            dTLSStepWavelength = m_oNorm.Results.XIncrement
            ' CD has one element fewer than GD: n GD points give n-1 differences.
            ReDim dCD(dRawData.GetUpperBound(0) - 1)
            For index = 0 To dRawData.GetUpperBound(0)
               ' Wavelength of point index, rounded to 9 decimals to trim floating error. For
               ' example, start 1550 and step 0.01 give 1550.03 at index 3.
               dTempWavelength = Round(m_TLS_StartWavelength + (m_TLS_StepWavelength * index), 9)
               dSubtractValue = LinearInterpolation(m_aNorm, dTLSStartWavelength, dTLSStopWavelength, dTLSStepWavelength, dTempWavelength)
               dRawData(index) -= dSubtractValue ' get delta wavelength for each measured point and subtract the values along the X axis
               If index > 0 Then
                  ' Point index-1 was corrected on the previous pass, so both values are
                  ' corrected. For example, GD 10.0 then 10.5 with step 0.01 gives a CD of 50, in
                  ' GD units per wavelength unit.
                  dCD(index - 1) = (dRawData(index) - dRawData(index - 1)) / m_TLS_StepWavelength
               End If
            Next
            Select Case ePort
               Case enumTestPort.ePort2
                  ' The corrected GD and new CD arrays replace the port's arrays in the
                  ' measurement results.
                  m_oMeas.Results.Port2.GD.RawData = dRawData
                  m_oMeas.Results.Port2.CD.RawData = dCD
               Case Else
                  m_oMeas.Results.Port1.GD.RawData = dRawData
                  m_oMeas.Results.Port1.CD.RawData = dCD
            End Select
         Else
         End If

      Catch ex As Exception
         ' The error is written to the console before being wrapped with UN_ERROR.
         Console.WriteLine(ex.ToString)
         Throw New ODA_Exception(UN_ERROR, ex.ToString)

      Finally
         ' Clears only the local references. The results already hold the arrays.
         dRawData = Nothing
         dCD = Nothing
      End Try

   End Sub

   '******************************************************************
End Class

'*********************************************************************************
'*********************************************************************************
' Measurement Routine Group Delay and Chromatic Dispersion (GD/CD)
'*********************************************************************************
'*********************************************************************************
Friend Class tstGD_CD_Stepped
   Inherits tstObject

   ''' <summary>
   ''' Same state sequence as the swept class, starting at 700.
   ''' </summary>
   Private Enum enumGD_CDState
      eDemoMode = 700
      eInit
      eGPRun
   End Enum
   Private NextState As enumGD_CDState

   Private m_oMeas As InstrumentObjects.ODAMeasure
   Private m_oNorm As InstrumentObjects.ODANormal
   ''' <summary>
   ''' Inner stepped gain/phase test. It is created only when SimulateData is False.
   ''' </summary>
   Private m_otstSGP As tstSteppedGainPhase

   Private m_TLS_StartWavelength As Double
   Private m_TLS_StepWavelength As Double
   ''' <summary>
   ''' Normalization grid cached by Setup and used for per-point interpolation in CalculateGDandCD.
   ''' </summary>
   Private m_TLS_NStartWavelength As Double
   Private m_TLS_NStopWavelength As Double
   Private m_TLS_NStepWavelength As Double
   Private m_Normalize As Boolean            'Normalize Data Flag
   Private m_EnableGain As Boolean           'Measuring IL
   ''' <summary>
   ''' Setup sets this for measurement runs in PMD dispersion mode and never clears it, so once set
   ''' it stays True for the object's life.
   ''' </summary>
   Private m_EnablePMD As Boolean
   Private m_EnablePort1 As Boolean
   Private m_EnablePort2 As Boolean

   ''' <summary>
   ''' Error number used when Run wraps unexpected exceptions.
   ''' </summary>
   Private Const UN_ERROR As Integer = 1462

   Private m_DemoMode As Boolean
   Private m_Repeat As Boolean
   Private m_RunCount As Integer
   Private m_Port As enumTestPort
   Private m_TestName As String
   Private m_TestType As InstrumentObjects.ODACommon.enumTestType
   Private m_EstimatedTestTime As Double


   '******************************************************************
   Public Overrides ReadOnly Property EstimatedTestTime() As TimeSpan
      Get
         Return TimeSpan.FromSeconds(m_EstimatedTestTime)
      End Get
   End Property

   Public Overrides ReadOnly Property TestName() As String
      Get
         ' Without PMD the stepped GD/CD name is returned. With PMD it returns the name Setup
         ' assigned.
         If Not m_EnablePMD Then m_TestName = "Stepped GD/CD Measurement"
         Return m_TestName
      End Get
   End Property

   Public Overrides Property TestType() As InstrumentObjects.ODACommon.enumTestType
      Get
         Return m_TestType
      End Get
      Set(ByVal Value As InstrumentObjects.ODACommon.enumTestType)
         m_TestType = Value
      End Set
   End Property

   Public Overrides Property DemoMode() As Boolean
      Get
         Return m_DemoMode
      End Get
      Set(ByVal Value As Boolean)
         m_DemoMode = Value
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

   Public Overrides Property Port() As enumTestPort
      Get
         Return m_Port
      End Get
      Set(ByVal Value As enumTestPort)
         m_Port = Value
         If m_Port = enumTestPort.eAllPorts Or m_Port = enumTestPort.ePort1 Then
            m_EnablePort1 = True
         Else
            m_EnablePort1 = False
         End If
         If m_Port = enumTestPort.eAllPorts Or m_Port = enumTestPort.ePort2 Then
            m_EnablePort2 = True
         Else
            m_EnablePort2 = False
         End If
      End Set
   End Property

   ''' <summary>
   ''' Port must be set first, because it is forwarded to the inner test before the inner Setup.
   ''' </summary>
   Public Overrides Sub Setup(ByVal Normalize As Boolean, ByRef CheckStatusMsg As Boolean)

      Dim idxPoint As Integer

      m_Normalize = Normalize
      m_EnableGain = False

      m_otstSGP.Port = m_Port
      m_otstSGP.Setup(m_Normalize, CheckStatusMsg)
      If CheckStatusMsg Then StatusMsg = m_otstSGP.StatusMsg
      m_EnableGain = True
      'If PMD is enabled, we will measure CD via the PMD test
      If Not m_Normalize And m_oMeas.Settings.DispersionMode = InstrumentObjects.ODACommon.eDispersionMode.ePMD Then
         m_EnablePMD = True
         m_TestName = "Stepped CD/PMD Measurement"
      End If


      ' Both grids are cached in every mode. The measurement grid locates each point and the
      ' normalization grid is interpolated.
      With m_oMeas.Results

         m_TLS_StartWavelength = .XStart
         m_TLS_StepWavelength = .XIncrement

      End With

      With m_oNorm.Results


         m_TLS_NStartWavelength = .XStart
         m_TLS_NStopWavelength = .XStop
         m_TLS_NStepWavelength = .XIncrement


      End With

   End Sub

   '******************************************************************
   Public Overrides Sub Initiate()
      ' Each Initiate counts one run, before the start state is chosen.
      m_RunCount = m_RunCount + 1
      If m_DemoMode Then
         NextState = enumGD_CDState.eDemoMode
      Else
         NextState = enumGD_CDState.eInit
      End If
   End Sub

   '******************************************************************
   ' Returns True if interrupted
   Public Overrides Function Run(ByRef NewData_P1 As structUpdateData, ByRef NewData_P2 As structUpdateData, ByRef CheckStatusMsg As Boolean, Optional ByRef SleepInterval As Integer = 10) As Boolean
      Try
         ' GD/CD data available only in variable wavelength sweep sweep
         NewData_P1.CD.bValid = False
         ' Flags are cleared on every call. CalculateGDandCD sets CD valid again only when a new
         ' point allows it.
         NewData_P1.GD.bValid = False
         NewData_P1.bTimeEstimateReady = False
         NewData_P2.CD.bValid = False
         NewData_P2.GD.bValid = False
         NewData_P2.bTimeEstimateReady = False

         Select Case NextState
            Case enumGD_CDState.eDemoMode
               ' Demo mode reports an interrupt at once and measures nothing.
               Return True

            Case enumGD_CDState.eInit
               m_otstSGP.Initiate()

               ' if sweeping normalization record data and time
               '***************************************************************************************
               '********      MEMO - This needs to be conditional on which ports are enabled      *****
               '********      as well as if we are making a measurement or a normalization.       *****
               '********      This is the nature of the threaded design is has to consider        *****
               '********      THREADs.  Port 1 could have been swept earlier then port 2.         *****
               '***************************************************************************************
               If m_Normalize Then
                  'this assures that port 1 time is the first time marked in the waveform
                  If m_EnablePort1 Then m_oNorm.Results.Port1.Time = Now()
                  ' The port 1 stamp is written first, so when both ports are enabled it is the
                  ' earlier time.
                  If m_EnablePort2 Then m_oNorm.Results.Port2.Time = Now()
               End If
               '***************************************************************************************
               '********   MEMO -  End of this needs to be conditional on which ports updates    *****
               '***************************************************************************************
               NextState = enumGD_CDState.eGPRun

            Case enumGD_CDState.eGPRun
               ' SleepInterval is passed through to the inner stepped test. True from the inner
               ' test means interrupted.
               If m_otstSGP.Run(NewData_P1, NewData_P2, CheckStatusMsg, SleepInterval) Then
                  Run = True
               Else
                  ' Update time estimate of GD/CD measurement progress
                  If NewData_P1.bTimeEstimateReady Or NewData_P2.bTimeEstimateReady Then
                     m_EstimatedTestTime = m_otstSGP.EstimatedTestTime.TotalSeconds
                  End If
               End If

               If CheckStatusMsg Then StatusMsg = m_otstSGP.StatusMsg

               ' Called for each selected port on every call, interrupted or not. The calculation
               ' itself acts only when a new point is flagged.
               If m_Port = enumTestPort.eAllPorts Or m_Port = enumTestPort.ePort1 Then
                  CalculateGDandCD(NewData_P1, enumTestPort.ePort1)
               End If
               If m_Port = enumTestPort.eAllPorts Or m_Port = enumTestPort.ePort2 Then
                  CalculateGDandCD(NewData_P2, enumTestPort.ePort2)
               End If

         End Select


      Catch exODA As ODA_VISAException
         ' VISA errors 1000 and 1001 are swallowed. Run then returns False unless it had already
         ' been set to True.
         Select Case exODA.Number
            Case 1000, 1001
            Case Else
               Throw exODA
         End Select

      Catch ex As Exception
         ' Any other error is wrapped with UN_ERROR and only the message text.
         Throw New ODA_Exception(UN_ERROR, ex.Message)
      End Try

   End Function

   '******************************************************************
   Public Overrides Sub Dispose()
      Try
         ' Errors from disposing the inner test are ignored. The references are dropped in Finally
         ' either way.
         m_otstSGP.Dispose()
      Catch ex As Exception
      Finally
         m_otstSGP = Nothing
         m_oMeas = Nothing
         m_oNorm = Nothing
         GC.SuppressFinalize(Me)
      End Try
   End Sub

   '******************************************************************
   ' Measures IL and GD/CD - Simultaneous
   Public Sub New(ByRef oMeas As InstrumentObjects.ODAMeasure, ByRef oNorm As InstrumentObjects.ODANormal, ByRef oPNA As instAg880x, ByRef oTLS As instAg816x, ByRef oTS As instAgTestSet, ByVal oMWM As instAg86122x, Optional ByVal SimulateData As Boolean = False)
      ' The test set and wavelength meter are handed only to the inner stepped test.
      m_oMeas = oMeas
      m_oNorm = oNorm
      If Not SimulateData Then
         m_otstSGP = New tstSteppedGainPhase(m_oMeas, m_oNorm, oPNA, oTLS, oTS, oMWM, SimulateData)
      End If
   End Sub

   '******************************************************************
   Private Sub CalculateGDandCD(ByRef NewData As structUpdateData, ByVal ePort As enumTestPort)
      Dim index As Integer
      Dim dSubtractValue As Double
      Dim dTempWavelength As Double
      Try
         ' No work is done unless the inner test flagged a new point. iIndex is that point's
         ' position in the sweep.
         If NewData.CheckForNewData Then
            index = NewData.iIndex
            If Not m_Normalize Then

               ' Measurement wavelength of this point, rounded to 9 decimals. For example, start
               ' 1550 and step 0.02 give 1550.1 at index 5.
               dTempWavelength = Round(m_TLS_StartWavelength + (m_TLS_StepWavelength * index), 9)
               With m_oMeas.Results
                  If ePort = enumTestPort.eAllPorts Or ePort = enumTestPort.ePort1 Then
                     ' Normalization GD interpolated at this wavelength is subtracted from the new
                     ' value in place. The corrected value is then stored at the same index, so
                     ' the results array must already cover that index.
                     dSubtractValue = LinearInterpolation( _
                                          m_oNorm.Results.Port1.GD.RawData, _
                                          m_TLS_NStartWavelength, _
                                          m_TLS_NStopWavelength, _
                                          m_TLS_NStepWavelength, _
                                          dTempWavelength)
                     NewData.GD.dData -= dSubtractValue ' get delta wavelength for each measured point and subtract the values along the X axis
                     .Port1.GD.RawData(index) = NewData.GD.dData
                     ' This will calculate the dispersion in the loop
                     If index > 0 Then
                        NewData.CD.bValid = True
                        NewData.CD.dData = (.Port1.GD.RawData(index) - .Port1.GD.RawData(index - 1)) / m_TLS_StepWavelength
                        .Port1.CD.RawData(index - 1) = NewData.CD.dData
                     End If
                  End If
                  ' Run passes only ePort1 or ePort2, so exactly one of these branches executes
                  ' per call.
                  If ePort = enumTestPort.eAllPorts Or ePort = enumTestPort.ePort2 Then
                     dSubtractValue = LinearInterpolation( _
                                          m_oNorm.Results.Port2.GD.RawData, _
                                          m_TLS_NStartWavelength, _
                                          m_TLS_NStopWavelength, _
                                          m_TLS_NStepWavelength, _
                                          dTempWavelength)
                     NewData.GD.dData -= dSubtractValue
                     .Port2.GD.RawData(index) = NewData.GD.dData
                     If index > 0 Then
                        NewData.CD.bValid = True
                        NewData.CD.dData = (.Port2.GD.RawData(index) - .Port2.GD.RawData(index - 1)) / m_TLS_StepWavelength
                        .Port2.CD.RawData(index - 1) = NewData.CD.dData
                     End If
                  End If
               End With
            Else
               '******************************************************************************
               '****   This will just save the normalization data since normal is not    ******
               '****   zero when dispersion measurements are turned on during NORMAL.   ******
               '******************************************************************************
               With m_oNorm.Results
                  ' In normalization mode the raw GD is stored uncorrected at the point's index.
                  ' Measurement runs later interpolate these arrays.
                  Select Case ePort
                     Case enumTestPort.ePort2
                        .Port2.GD.RawData(index) = NewData.GD.dData
                     Case Else
                        .Port1.GD.RawData(index) = NewData.GD.dData
                  End Select
               End With
            End If
         End If
      Catch ex As Exception
         Console.WriteLine(ex.ToString)
         ' Rethrown after console logging. Run then wraps it with UN_ERROR.
         Throw ex
      End Try
   End Sub

   '******************************************************************
End Class
