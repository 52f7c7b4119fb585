' Stand-in for the RS485 bus and the boards on it. RS485Loader talks to real boards through an RS485
' adapter; to run and test it without hardware, this program holds a pseudo-terminal, publishes the
' loader's end of it at a path the user types into the port box, and plays the boards given on its
' command line (Board.vb), each answering from its own flash, EEPROM and mode.
' It keeps a slave descriptor open itself, so the loader's "Close Com Port" does not hang up the line.
' Mono's SerialPort can only open the pty with stubs/ModemLines preloaded.
'
' mono RS485Bus.exe link=/tmp/rs485bus bus="NANO 485" type=7 search="SCAN <ADD>" jump="BOOT <ADD>"
'                   board=1,11223344,NX-APP,APP board=2,55667788,NX-BOOT,BOOT
'   bus     NANO 485, PB 485 or PELRETIA_C1, as the loader's bus type box
'   type    the device type of the DORDAREL protocol (loader's tab 5)
'   search, jump   Customize Protocol strings (loader's tab 4), text or hex mode, may repeat
'   board   address, ID (4 hex bytes), model, APP or BOOT
Module Bus
    Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100

    Public Boards As New List(Of Board)
    ''' <summary>PELRETIA_C1 framing: a two-byte length, so checksum and address sit one byte later.</summary>
    Public C1 As Boolean
    Public DevType As Integer = -1
    ''' <summary>Customize Protocol strings; each may be given more than once, e.g. a text and a hex one.</summary>
    Public Searches As New List(Of String), Jumps As New List(Of String)

    Structure PollFd
        Public Fd As Integer
        Public Events As Short
        Public Revents As Short
    End Structure

    <DllImport("libc")> Private Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Function open(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function tcgetattr(fd As Integer, <[In], Out> tio As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Sub cfmakeraw(<[In], Out> tio As Byte())
    End Sub
    <DllImport("libc")> Private Function tcsetattr(fd As Integer, actions As Integer, tio As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Function poll(ByRef fds As PollFd, n As IntPtr, timeout As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function read(fd As Integer, <[In], Out> buf As Byte(), n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function write(fd As Integer, buf As Byte(), n As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function symlink(target As String, path As String) As Integer
    End Function
    <DllImport("libc")> Private Function unlink(path As String) As Integer
    End Function

    Function Main(args As String()) As Integer
        Dim link As String = ""
        Try
            For Each a In args
                Dim k = a.Substring(0, Math.Max(a.IndexOf("="c), 0)), v = a.Substring(k.Length + 1)
                Select Case k
                    Case "link" : link = v
                    Case "bus"
                        If Array.IndexOf({"NANO 485", "PB 485", "PELRETIA_C1", "CH592"}, v) < 0 Then Throw New ArgumentException("bus " & v)
                        C1 = v = "PELRETIA_C1" OrElse v = "CH592"
                    Case "type" : DevType = CInt(v)
                    Case "search" : Searches.Add(v)
                    Case "jump" : Jumps.Add(v)
                    Case "board" : Boards.Add(New Board(v))
                    Case Else : Throw New ArgumentException(a)
                End Select
            Next
        Catch ex As Exception
            Console.Error.WriteLine("RS485Bus: bad argument: " & ex.Message)
            Return 2
        End Try

        Dim master = posix_openpt(O_RDWR Or O_NOCTTY)
        If master < 0 OrElse grantpt(master) <> 0 OrElse unlockpt(master) <> 0 Then
            Console.Error.WriteLine("RS485Bus: no pseudo-terminal")
            Return 1
        End If
        Dim slavePath = Marshal.PtrToStringAnsi(ptsname(master))
        Dim slave = open(slavePath, O_RDWR Or O_NOCTTY)
        Dim tio(255) As Byte
        tcgetattr(slave, tio)
        cfmakeraw(tio)
        tcsetattr(slave, 0, tio)
        If link <> "" Then
            unlink(link)
            If symlink(slavePath, link) <> 0 Then
                Console.Error.WriteLine("RS485Bus: cannot create " & link)
                Return 1
            End If
        End If
        Console.WriteLine("RS485Bus port: " & If(link <> "", link & " -> ", "") & slavePath)

        ' A message is what arrives until the line has been quiet for 5 ms, as a frame on the bus.
        Dim msg As New List(Of Byte), buf(8191) As Byte
        Do
            Dim p As New PollFd With {.Fd = master, .Events = 1}
            If poll(p, New IntPtr(1), 5) > 0 Then
                Dim n = CInt(read(master, buf, New IntPtr(buf.Length)))
                If n <= 0 Then Return 1
                msg.AddRange(buf.Take(n))
            ElseIf msg.Count > 0 Then
                Dim m = msg.ToArray(), r As Byte() = Nothing
                msg.Clear()
                Try
                    r = If(LoaderFrame(m), If(DordarelFrame(m), CustomFrame(m)))
                Catch ex As Exception          ' a malformed message gets no answer
                    Console.WriteLine("! " & ex.Message)
                End Try
                Console.WriteLine("< " & BitConverter.ToString(m).Replace("-", " "))
                If r IsNot Nothing Then
                    write(master, r, New IntPtr(r.Length))
                    Console.WriteLine("> " & BitConverter.ToString(r).Replace("-", " "))
                End If
            End If
        Loop
    End Function

    ''' <summary>The loader's CalcCheckSum: one's complement of the 8-bit sum. A good frame gives 0.</summary>
    Function Cks(buf As Byte(), len As Integer) As Byte
        Dim sum As Integer = 0
        For i = 0 To len - 1
            sum = (sum + buf(i)) And 255
        Next
        Return (Not sum) And 255
    End Function

    ''' <summary>Big-endian number of n bytes from m(i).</summary>
    Function Num(m As Byte(), i As Integer, n As Integer) As Integer
        Dim v = 0
        For k = 0 To n - 1
            v = v * 256 + m(i + k)
        Next
        Return v
    End Function

    ''' <summary>
    ''' Bootloader and "Public Protocol" frames: sequence number (bit 7 for a group), command, length
    ''' (two bytes for C1), checksum, then the address or a 4-byte group bitmap, then parameters.
    ''' </summary>
    Function LoaderFrame(m As Byte()) As Byte()
        Dim a = If(C1, 5, 4)
        If m.Length <= a OrElse If(C1, m(2) * 256 + m(3), m(2)) <> m.Length OrElse Cks(m, m.Length) <> 0 Then Return Nothing
        Dim group = (m(0) And &H80) <> 0
        For Each b In Boards
            If group Then
                If b.Address < 32 AndAlso ((m(a + b.Address \ 8) >> (b.Address Mod 8)) And 1) = 1 Then b.Act(m, a + 4)
            ElseIf m(a) = b.Address Then
                Dim d = b.Act(m, a + 1)
                If d Is Nothing Then Continue For
                Dim r(a + d.Length) As Byte
                If Not C1 AndAlso r.Length > 255 Then Return Nothing
                r(0) = m(0) : r(1) = (m(1) + &H10) And 255 : r(a) = m(a)
                If C1 Then r(2) = r.Length \ 256 : r(3) = r.Length And 255 Else r(2) = r.Length
                d.CopyTo(r, a + 1)
                r(a - 1) = Cks(r, r.Length)
                Return r
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' "DORDAREL Protocol" (the loader's PelretiaBus): source address 0, send type (bit 7 for a
    ''' group), device type, destination, length, checksum, command &amp;HC0 search or &amp;HC1 jump.
    ''' </summary>
    Function DordarelFrame(m As Byte()) As Byte()
        If m.Length < 7 OrElse m(0) <> 0 OrElse m(2) <> DevType OrElse m(4) <> m.Length OrElse Cks(m, m.Length) <> 0 Then Return Nothing
        Dim group = (m(1) And &H80) <> 0
        For Each b In Boards
            If Not b.App OrElse Not (group OrElse m(3) = b.Address) Then Continue For
            Dim d As Byte() = Nothing
            If m(6) = &HC0 Then d = b.Ident()
            If m(6) = &HC1 Then b.EnterBoot() : d = {}
            If d Is Nothing OrElse group Then Continue For
            Dim r(6 + d.Length) As Byte
            r(0) = b.Address : r(1) = m(1) : r(2) = m(2) : r(4) = r.Length : r(6) = m(6) + &H10
            d.CopyTo(r, 7)
            r(5) = Cks(r, r.Length)
            Return r
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' "Customize Protocol": in text mode a line, the string with &lt;ADD&gt; replaced by the decimal
    ''' address plus CR LF, answered by the line, CR and (for a search) the model; in hex mode the
    ''' bytes of the string, answered by the same bytes and (for a search) the model.
    ''' </summary>
    Function CustomFrame(m As Byte()) As Byte()
        Dim text = Encoding.ASCII.GetString(m)
        For Each b In Boards
            If Not b.App Then Continue For
            Dim line = If(text.EndsWith(vbCrLf), text.Substring(0, text.Length - 2), Nothing)
            For Each s In Searches
                If line = s.Replace("<ADD>", b.Address) AndAlso s <> "" Then Return Encoding.ASCII.GetBytes(line & vbCr & b.Model)
                If HexMatch(s, m, b) Then Return m.Concat(Encoding.ASCII.GetBytes(b.Model)).ToArray()
            Next
            For Each s In Jumps
                If line = s.Replace("<ADD>", b.Address) AndAlso s <> "" Then b.EnterBoot() : Return Encoding.ASCII.GetBytes(line & vbCr)
                If HexMatch(s, m, b) Then b.EnterBoot() : Return m
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads a tab 4 string as the loader's TextStringToByteArray does (a bad token sends nothing) and
    ''' tells whether m is that frame for board b: &lt;SN&gt; takes any value, &lt;CKS&gt; must be the
    ''' checksum of the frame with its own slot zero.
    ''' </summary>
    Function HexMatch(tpl As String, m As Byte(), b As Board) As Boolean
        Dim i = 0, cksAt = -1, v As Integer
        For Each t In tpl.Split(" "c)
            If t = "" Then Continue For
            If i >= m.Length Then Return False
            Select Case t.ToUpper
                Case "<ADD>" : If m(i) <> b.Address Then Return False
                Case "<TYPE>" : If m(i) <> DevType Then Return False
                Case "<CKS>" : cksAt = i
                Case "<SN>"
                Case Else
                    If Not Integer.TryParse(t, Globalization.NumberStyles.HexNumber, Nothing, v) OrElse v > 255 Then Return False
                    If m(i) <> v Then Return False
            End Select
            i += 1
        Next
        If i = 0 OrElse i <> m.Length Then Return False
        If cksAt < 0 Then Return True
        Dim c = CType(m.Clone(), Byte())
        c(cksAt) = 0
        Return Cks(c, i) = m(cksAt)
    End Function
End Module
