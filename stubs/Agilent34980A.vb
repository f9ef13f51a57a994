' Stand-in for the 34980A mainframe's IVI driver (Agilent.Agilent34980A.Interop) and the instrument
' behind it: one mainframe simulated in-process, with the members that IVIExample calls.
Imports System.Text.RegularExpressions

Namespace Agilent.Agilent34980A.Interop

    Public Class Agilent34980A

        ' Slot 1 holds a 34950A, slot 2 a 34921A, slots 3 to 8 are empty ("0").
        Friend ReadOnly Cards() As String = {"0", "34950A", "34921A", "0", "0", "0", "0", "0", "0"}
        ' Card settings by bank address and name ("1201 Rate"), and traces by slot and name ("1 trace_name").
        Friend ReadOnly Settings As New Dictionary(Of String, Object)
        Friend ReadOnly Errors As New Queue(Of Tuple(Of Integer, String))
        Friend Resource As String

        Public ReadOnly Property System As New Agilent34980ASystem With {.Frame = Me}
        Public ReadOnly Property Personality As New Agilent34980APersonality With {.Frame = Me}
        Public ReadOnly Property Utility As New Agilent34980AUtility With {.Frame = Me}

        Public Sub Initialize(resourceName As String, idQuery As Boolean, reset As Boolean, options As String)
            If Not Regex.IsMatch(resourceName, "^(GPIB\d+::\d+|USB\d+::\d+::\d+::[^:<>]+::0|TCPIP\d+::[^:<>]+::inst0)::INSTR$", RegexOptions.IgnoreCase) Then
                Throw New Global.System.Runtime.InteropServices.COMException("No instrument answers at " & resourceName)
            End If
            Resource = resourceName
            If reset Then
                Settings.Clear()
                Errors.Clear()
            End If
        End Sub

        Public Sub Close()
            Resource = Nothing
        End Sub

        ''' <summary>
        ''' True when the address (slot digit first) names slot 1 to 8 holding the model, or any card
        ''' when model is empty; else queues an error, as the instrument does for a refused command.
        ''' </summary>
        Friend Function Found(address As String, model As String) As Boolean
            Dim slot As Integer = Val(Left(address, 1))
            If slot < 1 OrElse slot > 8 Then
                Errors.Enqueue(Tuple.Create(-222, "Data out of range; slot " & address))
                Return False
            End If
            If model <> "" AndAlso Cards(slot) <> model Then
                Errors.Enqueue(Tuple.Create(-241, "Hardware missing; no " & model & " in slot " & slot))
                Return False
            End If
            Return True
        End Function

    End Class

    Public Class Agilent34980ASystem
        Friend Frame As Agilent34980A

        Public Function CardType(slot As String) As String
            Return If(Frame.Found(slot, ""), Frame.Cards(Val(slot)), "0")
        End Function

        Public Sub CardReset(slot As String)
            If Frame.Found(slot, "") Then
                For Each key In Frame.Settings.Keys.Where(Function(k) k.StartsWith(slot)).ToList()
                    Frame.Settings.Remove(key)
                Next
            End If
        End Sub
    End Class

    Public Class Agilent34980APersonality
        Friend Frame As Agilent34980A

        Public Function [Select](name As String) As Agilent34950A.Interop.Agilent34950A
            If name <> "Agilent34950A" Then Throw New ArgumentException("No personality named " & name)
            Return New Agilent34950A.Interop.Agilent34950A With {.Frame = Frame}
        End Function
    End Class

    Public Class Agilent34980AUtility
        Friend Frame As Agilent34980A

        ''' <summary>Hands out and removes the oldest error, or 0 and "No error".</summary>
        Public Sub ErrorQuery(ByRef code As Integer, ByRef message As String)
            Dim oldest = If(Frame.Errors.Count > 0, Frame.Errors.Dequeue(), Tuple.Create(0, "No error"))
            code = oldest.Item1
            message = oldest.Item2
        End Sub
    End Class

End Namespace
