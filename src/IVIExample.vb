Imports System.Math
Imports Agilent.Agilent34980A.Interop
Imports Agilent.Agilent34950A.Interop


''' <summary>
''' Form that opens a 34980A through its IVI driver, configures one 34950A bank from the form
''' settings, downloads a trace and starts it.
''' </summary>
Public Class IVIExample

    ' Declare variables.
    Private DataLogger As Agilent.Agilent34980A.Interop.Agilent34980A
    Private IOMod As Agilent.Agilent34950A.Interop.Agilent34950A
    Private connected As Boolean = False
    Private ReturnedData, ClockSource, Drive, ChanWidth, LogicPol, LogicLevel As String
    Private Rate, NCycles, ChNum, BankNum, SlotNum As String
    Private DataValue() As Integer
    Private arraysize As Integer

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on the UI thread.
    ''' </summary>
    <STAThread()> Public Shared Sub Main()
        Application.Run(New IVIExample())
    End Sub

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub


    Private Sub IVIExample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' No code needed here.
    End Sub

    Private Sub RunProgram()
        ' This subroutine transmits the instructions to the 34950A.


        Try

            ' Initialize the connection
            If (Not connected) Then
                OpenPort()
            End If

            ' Drops the first character, which is the slot digit, so "1203" gives channel "203".
            ' Parameters reads ChNum, so this must run before it is called.
            ChNum = ChanNum.Text.Remove(0, 1)
            ' Keeps only the first character, so only slots 1 to 9 can be addressed; "1203" gives
            ' slot "1". Empty text throws here and the Catch ends the program.
            SlotNum = ChanNum.Text.Remove(1, Len(ChanNum.Text) - 1)

            ' Check here to ensure correct module in selected slot.
            ReturnedData = DataLogger.System.CardType(SlotNum)

            ' InStr returns 0 when the card type text does not contain "34950A".
            If InStr(ReturnedData, "34950A") = 0 Then

                MsgBox("Incorrect module in slot " & SlotNum & "; select the correct slot.", vbCritical, "34950A Example Program")
                ' Puts the channel back on slot 1 so the user can retry.
                ChanNum.Text = "1" & ChNum
                Exit Sub

            End If

            ' Check Parameters function; if false (error data) exit
            If Not (Parameters()) Then
                Exit Sub
            End If

            ' Reset the 34950A (32-bit data access card).
            DataLogger.System.CardReset(SlotNum)

            ' Set direction.
            IOMod.Digital.Direction(SlotNum & BankNum) = Agilent34950ADirectionEnum.Agilent34950ADirectionOutput

            ' Set clock source
            If ClockSource = "INTernal" Then

                IOMod.Digital.Handshake.SyncStrobe(SlotNum & BankNum) = Agilent34950AHandshakeStrobeSourceEnum.Agilent34950AHandshakeStrobeSourceInternal

            Else

                IOMod.Digital.Handshake.SyncStrobe(SlotNum & BankNum) = Agilent34950AHandshakeStrobeSourceEnum.Agilent34950AHandshakeStrobeSourceExternal

            End If

            ' Set drive mode (ACTive or OCOL)
            If Drive = "ACTive" Then

                ' Drive, level and polarity are addressed by channel (slot & ChNum, e.g. "1203").
                ' Direction, strobe, width, rate and memory use the bank (slot & BankNum, e.g.
                ' "1201").
                IOMod.Digital.Output.Drive(SlotNum & ChNum) = Agilent34950AHandshakeLineTypeEnum.Agilent34950AHandshakeLineTypeActive

            Else

                IOMod.Digital.Output.Drive(SlotNum & ChNum) = Agilent34950AHandshakeLineTypeEnum.Agilent34950AHandshakeLineTypeOpenCollector

            End If

            ' Set logic level
            IOMod.Digital.Output.VoltLevel(SlotNum & ChNum) = Val(LogicLevel)

            ' Set polarity
            If LogicPol = "NORMal" Then

                IOMod.Digital.Polarity(SlotNum & ChNum) = Agilent34950APolarityEnum.Agilent34950APolarityNormal

            Else

                IOMod.Digital.Polarity(SlotNum & ChNum) = Agilent34950APolarityEnum.Agilent34950APolarityInverted

            End If

            ' Set bank width (byte, word, lword)
            Select Case ChanWidth

                Case "BYTE"

                    IOMod.Digital.Width(SlotNum & BankNum) = Agilent34950AChannelWidthEnum.Agilent34950AChannelWidth8Bit

                Case "WORD"

                    IOMod.Digital.Width(SlotNum & BankNum) = Agilent34950AChannelWidthEnum.Agilent34950AChannelWidth16Bit

                Case "LWORD"

                    IOMod.Digital.Width(SlotNum & BankNum) = Agilent34950AChannelWidthEnum.Agilent34950AChannelWidth32Bit

            End Select

            ' Set the handshake rate
            IOMod.Digital.Handshake.Rate(SlotNum & BankNum) = Val(Rate)

            ' Set the number of cycles (continous or finite).
            If NCycles = "INF" Then

                ' Val("INF") is 0, so INF is sent as a cycle count of 0, which the form labels as
                ' continuous.
                NCycles = "0"

            End If

            IOMod.Digital.Output.Memory.CycleCount(SlotNum & BankNum) = Val(NCycles)

            ' Define the trace.
            Select Case ChanWidth

                Case "BYTE"

                    ' arraysize is the last index, not the count; "1,0,1" gives arraysize 2 and
                    ' three points. The name "trace_name" must match the one selected with
                    ' TraceSelect below.
                    IOMod.Digital.Trace.CreateCustom(SlotNum & ChNum, "trace_name", DataValue, Agilent34950AChannelWidthEnum.Agilent34950AChannelWidth8Bit, arraysize + 1)

                Case "WORD"

                    IOMod.Digital.Trace.CreateCustom(SlotNum & ChNum, "trace_name", DataValue, Agilent34950AChannelWidthEnum.Agilent34950AChannelWidth16Bit, arraysize + 1)

                Case "LWORD"

                    IOMod.Digital.Trace.CreateCustom(SlotNum & ChNum, "trace_name", DataValue, Agilent34950AChannelWidthEnum.Agilent34950AChannelWidth32Bit, arraysize + 1)

            End Select

            ' Select the created trace.
            IOMod.Digital.Output.Memory.TraceSelect(SlotNum & BankNum) = "trace_name"

            ' Enable output mode.
            IOMod.Digital.Output.Memory.Enable(SlotNum & BankNum) = 1

            ' Execute the trace.
            IOMod.Digital.Output.Memory.Start(SlotNum & BankNum)

            ' Check for errors.
            CheckError()
            ' Put focus on exit button.
            EndProg.Focus()

            ' Now let the user know trace has been downloaded and executed.
            MsgBox("Trace Downloaded and excuted!", vbExclamation, "34950A Example Program")

        Catch exp As Exception

            ' Any exception shows its text, and End stops the process at once.
            MsgBox(exp.ToString)
            End

        End Try

    End Sub

    ''' <summary>
    ''' Fills the shared settings from the form and checks them. On bad input it shows a message,
    ''' usually resets the box, and returns False so nothing is sent to the instrument. It relies on
    ''' ChNum and SlotNum already set by RunProgram.
    ''' </summary>
    Function Parameters() As Boolean
        ' This function sets the global variable data retrieved from the text boxes.
        Dim MaxVal As Long
        Dim Imax As Integer
        Dim index As Integer
        Const MaxArraySize = 1000
        ' Holds indices 0 to 1000, so at most 1001 values; a longer list raises an exception and
        ' the Catch ends the program.
        Dim tempDataValue(MaxArraySize) As Integer
        Dim TotalData As String

        ' Below is the error handling section.
        Try

            ' Get data from the GUI.
            ' Get clock source.
            If InternalClock.Checked Then

                ClockSource = "INTernal"

            Else

                ClockSource = "EXTernal"
                ' Only a warning; the run continues without checking that a clock is connected.
                MsgBox("You must provide a clock signal for the External Clock operation!", vbInformation, "34950A Example Program")
            End If

            ' Get polarity.
            If PolNorm.Checked Then

                LogicPol = "NORMal"

            Else

                LogicPol = "INVerted"

            End If

            ' Get drive mode.
            If Active.Checked Then

                Drive = "ACTive"

            Else

                Drive = "OCOLlector"

            End If

            ' Get channel width.
            If ByteSize.Checked Then

                ChanWidth = "BYTE"

            Else

                If WordSize.Checked Then

                    ChanWidth = "WORD"

                Else    ' LWordSize checked.

                    ChanWidth = "LWORD"

                End If

            End If

            ' Get High level.
            LogicLevel = HighLevel.Text
            ' Check for bad data.
            If Val(LogicLevel) < 1.66 Or Val(LogicLevel) > 5 Then

                ' Val reads only the leading number, so text such as "abc" gives 0 and is
                ' rejected.
                MsgBox("Incorrect High Level value entered; use a value between 1.66 and 5.", vbCritical, "Trace Example")
                HighLevel.Text = "5"
                Return (False)

            End If

            ' Get Handshake Rate.
            Rate = HandRate.Text
            ' Check for bad data.
            If Val(Rate) < 10 Or Val(Rate) > 10000000.0 Then

                MsgBox("Incorrect handshake rate value entered; use a value between 10 (10 Hz) and 10e6 (10 MHz).", vbCritical, "Trace Example")
                HandRate.Text = "1e6"
                Return (False)

            End If

            ' Get the number of times the trace should be output.
            NCycles = TraceCycles.Text
            ' Check for bad data.
            If Val(NCycles) < 1 Or Val(NCycles) > 255 Then

                ' Val("INF") is 0 and fails the range test, so INF is let through here; any other
                ' out-of-range text is rejected.
                If NCycles <> "INF" Then

                    MsgBox("Incorrect number of cycles entered; use a value between 1 and 255 or INF (for continous).", vbCritical, "Trace Example")
                    TraceCycles.Text = "INF"
                    Return (False)

                End If

            End If

            ' Get channel number (entered as slot # + channel number).
            ' Check that the correct channel is entered.

            If ByteSize.Checked Then
                ' Check for valid channel.
                If ChNum = "101" Or ChNum = "102" Or ChNum = "103" Or ChNum = "104" Or ChNum = "201" Or ChNum = "202" Or ChNum = "203" Or ChNum = "204" Then

                    ' Valid channel entered.
                    If ChNum = "101" Or ChNum = "102" Or ChNum = "103" Or ChNum = "104" Then

                        ' Byte channels 101 to 104 share bank 101, and 201 to 204 share bank 201.
                        ' The bank is addressed by its first channel.
                        BankNum = "101"

                    Else

                        BankNum = "201"

                    End If

                Else

                    ' Not valid channel for bank.
                    MsgBox("Incorrect channel selected; use channel: s101, s102, s103, s104, s201, s202, s203, or s204 (s = slot number).", vbCritical, "Trace Example")
                    ChanNum.Text = SlotNum & "101"
                    Return (False)

                End If

            End If

            ' The width buttons share one group, so exactly one of these three checks sets
            ' BankNum.
            If WordSize.Checked Then
                ' Check for valid channel.
                If ChNum = "101" Or ChNum = "103" Or ChNum = "201" Or ChNum = "203" Then

                    ' Valid channel entered.
                    If ChNum = "101" Or ChNum = "103" Then

                        BankNum = "101"

                    Else

                        BankNum = "201"

                    End If

                Else

                    ' Not valid channel for bank.
                    MsgBox("Incorrect channel selected; use channel: s101, s103, s201, or s203 (s = slot number).", vbCritical, "Trace Example")
                    ChanNum.Text = SlotNum & "101"
                    Return (False)

                End If

            End If

            If LWordSize.Checked Then
                ' Check for valid channel.
                If ChNum = "101" Or ChNum = "201" Then

                    ' Valid channel entered.
                    If ChNum = "101" Then

                        BankNum = "101"

                    Else

                        BankNum = "201"

                    End If

                Else

                    ' Not valid channel for bank.
                    MsgBox("Incorrect channel selected; use channel: s101or s201 (s = slot number).", vbCritical, "Trace Example")
                    ChanNum.Text = SlotNum & "101"
                    Return (False)

                End If

            End If

            ' Get data to output.
            TotalData = TraceData.Text

            ' Some error checking - no negative values or floating point values should be allowed.
            If InStr(TotalData, "-") Then

                MsgBox("Trace Data includes a negative (-) number; negative values are not allowed.", vbCritical, "34950A Example Program")
                Return (False)

            End If


            If InStr(TotalData, ".") Then

                MsgBox("Trace Data includes a floating-point number; use only integers.", vbCritical, "34950A Example Program")
                Return (False)

            End If

            ' Check for a final comma; if present add a last value of 0.
            If TotalData.Remove(0, TotalData.Length - 1) = "," Then

                ' A trailing comma would leave an empty last value, so "1,0," becomes "1,0,0". The
                ' box is updated so the user sees the added point. An empty box makes the Remove
                ' above throw, ending the program.
                TotalData = TotalData & "0"
                TraceData.Text = TotalData
            End If

            ' Check depnding upon selected channel and bank, for proper data values.
            If ByteSize.Checked Then

                MaxVal = 255

            Else

                If WordSize.Checked Then

                    MaxVal = 65535

                Else

                    ' Capped at Integer.MaxValue because values are stored in Integer arrays.
                    MaxVal = Integer.MaxValue

                End If

            End If

            ' Now put the data into the proper array.
            arraysize = 0
            ' Each pass takes the text before the first comma and then removes it with its comma.
            ' "255,200,0" yields 255, then "200,0", then "0" is left for the last-value step. An
            ' empty field such as "1,,2" reads as 0.
            While InStr(TotalData, ",") <> 0

                Imax = InStr(TotalData, ",")

                If Val(Mid(TotalData, 1, Imax - 1)) > MaxVal Then

                    MsgBox("Trace Data includes an incorrect value (" & Mid(TotalData, 1, Imax - 1) & "); enter the correct data values.", vbCritical, "34950A Example Program")
                    Return (False)

                Else

                    tempDataValue(arraysize) = Val(Mid(TotalData, 1, Imax - 1))

                End If

                arraysize = arraysize + 1
                TotalData = TotalData.Remove(0, Imax)

            End While

            ' Get last data point.
            If Val(TotalData) > MaxVal Then

                MsgBox("Trace Data includes an incorrect value (" & TotalData & "); enter the correct data values.", vbCritical, "34950A Example Program")
                Return (False)

            Else

                tempDataValue(arraysize) = Val(TotalData)

            End If

            ' Sized to arraysize + 1 elements, the count passed to CreateCustom.
            ReDim DataValue(arraysize)

            ' Get data into final global variable.
            For index = 0 To arraysize

                DataValue(index) = tempDataValue(index)

            Next index

            Return (True)

        Catch exp As Exception

            MsgBox(exp.ToString)
            End

        End Try

    End Function

    Sub OpenPort()
        ' This subroutine sets up communication, opens the port
        ' to the 34980A and identifies the 34950A.
        Dim resourceName As String
        Dim optionString As String = "QueryInstrStatus=false, Simulate=false"
        Dim initString As String = "DriverSetup= Model=34980A"

        Try

            ' Open communication.
            DataLogger = New Agilent34980A

            If GPIBType.Checked Then

                ' For example "GPIB0::9" becomes "GPIB0::9::INSTR".
                resourceName = gpibaddr.Text.ToUpper & "::INSTR"


            End If

            If USBType.Checked Then

                resourceName = usbaddr.Text.ToUpper & "::0::INSTR"

            End If

            If LANType.Checked Then

                ' Unlike the GPIB and USB addresses, this text is not upper-cased.
                resourceName = lanaddr.Text & "::inst0::INSTR"

            End If

            ' Initialize the 34980A.
            DataLogger.Initialize(resourceName, True, True, "")

            ' Identify IO module
            IOMod = DataLogger.Personality.Select("Agilent34950A")

            ' Set only after Initialize and Select succeed; while it is true, RunProgram reuses
            ' this session.
            connected = True


        Catch exp As Exception

            MsgBox(exp.ToString)
            End

        End Try

    End Sub

    ''' <summary>
    ''' Reads the instrument error queue until it returns code 0, showing each entry. If any error
    ''' was found, the session is closed and the program ends.
    ''' </summary>
    Sub CheckError()
        Dim myCode As Integer
        Dim myMes As String
        Dim errString As String
        Dim foundErrors As Boolean

        Try

            ' Check for instrument errors.
            DataLogger.Utility.ErrorQuery(myCode, myMes)

            foundErrors = False

            While (myCode <> 0)

                foundErrors = True
                errString = "Error Number: " & myCode.ToString() _
                            & vbLf & "Error Message: " & myMes
                ' Display instrument error messages.
                MsgBox(errString, vbInformation, "34950A Example Program")

                ' Check for another error.
                DataLogger.Utility.ErrorQuery(myCode, myMes)
            End While

            If (foundErrors = True) Then

                ' Close the communication port.
                If connected Then

                    DataLogger.Close()

                End If

                End

            End If

        Catch exp As Exception

            MsgBox(exp.ToString)
            End

        End Try

    End Sub

    Private Sub RunProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RunProg.Click

        RunProgram()

    End Sub

    Private Sub EndProg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndProg.Click

        If connected Then

            DataLogger.Close()

        End If

        End

    End Sub

    ''' <summary>
    ''' CheckedChanged fires for both the cleared and the newly set button. The first call closes
    ''' the session and clears the flag, so the second does nothing. The next Execute reconnects
    ''' with the new address.
    ''' </summary>
    Private Sub GPIBType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GPIBType.CheckedChanged

        If connected Then

            DataLogger.Close()

        End If

        connected = False

    End Sub

    Private Sub USBType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles USBType.CheckedChanged
        If connected Then

            DataLogger.Close()

        End If

        connected = False

    End Sub

    Private Sub LANType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LANType.CheckedChanged
        If connected Then

            DataLogger.Close()

        End If

        connected = False

    End Sub


End Class
