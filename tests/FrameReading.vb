''' <summary>
''' Feeds a frame to ClsDataPresentationAscii byte by byte, as the host reads a serial stream.
''' </summary>
Module FrameReading
    Function ReadFrame(ByVal frame As String) As ClsDataPresentationAscii
        Dim p As New ClsDataPresentationAscii
        Dim state As ITweDataPresentation.E_PARSE_STATE
        For Each c As Byte In System.Text.Encoding.ASCII.GetBytes(frame & vbCr)
            state = p.parseByte(c)
        Next
        Assert.Equal(ITweDataPresentation.E_PARSE_STATE.COMPLETE, state)
        Return p
    End Function
End Module
