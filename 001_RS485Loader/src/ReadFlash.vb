''' <summary>
''' Hex dump of a device's flash or EEPROM: Form1.ShowFlashData adds its rows, 16 bytes and their
''' ASCII view each, with the address in the row header.
''' </summary>
Public Class ReadFlash
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
