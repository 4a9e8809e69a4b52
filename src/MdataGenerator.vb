''' <summary>
''' Builds payload, format and presentation objects from received byte arrays, and reads and writes
''' big-endian 16- and 32-bit values at a given offset. The standard-app payload builder and the
''' format builder return Nothing instead of raising when a constructor throws. The PAL payload
''' builder lets constructor exceptions reach the caller. Presentation objects are created without a
''' format, since the format is reused rather than fixed at creation.
''' </summary>
Module MDataGenerator

    Public Const twePayloadFmtTypeSimple As Byte = &H1
    Public Const twePayloadFmtTypePal As Byte = &H2

    ''' <summary>
    ''' 標準アプリケーションのペイロードエレメントを 1 個生成する。
    ''' </summary>
    Public Function genDataPayloadStdApp(ByRef b() As Byte, ByVal cmd As Byte) As ITweDataPayload
        ' Any cmd other than the two packet IDs below falls through and returns Nothing, and a
        ' constructor that throws on a malformed array also yields Nothing, so callers must check
        ' the result.
        Dim objRet As ITweDataPayload = Nothing
        Select Case cmd
            Case ClsDataPayloadStdApp_0x80._BY_PKT_ID
                Try
                    objRet = New ClsDataPayloadStdApp_0x80(b)
                Catch ex As Exception

                End Try
            Case ClsDataPayloadStdApp_0x81._BY_PKT_ID
                Try
                    objRet = New ClsDataPayloadStdApp_0x81(b)
                Catch ex As Exception

                End Try
        End Select


        Return objRet
    End Function

    ''' <summary>
    ''' PAL 測定データのペイロードエレメントを生成する。1 個生成する。
    ''' </summary>
    Public Function genDataPayloadPAL(ByRef b() As Byte) As ITweDataPayload
        ' With no Try here, a constructor exception reaches the caller.
        Return New ClsDataPayloadPalSensors(b)
    End Function


    ''' <summary>
    ''' フォーマットを作成する。 1 個生成する。
    ''' </summary>
    Public Function genDataFormat(ByRef b() As Byte) As ITweDataFormat

        Dim objRet As ITweDataFormat = Nothing

        ' An empty array or a first byte of &HF0 or above gives Nothing.
        If b.Length > 0 AndAlso b(0) < &HF0 Then
            ' A throwing constructor leaves objRet as Nothing, the same result as a rejected first
            ' byte.
            Try

                '標準アプリケーションのフォーマット
                objRet = New ClsDataFormatPalApp(b)

            Catch ex As Exception

            End Try

        End If

        Return objRet
    End Function

    ''' <summary>
    ''' プレゼンテーションを作成する。フォーマットは毎回使い回しに成るため、
    ''' プレゼンテーション生成時点でフォーマットを指定する方法は使用しない。
    ''' </summary>
    Public Function genDataPresentation() As ITweDataPresentation

        Return New ClsDataPresentationAscii

    End Function

    Public Function genDataPresentation(ByRef b() As Byte) As ITweDataPresentation

        Return New ClsDataPresentationAscii(b)

    End Function

    ''' <summary>
    ''' ビッグエンディアンの数字 DWORD(4 bytes unsigned integer) を取得する。
    ''' </summary>
    ''' <param name="idx">開始位置</param>
    Public Function get_BE_DWORD(ByRef b() As Byte, ByVal idx As Integer) As UInt32

        '上位バイトを変換する。
        Dim dw3 As UInt32 = b(idx + 0)
        Dim dw2 As UInt32 = b(idx + 1)
        Dim dw1 As UInt32 = b(idx + 2)
        Dim dw0 As UInt32 = b(idx + 3)

        ' Bytes &H12 &H34 &H56 &H78 starting at idx combine as &H12000000 + &H340000 + &H5600 +
        ' &H78 = &H12345678. The sum never carries because each part occupies its own byte, and
        ' idx+3 must lie inside b.
        Dim num_high As UInt32 = dw3 << (8 * 3)
        Dim num_mid1 As UInt32 = dw2 << (8 * 2)
        Dim num_mid2 As UInt32 = dw1 << (8 * 1)
        Dim num_low As UInt32 = dw0

        Return num_high + num_mid1 + num_mid2 + num_low
    End Function

    Public Function get_BE_WORD(ByRef b() As Byte, ByVal idx As Integer) As UInt16

        Dim w1 As UInt16 = b(idx + 0)
        Dim w0 As UInt16 = b(idx + 1)

        ' Bytes &H01 &H02 give &H0100 + &H02 = &H0102 (258), and the sum is at most &HFFFF, so it
        ' fits the UInt16 return.
        Dim num_high As UInt32 = w1 << (8 * 1)
        Dim num_low As UInt16 = w0

        Return num_high + num_low
    End Function

    ''' <summary>
    ''' WORD を short に変換する。
    ''' </summary>
    Public Function conv_WORD_TO_SHORT(ByVal Number As UInt16) As Object
        ' Values from &H8000 up map to negative, so &HFFFF gives -1. The boxed result is Integer
        ' when negative and UInt16 otherwise.
        If Number >= &H8000 Then
            Return ((&H10000 - Number) * -1)
        Else
            Return Number
        End If
    End Function

    ''' <summary>
    ''' DWORD を Integer に変換する。
    ''' </summary>
    Public Function conv_DWORD_TO_Integer(ByVal Number As UInt32) As Object
        If Number >= &H80000000UI Then
            ' &H100000000 is a Long, so negative results come back boxed as Long and others as
            ' UInt32. For example, &HFFFFFFFE gives -2 and &H80000000 gives -2147483648.
            Return ((&H100000000 - Number) * -1)
        Else
            Return Number
        End If
    End Function

#Region "エンディアン書き込み"
    Public Sub set_BE_DWORD(ByVal num As UInt32, ByRef b() As Byte, ByVal idx As Integer)

        ' Writes the most significant byte first, the inverse of get_BE_DWORD, so idx through
        ' idx+3 must lie inside b.
        b(idx + 0) = (num >> (8 * 3)) And &HFF
        b(idx + 1) = (num >> (8 * 2)) And &HFF
        b(idx + 2) = (num >> (8 * 1)) And &HFF
        b(idx + 3) = (num >> (8 * 0)) And &HFF

    End Sub

    Public Sub set_BE_WORD(ByVal num As UInt16, ByRef b() As Byte, ByVal idx As Integer)

        b(idx + 0) = (num >> (8 * 1)) And &HFF
        b(idx + 1) = (num >> (8 * 0)) And &HFF

    End Sub

#End Region

End Module
