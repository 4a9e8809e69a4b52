''' <summary>
''' Built from bytes by genDataFormat. It exposes its format type byte and the payload it holds.
''' </summary>
Public Interface ITweDataFormat

    ''' <summary>
    ''' byte に変換する
    ''' </summary>
    Function toByteArray() As Byte()

    ''' <summary>
    ''' byte からの変換
    ''' </summary>
    Function parseByteArray(ByRef b() As Byte) As Boolean


    ''' <summary>
    ''' フォーマットタイプの取得
    ''' </summary>
    ReadOnly Property byFormatType() As Byte

    ''' <summary>
    ''' ペイロード
    ''' </summary>
    ReadOnly Property objPayload() As ITweDataPayload

End Interface
