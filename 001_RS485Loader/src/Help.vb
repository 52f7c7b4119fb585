''' <summary>
''' The window that Btn_Help_Click shows. No control raises that handler.
''' </summary>
Public Class Help
    Inherits System.Windows.Forms.Form
End Class
