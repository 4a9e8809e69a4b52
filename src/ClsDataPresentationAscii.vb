''' <summary>
''' Turns a byte stream of ASCII-hex frames into data-format objects and back. A frame is ':'
''' followed by hexadecimal digit pairs, the last pair being a checksum chosen so that all decoded
''' bytes sum to zero modulo 256, then CR LF. parseByte is fed one byte at a time and keeps its
''' progress between calls in the state, previous byte, length and running-sum fields. On a good
''' checksum it hands the bytes without the checksum to genDataFormat and records the time.
''' toByteArray builds the same frame from the held format object's bytes.
''' </summary>
Public Class ClsDataPresentationAscii
    Implements ITweDataPresentation 'single defining, understand serial stream and complete packet


    'single 1 byte format
    Private _dataFormat As ITweDataFormat
    'variables for parse
    Private _abyInput(1024) As Byte
    Private _bPrev As Byte
    Private _iLen As Integer
    Private _iLrc As Integer
    Private _eState As ITweDataPresentation.E_PARSE_STATE
    Private _bStored As Boolean
    Private _timeGot As DateTime


    'interface ITweDataPresentation.parseByte
    Public Function parseByte(b As Byte) As ITweDataPresentation.E_PARSE_STATE Implements ITweDataPresentation.parseByte
        ' A finished or failed frame is dropped at the next byte, so the LF after CR, or any stray
        ' bytes, are ignored until a new ':' arrives.
        If _eState = ITweDataPresentation.E_PARSE_STATE.ERR Or _eState = ITweDataPresentation.E_PARSE_STATE.COMPLETE Then
            _eState = ITweDataPresentation.E_PARSE_STATE.EMPTY
        End If
        '
        Select Case (_eState)
            Case ITweDataPresentation.E_PARSE_STATE.EMPTY
                ' ':' starts a frame and resets the decoded length and the running sum.
                If b = Asc(":") Then _eState = ITweDataPresentation.E_PARSE_STATE.READPAYLOAD1 : _iLen = 0 : _iLrc = 0
                'chksum result should be 0
            Case ITweDataPresentation.E_PARSE_STATE.READPAYLOAD1
                ' This state expects the first digit of a pair; CR ends the frame here, and any
                ' other byte is held in _bPrev until the second digit arrives.
                If b = 13 Then
                    _eState = ITweDataPresentation.E_PARSE_STATE.READFOTTER

                Else
                    _eState = ITweDataPresentation.E_PARSE_STATE.READPAYLOAD2
                End If
            Case ITweDataPresentation.E_PARSE_STATE.READPAYLOAD2
                ' The buffer holds 1025 decoded bytes; one more pair sets ERR instead of writing
                ' past the end.
                If _iLen >= _abyInput.Length Then
                    _eState = ITweDataPresentation.E_PARSE_STATE.ERR
                    Exit Select
                End If
                Try
                    ' Joins the held digit with this one, so '4' then '1' gives &H41; a non-hex
                    ' character throws and sets ERR.
                    _abyInput(_iLen) = Convert.ToByte(Convert.ToChar(_bPrev) & Convert.ToChar(b), 16)
                    _iLrc += _abyInput(_iLen)
                    _iLen += 1
                    _eState = ITweDataPresentation.E_PARSE_STATE.READPAYLOAD1
                Catch
                    _eState = ITweDataPresentation.E_PARSE_STATE.ERR
                End Try

        End Select
        If _eState = ITweDataPresentation.E_PARSE_STATE.READFOTTER Then
            'check Lev2 fotter = CHKSUM 00 here
            If _iLen < 1 Then
                _eState = ITweDataPresentation.E_PARSE_STATE.ERR
            ElseIf (_iLrc And &HFF) = &H0 Then
                ' Upper bound _iLen - 2 leaves the trailing checksum byte out of what
                ' genDataFormat receives.
                Dim tmpByteArray(_iLen - 1 - 1) As Byte '1byte+ payload
                Array.Copy(_abyInput, 0, tmpByteArray, 0, _iLen - 1)
                _dataFormat = genDataFormat(tmpByteArray)
                _timeGot = Now
                _eState = ITweDataPresentation.E_PARSE_STATE.COMPLETE
            Else
                _eState = ITweDataPresentation.E_PARSE_STATE.ERR
                ' Works out the checksum the frame should have carried, from the sum without its
                ' last byte, and shows it in a message box.
                Dim vlrc As Byte = (&H0 - (_iLrc - _abyInput(_iLen - 1))) And &HFF
                MsgBox("LRC should be &H" & Hex(vlrc))
            End If
        End If
        ' Kept so the next pairing step can combine it with the following digit.
        _bPrev = b
        Return _eState
    End Function
    'interface ITweDataPresentation.toByteArray
    Public Function toByteArray() As Byte() Implements ITweDataPresentation.toByteArray
        Dim tmpRlt As Byte() = Nothing
        If Not IsNothing(_dataFormat) Then
            'for level 1 , apply ascii presentation
            Dim tmpByteArray As Byte() = _dataFormat.toByteArray()
            If IsArray(tmpByteArray) AndAlso tmpByteArray.Length > 0 Then

                ' Room for ':', two digits per byte, two checksum digits and CR LF: two payload
                ' bytes give 9.
                Dim tmpRltArray(tmpByteArray.Length * 2 + 5 - 1) As Byte
                tmpRltArray(0) = Asc(":") 'ascii code for :

                Dim lrc As Byte = &H0 'this is for chksum

                Dim index As Integer = 1 'starting index
                '3bytes for fotter(lrc + crlf
                For i As Integer = 0 To tmpByteArray.Length - 1
                    lrc = (lrc + CInt(tmpByteArray(i))) And &HFF
                    Dim hexMS As Byte = (tmpByteArray(i) And &HF0) >> 4
                    Dim hexLS As Byte = tmpByteArray(i) And &HF
                    ' Hex of a nibble is one uppercase digit, stored as its ASCII code.
                    tmpRltArray(index) = CByte(Asc(Hex(hexMS)))
                    tmpRltArray(index + 1) = CByte(Asc(Hex(hexLS)))
                    index += 2
                Next

                ' Two's complement of the running sum: a sum of &H81 gives &H7F, the value
                ' parseByte needs for a zero total.
                lrc = ((Not lrc) + 1) And &HFF

                Dim hexMS_lrc As Byte = (lrc And &HF0) >> 4
                Dim hexLS_lrc As Byte = lrc And &HF
                tmpRltArray(index) = CByte(Asc(Hex(hexMS_lrc)))
                tmpRltArray(index + 1) = CByte(Asc(Hex(hexLS_lrc)))
                index += 2

                tmpRltArray(index) = 13
                tmpRltArray(index + 1) = 10

                tmpRlt = tmpRltArray

            End If
        End If
        ' Nothing when no format object is held or it yields no bytes.
        Return tmpRlt
    End Function

    Private Sub clearData()
        _dataFormat = Nothing
        _iLen = 0
        _bStored = False
        _eState = ITweDataPresentation.E_PARSE_STATE.EMPTY
    End Sub

    Sub New()
        clearData()
    End Sub
    Sub New(ByRef b() As Byte)
        clearData()
        For i As Integer = 0 To b.Length - 1
            ' Stops at the first complete frame; bytes after it are not read.
            If parseByte(b(i)) = ITweDataPresentation.E_PARSE_STATE.COMPLETE Then Exit For

        Next


    End Sub

    Sub New(ByRef fmt As ITweDataFormat)
        clearData()
        _dataFormat = fmt
        ' A wrapped format counts as complete, so a later parseByte call starts from the empty
        ' state.
        _bStored = True
        _eState = ITweDataPresentation.E_PARSE_STATE.COMPLETE
    End Sub

    ReadOnly Property objFormat As ITweDataFormat Implements ITweDataPresentation.objFormat
        Get
            Return _dataFormat
        End Get
    End Property
    Public Property timeGot As Date Implements ITweDataPresentation.timeGot

        Set(value As DateTime)
            _timeGot = value
        End Set
        Get
            Return _timeGot
        End Get


    End Property
    Public Overrides Function ToString() As String
        ' Without a frame to write, only the time is given.
        Dim b() As Byte = If(toByteArray(), New Byte() {})
        Return System.Text.Encoding.ASCII.GetString(b) + " (" + _timeGot.ToString + ")"
    End Function

End Class
