''' <summary>
''' The host's part: with no arguments, reads serial frames from standard input and prints what
''' each holds; with button mask, used mask and PWM 1..4, prints the &amp;H80 command frame for
''' logical ID &amp;H78.
''' </summary>
Module Program

    ''' <summary>
    ''' Exactly six arguments select Send; any other count, none included, reads frames from
    ''' standard input.
    ''' </summary>
    Sub Main(ByVal args() As String)
        If args.Length = 6 Then
            Send(args)
        Else
            Receive()
        End If
    End Sub

    Sub Send(ByVal args() As String)
        ' CUShort throws when an argument is not a number within 0..65535, so bad input ends the
        ' program before any output.
        Dim pwm() As UShort = {CUShort(args(2)), CUShort(args(3)), CUShort(args(4)), CUShort(args(5))}
        Dim payload() As Byte = New ClsDataPayloadStdApp_0x80(CUShort(args(0)), CUShort(args(1)), pwm).toByteArray()
        ' The array is two bytes longer than the payload, since VB bounds are upper indexes: the
        ' logical ID comes first, then the command byte, which ClsDataFormatPalApp reads back to
        ' pick the standard format.
        Dim b(payload.Length + 1) As Byte
        b(0) = &H78
        b(1) = ClsDataPayloadStdApp_0x80._BY_PKT_ID
        payload.CopyTo(b, 2)
        ' The format constructor parses b again and throws if it is rejected.
        Dim p As New ClsDataPresentationAscii(New ClsDataFormatPalApp(b))
        Console.Write(System.Text.Encoding.ASCII.GetString(p.toByteArray()))
    End Sub

    Sub Receive()
        Dim input As IO.Stream = Console.OpenStandardInput()
        Dim p As New ClsDataPresentationAscii
        Dim c As Integer = input.ReadByte()
        While c >= 0
            ' The same parser takes every byte; any state other than ERR or COMPLETE just waits
            ' for the next byte.
            Select Case p.parseByte(CByte(c))
                Case ITweDataPresentation.E_PARSE_STATE.ERR
                    Console.WriteLine("frame dropped")
                Case ITweDataPresentation.E_PARSE_STATE.COMPLETE
                    PrintFrame(p)
            End Select
            c = input.ReadByte()
        End While
    End Sub

    Sub PrintFrame(ByVal p As ClsDataPresentationAscii)
        ' A frame can complete yet have no format when its payload is rejected, as the tests show.
        If IsNothing(p.objFormat) Then
            Console.WriteLine("complete frame with no format")
            Return
        End If
        Console.WriteLine("format type " & p.objFormat.byFormatType)
        Select Case True
            Case TypeOf p.objFormat.objPayload Is ClsDataPayloadStdApp_0x81
                Dim s As ClsDataPayloadStdApp_0x81 = p.objFormat.objPayload
                Console.WriteLine("  &H81 sender " & Hex(s.iAddrSender) & ", LQI " & s.byLQI & ", timestamp " & s.iTimeStamp &
                                  ", voltage " & s.iVolt & ", buttons " & Hex(s.iBtnMask) & ", used " & Hex(s.iBtnUsedMask) &
                                  ", PWM/AD " & s(0) & " " & s(1) & " " & s(2) & " " & s(3))
                Console.Write("  " & p.ToString())
            Case TypeOf p.objFormat.objPayload Is ClsDataPayloadStdApp_0x80
                Dim s As ClsDataPayloadStdApp_0x80 = p.objFormat.objPayload
                Console.WriteLine("  &H80 buttons " & Hex(s.iBtnMask) & ", used " & Hex(s.iBtnUsedMask) &
                                  ", PWM " & s(0) & " " & s(1) & " " & s(2) & " " & s(3))
                Console.Write("  " & p.ToString())
            Case Else
                ' Any other payload is taken as PAL sensors; CType throws for a payload of any
                ' other type.
                For Each e As ClsDataPalSenseElement In CType(p.objFormat.objPayload, ClsDataPayloadPalSensors).Elements
                    Dim line As String = "  sensor " & Hex(e.SensorCode)
                    If e.Ex.HasValue Then line &= ", ex " & Hex(e.Ex.Value)
                    If e.IsError Then
                        line &= ", error " & e.ErrorCode
                    Else
                        ' Data is a typed array whose element type varies, so it is viewed as
                        ' Array to join any of them; error elements have no Data, hence the branch
                        ' above.
                        line &= ", data " & String.Join(" ", CType(e.Data, Array).Cast(Of Object)())
                    End If
                    Console.WriteLine(line)
                Next
        End Select
        Console.WriteLine()
    End Sub

End Module
