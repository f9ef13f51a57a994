' Stand-in for the 34950A digital I/O card's IVI personality (Agilent.Agilent34950A.Interop): it keeps
' the settings and traces in the simulated 34980A of Agilent34980A.vb and writes a started trace to
' standard output.
Namespace Agilent.Agilent34950A.Interop

    Public Enum Agilent34950ADirectionEnum
        Agilent34950ADirectionOutput
    End Enum

    Public Enum Agilent34950AHandshakeStrobeSourceEnum
        Agilent34950AHandshakeStrobeSourceInternal
        Agilent34950AHandshakeStrobeSourceExternal
    End Enum

    Public Enum Agilent34950AHandshakeLineTypeEnum
        Agilent34950AHandshakeLineTypeActive
        Agilent34950AHandshakeLineTypeOpenCollector
    End Enum

    Public Enum Agilent34950APolarityEnum
        Agilent34950APolarityNormal
        Agilent34950APolarityInverted
    End Enum

    Public Enum Agilent34950AChannelWidthEnum
        Agilent34950AChannelWidth8Bit
        Agilent34950AChannelWidth16Bit
        Agilent34950AChannelWidth32Bit
    End Enum

    ''' <summary>
    ''' Base of the personality's parts: keeps a setting of a channel under the channel's bank (1203
    ''' under 1201), on a slot that holds a 34950A.
    ''' </summary>
    Public MustInherit Class Agilent34950APart
        Friend Frame As Agilent34980A.Interop.Agilent34980A

        Friend Sub Put(channel As String, name As String, value As Object)
            If Frame.Found(channel, "34950A") Then Frame.Settings(Left(channel, 2) & "01 " & name) = value
        End Sub

        Friend Function Read(bank As String, name As String) As Object
            Dim value As Object = Nothing
            Frame.Settings.TryGetValue(bank & " " & name, value)
            ' An enum member is shown without its type's prefix: Agilent34950APolarityNormal gives Normal.
            Return If(TypeOf value Is [Enum], value.ToString().Substring(value.GetType().Name.Length - 4), value)
        End Function
    End Class

    Public Class Agilent34950A
        Inherits Agilent34950APart

        Public ReadOnly Property Digital As Agilent34950ADigital
            Get
                Return New Agilent34950ADigital With {.Frame = Frame}
            End Get
        End Property
    End Class

    Public Class Agilent34950ADigital
        Inherits Agilent34950APart

        Public ReadOnly Property Handshake As Agilent34950AHandshake
            Get
                Return New Agilent34950AHandshake With {.Frame = Frame}
            End Get
        End Property

        Public ReadOnly Property Output As Agilent34950AOutput
            Get
                Return New Agilent34950AOutput With {.Frame = Frame}
            End Get
        End Property

        Public ReadOnly Property Trace As Agilent34950ATrace
            Get
                Return New Agilent34950ATrace With {.Frame = Frame}
            End Get
        End Property


        Public WriteOnly Property Direction(channel As String) As Agilent34950ADirectionEnum
            Set(value As Agilent34950ADirectionEnum)
                Put(channel, "Direction", value)
            End Set
        End Property

        Public WriteOnly Property Polarity(channel As String) As Agilent34950APolarityEnum
            Set(value As Agilent34950APolarityEnum)
                Put(channel, "Polarity", value)
            End Set
        End Property

        Public WriteOnly Property Width(channel As String) As Agilent34950AChannelWidthEnum
            Set(value As Agilent34950AChannelWidthEnum)
                Put(channel, "Width", value)
            End Set
        End Property
    End Class

    Public Class Agilent34950AHandshake
        Inherits Agilent34950APart

        Public WriteOnly Property SyncStrobe(channel As String) As Agilent34950AHandshakeStrobeSourceEnum
            Set(value As Agilent34950AHandshakeStrobeSourceEnum)
                Put(channel, "SyncStrobe", value)
            End Set
        End Property

        Public WriteOnly Property Rate(channel As String) As Double
            Set(value As Double)
                Put(channel, "Rate", value)
            End Set
        End Property
    End Class

    Public Class Agilent34950AOutput
        Inherits Agilent34950APart

        Public ReadOnly Property Memory As Agilent34950AMemory
            Get
                Return New Agilent34950AMemory With {.Frame = Frame}
            End Get
        End Property


        Public WriteOnly Property Drive(channel As String) As Agilent34950AHandshakeLineTypeEnum
            Set(value As Agilent34950AHandshakeLineTypeEnum)
                Put(channel, "Drive", value)
            End Set
        End Property

        Public WriteOnly Property VoltLevel(channel As String) As Double
            Set(value As Double)
                Put(channel, "VoltLevel", value)
            End Set
        End Property
    End Class

    Public Class Agilent34950AMemory
        Inherits Agilent34950APart

        Public WriteOnly Property CycleCount(channel As String) As Integer
            Set(value As Integer)
                Put(channel, "CycleCount", value)
            End Set
        End Property

        Public WriteOnly Property TraceSelect(channel As String) As String
            Set(value As String)
                Put(channel, "TraceSelect", value)
            End Set
        End Property

        Public WriteOnly Property Enable(channel As String) As Boolean
            Set(value As Boolean)
                Put(channel, "Enable", value)
            End Set
        End Property

        ''' <summary>Starts the selected trace on an enabled bank: writes one line naming what runs.</summary>
        Public Sub Start(bank As String)
            If Not Frame.Found(bank, "34950A") Then Return
            Dim name = Read(bank, "TraceSelect")
            Dim values As Object = Nothing
            If Read(bank, "Direction") <> "Output" OrElse Not CBool(Read(bank, "Enable")) OrElse Not Frame.Settings.TryGetValue(Left(bank, 1) & " " & name, values) Then
                Frame.Errors.Enqueue(Tuple.Create(-221, "Settings conflict; no trace enabled for output on " & bank))
                Return
            End If
            ' In this stub, starting a trace only writes this one line to standard output, while
            ' the real driver has the card drive the pattern on the bank's lines, so a test can
            ' only check the settings echoed here.
            Console.WriteLine("{0} bank {1}: trace {2} = {3} started, width {4}, rate {5} Hz, clock {6}, drive {7}, level {8} V, polarity {9}, cycle count {10} (0 = continuous)",
                              Frame.Resource, bank, name, String.Join(",", CType(values, Integer())), Read(bank, "Width"), Read(bank, "Rate"),
                              Read(bank, "SyncStrobe"), Read(bank, "Drive"), Read(bank, "VoltLevel"), Read(bank, "Polarity"), Read(bank, "CycleCount"))
        End Sub
    End Class

    Public Class Agilent34950ATrace
        Inherits Agilent34950APart

        ''' <summary>Keeps the first count values under the trace's name on the channel's card.</summary>
        Public Sub CreateCustom(channel As String, name As String, data() As Integer, width As Agilent34950AChannelWidthEnum, count As Integer)
            ' The width argument is ignored in this stub and the pattern is only kept in the
            ' simulated frame's settings, cut to count values, whereas the real driver sends it to
            ' the card's memory.
            If Frame.Found(channel, "34950A") Then Frame.Settings(Left(channel, 1) & " " & name) = data.Take(count).ToArray()
        End Sub
    End Class

End Namespace
