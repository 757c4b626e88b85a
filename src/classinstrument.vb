''' <summary>
''' What this instrument is: model, serial number, options and the USB serial adapters paired to
''' each role. Stored as rows of the instrument.sdf table config (lookup, value).
''' </summary>
Public Class classinstrument
    Public Const INSTRUMENTDB As String = "\SDMemory\PRILATEC\Databases\instrument.sdf"
    Public model As String = "ADP450" 'ADP430, ADP450, ADS435, ADS455, ADS438, ADS458
    Public serialno As String = "PA00000" 'PA00000 = not set
    Public modlist As String = "none" 'additional notes, tab separated
    Public usepeltier As Byte = 1
    Public maxresol As Byte = 2
    Public wavelength As Integer = 589
    Public wavecorrmethod850 As Byte = 0 '0 = LED correction only
    Public wavecorrconsttemp As Single = 0
    Public wavecorrspantemp As Single = 0 'PCB temperature at the last span
    Public cfrenabled As Byte = 0
    Public disabledkeypad As Integer = 0
    Public ftdicomserialno As String = "-" '"-" = no adapter paired
    Public ftdiprintserialno As String = "-"
    Public ftdirfmserialno As String = "-"
    Public special_jaldevan As Boolean = False
    Public peltieraccuracylimit As Single = 0.2 '± °C about the setpoint that counts as in tick
    Public softwareinfo As New classInformation

    Public Class classInformation
        Public Class classversion
            Public outputcodever As String = "-"
            Public outputrev As String = "-"
        End Class
        Public application, hardware, keypad, platform, tecboard As New classversion
        Public Sub New()
            With System.Reflection.Assembly.GetExecutingAssembly.GetName
                application.outputcodever = .Name & "-" & .Version.Major.ToString("00")
                application.outputrev = Chr(Asc("A") + .Version.Minor) & "." & .Version.Revision.ToString
            End With
            platform.outputcodever = Environment.OSVersion.Version.ToString
            ' The hardware layer reports its own, the OS build's and the keypad's versions (0 = it
            ' answered); the release is the revision. "-" stays where it does not answer.
            Dim major, minor, release As Integer
            If Version(major, minor, release) = 0 Then hardware.outputcodever = major & "." & minor : hardware.outputrev = release.ToString
            If OSBuild(major, minor, release) = 0 Then platform.outputcodever = major & "." & minor : platform.outputrev = release.ToString
            If KeyBuild(major, minor, release) = 0 Then keypad.outputcodever = major & "." & minor & "." & release
        End Sub
    End Class

    ' Model letters 1-3 give the family, digit 5 the resolution (3 = 0.01, 5 = 0.001) and digit 6
    ' the wavelength (8 = 850 nm).
    Public Function isADP() As Boolean
        Return model.StartsWith("ADP")
    End Function
    Public Function isADS() As Boolean
        Return model.StartsWith("ADS")
    End Function
    Public Sub setupmaxresol()
        If model.Substring(4, 1) = "5" Then maxresol = 2 Else maxresol = 1
    End Sub
    ' The ADP family controls the sample temperature; the ADS family compensates for it.
    Public Sub setupusepeltier()
        If isADP() Then usepeltier = 1 Else usepeltier = 0
    End Sub
    Public Sub setupwavelenspecific()
        If model.Substring(5, 1) = "8" Then wavelength = 850 Else wavelength = 589
    End Sub

    ' The chosen version texts, e.g. "PRILATEC-01 Rev. A.0".
    Public Function software(ByVal withapplication As Boolean, ByVal withhardware As Boolean, ByVal withplatform As Boolean) As String
        Dim parts As New List(Of String)
        If withapplication Then parts.Add(softwareinfo.application.outputcodever & " Rev. " & softwareinfo.application.outputrev)
        If withhardware Then parts.Add(softwareinfo.hardware.outputcodever & " Rev. " & softwareinfo.hardware.outputrev)
        If withplatform Then parts.Add(softwareinfo.platform.outputcodever & " Rev. " & softwareinfo.platform.outputrev)
        Return String.Join(", ", parts.ToArray)
    End Function

    Public Sub load()
        Dim s As String = ""
        SQL.DB_Open(True, INSTRUMENTDB, "<db-password>")
        If classconfig.readvalue("model", s) Then model = s
        If classconfig.readvalue("serialno", s) Then serialno = s
        If classconfig.readvalue("modlist", s) Then modlist = s
        If classconfig.readvalue("usepeltier", s) Then usepeltier = CByte(s)
        If classconfig.readvalue("maxresol", s) Then maxresol = CByte(s)
        If classconfig.readvalue("wavelength", s) Then wavelength = CInt(s)
        If classconfig.readvalue("wavecorrmethod850", s) Then wavecorrmethod850 = CByte(s)
        If classconfig.readvalue("wavecorrconsttemp", s) Then wavecorrconsttemp = CSng(s)
        If classconfig.readvalue("wavecorrspantemp", s) Then wavecorrspantemp = CSng(s)
        If classconfig.readvalue("disabledkeypad", s) Then disabledkeypad = CInt(s)
        If classconfig.readvalue("ftdicomserialno", s) Then ftdicomserialno = s
        If classconfig.readvalue("ftdiprintserialno", s) Then ftdiprintserialno = s
        If classconfig.readvalue("ftdirfmserialno", s) Then ftdirfmserialno = s
        If classconfig.readvalue("special_jaldevan", s) Then special_jaldevan = (s = "1")
        If classconfig.readvalue("peltieraccuracylimit", s) Then peltieraccuracylimit = CSng(s)
        SQL.DB_Open(False, "", "")
    End Sub

    ''' <summary>Also stores the TEC constants (tec.tempconsts), which the probe screen edits before calling this.</summary>
    Public Sub save()
        SQL.DB_Open(True, INSTRUMENTDB, "<db-password>")
        classconfig.writevalue("model", model)
        classconfig.writevalue("serialno", serialno)
        classconfig.writevalue("modlist", modlist)
        classconfig.writevalue("usepeltier", usepeltier.ToString)
        classconfig.writevalue("maxresol", maxresol.ToString)
        classconfig.writevalue("wavelength", wavelength.ToString)
        classconfig.writevalue("wavecorrmethod850", wavecorrmethod850.ToString)
        classconfig.writevalue("wavecorrconsttemp", wavecorrconsttemp.ToString)
        classconfig.writevalue("wavecorrspantemp", wavecorrspantemp.ToString)
        classconfig.writevalue("disabledkeypad", disabledkeypad.ToString)
        classconfig.writevalue("ftdicomserialno", ftdicomserialno)
        classconfig.writevalue("ftdiprintserialno", ftdiprintserialno)
        classconfig.writevalue("ftdirfmserialno", ftdirfmserialno)
        classconfig.writevalue("special_jaldevan", If(special_jaldevan, "1", "0"))
        classconfig.writevalue("peltieraccuracylimit", peltieraccuracylimit.ToString)
        SQL.DB_Open(False, "", "")
        tec.tempconsts.save()
    End Sub
    Public Sub modlist_save()
        SQL.DB_Open(True, INSTRUMENTDB, "<db-password>")
        classconfig.writevalue("modlist", modlist)
        SQL.DB_Open(False, "", "")
    End Sub

    ''' <summary>
    ''' True when the instrument database at path (a backup's copy) comes from this platform and,
    ''' as asked, from an instrument of the same serial number and model.
    ''' </summary>
    Public Function checkcompatibility(ByVal path As String, ByVal platformid As String, ByVal keepdbopen As Boolean, ByVal sameserialno As Boolean, ByVal samemodel As Boolean) As Boolean
        Dim s As String = ""
        SQL.DB_Open(True, path, "<db-password>")
        checkcompatibility = classconfig.readvalue("platformid", s) AndAlso s = platformid
        If sameserialno Then checkcompatibility = checkcompatibility AndAlso classconfig.readvalue("serialno", s) AndAlso s = serialno
        If samemodel Then checkcompatibility = checkcompatibility AndAlso classconfig.readvalue("model", s) AndAlso s = model
        If Not keepdbopen Then SQL.DB_Open(False, "", "")
    End Function
End Class
