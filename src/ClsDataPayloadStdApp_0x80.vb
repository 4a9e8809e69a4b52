''' <summary>
''' Holds a fixed eleven-byte payload: a marker byte of 1, a button mask byte, a button-use mask
''' byte and four 16-bit PWM values in big-endian order. toByteArray writes that layout from the
''' fields, and parseByteArray reads it back. Parsing clears the fields first, so a rejected buffer
''' leaves zeros and the stored flag off.
''' </summary>
Public Class ClsDataPayloadStdApp_0x80
    Implements ITweDataPayload

    Public Const _BY_PKT_LEN As Byte = &HB
    Public Const _BY_PKT_ID As Byte = &H80

    Private _bStored As Boolean
    Private _iBtnMask As UInt16
    Private _iBtnUseMask As UInt16
    Private _iPWM(3) As UInt16

    Function toByteArray() As Byte() Implements ITweDataPayload.toByteArray

        Dim b(_BY_PKT_LEN - 1) As Byte

        b(0) = &H1
        ' Only the low byte of each mask is written; any higher bits of the UInt16 are dropped.
        b(1) = _iBtnMask And &HFF
        b(2) = _iBtnUseMask And &HFF
        For i = 0 To 3
            ' Each PWM value goes high byte first: &H0123 gives b(3) = &H01 and b(4) = &H23.
            b(3 + i * 2) = (_iPWM(i) And &HFF00) >> 8
            b(4 + i * 2) = _iPWM(i) And &HFF
        Next

        Return b
    End Function

    Function parseByteArray(ByRef b() As Byte) As Boolean Implements ITweDataPayload.parseByteArray

        parseByteArray = False

        clearData()

        ' Longer buffers are accepted; bytes past index 10 are ignored.
        If b.Length >= _BY_PKT_LEN Then
            If b(0) = &H1 Then
                _iBtnMask = b(1)
                _iBtnUseMask = b(2)

                For i = 0 To 3
                    Dim ms As UInt16 = b(3 + i * 2)
                    Dim ls As UInt16 = b(4 + i * 2)
                    _iPWM(i) = (ms << 8) + ls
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
    Sub New(ByVal iBtnMask As UInt16, ByVal iBtnUseMask As UInt16, ByRef iPWM() As UInt16)
        clearData()

        _iBtnMask = iBtnMask
        _iBtnUseMask = iBtnUseMask
        ' The caller's array is kept by reference, so later changes to it show up in this payload;
        ' toByteArray and clearData index 0..3, so it needs at least four elements.
        _iPWM = iPWM

        _bStored = True
    End Sub
    Private Sub clearData()
        _bStored = False
        _iBtnMask = 0
        _iBtnUseMask = 0
        For i = 0 To 3
            _iPWM(i) = 0
        Next
    End Sub
    Property iBtnMask As Integer
        Set(value As Integer)
            _iBtnMask = value
        End Set
        Get
            Return _iBtnMask
        End Get
    End Property
    Property iBtnUsedMask As Integer
        Set(value As Integer)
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
