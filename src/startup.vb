''' <summary>
''' Program start: opens the board's hardware layer and the RFID reader, prepares the
''' seven-segment digits, then shows power-up loading, the splash screen and the measurement
''' display in turn. Powering off on the measurement display closes it and ends the program.
''' </summary>
Module startup
    Sub Main()
        Hardware_Open()
        RFID_Open()
        init7segbitmaps()
        frmPowerUpLoading.ShowDialog()
        ' Power-up loading reads ENGLISH first; the language chosen in the set-up is the one shown.
        lang.loadlanguage(config.disp.language)
        ' The adaptors are matched to their roles by the serial numbers that power-up loading read.
        ftdi_openserialports()
        frmSplashScreen.ShowDialog()
        frmMeasurementDisplay.ShowDialog()
    End Sub
End Module
