' Rewrites a text file in place, inserting a marker string wherever a line switches from
' half-width to full-width characters (shift-out) and back (shift-in). Main parses the switches
' and file path, reads the whole file, and walks each CRLF-separated line one character at a time.
' It uses IsZenkaku to test a character's width, then writes the result over the same file in the
' encoding it was read with. Two further functions inspect a raw byte array to name its encoding:
' one looks for a byte order mark, the other counts byte patterns typical of Japanese encodings.
Option Strict On

Imports System.IO
Imports System.Text

Module Module1

    Sub Main(ByVal strParms() As String)
        ' Both markers default to a single space, so a seven-character /SOSI= argument changes
        ' only shift-out and leaves shift-in as a space.
        Dim strShiftOut As String = Space(1)
        Dim strShiftIn As String = Space(1)
        Dim strFileName As String
        Dim strParm As String

        Dim strLine As String
        Dim strBuffer As String
        Dim strLines() As String
        Dim strOutput As String
        ' False keeps the StreamReader and StreamWriter defaults for both reading and writing;
        ' /UTF8 is accepted but changes nothing.
        Dim blnSjis As Boolean = False

        Dim sr As StreamReader
        Dim sw As StreamWriter
        Dim i As Integer
        Dim j As Integer

        strFileName = String.Empty

        ' Command() is the raw command line, so running with no arguments stops here before any
        ' argument is examined.
        If Command() = String.Empty Then
            Console.WriteLine("コマンドの構文が誤っています。")
            Return
        End If

        ' Arguments are handled in order, and the first /? or /V ends the program at once; when
        ' several existing paths are given, the last one is used.
        For Each strParm In strParms

            If strParm = "/?" Then
                Console.WriteLine("INSSOSI [/SOSI=シフトアウトに代わる文字列[シフトインに代わる文字列]] [[/UTF8]|/SJIS] [ドライブ:][パス]ファイル名")
                Console.WriteLine("")
                Console.WriteLine("テキストファイルにシフトコードに代わる文字を挿入します。")
                Console.WriteLine("")
                Console.WriteLine("  /SOSI シフトコードに代わる文字列を指定します。 (例：/SOSI={})")
                Console.WriteLine("  /UTF8 UTF-8(BOMなし)でエンコードされたファイルを扱います。")
                Console.WriteLine("  /SJIS シフトJISでエンコードされたファイルを扱います。")
                Console.WriteLine("  /UTF8、/SJISがいずれも指定されなかったときは、/UTF8が指定されたものとします。")
                Return
            End If

            If StrConv(strParm, VbStrConv.Uppercase) = "/V" Then
                Console.WriteLine(My.Application.Info.ProductName & " " & String.Format("バージョン {0}", My.Application.Info.Version.ToString()))
                Console.WriteLine(My.Application.Info.CompanyName & " " & My.Application.Info.Copyright)
                Console.WriteLine(My.Application.Info.Description)
                Return
            End If

            ' The prefix match is case-insensitive, so "/sosi={}" has length 8 and yields
            ' shift-out "{" and shift-in "}".
            If StrConv(Left(strParm, 6), VbStrConv.Uppercase) = "/SOSI=" Then
                If Len(strParm) = 7 Then
                    strShiftOut = Right(strParm, 1)
                ElseIf Len(strParm) = 8 Then
                    strShiftOut = Left(Right(strParm, 2), 1)
                    strShiftIn = Right(strParm, 1)
                Else
                    Console.WriteLine("パラメーターの形式が誤っています - " & Right(strParm, Len(strParm) - 6))
                    Return
                End If
            ElseIf StrConv(strParm, VbStrConv.Uppercase) = "/SJIS" Then
                blnSjis = True
            ElseIf StrConv(strParm, VbStrConv.Uppercase) = "/UTF8" Then
                '何もしない
            ElseIf File.Exists(strParm) = True Then
                strFileName = strParm
            Else
                ' Any argument that is neither a known switch nor an existing file ends the run,
                ' so a misspelt switch also reports a missing file.
                Console.WriteLine("指定されたファイルが見つかりません。")
                Return
            End If
        Next

        If strFileName = String.Empty Then
            Console.WriteLine("コマンドの構文が誤っています。")
            Return
        Else
            If blnSjis = True Then
                sr = New StreamReader(strFileName, Encoding.GetEncoding("shift_jis"))
                strBuffer = sr.ReadToEnd
                sr.Close()
            Else
                ' The default reader decodes UTF-8 and switches encoding if the file starts with a
                ' byte order mark.
                sr = New StreamReader(strFileName)
                strBuffer = sr.ReadToEnd
                sr.Close()
            End If
        End If

        ' Only CRLF splits lines, so a file with bare LF line ends is handled as one long line and
        ' gains a CRLF only at its end.
        strLines = Split(strBuffer, vbCrLf)
        strOutput = String.Empty

        For i = 0 To UBound(strLines)
            strLine = strLines(i)

            ' A buffer ending in CRLF leaves an empty last element, and skipping it keeps an extra
            ' CRLF out of the output; a buffer without a final CRLF gets one added.
            If i = UBound(strLines) AndAlso strLine = String.Empty Then
                Exit For
            End If

            ' The whole line is tested first, so lines with no full-width character are copied
            ' unchanged.
            If Len(strLine) > 0 And IsZenkaku(strLine) = True Then
                ' Markers go in front of the character where the width changes, e.g. with /SOSI={}
                ' the line "ab漢字c" becomes "ab{漢字}c".
                For j = 1 To Len(strLine)

                    ' The first character has no predecessor, so only shift-out can be emitted
                    ' here, and only when that character is full-width.
                    If j = 1 Then
                        If IsZenkaku(Mid$(strLine, j, 1)) = True Then
                            strOutput = strOutput & strShiftOut & Mid$(strLine, j, 1)
                        Else
                            strOutput = strOutput & Mid$(strLine, j, 1)
                        End If

                    ElseIf IsZenkaku(Mid$(strLine, j - 1, 1)) = False And IsZenkaku(Mid$(strLine, j, 1)) = True Then
                        strOutput = strOutput & strShiftOut & Mid$(strLine, j, 1)

                    ElseIf IsZenkaku(Mid$(strLine, j - 1, 1)) = True And IsZenkaku(Mid$(strLine, j, 1)) = False Then
                        strOutput = strOutput & strShiftIn & Mid$(strLine, j, 1)

                    Else
                        strOutput = strOutput & Mid$(strLine, j, 1)
                    End If

                    ' Closes a run that reaches the end of the line, so "a漢" becomes "a{漢}" and
                    ' every shift-out in a line is paired.
                    If j = Len(strLine) Then
                        If IsZenkaku(Mid$(strLine, j, 1)) = True Then
                            strOutput = strOutput & strShiftIn
                        End If
                    End If

                Next j
                strOutput = strOutput & vbCrLf
            Else
                strOutput = strOutput & strLine & vbCrLf
            End If
        Next i

        ' The output overwrites the file that was read; the default writer produces UTF-8 without
        ' a byte order mark, so a mark in the input is not written back.
        If blnSjis = True Then
            sw = New StreamWriter(strFileName, False, System.Text.Encoding.GetEncoding("shift_jis"))

        Else
            sw = New StreamWriter(strFileName, False)
        End If

        ' The whole result is built in memory by string concatenation and written in one call.
        sw.Write(strOutput)
        sw.Close()
    End Sub


    ''' <summary>
    ''' Returns the encoding named by a byte order mark at the start of the array, or Nothing when
    ''' the array is too short or starts with no known mark.
    ''' </summary>
    Private Function DetectEncodingFromBOM(ByVal bytes As Byte()) As System.Text.Encoding
        If bytes.Length < 2 Then
            Return Nothing
        End If
        ' Each encoding returned by this function is constructed to emit a byte order mark when it
        ' encodes.
        If bytes(0) = &HFE AndAlso
            bytes(1) = &HFF Then
            'Unicode (Big Endian)
            Return New System.Text.UnicodeEncoding(True, True)
        End If
        If bytes(0) = &HFF AndAlso
            bytes(1) = &HFE Then

            ' FF FE is also the start of the UTF-32 little-endian mark, so the longer form is
            ' tested first; arrays shorter than four bytes fall through to UTF-16.
            If 4 <= bytes.Length AndAlso
                bytes(2) = 0 AndAlso bytes(3) = 0 Then
                'UTF-32 (Little Endian)
                Return New System.Text.UTF32Encoding(False, True)
            End If
            'Unicode (Little Endian)
            Return New System.Text.UnicodeEncoding(False, True)
        End If

        If bytes.Length < 3 Then
            Return Nothing
        End If
        If bytes(0) = &HEF AndAlso
            bytes(1) = &HBB AndAlso
            bytes(2) = &HBF Then
            'UTF-8
            Return New System.Text.UTF8Encoding(True, True)
        End If

        If bytes.Length < 4 Then
            Return Nothing
        End If
        If bytes(0) = &H0 AndAlso
            bytes(1) = &H0 AndAlso
            bytes(2) = &HFE AndAlso
            bytes(3) = &HFF Then
            'UTF-32 (Big Endian)
            Return New System.Text.UTF32Encoding(True, True)
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Guesses an encoding from content alone, in order: control bytes or UTF-16, pure ASCII,
    ''' ISO-2022-JP escapes, then a vote among Shift_JIS, EUC-JP and UTF-8 byte counts.
    ''' </summary>
    Private Function GetCode(ByVal bytes As Byte()) As System.Text.Encoding
        '制御コードが含まれているか
        Dim isBinary As Boolean

        'SJISか調べる時に使う
        Dim sjisByteCount As Integer = 0

        'EUCJPか調べる時に使う
        Dim eucjpByteCount As Integer = 0

        'UTF-8か調べる時に使う
        Dim utf8ByteCount As Integer = 0

        Dim length As Integer = bytes.Length
        Dim i As Integer
        Dim byteValue1 As Byte
        Dim byteValue2 As Byte
        Dim byteValue3 As Byte
        Dim byteValue4 As Byte

        '制御コードが含まれているか調べる
        isBinary = False
        For i = 0 To length - 1
            byteValue1 = CType(bytes(i), Byte)

            ' Bytes 0x00 to 0x06, 0x7F and 0xFF count as control codes; the scan continues so a
            ' later NUL can still signal UTF-16.
            If byteValue1 <= &H6S OrElse byteValue1 = &H7FS OrElse byteValue1 = &HFFS Then
                '0x06以下のコードと0x7F、0xFF
                isBinary = True

                ' The first NUL followed by a byte up to 0x7F returns little-endian UTF-16 at
                ' once; the index guard keeps bytes(i + 1) inside the array.
                If byteValue1 = &H0S AndAlso
                    i < length - 1 AndAlso
                    bytes(i + 1) <= &H7FS Then
                    'ヌル文字の後にASCIIの範囲のコードが続けばUTF-16
                    Return System.Text.Encoding.Unicode
                End If
            End If
        Next i

        '制御コードが含まれていれば判断しない
        If isBinary = True Then
            ' A control code with no UTF-16 signal, such as a lone 0xFF, makes the whole result
            ' Nothing.
            Return Nothing
        End If

        'ASCII文字のみか調べる
        Dim isAscii As Boolean = True

        For i = 0 To length - 1
            byteValue1 = CType(bytes(i), Byte)

            ' ESC counts as non-ASCII so that 7-bit ISO-2022-JP text is not reported as ASCII and
            ' reaches the escape scan below.
            If byteValue1 = &H1BS OrElse 128 <= byteValue1 Then
                'エスケープか0x80以上のコードが現れた場合はASCIIでない
                isAscii = False
                Exit For
            End If
        Next
        If isAscii = True Then
            Return System.Text.Encoding.ASCII
        End If

        'ISO-2022-JPのエスケープシーケンスがあるか調べる
        For i = 0 To length - 3
            ' The loop ends at length - 3, so bytes(i + 2) is always in range; the four- and
            ' six-byte sequences below carry their own length guards.
            byteValue1 = CType(bytes(i), Byte)
            byteValue2 = CType(bytes(i + 1), Byte)
            byteValue3 = CType(bytes(i + 2), Byte)

            If byteValue1 = &H1BS Then
                If byteValue2 = &H24S AndAlso
                    byteValue3 = &H40S Then

                    'JIS X 0208-1978
                    Return System.Text.Encoding.GetEncoding(50220)
                End If
                If byteValue2 = &H24S AndAlso
                    byteValue3 = &H42S Then

                    'JIS X 0208-1983
                    Return System.Text.Encoding.GetEncoding(50220)
                End If
                If byteValue2 = &H28S Then

                    If byteValue3 = &H42S OrElse byteValue3 = &H4AS Then
                        'JIS X 0201-1976 Roman set
                        'JIS X 0201-1976 Roman set1985年版
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                End If
                If byteValue2 = &H28S AndAlso
                    byteValue3 = &H49S Then

                    'JIS X 0201-1976 Kana set
                    Return System.Text.Encoding.GetEncoding(50220)
                End If
                ' Every escape sequence recognized in this loop returns code page 50220, the same
                ' ISO-2022-JP encoding.
                If i < length - 3 Then
                    byteValue4 = CType(bytes(i + 3), Byte)

                    If byteValue2 = &H24S AndAlso
                        byteValue3 = &H28S AndAlso
                        byteValue4 = &H44S Then

                        'JIS X 0212-1990
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                    If i < length - 5 AndAlso
                        byteValue2 = &H26S AndAlso
                        byteValue3 = &H40S AndAlso
                        byteValue4 = &H1BS AndAlso
                        CType(bytes(i + 4), Byte) = &H24S AndAlso
                        CType(bytes(i + 5), Byte) = &H42S Then

                        'JIS X 0208:1990 with NEC and IBM-selected
                        'row 13 extensions
                        Return System.Text.Encoding.GetEncoding(50220)
                    End If
                End If
            End If
        Next i

        'EUC-JP、Shift_JISの文字か調べる
        For i = 0 To length - 2

            'SJIS二重バイト文字コードの1バイト目かどうか
            byteValue1 = CType(bytes(i), Byte)

            ' AndAlso binds tighter than OrElse, so this tests two separate lead-byte ranges.
            If &H81S <= byteValue1 AndAlso
                byteValue1 <= &H9FS OrElse
                &HE0S <= byteValue1 AndAlso
                byteValue1 <= &HFCS Then

                '0x81～0x9F、0xE0～0xFCはSJIS二重バイト文字コードの1バイト目の範囲
                '2バイト目の範囲もついでに調べる
                byteValue2 = CType(bytes(i + 1), Byte)

                If &H40S <= byteValue2 AndAlso
                    byteValue2 <= &H7ES OrElse
                    &H80S <= byteValue2 AndAlso
                    byteValue2 <= &HFCS Then

                    sjisByteCount += 2
                    ' Raising the For variable skips the trail byte, so pairs never overlap and
                    ' the count is in bytes.
                    i += 1
                End If
            End If
        Next i

        ' Each encoding is counted in its own pass from index 0, so the same bytes can score for
        ' several encodings.
        For i = 0 To length - 2

            'EUCJPかどうか
            byteValue1 = CType(bytes(i), Byte)
            byteValue2 = CType(bytes(i + 1), Byte)
            If &HA1S <= byteValue1 AndAlso
                byteValue1 <= &HFES AndAlso
                &HA1S <= byteValue2 AndAlso
                byteValue2 <= &HFES OrElse
                byteValue1 = &H8ES AndAlso
                &HA1S <= byteValue2 AndAlso
                byteValue2 <= &HDFS Then

                eucjpByteCount += 2

                '2バイト目も調べる
                i += 1
            ElseIf i < length - 2 Then
                ' The three-byte EUC form, led by 0x8F, is tried only when the two-byte forms fail
                ' and a third byte exists.
                byteValue3 = CType(bytes(i + 2), Byte)
                If byteValue1 = &H8FS AndAlso
                    &HA1S <= byteValue2 AndAlso
                    byteValue2 <= &HFES AndAlso
                    &HA1S <= byteValue3 AndAlso
                    byteValue3 <= &HFES Then

                    eucjpByteCount += 3

                    '2バイト目と3バイト目も調べる
                    i += 2
                End If
            End If
        Next i

        'UTF-8の文字か調べる
        For i = 0 To length - 2

            byteValue1 = CType(bytes(i), Byte)
            byteValue2 = CType(bytes(i + 1), Byte)

            ' Only two- and three-byte UTF-8 forms are counted; four-byte sequences add nothing.
            If &HC0S <= byteValue1 AndAlso
                byteValue1 <= &HDFS AndAlso
                &H80S <= byteValue2 AndAlso
                byteValue2 <= &HBFS Then

                'UTF-8の2バイトの文字コードの範囲
                '2バイト目も調べる
                utf8ByteCount += 2
                i += 1
            ElseIf i < length - 2 Then
                byteValue3 = CType(bytes(i + 2), Byte)

                If &HE0S <= byteValue1 AndAlso
                    byteValue1 <= &HEFS AndAlso
                    &H80S <= byteValue2 AndAlso
                    byteValue2 <= &HBFS AndAlso
                    &H80S <= byteValue3 AndAlso
                    byteValue3 <= &HBFS Then

                    'UTF-8の3バイトの文字コードの範囲
                    '2バイト目、3バイト目も調べる
                    utf8ByteCount += 3
                    i += 2
                End If
            End If
        Next i

        ' A strict maximum is required, so a tie returns Nothing; for bytes E3 81 82 the counts
        ' are Shift_JIS 2 (E3 81), EUC-JP 0 and UTF-8 3, so UTF-8 wins.
        If eucjpByteCount > sjisByteCount AndAlso
            eucjpByteCount > utf8ByteCount Then

            'EUC-JPと判断する
            Return System.Text.Encoding.GetEncoding(51932)
        ElseIf sjisByteCount > eucjpByteCount AndAlso
       sjisByteCount > utf8ByteCount Then

            'SJISと判断する
            Return System.Text.Encoding.GetEncoding(932)
        ElseIf utf8ByteCount > eucjpByteCount AndAlso
            utf8ByteCount > sjisByteCount Then

            'UTF-8と判断する
            Return System.Text.Encoding.UTF8
        End If

        '判断できない場合
        Return Nothing
    End Function


    ''' <summary>
    ''' Reports whether a string holds any character that needs two bytes in Shift_JIS; empty or
    ''' Nothing gives False.
    ''' </summary>
    Private Function IsZenkaku(ByVal value As String) As Boolean
        If String.IsNullOrEmpty(value) Then
            Return False
        End If
        'シフトJISでのバイト数
        Dim byteCount As Integer = System.Text.Encoding.GetEncoding(
             "shift_jis").GetByteCount(value)
        '文字数
        Dim si As New System.Globalization.StringInfo(value)
        ' Text elements count surrogate pairs and combining sequences as one, so "ab" gives 2
        ' bytes against 2 elements (False), and "a漢" gives 3 bytes against 2 (True); half-width
        ' katakana take one byte and count as half-width.
        Dim sc As Integer = si.LengthInTextElements
        'バイト数と文字数が異なれば全角を含む
        Return byteCount <> sc

    End Function

End Module
