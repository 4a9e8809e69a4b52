''' <summary>
''' Encodes and decodes a 21-byte message carrying an application id, link quality, sender and
''' destination addresses, a timestamp, a relay flag, voltage, temperature, button masks and four
''' PWM values. Multi-byte fields are big-endian through the get_/set_BE helpers. Each PWM value is
''' split into a byte at offsets 16..19 plus two bits packed into byte 20, so a round trip keeps
''' bits 2..11, drops the rest, and carries &amp;HFFFF as a special value. parseByteArray clears the
''' fields first and sets the stored flag only for a buffer that is long enough and has bit 0 of
''' byte 1 set.
''' </summary>
Public Class ClsDataPayloadStdApp_0x81
    Implements ITweDataPayload

    Public Const _BY_PKT_LEN As Byte = 21
    Public Const _BY_PKT_ID As Byte = &H81

    Private _bStored As Boolean
    Private _iBtnMask As UInt16
    Private _iBtnUseMask As UInt16
    Private _iPWM(3) As UInt16
    Private _iVolt As UInt16
    'for pelvoto specification
    Private _byPktIdent As Byte
    Private _byLQI As Byte
    Private _iAddrSender As UInt32
    Private _byAddrDst As Byte
    Private _iTimeStamp As UInt16
    Private _byRelayFlg As Byte
    'for original specification
    Private _byCkAppId As Byte
    Private _byTemp As Byte


    Function toByteArray() As Byte() Implements ITweDataPayload.toByteArray

        Dim b(_BY_PKT_LEN - 1) As Byte

        ' Offsets: 0 app id, 1 constant 1, 2 LQI, 3..6 sender, 7 destination, 8..9 timestamp, 10
        ' relay flag, 11..12 voltage, 13 temperature, 14..15 masks, 16..19 PWM high parts, 20 PWM
        ' extra bits.
        b(0) = _byCkAppId
        b(1) = &H1 'fixed at 1
        b(2) = _byLQI
        set_BE_DWORD(_iAddrSender, b, 3)
        b(7) = _byAddrDst
        set_BE_WORD(_iTimeStamp, b, 8)
        b(10) = _byRelayFlg

        set_BE_WORD(iVolt, b, 11)
        b(13) = _byTemp

        b(14) = _iBtnMask
        b(15) = _iBtnUseMask

        Dim index As Integer = 16
        Dim actFlg As Byte = &H0
        For i = 0 To 3
            ' &HFFFF is sent as byte &HFF with both flag bits of its slot set.
            If _iPWM(i) = &HFFFF Then
                actFlg += 3 << (i * 2)
                b(index) = &HFF
            Else
                ' Slot i owns bits 2i..2i+1 of actFlg; e.g. 940 (&H3AC) in slot 0 stores &H3A in
                ' the data byte and 3 in bits 0..1.
                actFlg += (((_iPWM(i) >> 2) And &H3) << ((i * 2) And &H7))
                b(index) = ((_iPWM(i) >> 4) And &HFF)
            End If
            index += 1
        Next

        b(20) = actFlg

        Return b
    End Function

    Function parseByteArray(ByRef b() As Byte) As Boolean Implements ITweDataPayload.parseByteArray

        parseByteArray = False

        clearData()

        If b.Length >= _BY_PKT_LEN Then
            ' Only bit 0 of byte 1 is tested, so any odd value there passes, not just the 1 that
            ' toByteArray writes.
            If (b(1) And &H1) = &H1 Then

                _byCkAppId = b(0)
                _byLQI = b(2)
                _iAddrSender = get_BE_DWORD(b, 3)
                _byAddrDst = b(7)
                _iTimeStamp = get_BE_WORD(b, 8)
                _byRelayFlg = b(10)

                _iVolt = get_BE_WORD(b, 11)
                _byTemp = b(13)

                _iBtnMask = b(14)
                _iBtnUseMask = b(15)

                Dim idx As Integer = 16

                For i = 0 To 3
                    ' Pulls slot i's two flag bits and shifts them back to bits 2..3.
                    Dim tmp As UInt16 = (b(20) >> ((i * 2) And &H7)) And &H3
                    tmp = (tmp << 2)
                    ' An &HFF byte decodes to &HFFFF whatever the flag bits hold.
                    If b(idx) = &HFF Then
                        _iPWM(i) = &HFFFF
                    Else
                        ' Rebuilds the value: &H3A << 4 plus 3 << 2 gives &H3AC again, while
                        ' original bits 0..1 come back as 0.
                        _iPWM(i) = (CUShort(b(idx)) << 4) + tmp
                    End If
                    idx += 1
                Next

                parseByteArray = True
                _bStored = True
            End If

        End If

    End Function

    Function getCmdId() As Byte Implements ITweDataPayload.getCmdId
        Return _BY_PKT_ID
    End Function
    'constructor 解析用
    Sub New()
        clearData()
    End Sub

    Sub New(ByRef _b() As Byte)
        parseByteArray(_b)
        If Not _bStored Then
            Throw New Exception
        End If
    End Sub
    Private Sub clearData()
        _bStored = False
        _iBtnMask = 0
        _iBtnUseMask = 0
        _iVolt = 0
        For i = 0 To 3
            _iPWM(i) = 0
        Next
        _byPktIdent = 0
        _byLQI = 0
        _iAddrSender = 0
        _byAddrDst = 0
        _iTimeStamp = 0
        _byRelayFlg = 0
    End Sub
    Property byRelayFlg As Byte
        Set(value As Byte)
            _byRelayFlg = value
        End Set
        Get
            Return _byRelayFlg
        End Get
    End Property
    Property iTimeStamp As UInt16
        Set(value As UInt16)
            _iTimeStamp = value
        End Set
        Get
            Return _iTimeStamp
        End Get
    End Property
    Property byAddrDst As Byte
        Set(value As Byte)
            _byAddrDst = value
        End Set
        Get
            Return _byAddrDst
        End Get
    End Property
    Property iAddrSender As UInt32
        Set(value As UInt32)
            _iAddrSender = value
        End Set
        Get
            Return _iAddrSender
        End Get
    End Property
    Property byLQI As Byte
        Set(value As Byte)
            _byLQI = value
        End Set
        Get
            Return _byLQI
        End Get
    End Property
    Property byPktIdent As Byte
        Set(value As Byte)
            _byPktIdent = value
        End Set
        Get
            Return _byPktIdent
        End Get
    End Property

    Property iVolt As UInt16
        Set(value As UInt16)
            _iVolt = value
        End Set
        Get
            Return _iVolt
        End Get
    End Property

    Property iBtnMask As UInt16
        Set(value As UInt16)
            _iBtnMask = value
        End Set
        Get
            Return _iBtnMask
        End Get
    End Property
    Property iBtnUsedMask As UInt16
        Set(value As UInt16)
            _iBtnUseMask = value
        End Set
        Get
            Return _iBtnUseMask
        End Get
    End Property
    Default Property ausPWM(ByVal i As Integer) As UInt16
        Set(value As UInt16)
            _iPWM(i) = value
        End Set
        Get
            Return _iPWM(i)
        End Get
    End Property

End Class
