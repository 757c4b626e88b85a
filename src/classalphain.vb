''' <summary>
''' Public fields hold settings such as the title, the text length limit and case options, and
''' showdialog shows frmOBDAREX_AlphaEntry modally and returns its result.
''' </summary>
Public Class classalphain


    Public title As String
    Public caption As String
    Public text As String
    Public maxtextlen As Integer
    Public action As alphainaction
    Public allowcase As Boolean
    Public lcase As Boolean
    Public note As String
    Public allowrfid As Boolean
    Public allownull As Boolean = False
    Public loggedinrfid As Boolean
    Public headercolour As System.Drawing.Color = COLOUR_HEADER_SUCCESS

    ''' <summary>
    ''' Stored as a Byte, with quit as 0 and enter as 1.
    ''' </summary>
    Enum alphainaction As Byte
        quit = 0
        enter = 1
    End Enum


    Public Function showdialog() As System.Windows.Forms.DialogResult


        Dim result As System.Windows.Forms.DialogResult

        ' ShowDialog blocks until the form closes.
        result = frmOBDAREX_AlphaEntry.ShowDialog()

        Return result

    End Function

End Class
