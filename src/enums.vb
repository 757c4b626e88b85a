' Enums the program uses and declared nowhere else, with the values their callers imply.

''' <summary>
''' lang.keyrefs indexes of the captions that Enter presses in a message popup, first found first:
''' Yes, Retry, OK.
''' </summary>
Public Enum enumKeyIds
    tx_Printing_Fonts_soft5 = 18
    mnu_Repairs_soft5 = 24
    soft5ok = 16
End Enum

''' <summary>
''' Position of a soft key caption in msgpopup.softCaptions.
''' </summary>
Public Enum enumSoftKeyId
    A = 0
    B = 1
    C = 2
    D = 3
End Enum

''' <summary>
''' lang.keyrefs indexes of the Up, Down and Enter captions.
''' </summary>
Public Enum enumKeyReferencesindex
    kup = 6
    kdown = 7
    kenter = 10
End Enum

''' <summary>
''' What closed a message popup: one bit per soft key, then the exit conditions.
''' </summary>
Public Enum enumMsgPopupResponses
    button_A = 1
    button_B = 2
    button_C = 4
    button_D = 8
    exitonftdiempty = 16
    exitonftdisingle = 32
    exitonrfid = 64
    exitontick = 128
End Enum

''' <summary>
''' config.record.printer: 0 none, 1 FTDI serial, 2 USB, 3 PDF, 4 network.
''' </summary>
Public Enum enumprinterdevice
    none = 0
    ftdi = 1
    usb = 2
    pdf417 = 3
    network = 4
End Enum

''' <summary>
''' The same printer setting under the names frmMultiResults uses.
''' </summary>
Public Enum enumprinterdev
    printerNone = enumprinterdevice.none
    printerFTDI = enumprinterdevice.ftdi
    printerUSB = enumprinterdevice.usb
    printerPDF = enumprinterdevice.pdf417
    printerNetwork = enumprinterdevice.network
End Enum

''' <summary>
''' methods.usemethods: 0 disabled, 1 enabled.
''' </summary>
Public Enum usemethodstype
    no = 0
    yes = 1
End Enum

''' <summary>
''' classalphain.alphainaction under the unqualified name frmOBDAREX_AlphaEntry uses.
''' </summary>
Public Enum alphainaction As Byte
    quit = classalphain.alphainaction.quit
    enter = classalphain.alphainaction.enter
End Enum

Partial Public Class classmethods
    Partial Public Class classmethod
        Partial Public Class classstability
            ''' <summary>
            ''' Stability modes: the STAB constants, fixed being the delay mode.
            ''' </summary>
            Public Enum methods As Byte
                none = STABNONE
                fixed = STABDELAY
                smart = STABSMART
            End Enum
        End Class
    End Class
End Class

Partial Public Class classnumin
    ''' <summary>
    ''' dform codes (bits 4-7 decimals, bits 0-2 integer digits): whole numbers.
    ''' </summary>
    Enum dformats
        [integer] = 7
    End Enum

    Enum displaystyles
        threedigitsonly = 3
    End Enum
End Class
