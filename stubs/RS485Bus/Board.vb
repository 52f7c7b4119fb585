' Stand-in for one board on the RS485 bus (see Bus.vb): it keeps its flash, EEPROM and mode and acts
' on the loader's bootloader and "Public Protocol" commands from them, so RS485Loader can search,
' upgrade, verify and read boards without hardware.
Public Class Board
    Public Address As Integer
    Public Id(3) As Byte
    Public Model As String
    ''' <summary>True while the application runs, False in the bootloader.</summary>
    Public App As Boolean
    ''' <summary>2 MiB, the loader's largest image, plus one C1 CRC block of slack; erased is &amp;HFF.</summary>
    Public Flash(&H200000 + &H800 - 1) As Byte
    Public Eeprom(1023) As Byte
    ''' <summary>Lowest flash address written since the last erase or entry to the bootloader, -1 for none.</summary>
    Public Low As Integer = -1

    ''' <summary>spec: address,ID,model,APP|BOOT, e.g. 2,55667788,NX-BOOT,BOOT.</summary>
    Public Sub New(spec As String)
        Dim f = spec.Split(","c)
        If f.Length <> 4 OrElse (f(3) <> "APP" AndAlso f(3) <> "BOOT") Then Throw New ArgumentException("board " & spec)
        Address = CByte(f(0))
        Dim h = f(1).Replace(" ", "")
        For i = 0 To 3
            Id(i) = Convert.ToByte(h.Substring(2 * i, 2), 16)
        Next
        Model = f(2)
        App = f(3) = "APP"
        For i = 0 To Flash.Length - 1
            Flash(i) = &HFF
        Next
        ' The EEPROM holds the board's identity: address, ID and model, the rest erased.
        For i = 0 To Eeprom.Length - 1
            Eeprom(i) = &HFF
        Next
        Eeprom(0) = Address
        Ident().CopyTo(Eeprom, 1)
    End Sub

    ''' <summary>What a search answers after the address: the 4-byte ID, then the model in ASCII.</summary>
    Public Function Ident() As Byte()
        Return Id.Concat(Encoding.ASCII.GetBytes(Model)).ToArray()
    End Function

    Public Sub EnterBoot()
        App = False
        Low = -1
    End Sub

    ''' <summary>
    ''' Acts on a loader frame m whose parameters start at p. Returns the answer's data after the
    ''' address, or Nothing where the board does not answer: an application command in the
    ''' bootloader, a bootloader command in the application, or an unknown one.
    ''' </summary>
    Public Function Act(m As Byte(), p As Integer) As Byte()
        Dim w = If(C1, 3, 2)        ' bytes of a flash address
        If App Then
            Select Case m(1)
                Case 1                  ' application search
                    Return Ident()
                Case 2                  ' jump to bootloader
                    EnterBoot()
                    Return {}
            End Select
            Return Nothing
        End If
        Select Case m(1)
            Case 99                     ' search: parameter is the bootloader timeout
                Return Ident()
            Case 105                    ' set parameters: baud / 100, timeout, device type
                If m.Length - p <> 5 Then Return Nothing
                Return {}
            Case 98                     ' erase: 0 application, 1 backup, 2 logic file area
                If m(p) > 2 Then Return Nothing
                Dim s As Integer = &H40000 * m(p), e As Integer = s + &H40000
                If m(p) = 2 Then s = &H90000 : e = Flash.Length
                For i = s To e - 1
                    Flash(i) = &HFF
                Next
                Low = -1
                Return {}
            Case 96                     ' write: address, then the data
                Dim at = Num(m, p, w)
                Array.Copy(m, p + w, Flash, at, m.Length - p - w)
                If Low < 0 OrElse at < Low Then Low = at
                Return {}
            Case 97                     ' read flash: address, length
                Dim d(Num(m, p + w, 2) - 1) As Byte
                Array.Copy(Flash, Num(m, p, w), d, 0, d.Length)
                Return d
            Case 101                    ' read EEPROM: 16-bit address, length
                Dim d(Num(m, p + 2, 2) - 1) As Byte
                Array.Copy(Eeprom, Num(m, p, 2), d, 0, d.Length)
                Return d
            Case 103                    ' check: end address, then one CRC16 per block
                Dim e = Num(m, p, w), b = If(C1, &H800, &H200), n = (m.Length - p - w) \ 2
                Dim ok = Low >= 0 AndAlso n = Math.Max(1, (e - Low + b - 1) \ b) AndAlso Low + n * b <= Flash.Length
                For i = 0 To n - 1
                    If ok Then ok = CRC16.NetCRC16(Flash, Low + i * b, b, "") = Num(m, p + w + 2 * i, 2)
                Next
                Return {CByte(If(ok, 1, 0))}
            Case 104                    ' jump to application
                App = True
                Return {}
        End Select
        Return Nothing
    End Function
End Class
