''' <summary>
''' genDataPayloadStdApp builds these for command bytes &amp;H80 and &amp;H81, and genDataPayloadPAL
''' builds the PAL ones.
''' </summary>
Public Interface ITweDataPayload

    ''' <summary>
    ''' バイト列に変換する
    ''' </summary>
    Function toByteArray() As Byte()

    ''' <summary>
    ''' バイト列から変換する
    ''' </summary>
    Function parseByteArray(ByRef b() As Byte) As Boolean

    ''' <summary>
    ''' データのフォーマットを調査する
    ''' </summary>
    ''' <remarks>基本的に 1 バイト目からフォーマットを調べる</remarks>
    Function getCmdId() As Byte

End Interface
