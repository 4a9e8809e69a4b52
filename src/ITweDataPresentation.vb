''' <summary>
''' プレゼンテーション
''' </summary>
Public Interface ITweDataPresentation

    ''' <summary>
    ''' バイト列に変換
    ''' </summary>
    Function toByteArray() As Byte()

    ''' <summary>
    ''' パースする
    ''' </summary>
    Function parseByte(ByVal b As Byte) As E_PARSE_STATE

    ''' <summary>
    ''' フォーマット
    ''' </summary>
    ReadOnly Property objFormat() As ITweDataFormat

    ''' <summary>
    ''' 時刻
    ''' </summary>
    Property timeGot() As Date
#Region "enum"

    ''' <summary>
    ''' 解析ステート
    ''' </summary>
    Enum E_PARSE_STATE
        ''' <summary>
        ''' parseByte takes one byte per call and returns one of these states. Values count from 0
        ''' in declaration order, so inserting a member shifts every later value.
        ''' </summary>
        EMPTY
        READHEADER
        READHEADER1
        READHEADER2
        READPAYLOAD
        READPAYLOAD1
        READPAYLOAD2
        READLEN
        READLEN1
        READLEN2
        READCHECKSUM
        READCHECKSUM1
        READCHECKSUM2
        READFOTTER
        READFOTTER1
        READFOTTER2
        COMPLETE
        ERR
    End Enum

#End Region

End Interface
