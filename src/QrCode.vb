''' <summary>
''' 모델 2, 오차 수정 레벨 M의 표준 QR 코드 인코더(바이트 모드, 버전 1~6).
''' 표준 인식 특성을 위해 조용한 영역(4면)과 정수 모듈 확대를 사용한다.
''' </summary>
Public NotInheritable Class QrCode

    ' 버전별 레벨 M = {EC블록 수, 블록당 데이터 코드워드, 블록당 EC 코드워드}
    Private Shared ReadOnly BlocksM As Integer(,) = {
        {1, 16, 10}, {1, 28, 16}, {1, 44, 26}, {2, 32, 18}, {2, 43, 24}, {4, 27, 16}}

    ''' <summary>
    ''' Indexed by version, this gives the row and column of the one extra alignment pattern's
    ''' centre; versions 0 and 1 have none.
    ''' </summary>
    Private Shared ReadOnly AlignPos As Integer() = {0, 0, 18, 22, 26, 30, 34}

    Public ReadOnly Property Version As Integer
    Public ReadOnly Property Size As Integer
    ''' <summary>선택된 데이터 마스크 번호(0~7).</summary>
    Public ReadOnly Property Mask As Integer
    ''' <summary>
    ''' Module colours, shared by every drawing step; after Encode returns, this holds the final
    ''' masked symbol.
    ''' </summary>
    Private ReadOnly _modules As Boolean(,)
    ''' <summary>
    ''' Marks finder, timing, alignment, format and dark-module cells so that codeword placement and
    ''' masking leave them alone.
    ''' </summary>
    Private ReadOnly _isFunction As Boolean(,)

    ''' <summary>
    ''' Row and col must be in 0..Size-1; nothing checks them beyond the array's own bounds.
    ''' </summary>
    Public Function IsDark(row As Integer, col As Integer) As Boolean
        Return _modules(row, col)
    End Function

    Private Sub New(ver As Integer)
        Version = ver
        ' Each version adds four modules per side: version 1 is 21x21 and version 6 is 41x41.
        Size = ver * 4 + 17
        _modules = New Boolean(Size - 1, Size - 1) {}
        _isFunction = New Boolean(Size - 1, Size - 1) {}
    End Sub

    Public Shared Function Encode(text As String) As QrCode
        Dim dataCodewords = System.Text.Encoding.UTF8.GetBytes(If(text, String.Empty))

        ' 페이로드가 들어가는 가장 작은 레벨 M 버전을 고른다(바이트 모드).
        Dim ver As Integer = 0
        For v As Integer = 1 To 6
            Dim capacity As Integer = BlocksM(v - 1, 0) * BlocksM(v - 1, 1) * 8
            ' The 12 bits are the 4-bit mode indicator plus the 8-bit count. For example, "hello"
            ' needs 12 + 5*8 = 52 bits, which fits version 1's 16*8 = 128, so version 1 is chosen.
            If 12 + dataCodewords.Length * 8 <= capacity Then
                ver = v
                Exit For
            End If
        Next
        If ver = 0 Then Throw New ArgumentException("QR 코드에 담기에 너무 깁니다.", NameOf(text))

        Dim numBlocks As Integer = BlocksM(ver - 1, 0)
        Dim blockLen As Integer = BlocksM(ver - 1, 1)
        Dim ecLen As Integer = BlocksM(ver - 1, 2)
        Dim totalData As Integer = numBlocks * blockLen

        ' 세그먼트를 비트스트림으로 구성한다.
        Dim bits As New List(Of Boolean)()
        AppendBits(bits, 4, 4)                                      ' 바이트 모드 지시자
        AppendBits(bits, dataCodewords.Length, 8)                   ' 문자 개수 표시자
        For Each b In dataCodewords : AppendBits(bits, b, 8) : Next
        ' The terminator is up to four zero bits, but never more than the room left; for "hello"
        ' it makes 52 bits into 56.
        AppendBits(bits, 0, Math.Min(4, totalData * 8 - bits.Count)) ' 종료 지시자
        ' This pads to the next byte boundary; 56 bits are already aligned, so zero bits are
        ' added.
        AppendBits(bits, 0, (8 - bits.Count Mod 8) Mod 8)           ' 바이트 정렬

        Dim codewords As New List(Of Byte)()
        ' Bits are packed eight at a time, most significant bit first.
        For i As Integer = 0 To bits.Count - 1 Step 8
            Dim b As Integer = 0
            For j As Integer = 0 To 7
                b = (b << 1) Or If(bits(i + j), 1, 0)
            Next
            codewords.Add(CByte(b))
        Next

        ' 코드워드 채움: 0xEC / 0x11 교대로 용량에 도달할 때까지 반복.
        Dim padToggle As Boolean = True
        ' For "hello", 7 codewords exist, so 9 pad bytes are added in the order EC, 11, EC, … to
        ' reach 16.
        While codewords.Count < totalData
            codewords.Add(If(padToggle, CByte(&HEC), CByte(&H11)))
            padToggle = Not padToggle
        End While

        ' 데이터와 EC로 분할 + 인터리브.
        Dim divisor = RsDivisor(ecLen)
        Dim dataBlocks As New List(Of Byte())()
        Dim ecBlocks As New List(Of Byte())()
        For block As Integer = 0 To numBlocks - 1
            ' Block k takes bytes k*blockLen onward; totalData is exactly numBlocks*blockLen, so
            ' the blocks cover all codewords.
            Dim d As Byte() = codewords.GetRange(block * blockLen, blockLen).ToArray()
            dataBlocks.Add(d)
            ecBlocks.Add(RsRemainder(d, divisor))
        Next

        Dim final As New List(Of Byte)()
        ' Byte i of each block is taken in turn, then the EC bytes the same way, giving the order
        ' that DrawCodewords lays down.
        For i As Integer = 0 To blockLen - 1
            For Each db In dataBlocks : final.Add(db(i)) : Next
        Next
        For i As Integer = 0 To ecLen - 1
            For Each eb In ecBlocks : final.Add(eb(i)) : Next
        Next

        ' 기능 패턴을 그리고 코드워드 모듈을 배치한다.
        Dim q As New QrCode(ver)
        ' Function patterns must come first, because DrawCodewords relies on _isFunction to skip
        ' their cells.
        q.DrawFunctionPatterns()
        q.DrawCodewords(final.ToArray())

        ' 규격의 페널티 점수로 8개 마스크를 평가해 실제 최적 마스크를 선택한다.
        ' (강제 마스크는 많은 문자열에서 고르지 못해 스캔이 실패할 수 있다.)
        Dim bestMask As Integer = 0
        Dim bestScore As Integer = Integer.MaxValue
        For m As Integer = 0 To 7
            ' ApplyMask is an XOR, so applying the same mask again at the end of the loop restores
            ' the unmasked data. DrawFormatBits writes this mask's format bits first so the score
            ' includes them.
            q.ApplyMask(m)
            q.DrawFormatBits(m)
            Dim score As Integer = q.Penalty()
            ' Strict less-than keeps the lowest mask number when scores tie.
            If score < bestScore Then
                bestScore = score
                bestMask = m
            End If
            q.ApplyMask(m) ' XOR 취소.
        Next
        q.ApplyMask(bestMask)
        q.DrawFormatBits(bestMask)
        ' Mask is read-only, so its value is set through the auto-property's backing field.
        q._Mask = bestMask
        Return q
    End Function

    Private Shared Sub AppendBits(bits As List(Of Boolean), value As Integer, count As Integer)
        ' Appends the low count bits of value, highest first; AppendBits(bits, 4, 4) adds 0100.
        For i As Integer = count - 1 To 0 Step -1
            bits.Add(((value >> i) And 1) <> 0)
        Next
    End Sub

    Private Sub SetFunction(row As Integer, col As Integer, dark As Boolean)
        _modules(row, col) = dark
        _isFunction(row, col) = True
    End Sub

    Private Sub DrawFunctionPatterns()
        ' 타이밍 패턴.
        For i As Integer = 0 To Size - 1
            ' Even positions are dark; the finders drawn next overwrite both ends of each timing
            ' line.
            SetFunction(6, i, i Mod 2 = 0)
            SetFunction(i, 6, i Mod 2 = 0)
        Next
        ' 세 개의 모서리 파인더(좌상 / 우상 / 좌하).
        DrawFinder(3, 3)
        DrawFinder(3, Size - 4)
        DrawFinder(Size - 4, 3)
        ' 정렬 패턴(버전 2+).
        If Version >= 2 Then
            ' With one alignment coordinate, every pair that includes 6 would hit a finder, so
            ' only (p, p) gets drawn.
            Dim pos = {6, AlignPos(Version)}
            For Each r In pos
                For Each c In pos
                    If r = 6 AndAlso c = 6 Then Continue For
                    If r = 6 AndAlso c = pos(1) Then Continue For
                    If r = pos(1) AndAlso c = 6 Then Continue For
                    DrawAlignment(r, c)
                Next
            Next
        End If
        ' 포맷 정보 영역(마스크는 나중에; 일단 0으로 예약).
        DrawFormatBits(0)
    End Sub

    Private Sub DrawFinder(cr As Integer, cc As Integer)
        For dr As Integer = -4 To 4
            For dc As Integer = -4 To 4
                Dim r As Integer = cr + dr, c As Integer = cc + dc
                ' Chebyshev distance from the centre: 0, 1 and 3 are dark, 2 is the light ring,
                ' and 4 is the light separator. Cells past the symbol edge are clipped.
                If r < 0 OrElse r >= Size OrElse c < 0 OrElse c >= Size Then Continue For
                Dim dist As Integer = Math.Max(Math.Abs(dr), Math.Abs(dc))
                SetFunction(r, c, dist <> 2 AndAlso dist <> 4)
            Next
        Next
    End Sub

    Private Sub DrawAlignment(cr As Integer, cc As Integer)
        For dr As Integer = -2 To 2
            For dc As Integer = -2 To 2
                ' 5x5 pattern: the centre and the outer ring are dark, and the ring at distance 1
                ' is light.
                SetFunction(cr + dr, cc + dc, Math.Max(Math.Abs(dr), Math.Abs(dc)) <> 1)
            Next
        Next
    End Sub

    Private Sub DrawFormatBits(maskNo As Integer)
        ' 포맷 정수: 레벨 M = 0, 마스크 3비트 + BCH(15,5) 뒤에 XOR 0x5412.
        Dim data As Integer = 0 Or maskNo
        Dim [rem] As Integer = data
        For i As Integer = 0 To 9
            ' Long division by the generator, one bit per step: whenever the shifted value reaches
            ' bit 10, the generator is XORed in, leaving a 10-bit remainder after ten steps.
            [rem] = ([rem] << 1) Xor (([rem] >> 9) * &H537)
        Next
        Dim bits As Integer = ((data << 10) Or [rem]) Xor &H5412

        Dim getBit = Function(i As Integer) ((bits >> i) And 1) <> 0

        ' 첫 번째 사본.
        For i As Integer = 0 To 5 : SetFunction(i, 8, getBit(i)) : Next
        SetFunction(7, 8, getBit(6))
        SetFunction(8, 8, getBit(7))
        SetFunction(8, 7, getBit(8))
        For i As Integer = 9 To 14 : SetFunction(8, 14 - i, getBit(i)) : Next
        ' 두 번째 사본.
        For i As Integer = 0 To 7 : SetFunction(8, Size - 1 - i, getBit(i)) : Next
        For i As Integer = 8 To 14 : SetFunction(Size - 15 + i, 8, getBit(i)) : Next
        SetFunction(Size - 8, 8, True) ' 어두운 모듈
    End Sub

    Private Sub DrawCodewords(data As Byte())
        Dim bitIndex As Integer = 0
        Dim totalBits As Integer = data.Length * 8
        Dim col As Integer = Size - 1
        While col >= 1
            ' Column 6 holds the vertical timing line, so from there on each column pair shifts
            ' one to the left.
            If col = 6 Then col -= 1
            For vert As Integer = 0 To Size - 1
                For j As Integer = 0 To 1
                    Dim x As Integer = col - j
                    ' The direction alternates per column pair: in a 21-module symbol, column 20
                    ' is filled upward and column 18 downward.
                    Dim upwards As Boolean = ((col + 1) And 2) = 0
                    Dim y As Integer = If(upwards, Size - 1 - vert, vert)
                    ' Free cells left over once all bits are placed stay light until masking.
                    If Not _isFunction(y, x) AndAlso bitIndex < totalBits Then
                        ' Takes bit bitIndex from the byte array, most significant bit of each
                        ' byte first.
                        _modules(y, x) = (((data(bitIndex >> 3) >> (7 - (bitIndex And 7))) And 1) <> 0)
                        bitIndex += 1
                    End If
                Next
            Next
            col -= 2
        End While
    End Sub

    Private Sub ApplyMask(m As Integer)
        For y As Integer = 0 To Size - 1
            For x As Integer = 0 To Size - 1
                ' Function modules are never inverted, which keeps finders and format bits as
                ' drawn.
                If _isFunction(y, x) Then Continue For
                Dim invert As Boolean
                Select Case m
                    Case 0 : invert = (x + y) Mod 2 = 0
                    Case 1 : invert = y Mod 2 = 0
                    Case 2 : invert = x Mod 3 = 0
                    Case 3 : invert = (x + y) Mod 3 = 0
                    Case 4 : invert = (y \ 2 + x \ 3) Mod 2 = 0
                    Case 5 : invert = (x * y Mod 2 + x * y Mod 3) = 0
                    Case 6 : invert = (x * y Mod 2 + x * y Mod 3) Mod 2 = 0
                    Case Else : invert = ((x + y) Mod 2 + x * y Mod 3) Mod 2 = 0
                End Select
                If invert Then _modules(y, x) = Not _modules(y, x)
            Next
        Next
    End Sub

    ''' <summary>규격 페널티 점수: 연속 일치, 2x2 블록, 파인더 유사 패턴, 균형.</summary>
    Private Function Penalty() As Integer
        Dim score As Integer = 0

        ' 규칙 1+3: 직선으로 5개 이상 연속된 같은 색 모듈 및 1:1:3:1:1 패턴.
        For d As Integer = 0 To 1
            For line As Integer = 0 To Size - 1
                Dim lastColor As Boolean = False, runLen As Integer = 0
                Dim arr(Size - 1) As Boolean
                For p As Integer = 0 To Size - 1
                    Dim v As Boolean = If(d = 0, _modules(line, p), _modules(p, line))
                    arr(p) = v
                    If p > 0 AndAlso v = lastColor Then
                        runLen += 1
                        ' A run of 5 adds 3, and each further module adds 1; a run of 7 scores 5.
                        If runLen = 5 Then
                            score += 3
                        ElseIf runLen > 5 Then
                            score += 1
                        End If
                    Else
                        lastColor = v
                        runLen = 1
                    End If
                Next
                ' 파인더 유사 패턴(진행 방향 및 역방향 한 번씩 검사).
                For i As Integer = 0 To Size - 11
                    If Matches(arr, i, "10111010000") OrElse Matches(arr, i, "00001011101") Then
                        score += 40
                    End If
                Next
            Next
        Next

        ' 규칙 2: 같은 색의 2x2 블록.
        For y As Integer = 0 To Size - 2
            For x As Integer = 0 To Size - 2
                Dim c As Boolean = _modules(y, x)
                ' Overlapping blocks all count, so a solid 3x3 area scores 4 blocks, or 12.
                If c = _modules(y, x + 1) AndAlso c = _modules(y + 1, x) AndAlso c = _modules(y + 1, x + 1) Then
                    score += 3
                End If
            Next
        Next

        ' 규칙 4: 어두운 모듈 비율 편차.
        Dim dark As Integer = 0
        For y As Integer = 0 To Size - 1
            For x As Integer = 0 To Size - 1
                If _modules(y, x) Then dark += 1
            Next
        Next
        Dim total As Integer = Size * Size
        ' Each 5% step of deviation from half dark adds 10. At 21x21 (441 modules), 220 dark gives
        ' (10 + 440) \ 441 - 1 = 0, while 265 dark gives (890 + 440) \ 441 - 1 = 2, or 20.
        score += ((Math.Abs(dark * 20 - total * 10) + total - 1) \ total - 1) * 10
        Return score
    End Function

    Private Shared Function Matches(line As Boolean(), start As Integer, pattern As String) As Boolean
        For i As Integer = 0 To pattern.Length - 1
            ' Callers keep start at most line.Length - 11, so the index stays in range.
            If line(start + i) <> (pattern(i) = "1"c) Then Return False
        Next
        Return True
    End Function

    ' GF(256)을 사용하는 Reed-Solomon 오차 수정 코드워드 생성기(QR 다항식 0x11D).
    Private Shared Function RsMultiply(x As Integer, y As Integer) As Integer
        Dim z As Integer = 0
        For i As Integer = 7 To 0 Step -1
            ' Shift-and-add multiplication over y's bits from the top; when the value passes 8
            ' bits, the field polynomial is XORed in to keep it in 0..255.
            z = (z << 1) Xor ((z >> 7) * &H11D)
            z = z Xor (((y >> i) And 1) * x)
        Next
        Return z
    End Function

    ''' <summary>
    ''' Builds the product of (x - 2^i) for i from 0 to degree-1. Coefficients are returned highest
    ''' degree first, with the leading 1 left out, so the length equals degree.
    ''' </summary>
    Private Shared Function RsDivisor(degree As Integer) As Integer()
        Dim result(degree - 1) As Integer
        result(degree - 1) = 1
        Dim root As Integer = 1
        For i As Integer = 0 To degree - 1
            For j As Integer = 0 To degree - 1
                result(j) = RsMultiply(result(j), root)
                If j + 1 < degree Then result(j) = result(j) Xor result(j + 1)
            Next
            root = RsMultiply(root, 2)
        Next
        Return result
    End Function

    Private Shared Function RsRemainder(data As Byte(), divisor As Integer()) As Byte()
        Dim result(divisor.Length - 1) As Integer
        For Each b In data
            ' Shift-register division: each data byte is combined with the leading remainder term,
            ' the register shifts, and divisor*factor is XORed in. The final register is the ecLen
            ' EC bytes.
            Dim factor As Integer = b Xor result(0)
            Array.Copy(result, 1, result, 0, result.Length - 1)
            result(result.Length - 1) = 0
            For i As Integer = 0 To result.Length - 1
                result(i) = result(i) Xor RsMultiply(divisor(i), factor)
            Next
        Next
        Return (From v In result Select CByte(v)).ToArray()
    End Function

    ''' <summary>QR 비트맵(기본 검정). <paramref name="modulePx"/>는 정수 확대 계수.</summary>
    Public Function ToBitmap(modulePx As Integer, Optional dark As Color = Nothing) As Bitmap
        ' A factor below 1 is raised to 1; version 1 at scale 4 gives (21 + 8) * 4 = 116 pixels
        ' per side.
        Dim scale As Integer = Math.Max(1, modulePx)
        ' An omitted colour arrives as Color.Empty and falls back to black.
        Dim darkColor As Color = If(dark = Color.Empty, Color.Black, dark)
        Dim margin As Integer = 4 ' 네 면의 조용한 영역(규격은 최소 4모듈)
        Dim px As Integer = (Size + margin * 2) * scale
        ' The caller owns and must dispose the returned bitmap.
        Dim bmp As New Bitmap(px, px)
        Using g = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Using brush As New SolidBrush(darkColor)
                For y As Integer = 0 To Size - 1
                    For x As Integer = 0 To Size - 1
                        If _modules(y, x) Then
                            g.FillRectangle(brush, (x + margin) * scale, (y + margin) * scale, scale, scale)
                        End If
                    Next
                Next
            End Using
        End Using
        Return bmp
    End Function

End Class
