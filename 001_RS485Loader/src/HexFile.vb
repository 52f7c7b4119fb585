''' <summary>
''' Type of Form1's g_LoaderHexFile field, which nothing reads or writes: the HEX file is parsed
''' straight into Form1's buffers.
''' </summary>
Public Class HexFile
End Class
