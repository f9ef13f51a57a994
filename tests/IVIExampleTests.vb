''' <summary>
''' Runs the form's jobs through its own controls, with the stand-in in stubs/ as the instrument.
''' </summary>
Public Class IVIExampleTests

    ''' <summary>
    ''' Clicks Execute, closing each message box it opens from a timer, and returns what the
    ''' instrument wrote to standard output.
    ''' </summary>
    Private Shared Function Execute(form As IVIExample) As String
        Dim output As New IO.StringWriter
        Dim before = Console.Out
        ' A Windows Forms timer ticks only while a message loop runs, so during the synchronous
        ' click it fires only inside a modal loop, such as a message box's. Each tick then closes
        ' every open form except the one under test.
        Using closer As New Timer With {.Interval = 200}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f IsNot form).ToList()
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            ' Output is redirected only after the timer starts. It is restored in Finally, so a
            ' click that throws does not leave later tests writing into this StringWriter.
            Console.SetOut(output)
            Try
                form.RunProg.PerformClick()
            Finally
                Console.SetOut(before)
            End Try
        End Using
        Return output.ToString()
    End Function

    <Fact>
    Public Sub Execute_StartsTheTraceOnTheChannelsBank()
        Using form As New IVIExample()
            form.Show()
            Dim started = Execute(form)
            ' These values come from the form's default controls. Bank 1101 is channel 1101 with
            ' its last two digits replaced by 01, which is how the stub keys settings.
            Assert.Contains("GPIB0::9::INSTR bank 1101: trace trace_name = 1,0,1,0,1,0,1,0 started, width 8Bit, rate 1000 Hz", started)
            Assert.Contains("cycle count 0 ", started)

            form.WordSize.Checked = True
            ' Channel 1203 maps to bank 1201 by that same rule. WordSize picks the 16Bit width.
            form.ChanNum.Text = "1203"
            form.TraceCycles.Text = "5"
            started = Execute(form)
            Assert.Contains("bank 1201: trace trace_name = 1,0,1,0,1,0,1,0 started, width 16Bit", started)
            Assert.Contains("cycle count 5 ", started)
        End Using
    End Sub

    <Fact>
    Public Sub SwitchingTheIOType_ConnectsAgainWithTheNewResource()
        Using form As New IVIExample()
            form.Show()
            Assert.Contains("GPIB0::9::INSTR bank 1101", Execute(form))

            form.USBType.Checked = True
            ' The lowercase prefix and short address are typed on purpose. The assert expects the
            ' resource the form builds from them: upper-cased, with ::0::INSTR appended.
            form.usbaddr.Text = "usb0::2391::1287::MY44001234"
            Assert.Contains("USB0::2391::1287::MY44001234::0::INSTR bank 1101", Execute(form))
        End Using
    End Sub

    <Fact>
    Public Sub Parameters_RefuseBadInputAndResetItsBox()
        Using form As New IVIExample()
            form.Show()
            form.WordSize.Checked = True
            ' Each tuple holds a box, a refused text and the text the box must hold afterwards.
            ' Empty output means no trace started.
            For Each refused In {(form.HighLevel, "1.5", "5"), (form.HandRate, "2e7", "1e6"), (form.TraceCycles, "0", "INF"), (form.ChanNum, "1102", "1101")}
                refused.Item1.Text = refused.Item2
                Assert.Equal("", Execute(form))
                Assert.Equal(refused.Item3, refused.Item1.Text)
            Next

            form.ByteSize.Checked = True
            ' With byte width, a negative, fractional or above-255 value is refused.
            For Each trace In {"1,-1", "1,0.5", "1,256", "256,1"}
                form.TraceData.Text = trace
                Assert.Equal("", Execute(form))
            Next

            ' The trailing comma yields a 0 element, and the form writes the parsed list back into
            ' the box.
            form.TraceData.Text = "255,1,"
            Assert.Contains("trace trace_name = 255,1,0 started", Execute(form))
            Assert.Equal("255,1,0", form.TraceData.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SlotWithoutA34950A_IsRefusedAndPutBackOnSlot1()
        Using form As New IVIExample()
            form.Show()
            ' Slot 2 holds a 34921A in the stub, not a 34950A, so nothing starts and the form puts
            ' the channel back on slot 1.
            form.ChanNum.Text = "2203"
            Assert.Equal("", Execute(form))
            Assert.Equal("1203", form.ChanNum.Text)
        End Using
    End Sub

End Class
