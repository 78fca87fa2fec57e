Option Strict On
Option Explicit On

Namespace Stubs

    ''' <summary>
    ''' Stand-in: the optical test set on the network analyzer's aux I/O port C, a device. Each
    ''' port write is a nibble: bits 0-1 select the serial device (3 the 48-bit register chain, 2
    ''' the heater ADC, 1 the heater DAC, 0 none), bit 2 is the data line and bit 3 the clock, whose
    ''' rising edges a frame counts from the write that selects a device. The chain latches the six
    ''' control bits and reads back its status with the test set powered; the ADC reads a heater
    ''' power that follows the heater DAC. The data line back is the foot switch input, which reads
    ''' True for a 0 bit.
    ''' </summary>
    Friend Class TestSet

        ''' <summary>
        ''' Read-only chain bits: fan and heater without fault, port 1 and 2 receivers present, port
        ''' 3 absent, C/L-band scanner without fault and present, S-band scanner without fault, and
        ''' version 1.2 from position 32.
        ''' </summary>
        Private Const CHAIN_STATUS As Long = (1L << 16) Or (1L << 20) Or (1L << 22) Or (1L << 23) Or (1L << 25) Or (&H102L << 32)
        Private Const POL_CL_STOPPED_H As Integer = 21

        Private m_Port As Integer
        Private m_Edges As Integer
        Private ReadOnly m_Control(5) As Integer
        Private m_AdcChannel As Integer
        Private m_DacBits As Integer
        Private m_HeaterDac As Integer

        Public Sub Write(ByVal iValue As Integer)
            Dim iSelect As Integer = iValue And 3
            Dim iData As Integer = (iValue >> 2) And 1
            If (m_Port And 3) = 0 Then
                m_Edges = 0
                m_DacBits = 0
            End If
            If iSelect <> 0 And (iValue And 8) <> 0 And (m_Port And 8) = 0 Then
                m_Edges += 1
                Select Case iSelect
                    Case 3
                        If m_Edges <= 6 Then m_Control(m_Edges - 1) = iData
                    Case 2
                        If m_Edges = 4 Then m_AdcChannel = iData
                    Case 1
                        If m_Edges >= 5 And m_Edges <= 12 Then m_DacBits = (m_DacBits << 1) Or iData
                        If m_Edges = 12 Then m_HeaterDac = m_DacBits
                End Select
            End If
            m_Port = iValue
            ' The scanner runs with its reset released and its active-low scan line asserted.
            Bench.ScannerRunning = m_Control(0) = 0 And m_Control(1) = 0
        End Sub

        Public ReadOnly Property FootSwitch As Boolean
            Get
                Dim iBit As Integer
                Select Case m_Port And 3
                    Case 3
                        If m_Edges < 6 Then
                            iBit = m_Control(m_Edges)
                        ElseIf m_Edges = POL_CL_STOPPED_H Then
                            iBit = If(Bench.ScannerRunning, 0, 1)
                        Else
                            iBit = CInt((CHAIN_STATUS >> m_Edges) And 1)
                        End If
                    Case 2
                        ' The value's eight bits follow six zero bits, most significant first.
                        If m_Edges >= 7 Then iBit = (AdcValue() >> (14 - m_Edges)) And 1
                End Select
                Return iBit = 0
            End Get
        End Property

        Private Function AdcValue() As Integer
            If m_AdcChannel = 1 Then Return CInt(Bench.Setting("FanCurrent"))
            Return CInt(Math.Round(Bench.Setting("HeaterFullScale") * m_HeaterDac / 255))
        End Function

    End Class

End Namespace
