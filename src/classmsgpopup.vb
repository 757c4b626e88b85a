''' <summary>
''' Holds what frmOBDAREX_Msgpopup shows and what closed it. showdialog returns the soft key
''' pressed: A=1, B=2, C=4, D=8, or 64 for an RFID tag, 128 for a TEC tick.
''' </summary>
Public Class classmsgpopup
    Public title As String
    Public message As String
    Public icon As Integer
    ''' <summary>
    ''' Four captions, A to D. An empty caption has no key; " " is an active blank key.
    ''' </summary>
    Public softCaptions() As String = {"", "", "", ""}
    Public result As enumMsgPopupResponses
    Public exitonrfid As Boolean
    Public exitontick As Boolean
    Public exitonftdiempty As Boolean
    Public exitonftdisingle As Boolean

    ''' <summary>
    ''' captions is a comma list "A,B,C,D", padded to four. destructive is passed True by the
    ''' confirmations of destructive actions; the popup does not use it.
    ''' </summary>
    Public Function showdialog(ByVal _title As String, ByVal _message As String, ByVal captions As String, ByVal _icon As Integer, _
        Optional ByVal destructive As Boolean = False, Optional ByVal _exitonrfid As Boolean = False, Optional ByVal _exitontick As Boolean = False, _
        Optional ByVal _exitonftdiempty As Boolean = False, Optional ByVal _exitonftdisingle As Boolean = False) As Integer

        title = _title
        message = _message
        icon = _icon
        Dim parts() As String = captions.Split(","c)
        ReDim Preserve parts(Math.Max(3, parts.Length - 1))
        For i As Integer = 0 To 3
            If parts(i) Is Nothing Then parts(i) = ""
        Next
        softCaptions = parts
        exitonrfid = _exitonrfid
        exitontick = _exitontick
        exitonftdiempty = _exitonftdiempty
        exitonftdisingle = _exitonftdisingle
        result = 0
        frmOBDAREX_Msgpopup.ShowDialog()
        Return CInt(result)
    End Function
End Class
