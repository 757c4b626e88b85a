''' <summary>
''' Holds what frmOBDAREX_IPEntry shows and returns: the address to edit and how the form closed.
''' </summary>
Public Class classipaddressin
    Public title As String
    Public caption As String
    Public note As String
    Public address As System.Net.IPAddress
    Public action As ipaddressinaction

    Enum ipaddressinaction As Byte
        quit = 0
        enter = 1
    End Enum

    Public Function showdialog() As System.Windows.Forms.DialogResult
        Return frmOBDAREX_IPEntry.ShowDialog()
    End Function
End Class
