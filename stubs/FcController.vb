' Stand-in for an FC-series two-axis stage controller, for the tests and the example only: not the device.
' It reads commands from standard input, answers on standard output and writes every command it
' receives to standard error as one line. socat links it to a pseudo-terminal that LanbeBexClass opens:
'   socat pty,raw,echo=0,link=PATH EXEC:"mono FcController.exe [MODEL] [LOCAL|REMOTE|TEACH] [CRLF|CR|LF]"
' Defaults: FC-411, LOCAL, CRLF. A motion takes three steps, one at each "!:" that answers "B".
Module FcController
    Class Axis
        Public Pos As Long
        Public HasPending As Boolean
        Public PendingAbsolute As Boolean
        Public Pending As Long
        Public Moving As Boolean
        Public Start As Long
        Public Target As Long
        Public StepNo As Integer
        Public Speed As Double

        Sub StartMotion(ByVal NewTarget As Long)
            Start = Pos
            Target = NewTarget
            StepNo = 0
            Moving = True
        End Sub

        Sub StepMotion()
            If Not Moving Then Return
            StepNo += 1
            Pos = Start + (Target - Start) * StepNo \ 3
            If StepNo = 3 Then Moving = False
        End Sub
    End Class

    ReadOnly Axes() As Axis = {New Axis, New Axis}
    ReadOnly NmPerPulse As New Dictionary(Of String, Double) From {
        {"FC-911", 1}, {"FC-611", 5}, {"FC-511", 10}, {"FC-411", 50}, {"FC-111", 100}}
    Const Amount As String = "([+-]?)([PFNUMD])([0-9.]+)"
    Dim Model As String = "FC-411"
    Dim Mode As String = "LOCAL"
    Dim Delimiter As String = vbCrLf
    Dim Latched As Boolean

    Sub Main(ByVal args As String())
        For Each arg As String In args
            Select Case arg.ToUpper()
                Case "LOCAL", "REMOTE", "TEACH" : Mode = arg.ToUpper()
                Case "CRLF" : Delimiter = vbCrLf
                Case "CR" : Delimiter = vbCr
                Case "LF" : Delimiter = vbLf
                Case Else : Model = arg
            End Select
        Next
        Dim line As New Text.StringBuilder
        Do
            Dim c As Integer = Console.In.Read()
            If c = -1 OrElse c = 13 OrElse c = 10 Then
                If line.Length > 0 Then
                    Console.Error.WriteLine(line.ToString())
                    Dim answer As String = Serve(line.ToString())
                    If answer IsNot Nothing Then
                        Console.Out.Write(answer & Delimiter)
                        Console.Out.Flush()
                    End If
                    line.Clear()
                End If
                If c = -1 Then Exit Do
            Else
                line.Append(ChrW(c))
            End If
        Loop
    End Sub

    ' The axes a command names: 1, 2, or W (and E) for both.
    Function Named(ByVal Letter As String) As Axis()
        If Letter = "1" Then Return {Axes(0)}
        If Letter = "2" Then Return {Axes(1)}
        Return Axes
    End Function

    Function AnyMoving() As Boolean
        Return Axes(0).Moving OrElse Axes(1).Moving
    End Function

    ' Pulses for an amount in P (pulses), N, U, M (nano-, micro-, millimetres) or D (degrees).
    Function Pulses(ByVal Unit As String, ByVal Value As Double) As Long
        Dim resolution As Double = 50
        NmPerPulse.TryGetValue(Model, resolution)
        Select Case Unit
            Case "N" : Value = Value / resolution
            Case "U" : Value = Value * 1000 / resolution
            Case "M" : Value = Value * 1000000 / resolution
            Case "D" : Value = Value * 1000
        End Select
        Return CLng(Math.Round(Value, MidpointRounding.AwayFromZero))
    End Function

    ' Returns the answer to one command, or Nothing where the controller answers nothing.
    Function Serve(ByVal Cmd As String) As String
        Select Case Cmd
            Case "MODE?" : Return Mode
            Case "MODE:REMOTE" : Mode = "REMOTE" : Return Nothing
            Case "MODEL:" : Return Model
            Case "Q:" : Return String.Format("{0,9},{1,9},{2}", Axes(0).Pos, Axes(1).Pos, If(AnyMoving(), "B", "R"))
            Case "!:"
                If Not AnyMoving() Then Return "R"
                For Each a As Axis In Axes
                    a.StepMotion()
                Next
                Return "B"
        End Select
        Dim m As Match = Regex.Match(Cmd, "^R:([12W])$")
        If m.Success Then
            If Latched OrElse Mode <> "REMOTE" Then Return "NG"
            For Each a As Axis In Named(m.Groups(1).Value)
                a.Pos = 0
            Next
            Return "OK"
        End If
        If Mode <> "REMOTE" Then Return Nothing

        m = Regex.Match(Cmd, "^L:([12WE])$")
        If m.Success Then
            For Each a As Axis In Named(m.Groups(1).Value)
                a.Moving = False
                a.HasPending = False
            Next
            If m.Groups(1).Value = "E" Then Latched = True
            Return Nothing
        End If
        If Cmd = "BEC:" Then Latched = False : Return Nothing

        ' Speeds, then moves: one amount for axis 1 or 2, two for W.
        m = Regex.Match(Cmd, "^([DMA]):([12W])((?:" & Amount & ")+)$")
        If m.Success AndAlso (m.Groups(1).Value = "D" OrElse Not Latched) Then
            Dim axesNamed As Axis() = Named(m.Groups(2).Value)
            Dim amounts As MatchCollection = Regex.Matches(m.Groups(3).Value, Amount)
            If amounts.Count <> axesNamed.Length Then Return Nothing
            For i As Integer = 0 To amounts.Count - 1
                Dim value As Double = Double.Parse(amounts(i).Groups(3).Value, CultureInfo.InvariantCulture)
                If m.Groups(1).Value = "D" Then
                    axesNamed(i).Speed = value
                Else
                    axesNamed(i).HasPending = True
                    axesNamed(i).PendingAbsolute = m.Groups(1).Value = "A"
                    axesNamed(i).Pending = If(amounts(i).Groups(1).Value = "-", -1, 1) * Pulses(amounts(i).Groups(2).Value, value)
                End If
            Next
            Return Nothing
        End If
        If Latched Then Return Nothing

        If Cmd = "G" Then
            For Each a As Axis In Axes
                If a.HasPending Then a.StartMotion(If(a.PendingAbsolute, a.Pending, a.Pos + a.Pending))
                a.HasPending = False
            Next
        End If
        m = Regex.Match(Cmd, "^H:([12W])$")
        If m.Success Then
            For Each a As Axis In Named(m.Groups(1).Value)
                a.StartMotion(0)
            Next
        End If
        m = Regex.Match(Cmd, "^JY:([12W]) ([+-])([0-9H])$")
        If m.Success Then
            Dim jogSpeed As Integer = If(m.Groups(3).Value = "H", 10, CInt(m.Groups(3).Value))
            For Each a As Axis In Named(m.Groups(1).Value)
                a.StartMotion(a.Pos + If(m.Groups(2).Value = "-", -1, 1) * (jogSpeed + 1) * 10)
            Next
        End If
        Return Nothing
    End Function
End Module
