Option Explicit On 

Imports System.IO
Imports Agilent.RALVITRA.Solnono.InstrumentObjects

Friend Class instAgTestSet
    Implements IDisposable


    ''' <summary>
    ''' Positions 0 to 5 appear in both enums because the same 48-position chain carries written and
    ''' read bits at the same index. Positions 32 to 47 hold the version word.
    ''' </summary>
    Public Enum ODA_READ_ENUM
        rd_POL_CL_RESET_H = 0
        rd_POL_CL_SCAN_L = 1
        rd_POL_S_RESET_H = 2
        rd_POL_S_SCAN_L = 3
        rd_HTR_ENABLE_H = 4
        rd_HTR_OVERRIDE_H = 5
        rd_FAN_FAULT_L = 16
        rd_HTR_FAULT_H = 17
        rd_PORT1_OE_PRESENT_L = 18
        rd_PORT2_OE_PRESENT_L = 19
        rd_PORT3_OE_PRESENT_L = 20
        rd_POL_CL_STOPPED_H = 21
        rd_POL_CL_FAULT_L = 22
        rd_POL_CL_PRESENT_H = 23
        rd_POL_S_STOPPED_H = 24
        rd_POL_S_FAULT_L = 25
        rd_POL_S_PRESENT_H = 26
        rd_CLBAND_TLS_TRIGGERF_H = 27
        rd_SBAND_TLS_TRIGGERF_H = 28
        rd_cpld_ver_00 = 32
        rd_cpld_ver_01 = 33
        rd_cpld_ver_02 = 34
        rd_cpld_ver_03 = 35
        rd_cpld_ver_04 = 36
        rd_cpld_ver_05 = 37
        rd_cpld_ver_06 = 38
        rd_cpld_ver_07 = 39
        rd_cpld_ver_08 = 40
        rd_cpld_ver_09 = 41
        rd_cpld_ver_10 = 42
        rd_cpld_ver_11 = 43
        rd_cpld_ver_12 = 44
        rd_cpld_ver_13 = 45
        rd_cpld_ver_14 = 46
        rd_cpld_ver_15 = 47
    End Enum

    Public Enum ODA_WRITE_ENUM
        wr_POL_CL_RESET_H = 0
        wr_POL_CL_SCAN_L = 1
        wr_POL_S_RESET_H = 2
        wr_POL_S_SCAN_L = 3
        wr_HTR_ENABLE_H = 4
        wr_HTR_OVERRIDE_H = 5
    End Enum


    Public Event HeaterError(ByVal StatusType As System.Diagnostics.EventLogEntryType, ByVal sErrorMessage As String, ByVal sDetails As String)
    Public Event NewHeaterCode(ByVal eHeaterCode As ODACommon.enumHeaterCode, ByVal sDebugMessage As String)


    Private Const NUM_CPLDREG_SERIAL_BITS As Integer = 48
    Private Const NUM_HEATER_DAC_BITS As Integer = 8
    Private Const NUM_HEATER_DAC_WRITE_SEQUENCE_BITS As Integer = 16
    Private Const HEATER_DAC_WRITE_SEQUENCE_LSB_LOCATION As Integer = 4

    Private cpld_serial_write_array(NUM_CPLDREG_SERIAL_BITS) As Integer
    Private cpld_serial_read_array(NUM_CPLDREG_SERIAL_BITS) As Integer

    Private Const NUM_HEATER_ADC_BITS As Integer = 14
    Private Const NUM_HEATER_ADC_READ_BITS As Integer = 8
    Private Const TESTSETERROR As Integer = 1450

    Private m_bIOEnabled As Boolean
    Private m_oIODriver As AgilentPNA835x.HWAuxIO

    Private NextState, NewCenterState As enumHeaterSM
    Private HeaterThread As Threading.Thread


    Public ReadOnly Property IOEnabled() As Boolean
        Get
            Return m_bIOEnabled
        End Get
    End Property

    Public WriteOnly Property IODriver() As AgilentPNA835x.Application
        Set(ByVal Value As AgilentPNA835x.Application)
            ' This must be assigned before any hardware call while IO is enabled. Engine does not
            ' touch the port until EnableHeater is set.
            m_oIODriver = Value.GetAuxIO
        End Set
    End Property


    Default Public WriteOnly Property CPLD_SerialWriteBit(ByVal location As ODA_WRITE_ENUM) As Object
        Set(ByVal Value As Object)
            ' This only updates the shadow array. Nothing reaches the hardware until a full
            ' exchange or PutSingleCpldSerialBit.
            cpld_serial_write_array(CType(location, Integer)) = CType(Value, Integer)
        End Set
    End Property


    Public ReadOnly Property CPLD_SerialReadBit(ByVal location As ODA_READ_ENUM) As Integer
        Get
            Return cpld_serial_read_array(CType(location, Integer))
        End Get
    End Property

    '*****************************************************************
    '* Name: Clear_Read_Array
    '*
    '* Procedure Type: Subroutine
    '*
    '* Comments:
    '*    This function clears the Read Array Bit values
    '*
    '* Argument Passed:
    '*    NONE
    '* 
    '* Local Variables:
    '*    Index --- loop index
    '* End Local Variables
    '*****************************************************************
    Private Sub Clear_Read_Array()
        '********** Local Variables *****************************************
        Dim Index As Integer
        '********* End Local Variables ***********************************

        For Index = 0 To 47
            cpld_serial_read_array(Index) = 0
        Next Index


    End Sub

    '*****************************************************************
    '* Name: GetAllCpldSerialBits
    '*
    '* Procedure Type: Subroutine
    '*
    '* Comments:
    '*    This function gets all 48 bits of the CPLD
    '*
    '* Argument Passed:
    '*    NONE
    '*
    '* Local Variables:
    '*   Bit_Index --- index for which heater bit is being read
    '* End Local Variables
    '*****************************************************************
    Private Sub GetAllCpldSerialBits()
        '********** Local variables *****************************
        Dim bit_index As Integer
        '********** End Local Variables **************************


        Try
            If m_bIOEnabled = True Then
                SyncLock GetType(instAgTestSet)
                pllPutPortCData(0)

                pllPutPortCData(3)

                For bit_index = 0 To 47

                    ' Register chain framing: port value = 3 + 4 * data + 8 * clock. For example,
                    ' a 1 bit with the clock high is 3 + 4 + 8 = 15. The data bit is presented
                    ' with the clock low, the input is sampled, and then the clock is raised.
                    pllPutPortCData(3 + 4 * cpld_serial_write_array(bit_index))

                    ' The footswitch input reads inverted: True is stored as 0 and False as 1.
                    Select Case CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).FootSwitch
                        Case True
                            cpld_serial_read_array(bit_index) = 0
                        Case False
                            cpld_serial_read_array(bit_index) = 1
                    End Select

                    ' The clock-high write keeps the written bit on the data line, as in
                    ' PutAllCpldSerialBits, so the clock edge latches the shadow bit.
                    pllPutPortCData(3 + 4 * cpld_serial_write_array(bit_index) + 8)
                Next bit_index

                pllPutPortCData(0)

                End SyncLock
            End If

        Catch ex As System.Threading.ThreadAbortException
            'Ignore
        Catch ex As System.Exception
            Throw New ODA_Exception(TESTSETERROR, ex.Message)

        End Try


    End Sub
    Private Sub pllPutPortCData(ByVal Value As Object)
        '*****************************************************************
        '* Name: pllPutPortCData
        '*
        '* Procedure Type: Subroutine
        '*
        '* Comments:
        '*    This subroutine automatically checks if the IO hardware was
        '*    detected and if so outputs PortC data.  In this manner, we
        '*    only do our normal control logic if the IO hardware is detected.
        '*
        '*    Note that the Testset PortC is not backwards so nothing needs to
        '*    be flipped here.
        '*
        '* Argument Passed:
        '*    Value = the PortC data for the Testset IO
        '*****************************************************************
        Try
            If m_bIOEnabled = True Then
                SyncLock GetType(instAgTestSet)
                    ' This lock is the one ThreadProtection uses. The transfer routines hold it for
                    ' their whole bit sequence, so sequences from two threads do not interleave.
                    CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).PortCData = Value
                End SyncLock
            End If
        Catch ex As System.Threading.ThreadAbortException
            'Ignore
        Catch ex As ODA_PNAException
            ' Only ODA_PNAException is rewrapped here. Other exceptions reach the caller
            ' unchanged.
            Throw New ODA_PNAException(ex.Number, ex.Message)
        End Try
    End Sub

    Private Function pllGetHeaterADCValue(ByVal channel As Integer) As Integer
        '***********************************************************************
        '* Name: pllGetHeaterADCValue
        '*
        '* Procedure Type: Function
        '*
        '* Comments:
        '*   This Function reads the Heater ADC value on the Test Set Channel
        '*   that is passed to the procedure.  The ADC value is returned to
        '*   the main program.  Note the signal may need to be conditioned
        '*   externally before reading.  The status message may or may not be
        '*   true based on how well the signal is conditioned.
        '*
        '* Argument Passed:
        '*    channel --- The Test Set Channel corresponding to an ADC value
        '*
        '* Outputs:
        '*   ADCValue
        '*
        '* Local Variables
        '*    bit_array --- temporary holder for data bits
        '*    bit_value  --- holder for ConvertBinToInteger Value
        '*    loopCount --- counter
        '* End Local Variables
        '***********************************************************************

        '********** Local Variables *****************************************
        Dim bit_value, loopCount As Integer
        Dim bit_array(NUM_HEATER_ADC_BITS) As Integer 'sample and hold bits and 6 channel address bits, 0 or 1 or 2 or 3 or 4 or 5
        Dim CpldSerialBits(NUM_HEATER_ADC_BITS) As Integer
        '********** End Local Variables *************************************

        Try
            If m_bIOEnabled = True Then
                SyncLock GetType(instAgTestSet)

                'Init Arrays to all zeroes
                For loopCount = 0 To NUM_HEATER_ADC_BITS - 1
                    bit_array(loopCount) = 0
                    CpldSerialBits(loopCount) = 0
                Next loopCount

                CpldSerialBits(0) = 0 'Sample and Hold (bit0)
                CpldSerialBits(1) = 1 ' Channel Address (bit1)
                CpldSerialBits(2) = 1 '    bit2 
                ' The channel is sent as one data bit, so only 0 (HeaterPower) and 1 (FanCurrent)
                ' keep the value out of the clock bit. A 2 would give 2 + 8 = 10, which sets bit
                ' 8.
                CpldSerialBits(3) = channel 'bit3
                CpldSerialBits(4) = 1 'Assert CS
                CpldSerialBits(5) = 0 ' De-assert CS
                'Set PortC Logic and Mode to allow reading of all bits
                CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).PortCLogic = AgilentPNA835x.NARearPanelIOLogic.naRearPanelNormalPosLogic
                ' Logic and mode are set before every transfer, so the read does not depend on
                ' earlier port settings.
                CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).PortCMode = AgilentPNA835x.NAPortMode.naPortModeWriteOnly
                pllPutPortCData(0)

                pllPutPortCData(0)

                For loopCount = 0 To (NUM_HEATER_ADC_BITS - 1)
                    ' ADC framing uses a base of 2 instead of 3. Here the input is sampled after
                    ' the clock is raised, which is the reverse of the register chain.
                    pllPutPortCData(2 + (4 * (CpldSerialBits(loopCount))) + 0)
                    pllPutPortCData(2 + (4 * (CpldSerialBits(loopCount))) + 8)
                    If CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).FootSwitch = True Then
                        bit_array(loopCount) = 0
                    End If
                    If CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).FootSwitch = False Then
                        bit_array(loopCount) = 1
                    End If
                Next loopCount

                bit_value = 0
                'Convert Result to Integer
                For loopCount = 0 To NUM_HEATER_ADC_READ_BITS - 1
                    ' Only the last eight bits clocked form the result: position 13 is worth 1 and
                    ' position 6 is worth 128. Setting just positions 6 and 13 gives 129.
                    ' Positions 0 to 5 are discarded, so the result runs from 0 to 255.
                    bit_value = CInt(bit_value + 2 ^ loopCount * bit_array((NUM_HEATER_ADC_BITS - 1) - loopCount))
                Next loopCount

                pllPutPortCData(0)

                ' When IO is disabled, or on a thread abort, the function returns the Integer
                ' default of 0.
                pllGetHeaterADCValue = bit_value
                End SyncLock
            End If
        Catch ex As System.Threading.ThreadAbortException
            'Ignore
        Catch ex As System.Exception
            Throw New ODA_Exception(TESTSETERROR, ex.Message)

        End Try


    End Function


    Private Sub pllPutHeaterDACValue(ByVal dac_value As Integer)
        '*****************************************************************
        '* Name: pllPutHeaterDACValue
        '*
        '* Procedure Type: Subroutine
        '*
        '* Comments:
        '*   This subroutine writes to 8 Bit Pseudo-DAC on the heater circuitry.
        '*   First, the DAC value passed is converted to a binary value
        '*   with 8 bits.
        '*    
        '*  Next, a 16 Bit Write Sequence is empiracally determined that
        '*  enables the PortC Write Sequence to be written to a CPLD.  This
        '*  write is used to control the PWM of the heater circuitry
        '*
        '* Argument Passed:
        '*   dac_value  --- the value to be written to the heater DAC.  This value
        '*             should range from 0 to 255.
        '*
        '* Local Variables
        '*   loopCount --- used for loop indexing
        '*   bit_array --- holds the value of the full word passed to the CPLD
        '*                 i.e. 0 1 1 1 0 1 1 1 1 1 0 0 1 0 0 0
        '*****************************************************************
        '********** Local variables *****************************************
        Dim loopCount As Integer
        Dim bit_array(NUM_HEATER_DAC_WRITE_SEQUENCE_BITS) As Integer
        '********** End Local Variables ************************************

        Try
            If m_bIOEnabled Then
                SyncLock GetType(instAgTestSet)
                'Clear bit array
                For loopCount = 0 To (NUM_HEATER_DAC_WRITE_SEQUENCE_BITS - 1)
                    bit_array(loopCount) = 0
                Next loopCount

                'Set Port C logic and mode
                CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).PortCLogic = AgilentPNA835x.NARearPanelIOLogic.naRearPanelNormalPosLogic
                CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).PortCMode = AgilentPNA835x.NAPortMode.naPortModeWriteOnly

                'Write out old Port C values to flush out old data
                pllPutPortCData(0)

                pllPutPortCData(0)
                '**********************************
                'Send Data bits first on port C 
                '**********************************

                'Convert the 8 bit DAC value to binary

                For loopCount = 0 To (NUM_HEATER_DAC_BITS - 1)
                    ' DAC bit k goes to position 4 + k. A value of 200 (128 + 64 + 8) sets
                    ' positions 11, 10 and 7. The And gives the bit's weight, so the next line
                    ' turns a non-zero result into 1.
                    bit_array(HEATER_DAC_WRITE_SEQUENCE_LSB_LOCATION + loopCount) = CType(dac_value And CType(2 ^ loopCount, Integer), Integer)
                    If bit_array(HEATER_DAC_WRITE_SEQUENCE_LSB_LOCATION + loopCount) > 0 Then 'it is really zero or non-zero
                        bit_array(HEATER_DAC_WRITE_SEQUENCE_LSB_LOCATION + loopCount) = 1
                    End If
                Next loopCount

                '**********************************
                'Send Control bit(s) next/last on port C
                '**********************************

                'write the serial 16 bits, high order bits first, all zeroes execpt for the first
                ' eight bits are the eight PWM bits of the heater dac.
                For loopCount = (NUM_HEATER_DAC_WRITE_SEQUENCE_BITS - 1) To 0 Step -1
                    ' The highest position is sent first, so four zero bits lead and four trail
                    ' the eight DAC bits. Each bit holds data on port bit 4 while the clock bit 8
                    ' goes high and then low, with a base of 1.
                    If bit_array(loopCount) = 1 Then
                        pllPutPortCData(13) '4 lsb's not used by heater dac serial int - made it '13' so can decode port1 pw right away
                        pllPutPortCData(5) '4 lsb's not used by heater dac serial int - made it '5' so can decode port1 pw right away
                    Else
                        pllPutPortCData(9) '4 lsb's not used by heater dac serial int - made it '9' so can decode port1 pw right away
                        pllPutPortCData(1)
                    End If
                Next loopCount

                'Write out old Port C values to flush out old data

                '*** need to thoroughly flush out the incoming serial stream here
                ' so that the input serial shift register is in a known state for incoming bits.

                pllPutPortCData(13) '4 lsb's not used by heater dac serial int - made it '13' so can decode port1 pw right away
                ' The sequence ends with every port line low, as the other transfers here do, so
                ' the next one starts from zero.
                pllPutPortCData(0)
                End SyncLock
            End If
        Catch ex As System.Threading.ThreadAbortException
            'Ignore
        Catch ex As System.Exception
            Throw New ODA_Exception(TESTSETERROR, ex.Message)
        End Try


    End Sub


    Private Sub PutAllCpldSerialBits()

        '*****************************************************************
        '* Name: PutAllCpldSerialBits
        '*
        '* Procedure Type: Subroutine
        '*
        '* Comments:
        '*     PutAllCpldSerialBits writes all 48 bits to the CPLD_serial_array.  This
        '*    includes reading and writing.  It passes data through the input serial
        '*    shift register so that at the end of this routine the input and output
        '*    bits are the same.
        '*
        '* Local Variables
        '*   bit_index --- the index to which bit is being read or written to
        '*
        '*****************************************************************
        '********** Local variables *****************************************
        Dim bit_index As Integer
        '********** End Local Variables ************************************

        Try
            If m_bIOEnabled = True Then
                SyncLock GetType(instAgTestSet)

                Clear_Read_Array()

                pllPutPortCData(0)

                pllPutPortCData(3)

                For bit_index = 0 To 47

                    ' Every write bit is clocked and every read bit refilled, so after one call
                    ' both arrays describe all 48 positions.
                    pllPutPortCData(3 + 4 * cpld_serial_write_array(bit_index))

                    Select Case CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).FootSwitch
                        Case True
                            cpld_serial_read_array(bit_index) = 0
                        Case False
                            cpld_serial_read_array(bit_index) = 1
                    End Select

                    pllPutPortCData(3 + 4 * cpld_serial_write_array(bit_index) + 8)

                Next bit_index


                pllPutPortCData(0)
                End SyncLock
            End If
        Catch ex As System.Threading.ThreadAbortException
            'Ignore
        Catch ex As System.Exception
            Throw New ODA_Exception(TESTSETERROR, ex.Message)

        End Try


    End Sub
    ''' <summary>
    ''' Returns max minus min. With fewer than two items, or Nothing, both outputs are 0 and so is
    ''' the result. The comparisons are late bound on Object.
    ''' </summary>
    Private Function ArrayListMinMax(ByVal alArray As ArrayList, Optional ByRef dMin As Object = 0, Optional ByRef dMax As Object = 0) As Object
        '*****************************************************
        '* Name: ArrayListMinMax
        '*
        '* Procedure Type: Function
        '*
        '* Input: alArray -> (value of a ArrayList)
        '* Outputs:
        '*    Optional Min value
        '*    Optional Max value
        '*
        '* Local Variables:
        '*   i = index
        '* End Local Variables
        '******************************************************
        '********** Local Variables *************************************************
        Dim i As Integer
        '********** End Local Variables *********************************************

        If Not alArray Is Nothing Then
            If alArray.Count > 1 Then
                dMin = alArray(0)
                dMax = alArray(0)
                For i = 1 To (alArray.Count - 1)
                    If alArray(i) > dMax Then dMax = alArray(i)
                    If alArray(i) < dMin Then dMin = alArray(i)
                Next i
            Else
                dMin = 0
                dMax = 0
            End If
        Else
            dMin = 0
            dMax = 0
        End If

        Return dMax - dMin

    End Function

    Private Sub PutSingleCpldSerialBit(ByVal bit_to_write As ODA_WRITE_ENUM, ByVal bit_value As Integer)


        '*****************************************************************
        '* Name: PutSingleCpldSerialBit
        '*
        '* Procedure Type: Subroutine
        '*
        '* Comments:
        '*   PutSingleCpldSerialBit writes a single bit to the Heater CPLD
        '*   passes data through the input serial shift register so that at the
        '*   end of this routine the input and output bits are the same.
        '*
        '* Argument Passed:
        '*   bit_to_write --- the heater/polarization bit that is to be written. The bits
        '*                    Written are Defined in ls_su.inc
        '*   bit_value    --- the value (0 or 1) to be written to specified bit
        '*
        '*****************************************************************
        '********* Local variables ******************************************
        Dim bit_index As Integer
        '******** End Local Variables *******************************************

        Try
            If m_bIOEnabled = True Then
                SyncLock GetType(instAgTestSet)

                ' The shadow array is updated before clocking, so the new value is among the bits
                ' sent and later full exchanges keep it.
                cpld_serial_write_array(bit_to_write) = bit_value
                '************************************************
                ' First write the PortC data on the PNA3
                '************************************************
                pllPutPortCData(0)

                pllPutPortCData(3)

                ' Only positions 0 to bit_to_write are clocked, and the lower positions are resent
                ' from the shadow array. For example, wr_HTR_ENABLE_H (4) clocks five bits. No
                ' bits are read here.
                For bit_index = 0 To bit_to_write

                    pllPutPortCData(3 + 4 * cpld_serial_write_array(bit_index))

                    pllPutPortCData(3 + 4 * cpld_serial_write_array(bit_index) + 8)

                Next bit_index

                pllPutPortCData(0)
                End SyncLock
            End If
        Catch ex As System.Threading.ThreadAbortException
            'Ignore
        Catch ex As System.Exception
            Throw New ODA_Exception(TESTSETERROR, ex.Message)
        End Try

    End Sub
    Public Sub StartScanner()
        '*****************************************************
        '* Name: StartAutoscanner
        '*
        '* Procedure Type: Subroutine
        '*
        '******************************************************
        If m_bIOEnabled = True Then
            ' Reset is released before scanning is enabled. The scan line is active low, so 0
            ' starts scanning and 1 stops it.
            PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_POL_CL_RESET_H, 0)  'ensure polarization is in auto scan mode
            PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_POL_CL_SCAN_L, 0)  'enable polarization lambda scanning
        End If
    End Sub
    Public Sub StopScanner()
        '*****************************************************
        '* Name: StopAutoScanner
        '*
        '* Procedure Type: Subroutine
        '*
        '******************************************************
        If m_bIOEnabled = True Then
            PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_POL_CL_SCAN_L, 1)  'disable polarization lambda scanning
        End If

    End Sub
    Public Property EnableHeater() As Boolean
        Get
            Return m_EnableHeater
        End Get
        Set(ByVal Value As Boolean)
            ' The hardware bit is written only when IO is enabled, but the flag is stored either
            ' way. Engine runs states only while both are True.
            If m_bIOEnabled = True Then
                If Value = True Then
                    PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_HTR_ENABLE_H, 1)  'enable heater
                Else
                    PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_HTR_ENABLE_H, 0)  'disable heater
                End If
            End If

            m_EnableHeater = Value

        End Set
    End Property
    Public Property EnableThread() As Boolean
        Get
            Return m_EnableThread
        End Get
        Set(ByVal Value As Boolean)
            m_EnableThread = Value
            Try
                ' Clearing the flag also ends the Engine loop after its current sleep. Abort and
                ' Join stop it at once and block until it has exited. Setting True does not
                ' restart a thread that has ended.
                If m_EnableThread = False Then
                    ' User wants to shutdown the thread
                    If Not IsNothing(HeaterThread) Then
                        ' Make sure the thread is stopped.
                        Select Case HeaterThread.ThreadState
                            Case Threading.ThreadState.Aborted, Threading.ThreadState.AbortRequested
                                ' Do nothing.  The Thread has been aborted.
                            Case Threading.ThreadState.Stopped
                                ' Do nothing.  The thread Has been stopped.
                            Case Else
                                ' Abort the thread.  It has not been stopped.
                                HeaterThread.Abort()
                                ' Block waiting for Thread to end.
                                HeaterThread.Join()
                        End Select

                    End If
                End If

            Catch ex As System.Exception
                ' Ignore
            End Try
        End Set
    End Property
    Public ReadOnly Property TestSetPresent() As Boolean
        Get
            Return (m_TestSetPresent)
        End Get
    End Property

    Public ReadOnly Property CPLD_Version() As Integer
        Get
            Dim bit_index As Integer
            Dim read_value As Integer

            If m_bIOEnabled = True Then

                GetAllCpldSerialBits()

                read_value = 0
                'cpld version bits are 32 - 47
                For bit_index = 32 To 47
                    ' Position 32 is worth 1 and position 47 is worth 32768. Setting positions 32
                    ' and 34 gives 5. Each read performs a full 48-bit exchange, which also
                    ' resends the write shadow.
                    read_value = CType(read_value + (2 ^ (bit_index - 32)) * cpld_serial_read_array(bit_index), Integer)

                Next bit_index
                Return (read_value)
            Else 'The function should return 0 when there is no hardware
                Return (0)
            End If


        End Get
    End Property
    Private Property HeaterCode() As ODACommon.enumHeaterCode
        Get
            Return (m_HeaterCode)
        End Get
        Set(ByVal Value As ODACommon.enumHeaterCode)
            ' RaiseEvent in engine
            If Value <> m_HeaterCode Then
                ' Assigning the code it already holds clears m_FireEvent. States that must report
                ' no matter what therefore set m_FireEvent = True after assigning HeaterCode,
                ' never before.
                m_FireEvent = True
            Else
                m_FireEvent = False
            End If
            m_HeaterCode = Value
        End Set
    End Property

    Public ReadOnly Property HeaterPower() As Integer
        Get
            If m_bIOEnabled = True Then

                HeaterPower = pllGetHeaterADCValue(0)

            Else 'The function should return 0 when there is no hardware
                Return (0)
            End If
        End Get
    End Property
    Public ReadOnly Property FanCurrent() As Integer
        Get
            If m_bIOEnabled = True Then

                FanCurrent = pllGetHeaterADCValue(1)
                LogInformation(Now.ToString + vbTab + "Fan Current =" + vbTab + FanCurrent.ToString)
            Else 'The function should return 0 when there is no hardware
                FanCurrent = 0
            End If

        End Get
    End Property
    Public Property HeaterSetPoint_DAC() As Integer
        Get
            Return (m_HeaterSetPoint)
        End Get
        Set(ByVal Value As Integer)
            ' An out-of-range value is dropped without error and the previous set point is kept.
            If Value >= 0 And Value <= 255 Then
                m_HeaterSetPoint = Value
                If m_bIOEnabled = True Then
                    pllPutHeaterDACValue(m_HeaterSetPoint)
                End If

            End If
        End Set
    End Property
    Private Sub LogInformation(ByVal sInfo As String)
        Dim LogFS As FileStream
        Dim LogW As StreamWriter

        ' Logging happens only when glbVars.bIAMAPROTO is set. Errors go to the console, never to
        ' the caller.
        If glbVars.bIAMAPROTO Then

            Try

                ' The read-only attribute is cleared first, otherwise Append would fail on a
                ' read-only file.
                If File.Exists(m_LogFile) Then File.SetAttributes(m_LogFile, FileAttributes.Normal)
                LogFS = File.Open(m_LogFile, FileMode.Append)
                LogW = New StreamWriter(LogFS)
                LogW.AutoFlush = True
                LogW.WriteLine(sInfo)
            Catch ea As UnauthorizedAccessException

                Console.WriteLine(ea.ToString)
            Catch e As Exception

                Console.WriteLine(e.ToString)
            Finally

                If Not LogW Is Nothing Then LogW.Close()
                If Not LogFS Is Nothing Then LogFS.Close()
                LogW = Nothing
                LogFS = Nothing

            End Try

        End If
    End Sub

    Public Sub FindNewHeaterSetPoint()

        '*****************************************************
        '* Name: FindNewHeaterSetPoint
        '*
        '* Procedure Type: Subroutine
        '*
        '******************************************************

        '*****************************************            
        'Needs to change to pick center state based 
        ' on the available information - which is the
        ' ADC values in the history buffer.  They have changed
        ' enough between the last two steps to force a new
        ' FindNewCenter start, they will be near the median
        ' of the buffer.  
        ' Finally used shortest distance path to calculate
        ' HeaterTemp based on Center
        '****************************************************

        m_UseNewCenterState = False
        ' Needs at least two history samples and one of the listed states, otherwise it only
        ' raises an Information event. It clears any earlier pending request first.
        If Not m_iaHeaterPowers Is Nothing Then
            If m_iaHeaterPowers.Count > 1 Then
                Select Case NextState
                    Case enumHeaterSM.InitHold, enumHeaterSM.CenterHold, enumHeaterSM.ReadHeaterPower
                        'Save current HSP
                        m_OrginalHSP = HeaterSetPoint_DAC

                        'Which DAC was the signal previously ?
                        Select Case m_HeaterCode
                            ' A last code that is off target re-enters stepwise centring.
                            ' Otherwise the DAC is recentred from the history midpoint in
                            ' CenterHeaterPower.
                            Case ODACommon.enumHeaterCode.SlightlyLow
                                'Find New Center
                                NewCenterState = enumHeaterSM.Center
                            Case ODACommon.enumHeaterCode.SlightlyHigh
                                'Find New Center
                                NewCenterState = enumHeaterSM.Center
                            Case Else
                                'Use current DAC setting 
                                NewCenterState = enumHeaterSM.CenterHeaterPower
                        End Select

                        'Set flag down so that
                        'FindNewCenter can be entered at the top 
                        'the next time through the FSM.
                        m_UseNewCenterState = True

                    Case Else
                        RaiseEvent HeaterError(EventLogEntryType.Information, _
                                                "Unable to Pick a new Set Point while waiting for temperature stabilization.", "")
                End Select

            Else
                RaiseEvent HeaterError(EventLogEntryType.Information, _
                                                "Unable to Pick a new Set Point while waiting for temperature stabilization.", "")
            End If
        Else
            RaiseEvent HeaterError(EventLogEntryType.Information, _
                                            "Unable to Pick a new Set Point while waiting for temperature stabilization.", "")
        End If


    End Sub
    Public Sub Engine()


        Dim bHeaterFault As Boolean
        Dim dTempHeaterPower, HeaterTempMin, HeaterTempMax As Integer
        Dim HeaterPowerDiff As Integer
        Dim sFSMDebugMessage As String = ""
        Dim TempTimeSpan As TimeSpan

        Static HeaterFirstPass As Boolean
        Static dTempLowHeaterPower As Integer
        Static HeaterDirection As Integer
        Static dTempHighHeaterPower As Integer
        Static m_InitialStepSize As Integer
        Static colHeaterHistory As Collection
        Static m_UseFastInitialStepSize As Boolean
        Static HeaterThrottleSleep As Integer
        Static HeaterStartPeriodTime As DateTime


        Do

            Try
                sFSMDebugMessage = ""
                bHeaterFault = False
                ' If another owner holds ThreadProtection, the pass is skipped and tried again
                ' after 10 ms. When IO or the heater is off, the Else branch below sends the
                ' machine back to Init.
                If m_bIOEnabled = True And m_EnableHeater = True Then

                    ' Reserve the state machine to this thread
                    If ThreadProtection(Me.GetType.Name, eThreadProtection.eAcquire) = True Then

                        ' By default each pass waits 30 seconds, which sets the sampling rate for
                        ' all the hold and read states. The states below shorten it when they need
                        ' to.
                        HeaterThrottleSleep = 30000
                        ' A full 48-bit exchange on every pass refreshes the read bits that
                        ' CheckPowerSupply tests later in the same pass.
                        GetAllCpldSerialBits()

                        'Check to see if FindNewCenter was entered from the
                        'TOP during execution of the heater FSM.  If so
                        '"Reset" the heater FSM by checking close to center

                        If m_UseNewCenterState = True Then
                            m_UseNewCenterState = False
                            NextState = NewCenterState
                        End If


                        ' m_TestSetPresent starts False, so the first pass only runs
                        ' CheckPowerSupply. States begin on the next pass, one throttle delay
                        ' later.
                        If m_TestSetPresent = True Then
                            Select Case NextState

                                Case enumHeaterSM.Debug
                                    ' Dummy state used for debug
                                    NextState = enumHeaterSM.Debug

                                Case enumHeaterSM.Init
                                    HeaterFirstPass = False
                                    HeaterCode = ODACommon.enumHeaterCode.OnTarget
                                    HeaterCode = ODACommon.enumHeaterCode.SlightlyLow

                                    '*************************************************************
                                    'InitLow turns on Heater to LOW
                                    'InitHigh turns on Heater to HIGH
                                    'The A/D value is examined to ensure that it is in proper range.
                                    '*************************************************************
                                    sFSMDebugMessage = "Checking Heater Range"
                                    m_FireEvent = True
                                    HeaterThrottleSleep = 10000

                                    NextState = enumHeaterSM.InitLow

                                Case enumHeaterSM.InitLow

                                    ' Each range-check state takes two passes. The first sets the
                                    ' DAC, and the second reads the ADC after the throttle delay
                                    ' has let it respond.
                                    If HeaterFirstPass = False Then

                                        HeaterFirstPass = True
                                        HeaterSetPoint_DAC = 0  'set lowest heater power, test set thermistor should increase
                                        HeaterCode = ODACommon.enumHeaterCode.SlightlyLow
                                        m_FireEvent = True
                                        LogInformation(Now.ToString + vbTab + HeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)

                                    Else

                                        HeaterFirstPass = False

                                        dTempLowHeaterPower = HeaterPower
                                        LogInformation(Now.ToString + vbTab + HeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)
                                        ' With the DAC at 0, an ADC reading above 4 is taken to
                                        ' mean the test set is not answering. The heater is
                                        ' disabled and the check starts again from Init.
                                        If dTempLowHeaterPower > 4 Then
                                            EnableHeater = False
                                            NextState = enumHeaterSM.Init
                                            sFSMDebugMessage = "Error checking low heater range.  Expected ADC value to be <= 4.  ADC value read = " + dTempLowHeaterPower.ToString
                                            LogInformation(Now.ToString + vbTab + sFSMDebugMessage)
                                            m_TestSetPresent = False
                                            RaiseEvent HeaterError(EventLogEntryType.Error, "Unable to get meaningful results from Test Set.  Disabling Heater...", sFSMDebugMessage)
                                        Else
                                            NextState = enumHeaterSM.InitHigh
                                        End If

                                    End If

                                Case enumHeaterSM.InitHigh

                                    If HeaterFirstPass = False Then

                                        HeaterFirstPass = True
                                        HeaterSetPoint_DAC = 255    'set highest heater power, test set thermistor should fall
                                        HeaterCode = ODACommon.enumHeaterCode.SlightlyLow   'these used to be HIGH and LOW codes...
                                        m_FireEvent = True
                                        LogInformation(Now.ToString + vbTab + HeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)

                                    Else

                                        HeaterFirstPass = False

                                        dTempHighHeaterPower = HeaterPower
                                        LogInformation(Now.ToString + vbTab + HeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)
                                        ' With the DAC at 255, a reading below 150 fails the same
                                        ' way as the low check.
                                        If dTempHighHeaterPower < 150 Then
                                            EnableHeater = False
                                            NextState = enumHeaterSM.Init
                                            sFSMDebugMessage = "Error checking high heater range.  Expected ADC value to be >= 150.  ADC value read = " + dTempHighHeaterPower.ToString
                                            LogInformation(Now.ToString + vbTab + sFSMDebugMessage)
                                            m_TestSetPresent = False
                                            RaiseEvent HeaterError(EventLogEntryType.Error, "Unable to get meaningful results from Test Set.  Disabling Heater...", sFSMDebugMessage)
                                        Else

                                            'Set and report high/low A/D limits - LIMIT_HIGH of 140 or less is fine; not close to saturation
                                            m_ADC_Limit_Low = 4
                                            ' The upper limit sits 10 counts below the full-power
                                            ' reading, and the target is the midpoint of 4 and
                                            ' that limit. A reading of 200 gives a limit of 190
                                            ' and a target of 97. A reading of 201 gives 191 and
                                            ' CInt(97.5) = 98, because CInt rounds halves to even.
                                            m_ADC_Limit_High = dTempHighHeaterPower - 10
                                            m_ADC_Target = CInt((4 + m_ADC_Limit_High) / 2)
                                            LogInformation(Now.ToString + vbTab + "Calculated Heater Power (ADC_Target) =" + vbTab + m_ADC_Target.ToString)

                                            'Set and report low heater DAC I/O limit
                                            '************************************************************
                                            'Setup and Report 80 Min Start TimeSlice Hold Delay Values
                                            '80 Minutes is 4800 Seconds
                                            '-or- 4800000 millseconds
                                            '************************************************************

                                            m_StartTime = System.DateTime.Now
                                            m_HoldTime = TimeSpan.FromMinutes(80.0)

                                            HeaterSetPoint_DAC = 255
                                            HeaterCode = ODACommon.enumHeaterCode.InHold

                                            m_FireEvent = True
                                            sFSMDebugMessage = "80 minute warm-up cycle in progress.  Measurements may not be stable during this cycle."
                                            m_UseFastInitialStepSize = False
                                            m_InitialStepSize = 1000
                                            ' With m_initInProgress set, Center exits to InitHold
                                            ' rather than CenterHold. InitHold measures the 80
                                            ' minutes from the m_StartTime set just above, so the
                                            ' time spent centring counts toward the warm-up.
                                            m_initInProgress = True

                                            ' Note that we do not wait until we have 16 samples in the buffer
                                            'before Centering the thermistor.  Rather, we issue the
                                            '"get_HeaterPower" function whenever sufficient time has elapsed
                                            'and stored that value in the differential heater power buffer.
                                            'Calculation of the Differential heater power is also performed
                                            'in the "get_HeaterPower" function.

                                            NextState = enumHeaterSM.Center

                                        End If

                                    End If

                                Case enumHeaterSM.InitHold
                                    dTempHeaterPower = HeaterPower
                                    LogInformation(Now.ToString + vbTab + dTempHeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)

                                    ' m_iaHeaterPowers is kept as a window of the four newest
                                    ' samples: the oldest is dropped before the new one is added.
                                    If m_iaHeaterPowers.Count >= 4 Then
                                        m_iaHeaterPowers.RemoveAt(0)
                                    End If
                                    m_iaHeaterPowers.Add(dTempHeaterPower)
                                    TempTimeSpan = Now.Subtract(m_StartTime)
                                    If TempTimeSpan.TotalSeconds > m_HoldTime.TotalSeconds Then
                                        HeaterCode = ODACommon.enumHeaterCode.OnTarget
                                        m_initInProgress = False
                                        sFSMDebugMessage = "Finished warm-up cycle"
                                        m_FireEvent = True
                                        LogInformation(sFSMDebugMessage)
                                        NextState = enumHeaterSM.ReadHeaterPower
                                    Else
                                        HeaterCode = ODACommon.enumHeaterCode.InHold
                                        NextState = enumHeaterSM.InitHold
                                    End If

                                Case enumHeaterSM.CenterHeaterPower
                                    ' This needs at least two samples in m_iaHeaterPowers. With
                                    ' fewer, min and max are both 0 and the midpoint is 0.
                                    ' FindNewHeaterSetPoint checks the count before choosing this
                                    ' state.
                                    Call ArrayListMinMax(m_iaHeaterPowers, HeaterTempMin, HeaterTempMax)

                                    ' Record middle ADC value in calcHeaterTemp
                                    dTempHeaterPower = CInt((HeaterTempMin + HeaterTempMax) / 2.0)

                                    'Since we know where the heater voltage is, the step size can be
                                    'increased
                                    HeaterSetPoint_DAC = CInt(HeaterSetPoint_DAC + 0.269 * (m_ADC_Target - dTempHeaterPower))

                                    m_StartTime = Now
                                    ' The hold time grows with the size of the jump from the set
                                    ' point saved by FindNewHeaterSetPoint. Going from 120 to 117
                                    ' gives 35 + 2.17 * 3 = 41.51 minutes. Centring runs first,
                                    ' and CenterHold counts from this m_StartTime.
                                    m_HoldTime = TimeSpan.FromMinutes(35 + (2.17 * (Math.Abs(m_OrginalHSP - HeaterSetPoint_DAC))))
                                    HeaterCode = ODACommon.enumHeaterCode.InHold
                                    sFSMDebugMessage = "Moving to hold for " + m_HoldTime.TotalMinutes.ToString + " minutes"
                                    m_FireEvent = True
                                    NextState = enumHeaterSM.Center

                                Case enumHeaterSM.Center
                                    dTempHeaterPower = HeaterPower ' Note that m_HeaterPower contains the average value

                                    ' Record middle ADC value in calcHeaterTemp
                                    HeaterPowerDiff = m_ADC_Target - dTempHeaterPower

                                    If HeaterPowerDiff <= -3 Then   'too low in range, need to increase DAC value
                                        ' A change of direction doubles the delay between
                                        ' one-count DAC steps (1000, 2000, 4000 ms and so on).
                                        ' This only happens after the reading has once been inside
                                        ' the band, because that is what sets
                                        ' m_UseFastInitialStepSize.
                                        If m_UseFastInitialStepSize = True And HeaterDirection = 1 Then
                                            m_InitialStepSize = m_InitialStepSize * 2
                                        End If
                                        HeaterThrottleSleep = m_InitialStepSize
                                        HeaterDirection = -1
                                        ' HeaterStartPeriodTime keeps its value between passes and
                                        ' only changes when the reading leaves the band. Until it
                                        ' is first set it holds the Date default, so a first
                                        ' reading already in the band passes the quiet-time test
                                        ' at once.
                                        HeaterStartPeriodTime = Now
                                    ElseIf HeaterPowerDiff >= 3 Then 'too high in range, need to decrease DAC value
                                        If m_UseFastInitialStepSize = True And HeaterDirection = -1 Then
                                            m_InitialStepSize = m_InitialStepSize * 2
                                        End If
                                        HeaterThrottleSleep = m_InitialStepSize
                                        HeaterDirection = 1
                                        HeaterStartPeriodTime = Now
                                    Else 'within range, should be quiescent
                                        m_UseFastInitialStepSize = True
                                        TempTimeSpan = Now.Subtract(HeaterStartPeriodTime)
                                        ' The quiet time needed grows with the step delay. At a
                                        ' 4000 ms delay the reading must stay in the band from -2
                                        ' to +2 around the target for more than 65 + 4 = 69
                                        ' seconds.
                                        If TempTimeSpan.TotalSeconds > 65 + m_InitialStepSize / 1000 Then 'if we spent too long here (60 seconds b/ meas)
                                            m_UseFastInitialStepSize = False
                                            m_InitialStepSize = 1000
                                            If m_initInProgress = True Then
                                                m_initInProgress = False
                                                NextState = enumHeaterSM.InitHold
                                            Else
                                                NextState = enumHeaterSM.CenterHold
                                            End If
                                            HeaterThrottleSleep = 1000
                                        Else
                                            HeaterThrottleSleep = m_InitialStepSize
                                        End If
                                    End If
                                    ' After eight doublings the delay is 256000 ms, which is over
                                    ' the 240000 limit, so centring stops and moves to the hold
                                    ' state with the delay reset to 1000 ms.
                                    If m_InitialStepSize > 240000 Then 'if we spent too long here (240 seconds)
                                        m_UseFastInitialStepSize = False
                                        m_InitialStepSize = 1000
                                        If m_initInProgress = True Then
                                            m_initInProgress = False
                                            NextState = enumHeaterSM.InitHold
                                        Else
                                            NextState = enumHeaterSM.CenterHold
                                        End If
                                        HeaterThrottleSleep = 1000
                                    Else
                                        HeaterThrottleSleep = m_InitialStepSize
                                    End If

                                    ' Each Center pass moves the DAC by one count. The setter
                                    ' ignores a result outside 0 to 255, so at either end the set
                                    ' point stays where it is.
                                    HeaterSetPoint_DAC = HeaterSetPoint_DAC + HeaterDirection
                                    LogInformation(Now.ToString + vbTab + dTempHeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)
                                    If NextState = enumHeaterSM.CenterHold Or NextState = enumHeaterSM.InitHold Then LogInformation("Entering Hold State!")

                                Case enumHeaterSM.CenterHold 'Wait for heater fan to bring heater to a stable condition

                                    dTempHeaterPower = HeaterPower
                                    LogInformation(Now.ToString + vbTab + dTempHeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)
                                    TempTimeSpan = Now.Subtract(m_StartTime)

                                    If TempTimeSpan.TotalSeconds > m_HoldTime.TotalSeconds Then
                                        sFSMDebugMessage = "Finished Center hold time"
                                        m_FireEvent = True
                                        NextState = enumHeaterSM.ReadHeaterPower
                                        HeaterCode = ODACommon.enumHeaterCode.OnTarget
                                    Else
                                        HeaterCode = ODACommon.enumHeaterCode.InHold
                                        NextState = enumHeaterSM.CenterHold
                                    End If

                                    ' DPO Polarization (ac power) is currently locking to a frequency,
                                    ' therefore the polarization is moving back and forth creating noise.
                                    ' AC power locks to a freq when it cannot reach the set point.

                                Case enumHeaterSM.ReadHeaterPower
                                    ' ReadHeaterPower never changes NextState. The engine stays
                                    ' here, sampling every pass, until FindNewHeaterSetPoint
                                    ' requests a new centre.
                                    dTempHeaterPower = HeaterPower

                                    LogInformation(Now.ToString + vbTab + dTempHeaterPower.ToString + vbTab + HeaterSetPoint_DAC.ToString)
                                    If m_iaHeaterPowers.Count >= 4 Then
                                        m_iaHeaterPowers.RemoveAt(0)
                                    End If
                                    m_iaHeaterPowers.Add(dTempHeaterPower)
                                    If dTempHeaterPower >= m_ADC_Limit_High Then
                                        HeaterCode = ODACommon.enumHeaterCode.SlightlyHigh
                                    ElseIf dTempHeaterPower <= m_ADC_Limit_Low Then
                                        HeaterCode = ODACommon.enumHeaterCode.SlightlyLow
                                    Else ' it is within the target adc heater power range
                                        ' The spread (max minus min) over the last four samples
                                        ' separates a reading that is still moving (more than 20
                                        ' counts) from one that has settled.
                                        If ArrayListMinMax(m_iaHeaterPowers) > 20 Then
                                            ' Settling Fast
                                            HeaterCode = ODACommon.enumHeaterCode.Warming
                                        Else ' We are on target and have settled.
                                            ' Target
                                            HeaterCode = ODACommon.enumHeaterCode.OnTarget
                                        End If
                                    End If

                                Case enumHeaterSM.RPCError
                                    'Do Nothing 
                                    NextState = enumHeaterSM.RPCError

                                Case Else
                                    NextState = enumHeaterSM.Init
                                    HeaterFirstPass = False

                            End Select


                        End If

                        CheckPowerSupply()
                        ' The constructor sets m_DebugBuild to True. In that mode an event goes
                        ' out for every pass that produced a debug message, and m_FireEvent is not
                        ' consulted.
                        If m_DebugBuild Then
                            ' This section of code writes to StatusBox. 
                            If sFSMDebugMessage <> "" Then
                                Console.WriteLine(sFSMDebugMessage)
                                RaiseEvent NewHeaterCode(m_HeaterCode, sFSMDebugMessage)
                            End If

                        Else
                            ' This code is supposed to write to the Status Log File
                            If m_FireEvent Then
                                ' Outside debug mode, NewHeaterCode is raised only when the code
                                ' changed or a state forced m_FireEvent. The flag is cleared here
                                ' so each change is reported once.
                                m_FireEvent = False
                                RaiseEvent NewHeaterCode(m_HeaterCode, sFSMDebugMessage)
                            End If

                        End If

                        ' Release state machine to other threads while throttled
                        ThreadProtection(Me.GetType.Name, eThreadProtection.eRelease)


                    Else
                        ' Short sleep initial time thru 
                        ' prior to acquiring ThreadProtection
                        HeaterThrottleSleep = 10 '10 millisec.

                    End If
                Else
                    ' When IO or the heater is disabled, the machine is held at Init, so
                    ' re-enabling always starts with the full range check.
                    NextState = enumHeaterSM.Init
                    HeaterFirstPass = False
                End If

            Catch ex As System.Threading.ThreadAbortException
                ' Throw away thread abort messages as they are generated when I use the Thread.Abort Function
                Console.WriteLine(ex.ToString)
            Catch ExRPC As ODA_PNAException


                bHeaterFault = True

                Console.WriteLine(ExRPC.ToString)
                Try
                    LogInformation(Now.ToString + vbTab + ExRPC.ToString)
                Catch ex1 As Exception
                    ' do nothing
                End Try

                RaiseEvent HeaterError(EventLogEntryType.Error, "Heater Error", ExRPC.ToString)

                If ExRPC.ToString.IndexOf("RPC") > 0 Or _
                        ExRPC.ToString.IndexOf("remote procedure call") > 0 Then
                    NextState = enumHeaterSM.RPCError
                    ' Also Disable heater in this crash case, 
                    ' Do not let it run hot!

                    EnableHeater = False

                End If

            Catch e As System.Exception


                bHeaterFault = True

                Console.WriteLine(e.ToString)
                Try
                    LogInformation(Now.ToString + vbTab + e.ToString)
                Catch ex1 As Exception
                    ' do nothing
                End Try

                RaiseEvent HeaterError(EventLogEntryType.Error, "Heater Error", e.ToString)

                If e.ToString.IndexOf("RPC") > 0 Or _
                        e.ToString.IndexOf("remote procedure call") > 0 Then
                    NextState = enumHeaterSM.RPCError
                    ' Also Disable heater in this crash case, 
                    ' Do not let it run hot!

                    EnableHeater = False

                End If

            Finally
                ' Only errors other than a thread abort set bHeaterFault. On such an error the
                ' state machine is released, the heater is switched off and the range check
                ' restarts at InitLow. On abort the runtime rethrows after its Catch, which ends
                ' the loop.
                If bHeaterFault Then
                    ThreadProtection(Me.GetType.Name, eThreadProtection.eRelease)
                    NextState = enumHeaterSM.InitLow
                    HeaterFirstPass = False
                    Try
                        EnableHeater = False
                    Catch ex As Exception
                        Console.WriteLine(ex.ToString)
                    End Try
                End If
            End Try

            If m_EnableThread = True Then
                Threading.Thread.Sleep(HeaterThrottleSleep)
            End If

        Loop While m_EnableThread = True
    End Sub
    Public Sub CheckPowerSupply()

        Dim IndexNum As Integer
        Dim Temp As String
        Static PowerSupplyChecks As Integer
        ' A value of 1 on rd_PORT1_OE_PRESENT_L is treated as the test set being unpowered. The
        ' bit comes from the last full exchange, so the caller must refresh it first, as Engine
        ' does.
        Try
            ' Check if Test Set is powered On (rd_PORT1_OE_PRESENT_L)
            If CPLD_SerialReadBit(ODA_READ_ENUM.rd_PORT1_OE_PRESENT_L) = 1 Then
                ' Test Set is NOT powered On
                If NextState <> enumHeaterSM.Init Then
                    ' Loss of the test set is reported once per transition, and not while the
                    ' machine is in Init.
                    If m_TestSetPresent Then
                        ' Power off was detected while heating/cooling 
                        m_TestSetPresent = False
                        For IndexNum = cpld_serial_read_array.GetUpperBound(0) To 0 Step -1
                            Temp = Temp + cpld_serial_read_array(IndexNum).ToString
                        Next
                        Temp = Temp + ", " + (cpld_serial_read_array.GetUpperBound(0) + 1).ToString + " Bits"
                        RaiseEvent HeaterError(EventLogEntryType.Warning, "Unable to detect Test Set.  See Status Log...", "Make sure the Test Set has power and all connections are firmly in place and restart the Optical Dispersion Analyzer.")

                    End If
                End If
            Else
                ' Test Set IS powered On
                If Not m_TestSetPresent Then
                    ' Power on was detected
                    m_TestSetPresent = True

                    ' The first detection after start-up is silent. Every later one, after a loss,
                    ' raises the Information event, because the counter stops at 1.
                    If PowerSupplyChecks >= 1 Then
                        RaiseEvent HeaterError(EventLogEntryType.Information, "Test Set Detected...", "Although the Test Set has been detected, restart the Optical Dispersion Analyzer to ensure that the Test Set is under the proper temperature control.")
                    Else
                        PowerSupplyChecks = PowerSupplyChecks + 1
                    End If
                End If
            End If
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            LogInformation(vbCrLf + "Error in Check Power Supply as follows:" + vbCrLf + ex.ToString)
        End Try

    End Sub
    Public Enum eThreadProtection
        eAcquire = 0
        eRelease = 1
        eRead = 2
        ePreset = 3
    End Enum
    Private Shared m_ThreadProtection As Boolean
    Private Shared m_ProtectionOwner As String
    ''' <summary>
    ''' This is a process-wide flag shared by every instance, guarded by the type lock. The same
    ''' owner may acquire it again. Engine passes the type name as the owner, so every instance of
    ''' this class counts as the same owner.
    ''' </summary>
    Public Function ThreadProtection(ByVal sObjectID As String, ByVal eMode As eThreadProtection) As Boolean
        SyncLock GetType(instAgTestSet)
            ThreadProtection = False
            Select Case eMode
                Case eThreadProtection.eRead
                    Return (m_ThreadProtection)
                Case eThreadProtection.eAcquire
                    If (m_ThreadProtection = False) Or (m_ProtectionOwner = sObjectID) Then
                        m_ThreadProtection = True
                        m_ProtectionOwner = sObjectID
                        Return True
                    End If
                Case eThreadProtection.eRelease
                    ' Only the current owner can release. A release by anyone else is ignored, and
                    ' the result is False.
                    If (m_ProtectionOwner = sObjectID) Then
                        m_ThreadProtection = False
                        m_ProtectionOwner = ""
                    End If
                ' ePreset, or any other mode, clears the flag whoever holds it.
                Case Else
                    m_ThreadProtection = False
                    m_ProtectionOwner = ""
            End Select
        End SyncLock
    End Function
    Private m_HeaterCode As ODACommon.enumHeaterCode
    Private m_FireEvent As Boolean
    Private m_DebugBuild As Boolean
    Private m_TestSetPresent As Boolean
    Private m_EnableHeater, m_EnableThread, m_UseNewCenterState As Boolean
    Private m_HeaterSetPoint, _
                        m_OrginalHSP As Integer
    Private m_iaHeaterPowers As New ArrayList()

    ' ADC values corresponding to heater target range.
    Private m_ADC_Limit_Low As Integer
    Private m_ADC_Limit_High As Integer
    Private m_ADC_Target As Integer

    ' Used to hold time and measure time.
    Private m_StartTime As DateTime
    Private m_HoldTime As TimeSpan

    Private m_initInProgress As Boolean

    Private m_LogFile As String

    Public Sub New(ByVal bEnableHardware As Boolean)       'Testing for Demo
        m_DebugBuild = True
        m_bIOEnabled = bEnableHardware
        m_HeaterCode = ODACommon.enumHeaterCode.OnTarget
        For nCount As Integer = 0 To NUM_CPLDREG_SERIAL_BITS - 1
            cpld_serial_read_array(nCount) = 0
            cpld_serial_write_array(nCount) = 0
        Next
        Try
            m_LogFile = Application.StartupPath + "\TestSetLog.txt"


            ' The log is removed at construction, so each run starts a new file.
            If File.Exists(m_LogFile) Then
                File.SetAttributes(m_LogFile, FileAttributes.Normal)
                File.Delete(m_LogFile)
            End If

        Catch ex As Exception

            Console.WriteLine(ex.ToString)
        End Try
        NextState = enumHeaterSM.Init
        HeaterThread = New Threading.Thread(AddressOf Engine)
        HeaterThread.Name = "Heater Engine"
        HeaterThread.Priority = Threading.ThreadPriority.BelowNormal
        HeaterThread.IsBackground = True
        ' EnableThread is set before Start so that the loop test in Engine is already True on the
        ' first pass. The thread runs in the background at below-normal priority, so it does not
        ' keep the process alive.
        EnableThread = True
        HeaterThread.Start()

    End Sub

    Private Enum enumHeaterSM
        Debug
        Init
        InitLow
        InitHigh
        InitHold
        Center
        CenterHeaterPower
        CenterHold
        ReadHeaterPower
        RPCError
    End Enum
    Public Sub InitODAComm()
        '*****************************************************************
        '* Name: InitiateODAComm
        '*
        '* Procedure Type: Subroutine
        '*
        '* Output Values:(All Cpld Values are in CPLD Serial Input array)
        '*****************************************************************
        Try
            ' Logic and mode are set before the first write. The version read in the log line does
            ' a second full exchange.
            If m_bIOEnabled = True Then
                CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).PortCLogic = AgilentPNA835x.NARearPanelIOLogic.naRearPanelNormalPosLogic
                CType(m_oIODriver, AgilentPNA835x.IHWAuxIO2).PortCMode = AgilentPNA835x.NAPortMode.naPortModeWriteOnly
                pllPutPortCData(0)
                GetAllCpldSerialBits()
                PresetPolScanner()
                LogInformation("CPLD Version =" + vbTab + CPLD_Version.ToString)
            End If
        Catch ex As Exception

            Throw New ODA_Exception(TESTSETERROR, ex.Message)
        End Try


    End Sub
    Public Sub PresetPolScanner()

        ' Scanning is stopped first, then reset is pulsed low, high, low, leaving the scanner
        ' stopped with reset released.
        PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_POL_CL_SCAN_L, 1)  'disable polarization lambda scanning
        PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_POL_CL_RESET_H, 0)  'disable polarization reset
        PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_POL_CL_RESET_H, 1)  'enable polarization reset
        PutSingleCpldSerialBit(ODA_WRITE_ENUM.wr_POL_CL_RESET_H, 0)  'disable polarization reset


    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        'Ensure thread is terminated.
        Try
            ' The thread is stopped before the heater and scanner are switched off, so Engine
            ' cannot turn them back on. IO is disabled only in Finally, after those writes,
            ' because turning it off earlier would make them skip the hardware.
            If Not IsNothing(HeaterThread) Then
                HeaterThread.Abort()
                ' Block waiting for Thread to end.
                HeaterThread.Join()
                HeaterThread = Nothing

            End If
            ' End Heater
            EnableHeater = False
            ' End Auto Scanning
            StopScanner()

            If Not m_iaHeaterPowers Is Nothing Then
                m_iaHeaterPowers.Clear()
                ' FindNewHeaterSetPoint tolerates Nothing here, which leaves it only raising its
                ' Information event after disposal.
                m_iaHeaterPowers = Nothing
            End If

        Catch ex As Exception
            Console.WriteLine("Error in Test Set Cleanup:" + vbCrLf + ex.ToString)
        Finally
            ' For Safety
            NextState = enumHeaterSM.Init
            m_bIOEnabled = False
            HeaterThread = Nothing
            m_oIODriver = Nothing
            GC.SuppressFinalize(Me)
        End Try
    End Sub
End Class
