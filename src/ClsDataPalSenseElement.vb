''' <summary>
''' One sensor element of a PAL packet, filled by ClsDataPayloadPalSensors.parseByteArray.
''' </summary>
Public Class ClsDataPalSenseElement

    ''' <summary>
    ''' The format byte's bits 0..2: bits 0..1 give the size (one, two or four bytes, or a
    ''' variable run of bytes) and bit 2 marks a signed value.
    ''' </summary>
    Public Enum E_DATA_TYPE
        Byte_U = 0
        Word_U = 1
        DWord_U = 2
        Hex = 3
        Byte_S = 4
        Word_S = 5
        DWord_S = 6
    End Enum

    Private _bySensorCode As Byte
    Private _byEx As Byte?
    Private _bIsError As Boolean
    Private _byErrorCode As Byte
    Private _objData As Object

    Property SensorCode As Byte
        Set(value As Byte)
            _bySensorCode = value
        End Set
        Get
            Return _bySensorCode
        End Get
    End Property

    ''' <summary>
    ''' The extra header byte, or Nothing when bit 4 of the format byte is clear.
    ''' </summary>
    Property Ex As Byte?
        Set(value As Byte?)
            _byEx = value
        End Set
        Get
            Return _byEx
        End Get
    End Property

    Property IsError As Boolean
        Set(value As Boolean)
            _bIsError = value
        End Set
        Get
            Return _bIsError
        End Get
    End Property

    ''' <summary>
    ''' Bits 0..6 of the format byte of an error element.
    ''' </summary>
    Property ErrorCode As Byte
        Set(value As Byte)
            _byErrorCode = value
        End Set
        Get
            Return _byErrorCode
        End Get
    End Property

    ''' <summary>
    ''' The element's values: Byte(), SByte(), UInt16(), Int16(), UInt32() or Int32(), by data type.
    ''' </summary>
    Property Data As Object
        Set(value As Object)
            _objData = value
        End Set
        Get
            Return _objData
        End Get
    End Property

End Class
