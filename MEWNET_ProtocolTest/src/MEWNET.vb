' Drives a controller over one serial line using ASCII command frames: each operation formats a
' command string, appends a two-digit XOR check code with _add_bcc, clears the receive buffer,
' writes the frame ending in a carriage return, then reads a reply up to the next carriage return.
' Public methods either build frames themselves or pass the work to private senders (_mbk_write,
' _mbk_read, _mbk_io_onoff, _rmio_read, _rmio_write, _io_onoff). Every reply is checked the same
' way: a '!' at index 3 becomes a negative error number, and a check-code mismatch becomes -2.
' Where a reply carries data, it is read as hex from index 6, low byte first. Serial_Open must run
' before any other call, because every exchange goes through the single shared _serialPort.
' Failures are tallied in the public ExceptionCount_ fields and rethrown with the calling method
' names prepended to the message.
Imports System.IO.Ports

Public Class mewnet

#Region "Constants"
    ''' <summary>
    ''' Failure tallies by kind: timeouts, check-code mismatches, error replies, and everything
    ''' else. Each failure is counted where it is first seen, so the wrapping public methods do not
    ''' count it again. Nothing in this class resets them.
    ''' </summary>
    Public ExceptionCount_Tmout As Integer = 0
    Public ExceptionCount_Bcc As Integer = 0
    Public ExceptionCount_Res As Integer = 0
    Public ExceptionCount_Misc As Integer = 0
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Created and opened by Serial_Open. Every exchange writes and reads through it, so until
    ''' Serial_Open has run, any other call fails on a Nothing reference and is counted as a
    ''' miscellaneous failure.
    ''' </summary>
    Private _serialPort As SerialPort
#End Region

#Region "User definition Data Types"
    ''' <summary>
    ''' Width selector passed as siz. The code only compares it for equality. Lng spans two
    ''' consecutive words, Int returns a sign-extended 16-bit value, and any other size reads a
    ''' single word as unsigned.
    ''' </summary>
    Public Enum Size As Integer
        Byt = 1
        Int = 2
        Wrd = 4
        Lng = 8
    End Enum

#End Region

#Region "Common Methods"
    Public Function Ver() As String
        Return "1.01"
    End Function

    Public Sub Serial_Open(Portnum As Integer)
        ' Method name plus a line break. It is prefixed to any rethrown message, so the final
        ' message records the chain of public calls that failed.
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf

        Try
            _serialPort = New SerialPort()
            ' The port name is built from the number, so 3 opens COM3.
            _serialPort.PortName = "COM" & Portnum.ToString
            _serialPort.BaudRate = 38400
            _serialPort.DataBits = 8
            _serialPort.Parity = Parity.None
            _serialPort.Handshake = Handshake.None
            _serialPort.StopBits = StopBits.One
            ' On .NET Core and later, the code-page provider must be registered before GetEncoding
            ' can return Shift_JIS. That encoding then governs how Write turns command strings
            ' into bytes and how ReadTo decodes replies.
            Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
            _serialPort.Encoding = Text.Encoding.GetEncoding("Shift_JIS")
            ' 2000 ms bounds ReadTo directly. It is also the limit that _serialRead compares its
            ' stopwatch against.
            _serialPort.ReadTimeout = 2000
            _serialPort.ReceivedBytesThreshold = 1
            _serialPort.Open()
        Catch ex As Exception
            ExceptionCount_Misc += 1
            ' Only the message survives here; whatever the original exception type was, callers
            ' receive a plain Exception.
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    Public Sub Serial_Close()
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf

        Try
            _serialPort.Close()
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one value at word address adr. With Size.Lng the value spans adr and adr+1; any other
    ''' size writes one full word. The wrapper adds only its name and keeps the exception type, so
    ''' callers can still tell error replies (ApplicationException) apart from timeouts.
    ''' </summary>
    Public Sub mbk_dt_out(ByVal dat As Integer, ByVal adr As Integer, ByVal siz As Integer)
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            _mbk_write(dat, adr, siz)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads one value; _mbk_read decides signedness. For example, a word holding FFFF returns -1
    ''' with Size.Int and 65535 with any other size except Lng.
    ''' </summary>
    Public Function mbk_dt_in(ByVal adr As Integer, ByVal siz As Integer) As Integer
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            Return _mbk_read(adr, siz)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Packs two characters per word, first character in the low byte, starting at adr, then writes
    ''' one more word as a terminator. Each word is a separate command exchange.
    ''' </summary>
    Public Sub mbk_write_str(ByVal str As String, ByVal adr As Integer)

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim d As Integer = 0
        Dim i As Integer

        Try
            ' Each pass consumes two characters: d tracks the character index while i tracks the
            ' word offset.
            For i = 0 To str.Length \ 2 - 1
                _mbk_write(Asc(str(d)) + (Asc(str(d + 1)) << 8), adr + i, Size.Wrd)
                d += 2
            Next
            ' After the loop, i equals the number of full pairs, so this word follows the last
            ' packed one. For "ABC", adr gets &H4241 and adr+1 gets &H43, whose zero high byte
            ' ends the text. For "AB", adr+1 is written as 0. An empty string writes just 0 at
            ' adr.
            If str.Length Mod 2 = 1 Then
                _mbk_write(Asc(str(d)), adr + i, Size.Wrd)
            Else
                _mbk_write(0, adr + i, Size.Wrd)
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Inverse of mbk_write_str: reads words from adr and emits the low byte and then the high byte
    ''' of each, stopping at the first zero byte. If no zero byte appears, it stops after 121 words,
    ''' which is at most 242 characters. Each word costs one exchange.
    ''' </summary>
    Public Function mbk_read_str(ByVal adr As Integer) As String

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim str As String = ""
        Dim ch As Integer

        Try
            For i As Integer = 0 To 120
                Dim dat As Integer = _mbk_read(adr + i, Size.Wrd)
                ' The low byte comes first because mbk_write_str puts the first character of each
                ' pair there.
                ch = &HFF And dat
                If ch = 0 Then Exit For ' for LSB Byte
                str += Chr(ch)
                ch = &HFF And (dat >> 8)
                If ch = 0 Then Exit For ' for MSB Byte
                str += Chr(ch)
            Next
            Return str
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Writes cnt values starting at word topadr in a single frame; dat must hold at least cnt
    ''' elements. With Size.Lng each value takes two words, so the end address is topadr + cnt*2 - 1
    ''' and four bytes per value follow, low byte first. Otherwise each value takes one word and
    ''' only its low 16 bits are sent. Example: topadr 100, cnt 3 and Size.Wrd give addresses 00100
    ''' to 00102, then 12 hex digits.
    ''' </summary>
    Public Sub mbk_bulkwrite(ByVal topadr As Integer, ByVal cnt As Integer, ByVal siz As Integer, ByRef dat() As Integer)

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim ansstr As String
        Dim errcod As String = ""
        Dim i As Integer
        Dim errnum As Integer


        Dim sndstr As String
        Try
            If siz = Size.Lng Then
                sndstr = String.Format("%01#WDD{0:D5}{1:D5}", topadr, topadr + cnt * 2 - 1)
                For i = 0 To cnt - 1
                    sndstr += String.Format("{0:X2}{1:X2}{2:X2}{3:X2}", (&HFF And dat(i)), (&HFF And (dat(i) >> 8)), (&HFF And (dat(i) >> 16)), (&HFF And (dat(i) >> 24)))
                Next
            Else
                sndstr = String.Format("%01#WDD{0:D5}{1:D5}", topadr, topadr + cnt - 1)
                For i = 0 To cnt - 1
                    sndstr += String.Format("{0:X2}{1:X2}", (&HFF And dat(i)), (&HFF And (dat(i) >> 8)))
                Next
            End If
            sndstr = _add_bcc(sndstr)
            ' Clearing stale input first ensures the reply read next belongs to this frame, not to
            ' a late answer from an earlier timed-out exchange.
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ' Write replies carry no data, so only the error marker and the check code are
            ' examined.
            ansstr = _serialPort.ReadTo(Chr(13))
            ' A '!' at index 3 marks an error reply. The two hex digits after it become a negative
            ' number, which is sent as the exception message; for example "40" gives -64.
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            ' The check code is tested only after the error marker, so an error reply is reported
            ' by its own code even if its check digits are also wrong.
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
        Catch ex As ApplicationException
            ' The error and check-code exceptions thrown above also land here, so they gain the
            ' method name without being counted a second time.
            Throw New ApplicationException(DebugString & vbCrLf & ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(DebugString & vbCrLf & ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(DebugString & vbCrLf & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads cnt values from word topadr into res with one frame; res must already hold at least
    ''' cnt elements and is filled in place. For Size.Lng each value is rebuilt from eight hex
    ''' digits. Otherwise each four-digit group becomes one value, sign-extended for Size.Int.
    ''' </summary>
    Public Sub mbk_bulkread(ByVal topadr As Integer, ByVal cnt As Integer, ByVal siz As Integer, ByRef res() As Integer)

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim errcod As String = ""
        Dim errnum As Integer
        Dim ansstr As String
        Dim sndstr As String

        Try
            Dim aryindex As Integer
            If siz = Size.Lng Then
                ' From here on, cnt counts words, not values, so the requested range covers two
                ' words per Lng value.
                cnt = cnt * 2
            End If
            sndstr = String.Format("%01#RDD{0:D5}{1:D5}", topadr, topadr + cnt - 1)
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ' Data replies are read byte by byte through _serialRead rather than through ReadTo.
            ansstr = _serialRead()
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
            aryindex = 0
            If siz = Size.Lng Then
                Dim pos As Integer
                ' cnt is even here, so cnt / 2 * 8 + 5 is the last data index; two values give pos
                ' 6 and 14. The byte pairs are appended last-first, so reply digits "78563412"
                ' yield &H12345678.
                For pos = 6 To cnt / 2 * 8 + 5 Step 8
                    errcod = ""
                    errcod += ansstr.Substring(pos + 6, 2)
                    errcod += ansstr.Substring(pos + 4, 2)
                    errcod += ansstr.Substring(pos + 2, 2)
                    errcod += ansstr.Substring(pos, 2)
                    res(aryindex) = Convert.ToInt32(errcod, 16)
                    aryindex += 1
                Next
            Else
                Dim pos As Integer
                ' Four hex digits per word, low byte first, so "3412" becomes "1234". With
                ' Size.Int, "FFFF" converts through ToInt16 to -1; with other sizes it stays
                ' 65535.
                For pos = 6 To cnt * 4 + 5 Step 4
                    errcod = ""
                    errcod += ansstr.Substring(pos + 2, 2)
                    errcod += ansstr.Substring(pos, 2)
                    If siz = Size.Int Then
                        res(aryindex) = Convert.ToInt16(errcod, 16)
                    Else
                        res(aryindex) = Convert.ToInt32(errcod, 16)
                    End If
                    aryindex += 1
                Next
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the point prt on (state 1); the address split is done in _mbk_io_onoff, and mbk_io_off
    ''' below passes state 0 instead.
    ''' </summary>
    Public Sub mbk_io_on(ByVal prt As Integer)

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf

        Try
            _mbk_io_onoff(prt, 1)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Sub

    Public Sub mbk_io_off(ByVal prt As Integer)

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf

        Try
            _mbk_io_onoff(prt, 0)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 or 1 for one bit of a word fetched with an RCCR frame. prt minus 70000 is divided
    ''' by 100 to choose the word, and the remainder of prt divided by 100 chooses the bit. For
    ''' example, 70405 reads word 0004 and returns bit 5.
    ''' </summary>
    Public Function mbk_io_sw(ByVal prt As Integer) As Integer

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim slot As Integer
        Dim sprt As Integer
        Dim errcod As String = ""
        Dim errnum As Integer
        Dim ansstr As String
        Dim sndstr As String
        Try
            slot = CInt((prt - 70000) / 100) '0=70000:4=70400:8=70800:7=70700
            sprt = prt Mod 100
            sndstr = String.Format("%01#RCCR{0:D4}{1:D4}", slot, slot)
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialPort.ReadTo(Chr(13))
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
            errcod = ""
            errcod += ansstr.Substring(8, 2)
            errcod += ansstr.Substring(6, 2)
            ' The word's bytes are reordered to high-then-low before the shift, so bit 0 is the
            ' lowest bit of the low byte.
            Return (Convert.ToInt16(errcod, 16) >> (sprt And &HF)) And 1
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Converts the address to a word address before writing: 70400 becomes (70400 - 70000) / 100 +
    ''' 7900 = 7904.
    ''' </summary>
    Public Sub mbk_io_out(ByVal dat As Integer, ByVal adr As Integer, ByVal siz As Integer)

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf

        Try
            adr = CInt(((adr - 70000) / 100) + 7900)
            _mbk_write(dat, adr, siz)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same address mapping as mbk_io_out, so a value written there at an address can be
    ''' read back here at that same address.
    ''' </summary>
    Public Function mbk_io_in(ByVal adr As Integer, ByVal siz As Integer) As Integer

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf

        Try
            adr = CInt(((adr - 70000) / 100) + 7900)
            Return _mbk_read(adr, siz)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Function

#End Region

#Region "Private"

    ''' <summary>
    ''' Single-value write. For any size but Lng, the frame names one word (start and end equal) and
    ''' carries the low 16 bits as two bytes, low byte first, so Size.Byt also overwrites the high
    ''' byte. Lng names adr and adr+1 and carries four bytes, so &amp;H12345678 is sent as
    ''' "78563412".
    ''' </summary>
    Private Sub _mbk_write(ByVal dat As Integer, ByVal adr As Integer, ByVal siz As Integer)

        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer

        Try
            If siz <> Size.Lng Then
                sndstr = String.Format("%01#WDD{0:D5}{1:D5}{2:X2}{3:X2}", adr, adr, (&HFF And dat), (&HFF And (dat >> 8)))
            Else
                sndstr = String.Format("%01#WDD{0:D5}{1:D5}{2:X2}{3:X2}{4:X2}{5:X2}", adr, adr + 1, (&HFF And dat), (&HFF And (dat >> 8)), (&HFF And (dat >> 16)), (&HFF And (dat >> 24)))
            End If
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialPort.ReadTo(Chr(13))
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
        Catch ex As ApplicationException
            ' Rethrown without a prefix, because the public caller adds its own name. Timeouts and
            ' other exceptions are counted here, once.
            Throw New ApplicationException(ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Single-value read, the counterpart of _mbk_write, covering one word or two for Lng. Data
    ''' starts at index 6 of the reply. For Lng, the second word's bytes (indices 10 to 13) are
    ''' placed in front, so reply digits "78563412" give &amp;H12345678.
    ''' </summary>
    Private Function _mbk_read(ByVal adr As Integer, ByVal siz As Integer) As Integer

        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer

        Try
            If siz <> Size.Lng Then
                sndstr = String.Format("%01#RDD{0:D5}{1:D5}", adr, adr)
            Else
                sndstr = String.Format("%01#RDD{0:D5}{1:D5}", adr, adr + 1)
            End If
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialRead()
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
            errcod = ""
            If siz = Size.Lng Then
                errcod += ansstr.Substring(12, 2)
                errcod += ansstr.Substring(10, 2)
            End If
            errcod += ansstr.Substring(8, 2)
            errcod += ansstr.Substring(6, 2)
            ' ToInt16 makes the 16-bit value signed for Size.Int. Every other size goes through
            ' ToInt32, which keeps a single word non-negative.
            If siz = Size.Int Then
                Return Convert.ToInt16(errcod, 16)
            End If
            Return Convert.ToInt32(errcod, 16)

        Catch ex As ApplicationException
            Throw New ApplicationException(ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sets or clears one bit with a WCSR frame: a three-digit slot, one hex digit for the bit,
    ''' then the state. Example: prt 70710 and stat 1 give slot 7 and bit 10, so the frame is
    ''' "%01#WCSR007A1" before its check code.
    ''' </summary>
    Private Sub _mbk_io_onoff(ByVal prt As Integer, ByVal stat As Integer)

        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer
        Dim slot As Integer
        Dim sprt As Integer

        Try
            slot = CInt((prt - 70000) / 100) '0=70000:4=70400:8=70800:7=70700
            sprt = prt Mod 100
            sndstr = String.Format("%01#WCSR{0:D3}{1:X1}{2:D1}", slot, sprt, stat)
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialPort.ReadTo(Chr(13))
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same reply handling as mbk_io_sw, but the point number is split by 16 with a word base of
    ''' 100. For example, prt 21 reads word 0101 (21 \ 16 + 100) and returns bit 5.
    ''' </summary>
    Public Function rio_sw(ByVal prt As Integer) As Integer

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer
        Dim slot As Integer
        Dim sprt As Integer

        Try
            slot = (prt \ 16) + 100
            sprt = prt Mod 16
            sndstr = String.Format("%01#RCCR{0:D4}{1:D4}", slot, slot)
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialPort.ReadTo(Chr(13))
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
            errcod = ""
            errcod += ansstr.Substring(8, 2)
            errcod += ansstr.Substring(6, 2)
            Return (Convert.ToInt16(errcod, 16) >> (sprt And &HF)) And 1
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Byte address adr lives in word adr \ 2 + 100, with even addresses in the low byte and odd
    ''' ones in the high byte. Size.Byt returns just that byte; adr 3, for instance, reads word 101
    ''' and returns its bits 8 to 15. Wider sizes must start on an even address; otherwise -3 is
    ''' thrown before any exchange and no counter changes. For wider sizes the value from _rmio_read
    ''' is returned unchanged.
    ''' </summary>
    Public Function rio_in(ByVal adr As Integer, ByVal siz As Integer) As Integer
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            Dim rd As Integer
            Dim mod1 As Integer
            mod1 = adr Mod 2
            If (siz <> Size.Byt) And (mod1 <> 0) Then Throw New ApplicationException("ApplicationException" & vbCrLf & "-3")
            adr = (adr \ 2)
            rd = _rmio_read(adr + 100, siz)

            If siz = Size.Byt Then
                If mod1 = 0 Then
                    Return ((&HFF) And rd)
                Else
                    Return ((rd >> 8) And &HFF)
                End If
            Else
                Return rd
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Turns point prt on through _io_onoff with word base 100, the same numbering that rio_sw
    ''' reads; rio_off passes state 0.
    ''' </summary>
    Public Sub rio_on(ByVal prt As Integer)
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            _io_onoff(prt, 1, 100)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    Public Sub rio_off(ByVal prt As Integer)
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            _io_onoff(prt, 0, 100)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes dat one byte at a time at consecutive byte addresses from adr: one byte for Size.Byt,
    ''' four for Size.Lng, and two for any other size. Each byte goes to word (byte address \ 2) +
    ''' 100, in bits 0-7 for an even address and bits 8-15 for an odd one, so an odd start is
    ''' accepted here. Example: adr 3 with Size.Int writes the low byte to bits 8-15 of word 101 and
    ''' the next byte to bits 0-7 of word 102. Each byte is its own exchange, so a failure midway
    ''' leaves the earlier bytes written.
    ''' </summary>
    Public Sub rio_out(ByVal dat As Integer, ByVal adr As Integer, ByVal siz As Integer)
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim padr As Integer
        Dim sbyt As Integer
        Try
            padr = adr \ 2
            If adr Mod 2 = 0 Then
                sbyt = &H0
            Else
                sbyt = &H8
            End If
            _rmio_write(&HFF And dat, padr + 100, sbyt)

            If siz <> Size.Byt Then
                padr = (adr + 1) \ 2
                If (adr + 1) Mod 2 = 0 Then
                    sbyt = &H0
                Else
                    sbyt = &H8
                End If
                _rmio_write((dat >> 8) And &HFF, padr + 100, sbyt)
            End If

            If siz = Size.Lng Then
                padr = (adr + 2) \ 2
                If (adr + 2) Mod 2 = 0 Then
                    sbyt = &H0
                Else
                    sbyt = &H8
                End If
                _rmio_write((dat >> 16) And &HFF, padr + 100, sbyt)

                padr = (adr + 3) \ 2
                If (adr + 3) Mod 2 = 0 Then
                    sbyt = &H0
                Else
                    sbyt = &H8
                End If
                _rmio_write((dat >> 24) And &HFF, padr + 100, sbyt)
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Points here use negative numbers, mapped by -prt - 1 (so -1 becomes 0), then split by 16
    ''' with word base 200. For example, -17 maps to 16, reads word 0201 and returns bit 0.
    ''' </summary>
    Public Function mio_sw(ByVal prt As Integer) As Integer

        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer
        Dim slot As Integer
        Dim sprt As Integer

        Try
            prt = ((prt * -1) - 1)
            slot = (prt \ 16) + 200
            sprt = prt Mod 16
            sndstr = String.Format("%01#RCCR{0:D4}{1:D4}", slot, slot)
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialPort.ReadTo(Chr(13))
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
            errcod = ""
            errcod += ansstr.Substring(8, 2)
            errcod += ansstr.Substring(6, 2)
            Return (Convert.ToInt16(errcod, 16) >> (sprt And &HF)) And 1
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same as rio_in, but after the -adr - 1 mapping and with base 200. Evenness is checked on the
    ''' mapped address, so adr -1 (mapped to 0) may be read at any size, while adr -2 (mapped to 1)
    ''' may be read only as a byte.
    ''' </summary>
    Public Function mio_in(ByVal adr As Integer, ByVal siz As Integer) As Integer
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            Dim rd As Integer
            Dim mod1 As Integer
            adr = ((adr * -1) - 1)
            mod1 = adr Mod 2
            If (siz <> Size.Byt) And (mod1 <> 0) Then Throw New ApplicationException("ApplicationException" & vbCrLf & "-3")
            adr = (adr \ 2)
            rd = _rmio_read(adr + 200, siz)

            If siz = Size.Byt Then
                If mod1 = 0 Then
                    Return ((&HFF) And rd)
                Else
                    Return ((rd >> 8) And &HFF)
                End If
            Else
                Return rd
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The negative point number is mapped by -prt - 1 and then handled by _io_onoff with base 200;
    ''' mio_off does the same with state 0.
    ''' </summary>
    Public Sub mio_on(ByVal prt As Integer)
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            prt = ((prt * -1) - 1)
            _io_onoff(prt, 1, 200)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    Public Sub mio_off(ByVal prt As Integer)
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Try
            prt = ((prt * -1) - 1)
            _io_onoff(prt, 0, 200)
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same byte-by-byte layout as rio_out, applied to the mapped address -adr - 1 with base 200.
    ''' For example, adr -1 starts at byte 0, the low half of word 200.
    ''' </summary>
    Public Sub mio_out(ByVal dat As Integer, ByVal adr As Integer, ByVal siz As Integer)
        Dim DebugString As String = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
        Dim padr As Integer
        Dim sbyt As Integer
        Try
            adr = ((adr * -1) - 1)
            padr = adr \ 2
            If adr Mod 2 = 0 Then
                sbyt = &H0
            Else
                sbyt = &H8
            End If
            _rmio_write(&HFF And dat, padr + 200, sbyt)

            If siz <> Size.Byt Then
                padr = (adr + 1) \ 2
                If (adr + 1) Mod 2 = 0 Then
                    sbyt = &H0
                Else
                    sbyt = &H8
                End If
                _rmio_write((dat >> 8) And &HFF, padr + 200, sbyt)
            End If

            If siz = Size.Lng Then
                padr = (adr + 2) \ 2
                If (adr + 2) Mod 2 = 0 Then
                    sbyt = &H0
                Else
                    sbyt = &H8
                End If
                _rmio_write((dat >> 16) And &HFF, padr + 200, sbyt)

                padr = (adr + 3) \ 2
                If (adr + 3) Mod 2 = 0 Then
                    sbyt = &H0
                Else
                    sbyt = &H8
                End If
                _rmio_write((dat >> 24) And &HFF, padr + 200, sbyt)
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(DebugString & ex.Message)
        Catch ex As TimeoutException
            Throw New TimeoutException(DebugString & ex.Message)
        Catch ex As Exception
            Throw New Exception(DebugString & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads one word, or two for Lng, with an RCCR frame using four-digit word numbers. Reply
    ''' decoding matches _mbk_read, so the rio_ and mio_ readers follow the same signedness rules.
    ''' </summary>
    Private Function _rmio_read(ByVal adr As Integer, ByVal siz As Integer) As Integer

        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer
        Try
            If siz <> Size.Lng Then
                sndstr = String.Format("%01#RCCR{0:D4}{1:D4}", adr, adr)
            Else
                sndstr = String.Format("%01#RCCR{0:D4}{1:D4}", adr, adr + 1)
            End If
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialRead()
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
            errcod = ""
            If siz = Size.Lng Then
                errcod += ansstr.Substring(12, 2)
                errcod += ansstr.Substring(10, 2)
            End If
            errcod += ansstr.Substring(8, 2)
            errcod += ansstr.Substring(6, 2)
            If siz = Size.Int Then
                Return Convert.ToInt16(errcod, 16)
            End If
            Return Convert.ToInt32(errcod, 16)

        Catch ex As ApplicationException
            Throw New ApplicationException(ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Bit set and clear shared by the rio_ and mio_ methods: prt is split by 16 into a word
    ''' offset, which is added to ofset, and a bit number. Example: prt 21, stat 0 and ofset 100
    ''' give slot 101 and bit 5, so the frame is "%01#WCSR10150".
    ''' </summary>
    Private Sub _io_onoff(ByVal prt As Integer, ByVal stat As Integer, ByVal ofset As Integer)
        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer
        Dim slot As Integer
        Dim sprt As Integer
        Try
            slot = (prt \ 16) + ofset
            sprt = prt Mod 16
            sndstr = String.Format("%01#WCSR{0:D3}{1:X1}{2:D1}", slot, sprt, stat)
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialPort.ReadTo(Chr(13))
            ' Debug.Print writes the raw reply to the debugger output, and only in debug builds.
            Debug.Print(ansstr)
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes eight bits of dat to bits sbt through sbt+7 of word adr in one WCP8 frame. Each bit
    ''' gets an "R" entry made of the word number, the bit as one hex digit, and 0 or 1. With sbt 8,
    ''' the bits are 8 to F, the high half. Example: dat &amp;H05, adr 101 and sbt 0 start
    ''' "R10101R10110R10121", and bits 3 to 7 continue with 0.
    ''' </summary>
    Private Sub _rmio_write(ByVal dat As Integer, ByVal adr As Integer, ByVal sbt As Integer)
        Dim errcod As String = ""
        Dim ansstr As String
        Dim sndstr As String
        Dim errnum As Integer
        Dim i As Integer
        Try
            sndstr = "%01#WCP8"
            For i = 0 To 7
                sndstr += String.Format("R{0:D3}{1:X1}{2:X1}", adr, sbt + i, (1 And (dat >> i)))
            Next
            sndstr = _add_bcc(sndstr)
            _serialPort.DiscardInBuffer()
            _serialPort.Write(sndstr + Chr(13))
            ansstr = _serialPort.ReadTo(Chr(13))
            If ansstr(3) = "!"c Then
                ExceptionCount_Res += 1
                errcod = ansstr.Substring(4, 2)
                errnum = Convert.ToInt32(errcod, 16) * -1
                Throw New ApplicationException(errnum.ToString)
            End If
            If _check_bcc(ansstr) = False Then
                ExceptionCount_Bcc += 1
                Throw New ApplicationException("-2")
            End If
        Catch ex As ApplicationException
            Throw New ApplicationException(ex.Message)
        Catch ex As TimeoutException
            ExceptionCount_Tmout += 1
            Throw New TimeoutException(ex.Message)
        Catch ex As Exception
            ExceptionCount_Misc += 1
            Throw New Exception(ex.Message)
        End Try
    End Sub

#End Region

#Region "Common Subroutines"

    ''' <summary>
    ''' Reads bytes until a carriage return and returns them without it, mapping each byte straight
    ''' to the character with the same code instead of using the port's encoding. The stopwatch
    ''' times the whole reply, not the gap between bytes, against ReadTimeout. The loop polls
    ''' BytesToRead without waiting, so the thread stays busy until the reply or the timeout
    ''' arrives.
    ''' </summary>
    Public Function _serialRead() As String
        Dim str As String = ""
        Dim c As String = ""

        Dim sw As New Stopwatch()
        sw.Reset()
        sw.Start()

        While True
            If _serialPort.BytesToRead > 0 Then

                c = ChrW(_serialPort.ReadByte())
                If c = vbCr Then
                    Exit While
                Else
                    str += c
                End If
            End If

            If sw.ElapsedMilliseconds > _serialPort.ReadTimeout Then
                Throw New TimeoutException("操作がタイムアウトしました。")
            End If
        End While

        Return str
    End Function

    ''' <summary>
    ''' Check code: the XOR of the character codes of the whole frame, kept to one byte and appended
    ''' as two upper-case hex digits. Example: "AB" gives &amp;H41 Xor &amp;H42 = &amp;H03, so the
    ''' result is "AB03".
    ''' </summary>
    Private Function _add_bcc(ByVal st As String) As String

        Dim bcc As Integer = 0
        For Each c As Char In st
            bcc = bcc Xor Asc(c)
        Next
        bcc = &HFF And bcc
        _add_bcc = st + bcc.ToString("X2")
    End Function

    ''' <summary>
    ''' Recomputes the XOR over every character except the last two and compares it with the value
    ''' of those two hex digits. chkpos tracks the current index, so the loop exits right after
    ''' including index Length - 3. If the last two characters are not hex, Convert throws, and
    ''' callers count that as a miscellaneous failure.
    ''' </summary>
    Private Function _check_bcc(ByVal ans As String) As Boolean

        Dim bcc As Integer = 0
        Dim chkpos As Integer = 0
        For Each c As Char In ans
            bcc = bcc Xor Asc(c)
            If chkpos > ans.Length - 4 Then Exit For
            chkpos += 1
        Next
        bcc = &HFF And bcc
        Dim ansbcc As Integer = Convert.ToInt32(ans.Substring(ans.Length - 2, 2), 16)
        ansbcc = &HFF And ansbcc
        If bcc <> ansbcc Then
            Return False
        End If
        Return True

    End Function


#End Region

End Class
