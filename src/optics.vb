' Converts a phase reading from the pol sensor into a calibrated degree value and then into the
' reading of the selected method's scale. calcpol drives the chain: phase plus zero offset, minus
' an optical-density correction, range offset, temperature, span, multiplier and wavelength
' corrections, then damping. It then applies a scale-specific formula and stamps the shared result
' with the method, temperatures, stability, time and limit flags. The module-level result,
' workings and calib objects hold the shared state: calcpol writes workings and result, and
' checklimits reads the result fields that calcpol filled just before calling it.
Imports System.Math
Imports System.Windows.Forms
Imports System.Data.SqlServerCe
Imports PRILATEC.polsensor

Partial Module optics
    Public maxmd As Single
    Public darkavgnoise As Single

    ''' <summary>
    ''' Zero offset added to the raw averaged phase in calcpol to give workings.phasezero.
    ''' </summary>
    Public phaseavgzerooff As Double
    ''' <summary>
    ''' Indexes into pol.temps and result.temp: slot 0 is the temperature used for tc correction,
    ''' and slot 1 feeds the wavelength thermal-expansion correction in calcpol.
    ''' </summary>
    Public Const TEMPDEGC As Byte = 0
    Public Const TEMPPCB As Byte = 1
    Public Const TEMPPOL As Byte = 2
    ''' <summary>
    ''' Indexes into stabstatusvalue, so each status maps to its two-letter string "No", "Un" or
    ''' "Ok".
    ''' </summary>
    Public Const STABSTATUS_NO As Byte = 0
    Public Const STABSTATUS_UN As Byte = 1
    Public Const STABSTATUS_OK As Byte = 2


    Public Av As Integer
    ''' <summary>
    ''' Equation codes compared against a method's scaleequation in calcpol and a scale's equation
    ''' in rescaleri.
    ''' </summary>
    Public Const SCALEI_A As Byte = 100
    Public Const SCALEI_Z As Byte = 101
    Public Const SCALEI_SR As Byte = 102
    Public Const SCALEI_CON As Byte = 103
    Public Const SCALEI_PU As Byte = 104
    Public Const SCALEI_PI As Byte = 105
    Public Const SCALEI_PC As Byte = 106
    Public Const SCALEI_SRM As Byte = 107 'Moisture

    Public Const SCALEI_UDS As Byte = 1
    Public Const SCALEI_UDE As Byte = 2

    Public Const TCI_NC As Byte = 0
    Public Const TCI_SC As Byte = 1
    Public Const TCI_QC As Byte = 2

    Public Const SCALE_RI As Byte = 0
    Public Const SCALE_BRIX As Byte = 1

    Public Const SCALE_EQU_RI As Byte = 0
    Public Const SCALE_EQU_POLY As Byte = 1
    Public Const SCALE_EQU_OFFSET As Byte = 2
    Public Const SCALE_EQU_BX As Byte = 98

    ''' <summary>
    ''' Compared as strings with a method's tc field; any tc string other than these four is looked
    ''' up by name in globals.tcs.
    ''' </summary>
    Public Const TC_NC As String = "none"
    Public Const TC_SC As String = "sugar"
    Public Const TC_QC As String = "quartz"
    Public Const TC_TC As String = "tropical sugar"

    Public Const TC_AC As Byte = 3
    Public Const TC_EQU_NONE As Byte = 0
    Public Const TC_EQU_POLY As Byte = 1
    Public Const TC_EQU_SUGAR As Byte = 2
    Public Const TC_EQU_AG As Byte = 3
    Public Const TC_EQU_TROPSUGAR As Byte = 4

    Public Const SCALE_SR_ANGLE As Byte = 0
    Public Const SCALE_SR_FIXED As Byte = 1
    Public Const SCALE_SR_CONC As Byte = 3
    Public Const SCALE_SRM_MOISTURE As Byte = 4

    Public Const SCALE_CON_ANGLE As Byte = 0
    Public Const SCALE_CON_FIXED As Byte = 1
    Public Const SCALE_CON_SR As Byte = 2

    ''' <summary>
    ''' SCALE_PU_Z to SCALE_PU_EQUATION are turned into strings with CStr and matched against the
    ''' csv equation text in the purity branch of calcpol.
    ''' </summary>
    Public Const SCALE_PU_Z As Byte = 0
    Public Const SCALE_PU_REFRACT As Byte = 1
    Public Const SCALE_PU_CONST As Byte = 2
    Public Const SCALE_PU_EQUATION As Byte = 3
    Public Const SCALE_PU_CSVCOL As Byte = 4
    Public Const SCALE_PU_BRIX As Byte = 3
    Public Const SCALE_PU_DENSITY As Byte = 4
    Public Const SCALE_PU_SUCROSE As Byte = 5

    Public Const SCALE_PI_ANGLE As Byte = 0
    Public Const SCALE_PI_FIXED As Byte = 1
    Public Const SCALE_PI_CONC As Byte = 3

    Public Const SCALE_PC_ANGLE As Byte = 0
    Public Const SCALE_PC_FIXED As Byte = 1
    Public Const SCALE_PC_CSTART As Byte = 2
    Public Const SCALE_PC_CONC As Byte = 3
    Public Const SCALE_PC_RSTART As Byte = 4
    Public Const SCALE_PC_REND As Byte = 5

    Public Const SCALE_PU_REFRACT_MANUAL As Byte = 0
    Public Const SCALE_PU_REFRACT_RFMRS232 As Byte = 1
    Public Const SCALE_PU_REFRACT_RFMNETWORK As Byte = 2

    Public Const PURITYEQU_STD As Byte = 0
    Public Const PURITYEQU_EQA As Byte = 1
    Public Const PURITYEQU_EQB As Byte = 2
    Public Const PURITYEQU_UDE As Byte = 3

    ''' <summary>
    ''' Indexes into eqconsts arrays: in calcpol slot 0 receives the computed degree, slot 2 is a
    ''' divisor or scaler and slot 3 holds the concentration or brix input.
    ''' </summary>
    Public Const EQCONTS_ACID As Byte = 0
    Public Const EQCONTS_OFFSET As Byte = 1
    Public Const EQCONTS_SCALER As Byte = 2
    Public Const EQCONTS_SPARE0 As Byte = 3

    ''' <summary>
    ''' Values of result.saved; calcpol treats 0 and 1 (no reading, stabilising) as the states in
    ''' which a stable reading may still be finished.
    ''' </summary>
    Public Const SAVEDNOREADING As Byte = 0
    Public Const SAVEDSTABILISING As Byte = 1
    Public Const SAVEDREADINGTAKEN As Byte = 2
    Public Const SAVEDREADINGSAVED As Byte = 3
    Public Const SAVEDREADINGZEROED As Byte = 4
    Public Const SAVEDREADINGSPANNED As Byte = 5

    ''' <summary>
    ''' RESOLAUTO is not a resolution itself; calcresol turns it into RESOLHIGH or RESOLMED.
    ''' </summary>
    Public Const RESOLLOW As Byte = 0
    Public Const RESOLMED As Byte = 1
    Public Const RESOLHIGH As Byte = 2
    Public Const RESOLAUTO As Byte = 3

    Private Const InStr_readdebug As Byte = 1

    ''' <summary>
    ''' Shared instances: calcpol fills workings step by step and writes result, calib supplies LED
    ''' and span constants, and checklimits reads back result.
    ''' </summary>
    Public result As New classresult
    Public statresults As New classstatresult
    Public workings As New classworkings
    Public calib As New classcalib

    ''' <summary>
    ''' Order must match STABSTATUS_NO, STABSTATUS_UN, STABSTATUS_OK, which are used as indexes.
    ''' </summary>
    Public stabstatusvalue() As String = {"No", "Un", "Ok"}

    Public MAXSAVEDRESULTS As Integer = 9000

    ''' <summary>
    ''' The formula is chosen by the scale's own equation, not the method's, and scaleno must be a
    ''' valid index into globals.scales.items.
    ''' </summary>
    Public Function rescaleri(ByVal rivalue As Double, ByVal scaleno As Byte) As Double
        Select Case (globals.scales.items(scaleno).equation)
            ' Quintic in (rivalue + offset) with consts(0..5) as coefficients, e.g. consts = {1,
            ' 2, 0, 0, 0, 0}, offset 0.5, rivalue 10 gives 1 + 2 * 10.5 = 22.
            Case SCALEI_A, SCALEI_Z, SCALEI_PI, SCALEI_UDS
                rescaleri = globals.scales.items(scaleno).consts(0)
                rescaleri += globals.scales.items(scaleno).consts(1) * (rivalue + globals.scales.items(scaleno).offset)
                rescaleri += globals.scales.items(scaleno).consts(2) * (rivalue + globals.scales.items(scaleno).offset) ^ 2
                rescaleri += globals.scales.items(scaleno).consts(3) * (rivalue + globals.scales.items(scaleno).offset) ^ 3
                rescaleri += globals.scales.items(scaleno).consts(4) * (rivalue + globals.scales.items(scaleno).offset) ^ 4
                rescaleri += globals.scales.items(scaleno).consts(5) * (rivalue + globals.scales.items(scaleno).offset) ^ 5
            ' Cubic in (rivalue + offset) from consts(0..3), then consts(4) added and the total
            ' multiplied by consts(5).
            Case SCALEI_SR
                rescaleri = globals.scales.items(scaleno).consts(0)
                rescaleri += globals.scales.items(scaleno).consts(1) * (rivalue + globals.scales.items(scaleno).offset)
                rescaleri += globals.scales.items(scaleno).consts(2) * (rivalue + globals.scales.items(scaleno).offset) ^ 2
                rescaleri += globals.scales.items(scaleno).consts(3) * (rivalue + globals.scales.items(scaleno).offset) ^ 3
                rescaleri += globals.scales.items(scaleno).consts(4)
                rescaleri *= globals.scales.items(scaleno).consts(5)
            ' Any other equation code yields 0.
            Case Else
                rescaleri = 0
        End Select
    End Function

    ''' <summary>
    ''' Only RESOLAUTO is resolved: a reading below highri selects RESOLHIGH, otherwise RESOLMED;
    ''' any explicit resolution is returned unchanged.
    ''' </summary>
    Public Function calcresol(ByVal resol As Integer, ByVal readri As Double, ByVal highri As Double) As Integer
        If resol = RESOLAUTO Then
            If readri < highri Then
                Return RESOLHIGH
            Else
                Return RESOLMED
            End If
        End If
        Return resol
    End Function

    ''' <summary>
    ''' The high nibble (bits 4 to 7) and low three bits of scaledform are each shifted by resol,
    ''' and bit 3 is copied through. For example, scaledform &amp;H23 with resol 2 gives (2 - 1 + 2)
    ''' &lt;&lt; 4 = &amp;H30 plus (3 + 1 - 2) = 2, so &amp;H32.
    ''' </summary>
    Public Function calcnumformat(ByVal scaledform As Integer, ByVal resol As Integer) As Integer
        Dim ipartno As Integer = resol
        Dim numform As Integer
        ' A zero high nibble keeps the high part at 0 instead of applying the -1 + resol
        ' adjustment.
        If scaledform And &HF0 Then
            numform = (((scaledform And &HF0) >> 4) - 1 + ipartno) << 4
        Else
            numform = 0
        End If
        numform += ((scaledform And 7) + 1) - ipartno
        numform += (scaledform And &H8)
        Return numform
    End Function

    ''' <summary>
    ''' Rebuilds two bitmasks, where bit n set in limlo or limhi means the selected method's limit n
    ''' was below its lower or above its upper bound. For example, limit 2 under its lower bound
    ''' sets limlo to 4. Both masks are bytes, so bit positions only go up to 7.
    ''' </summary>
    Public Sub checklimits()
        Dim resno As Integer
        Dim dp As Integer
        Dim res As Single

        ' Cleared first so flags from an earlier reading never carry over.
        result.limlo = 0
        result.limhi = 0

        ' Checks the method index stored in result by calcpol, while the limits themselves are
        ' read from globals.methods.selected.
        If result.selectedmethod <> 1 Then 'not prewarm method
            result.limitcount = CByte(globals.methods.items(
                globals.methods.selected).limits.items.Count)
            For resno = 0 To result.limitcount - 1
                Select Case globals.methods.items(
                    globals.methods.selected).limits.items(resno).parameter

                    Case classmethods.classmethod.classlimits.parameters.reading
                        res = result.reading
                        ' Decimal places for the reading come from the high nibble of
                        ' result.numformat, so calcpol must set numformat before calling this.
                        dp = (result.numformat And &HF0) >> 4
                    Case classmethods.classmethod.classlimits.parameters.temp
                        res = result.temp(0)
                        dp = 1
                    Case classmethods.classmethod.classlimits.parameters.od
                        res = result.od
                        dp = 1
                End Select
                ' Math.Round is skipped for NaN and infinity. A NaN then compares false against
                ' both bounds and sets no bit, while an infinity can still set a flag.
                If Not Single.IsNaN(res) And Not Single.IsInfinity(res) Then 'dont use dates with limits
                    ' Rounding to the displayed precision means a value that displays equal to a
                    ' bound is not flagged.
                    res = Math.Round(res, dp)
                End If

                If res < globals.methods.items(globals.methods.selected).limits.items(resno).lower Then
                    'lower limit exceeded
                    result.limlo = CByte(result.limlo Or (1 << resno))
                ElseIf res > globals.methods.items(globals.methods.selected).limits.items(resno).upper Then
                    'high limit exceeded
                    result.limhi = CByte(result.limhi Or (1 << resno))
                End If
            Next
        Else
            ' A zero count tells consumers there are no limits to show for this method.
            result.limitcount = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns a phase correction that grows with absorbance above 0.5. diff = e^absodval - e^0.5
    ''' is fed into a fifth-order polynomial with no constant term, so the correction is 0 at
    ''' exactly 0.5 and continuous beyond it. For example, absodval 1.0 gives diff ≈ 1.0696 and corr
    ''' ≈ 0.00025, which calcpol subtracts from the phase.
    ''' </summary>
    Private Function odphasecorrection(ByVal absodval As Single) As Single
        Dim diff As Single
        Dim corr As Single
        Dim p(4) As Single
        p(0) = -1.06705 * 10 ^ -9
        p(1) = 1.663854 * 10 ^ -7
        p(2) = -9.01487 * 10 ^ -6
        p(3) = -0.00009381365
        p(4) = 0.0003461472

        If absodval > 0.5 Then
            diff = Exp(absodval) - Exp(0.5)
            corr = p(0) * (diff) ^ 5
            corr += p(1) * (diff) ^ 4
            corr += p(2) * (diff) ^ 3
            corr += p(3) * (diff) ^ 2
            corr += p(4) * (diff)
        Else
            corr = 0
        End If
        Return corr
    End Function

    ''' <summary>
    ''' force bypasses the stability wait and the spanned-reading guard. refreshsource False reuses
    ''' workings.phase and pol.temps as they stand, so a stored reading can be recalculated after a
    ''' parameter change.
    ''' </summary>
    Public Sub calcpol(Optional ByVal force As Boolean = False,
                        Optional ByVal refreshsource As Boolean = True)
        Dim finished As Boolean
        Dim nowdt As Date
        Dim offset As Integer
        Dim phaseoffsets() As Integer = {1,
                                            1,
                                            2,
                                            2,
                                            3,
                                            3,
                                            4,
                                            0,
                                            1,
                                            1,
                                            2,
                                            2,
                                            3,
                                            3}
        Dim c(3) As Double, tcwave As Double
        Dim eqstring As String

        ' A reading counts as finished when stability is off, or when the buffer-full timer has
        ' exceeded the method's noof seconds. Non-fixed stability modes also need the TEC
        ' in-tolerance timer past noof, and every mode requires result.saved to be no reading or
        ' stabilising.
        finished = False
        If globals.methods.selectedmethod.stability.mode <> classmethods.classmethod.classstability.methods.none Then
            If polsensor.pol.timerBufferFull.Elapsed.TotalSeconds > globals.methods.selectedmethod.stability.noof Then
                If globals.methods.selectedmethod.stability.mode = classmethods.classmethod.classstability.methods.fixed Then
                    If result.saved <= 1 Then 'no result or stable
                        finished = True
                    End If
                ElseIf tec.teccontrol.timerInStabTol.Elapsed.TotalSeconds > globals.methods.selectedmethod.stability.noof Then
                    If result.saved <= 1 Then 'no result or stable
                        finished = True
                    End If
                End If
            Else
                finished = False
            End If
        Else
            finished = True
        End If

        ' Without force, an unfinished reading only moves result.saved from no reading to
        ' stabilising and leaves every other result field untouched.
        If Not force Then
            If result.saved = SAVEDREADINGSPANNED Then 'from log - dont calculate spanned reading
                Exit Sub
            Else
                If Not finished Then
                    If result.saved = SAVEDNOREADING Then
                        result.saved = SAVEDSTABILISING
                    End If
                    Exit Sub
                End If
            End If
        End If

        If refreshsource Then
            ' Temperatures are rounded to two decimals by CLng(x * 100) / 100; CLng rounds to the
            ' nearest integer, so 21.456 becomes 21.46.
            workings.phase = pol.phaseavg
            If globals.instrument.usepeltier Then
                pol.temps(0) = CSng(CLng(tec.teccontrol.tempdegc(0) * 100) / 100)
            Else
                pol.temps(0) = CSng(CLng(pol.temps(0) * 100) / 100)
            End If
        End If

        workings.phasezero = workings.phase + phaseavgzerooff

        'od phase correction
        workings.phaseod = workings.phasezero - odphasecorrection(pol.absod) 'absod set elsewhere

        ' Negative phases select entries 0 to 6 of phaseoffsets and non-negative phases entries 7
        ' to 13, so the method's range must be 0 to 6.
        If workings.phaseod < 0 Then
            offset = 0
        Else
            offset = 7
        End If

        If globals.methods.items(globals.methods.selected).scaleequation = SCALEI_A Then
            ' Adds a multiple of 180 chosen by range and sign, then subtracts 360. For example,
            ' range 2 with phaseod -10 picks phaseoffsets(2) = 2, giving -10 + 360 - 360 = -10,
            ' while range 0 with phaseod 10 picks phaseoffsets(7) = 0, giving -350.
            workings.phaserange = workings.phaseod + phaseoffsets(globals.methods.items(globals.methods.selected).range + offset) * 180 - 360
        Else
            workings.phaserange = workings.phaseod
        End If

        ' LED drive correction factor, equal to 1 when the measured LED value matches the
        ' calibration set point; it is only applied in the 589 or no-850-correction branch below.
        c(0) = 1 + calib.wavconst * (pol.cvled - calib.current.vledsp)

        ' Reference temperature for the tc correction, replaced by 27.5 only for the tropical
        ' sugar tc.
        tcwave = 20

        If globals.methods.items(
            globals.methods.selected).tc =
            TC_SC Then
            c(1) = sutc(globals.instrument.wavelength, workings.phaserange)
        ElseIf globals.methods.items(
            globals.methods.selected).tc =
            TC_QC Then
            c(1) = quartztc(globals.instrument.wavelength)
        ElseIf globals.methods.items(
            globals.methods.selected).tc =
            TC_NC Then
            c(1) = 0
        ElseIf globals.methods.items(
            globals.methods.selected).tc =
            TC_TC Then
            tcwave = 27.5
            c(1) = tropicalsutc(globals.instrument.wavelength, workings.phaserange)
        Else
            ' Custom tcs are found by name and contribute only their first constant.
            c(1) = globals.tcs.items(
                globals.tcs.findindex(
                globals.methods.items(
                globals.methods.selected).tc, True)).consts(0)
        End If

        ' For example, the quartz coefficient 0.000144 at 25 degrees gives c(1) = 1 + 0.000144 * 5
        ' = 1.00072, so a phaserange of 34.6 becomes 34.575 after the division below.
        c(1) = 1 + c(1) * (pol.temps(TEMPDEGC) - tcwave) 'correct for tc reference temperature

        workings.phasetc = workings.phaserange / c(1)

        'phase Span
        workings.phasespan = workings.phasetc * calib.current.spanconst

        If globals.methods.items(
            globals.methods.selected).scaleequation = SCALEI_A _
            Or globals.methods.items(
            globals.methods.selected).scaleequation = SCALEI_Z _
            Or globals.methods.items(
                globals.methods.selected).scaleequation = SCALEI_UDS Then

            'phasemulti(t)
            workings.phasemulti = workings.phasespan *
            globals.methods.items(globals.methods.selected).multi
        Else
            ' The method multiplier is applied only for the A, Z and UDS scale equations.
            workings.phasemulti = workings.phasespan
        End If

        'Degrees
        If globals.instrument.wavelength = 589 Or globals.instrument.wavecorrmethod850 = 0 Then
            workings.degree = workings.phasemulti / c(0)
        Else
            ' Scales phasemulti by 1 - wavecorrconsttemp * (PCB temperature - wavecorrspantemp) /
            ' 28.1701; the LED factor c(0) is not used in this branch.
            workings.degree = workings.phasemulti - workings.phasemulti / 28.1701 *
                (globals.instrument.wavecorrconsttemp * (pol.temps(TEMPPCB) - globals.instrument.wavecorrspantemp)) 'this line compensates for thermal expansion or contraction of the optical system
        End If

        If globals.config.service.debugmode = classconfig.classservice.debugmodes.off Then
            ' Quantises the degree to steps of 1/2888; for example, 10.0001 * 2888 = 28880.29
            ' rounds to 28880, giving 10.0. Debug modes keep the unrounded value.
            workings.degree = CLng(workings.degree * 2888) / 2888 'damping function
        End If

        result.tubelength = globals.methods.items(globals.methods.selected).tubelength

        'set up variables for udes

        setupvariables()

        ' From here each scale equation sets result.reading; 9999999 marks a reading that cannot
        ' be computed because a divisor would be zero.
        If globals.methods.items(globals.methods.selected).scaleequation = SCALEI_SR Then

            ' When the method's offset constant is 1 the method's concentration replaces the one
            ' already in result; otherwise the value previously placed in result.eqconsts(3) is
            ' used.
            If globals.methods.items(globals.methods.selected).eqconsts(EQCONTS_OFFSET) = 1 Then

                'for check sr disable multiplication by conc which was  '5.8 in 400plus set ..eqconsts(3) to 1
                result.eqconsts(EQCONTS_SPARE0) = globals.methods.items(globals.methods.selected).eqconsts(EQCONTS_SPARE0)

            End If

            result.eqconsts(EQCONTS_ACID) = CSng(workings.degree)

            If result.tubelength <> 0 And result.eqconsts(EQCONTS_SPARE0) <> 0.0 Then
                ' Degree divided by concentration / 100 times tube length in dm; for example, 6.65
                ' degrees at concentration 10 in a 2 dm tube gives 6.65 / (0.1 * 2) = 33.25.
                result.reading = workings.degree / (result.eqconsts(EQCONTS_SPARE0) / 100 * result.tubelengthdm())
            Else
                result.reading = 9999999
            End If

        ElseIf globals.methods.items(globals.methods.selected).scaleequation = SCALEI_SRM Then

            result.eqconsts(EQCONTS_ACID) = CSng(workings.degree)

            If result.tubelength <> 0 And result.eqconsts(EQCONTS_SPARE0) <> 0.0 Then
                ' As the SR case, with a further factor (100 - eqconsts(4)) / 100 on the divisor;
                ' eqconsts(4) = 10 gives 0.9.
                result.reading = workings.degree / (result.eqconsts(EQCONTS_SPARE0) / 100 * ((100 - result.eqconsts(4)) / 100) * result.tubelengthdm())
            Else
                result.reading = 9999999
            End If
            'Concentration
        ElseIf globals.methods.items(globals.methods.selected).scaleequation = SCALEI_CON Then
            If globals.methods.items(globals.methods.selected).eqconsts(EQCONTS_OFFSET) = 1 Then
                'for check conc use method conc
                result.eqconsts(EQCONTS_SCALER) = globals.methods.items(globals.methods.selected).eqconsts(EQCONTS_SCALER)
            End If
            If result.tubelength <> 0 And result.eqconsts(EQCONTS_SCALER) <> 0.0 Then
                ' eqconsts(2) acts as the divisor together with tube length in dm; the degree is
                ' stored in slot 0 only after the reading is computed.
                result.reading = workings.degree / (result.eqconsts(EQCONTS_SCALER) * result.tubelengthdm())
            Else
                result.reading = 9999999
            End If
            result.eqconsts(EQCONTS_ACID) = CSng(workings.degree)
        ElseIf globals.methods.items(globals.methods.selected).scaleequation = SCALEI_PU Then
            ' Purity starts from the degree rescaled through the scale found by the name "iss
            ' (°z)", which must exist in globals.scales.
            result.eqconsts(EQCONTS_ACID) = rescaleri(workings.degree, CByte(globals.scales.findindex("iss (°z)", True)))
            ' Slot 3 of the selected scale's constants chooses which csv equation string decides
            ' the purity formula below.
            eqstring = globals.rfmcollectdata.csvequation(CInt(globals.scales.items(
            globals.scales.findindex(
            globals.methods.items(
            globals.methods.selected).scale, True)).consts(EQCONTS_SPARE0)))

            If eqstring = CStr(SCALE_PU_Z) Then
                'brix to purity %
                'eqconsts() brix for purity factor lookup
                result.eqconsts(4) = CSng(brixtodensity(result.eqconsts(EQCONTS_SPARE0)))
                If result.eqconsts(EQCONTS_SPARE0) <> 0.0 And result.eqconsts(4) <> 0.0 Then
                    ' Rescaled degree times the scale's constant in slot 2, divided by density
                    ' times brix; density comes from brixtodensity so it follows the brix value.
                    result.reading = result.eqconsts(EQCONTS_ACID) * globals.scales.items(
                        globals.scales.findindex(
                        globals.methods.items(
                        globals.methods.selected).scale, True)).consts(EQCONTS_SCALER) /
                    (result.eqconsts(4) *
                     result.eqconsts(EQCONTS_SPARE0))
                Else
                    result.reading = 9999999
                End If

            ElseIf eqstring = CStr(SCALE_PU_REFRACT) Then
                'purity %
                If result.eqconsts(EQCONTS_SPARE0) Then
                    ' A Single in an If is true for any non-zero value, so a zero brix falls
                    ' through to the 9999999 marker.
                    result.reading = (result.eqconsts(EQCONTS_ACID) / result.eqconsts(EQCONTS_SPARE0)) * 100
                Else
                    result.reading = 9999999
                End If
            ElseIf eqstring = CStr(SCALE_PU_CONST) Then
                ' The factor from sapurityfactorlookup times the rescaled degree is kept in
                ' eqconsts(5) and then expressed as a percentage of brix.
                result.eqconsts(5) = sapurityfactorlookup(result.eqconsts(EQCONTS_SPARE0)) * result.eqconsts(EQCONTS_ACID)
                If result.eqconsts(EQCONTS_SPARE0) Then
                    result.reading = (result.eqconsts(5) / result.eqconsts(EQCONTS_SPARE0)) * 100
                Else
                    result.reading = 9999999
                End If
            ElseIf eqstring = CStr(SCALE_PU_EQUATION) Then
                ' The user equation reads the variables filled by setupvariables, which is why
                ' that call comes before this branch.
                eqstring = udecalculator.prepareforcalc(globals.config.read.purityudequation)
                eqstring = udecalculator.EnumArgument(eqstring, Nothing)
                result.reading = udecalculator.calcBracketEqu(eqstring, Nothing)
            Else
                result.reading = 9999999
            End If
        ElseIf globals.methods.items(globals.methods.selected).scaleequation = SCALEI_PI Then
            ' Here the scale's offset constant being 0, not the method's being 1, switches to the
            ' method's concentration.
            If globals.scales.items(globals.scales.findindex(globals.methods.items(globals.methods.selected).scale, True)).consts(EQCONTS_OFFSET) = 0 Then
                'for check conc use method conc
                result.eqconsts(EQCONTS_SPARE0) = globals.methods.items(globals.methods.selected).eqconsts(EQCONTS_SPARE0)
            End If
            result.eqconsts(EQCONTS_ACID) = CSng(workings.degree)
            If result.tubelength <> 0 And result.eqconsts(EQCONTS_SPARE0) <> 0.0 Then
                ' Degree per dm per unit concentration is scaled by 158.874, subtracted from
                ' 10.57, divided by 13.71 and expressed as a percentage.
                result.reading = (10.57 - result.eqconsts(EQCONTS_ACID) / result.tubelengthdm() / result.eqconsts(EQCONTS_SPARE0) * 158.874) / 13.71 * 100
            Else
                result.reading = 9999999
            End If
        ElseIf globals.methods.items(globals.methods.selected).scaleequation = SCALEI_PC Then
            If globals.scales.items(globals.scales.findindex(globals.methods.items(globals.methods.selected).scale, True)).consts(EQCONTS_OFFSET) = 0 Then
                'for check conc use method conc
                result.eqconsts(EQCONTS_SPARE0) = globals.methods.items(globals.methods.selected).eqconsts(EQCONTS_SPARE0)
            End If
            result.eqconsts(EQCONTS_ACID) = CSng(workings.degree)
            ' The scaler and the two end points in slots 4 and 5 are always taken from the method,
            ' unlike the concentration.
            result.eqconsts(EQCONTS_SCALER) = globals.methods.items(globals.methods.selected).eqconsts(EQCONTS_SCALER)
            result.eqconsts(4) = globals.methods.items(globals.methods.selected).eqconsts(4)
            result.eqconsts(5) = globals.methods.items(globals.methods.selected).eqconsts(5)
            If result.eqconsts(EQCONTS_SPARE0) <> 0.0 And result.eqconsts(4) - result.eqconsts(5) <> 0.0 Then
                ' Percentage of the way between the two end points: a scaled value equal to
                ' eqconsts(4) gives 0 and one equal to eqconsts(5) gives -100.
                result.reading = (((result.eqconsts(EQCONTS_ACID) * result.eqconsts(EQCONTS_SCALER)) / result.eqconsts(EQCONTS_SPARE0)) - result.eqconsts(4)) / (result.eqconsts(4) - result.eqconsts(5)) * 100
            Else
                result.reading = 9999999
            End If
        Else
            ' All other equations go through rescaleri with the method's scale, which returns 0
            ' for equation codes it does not handle.
            result.reading = rescaleri(workings.degree, CByte(globals.scales.findindex(globals.methods.items(globals.methods.selected).scale, True)))
        End If

        ' numformat must be set here, before checklimits reads its high nibble as decimal places.
        result.numformat = globals.calcdform(globals.scales.items(
                                                globals.scales.findindex(
                                                globals.methods.items(
                                                globals.methods.selected).scale, True)).dform)
        result.od = pol.od
        result.temp(TEMPDEGC) = pol.temps(TEMPDEGC)
        result.temp(TEMPPCB) = pol.temps(TEMPPCB)
        ' A copy of the method is kept with the result so it still describes how the reading was
        ' made after the selected method changes.
        globals.methods.copycontents(globals.methods.selectedmethod, result.method)
        result.selectedmethod = globals.methods.selected
        result.selectedmethodname = globals.methods.items(globals.methods.selected).name
        result.selectedscale = globals.scales.returnid(globals.methods.items(globals.methods.selected).scale)
        result.selectedtc = globals.tcs.returnid(globals.methods.items(globals.methods.selected).tc)

        If (polsensor.pol.polbufstatus = classPol.polbufstatuses.blocked _
            Or Not force And polsensor.autozero <> polsensor.AUTOZERODONE) Then
            'or Not force means don't flash stab status for  reading just after typing finished editing a scale parameter

            result.stabstatus = stabstatusvalue(STABSTATUS_NO)
        ElseIf pol.polbufstatus = classPol.polbufstatuses.unstable Then

            ' Reached only when the buffer is not blocked and either force is set or autozero is
            ' done; otherwise the status is "No".
            result.stabstatus = stabstatusvalue(STABSTATUS_UN)
        Else
            ' Only with peltier control, stability mode none and no tc does TEC stability decide
            ' between "Ok" and "Un"; temperature mode 0 also gives "Ok".
            If globals.instrument.usepeltier Then 'if using tec - check temp in tolerance etc.
                If globals.methods.selectedmethod.stability.mode = classmethods.classmethod.classstability.methods.none Then
                    If globals.methods.selectedmethod.tc = TC_NC Then
                        If tec.teccontrol.status = tec.classteccontrol.statuses.stable Or globals.config.temp.mode = 0 Then
                            result.stabstatus = stabstatusvalue(STABSTATUS_OK)
                        Else
                            result.stabstatus = stabstatusvalue(STABSTATUS_UN)
                        End If
                    Else
                        result.stabstatus = stabstatusvalue(STABSTATUS_OK)
                    End If
                Else
                    result.stabstatus = stabstatusvalue(STABSTATUS_OK)
                End If
            Else
                result.stabstatus = stabstatusvalue(STABSTATUS_OK)
            End If
        End If

        nowdt = Now
        result.time = nowdt.Hour.ToString("00") & ":" & nowdt.Minute.ToString("00") & ":" & nowdt.Second.ToString("00")
        result.vdate = nowdt.ToString(globals.config.datetime.currentdateformat)
        result.datenum = nowdt
        If globals.maintenance.serviceinspection.overdue Then
            ' When the service inspection is overdue, holds two comma-separated day counts from
            ' daysuntilnextdue(True) and daysuntilnextdue(False); otherwise it is "-,-".
            result.servicestatus = globals.maintenance.serviceinspection.daysuntilnextdue(True) & "," & globals.maintenance.serviceinspection.daysuntilnextdue(False)
        Else
            result.servicestatus = "-,-"
        End If
        ' Runs after reading, temperature, od and numformat are set, because those are the values
        ' it tests.
        checklimits()
        ' Marking the reading as taken last means that, without force, later calls exit without
        ' recalculating until result.saved is reset.
        result.saved = SAVEDREADINGTAKEN
    End Sub

    ''' <summary>
    ''' The variable list is cleared on every call so no value from an earlier reading survives, and
    ''' it is only refilled for purity scales.
    ''' </summary>
    Private Sub setupvariables()
        udecalculator.variables.items.Clear()
        If globals.methods.items(globals.methods.selected).scaleequation = SCALEI_PU Then

            udecalculator.variables.items.Add(New udecalculator.classvariables.classvariable("degreea", workings.degree))
            udecalculator.variables.items.Add(New udecalculator.classvariables.classvariable("degreez", rescaleri(workings.degree, CByte(globals.scales.findindex("iss (°z)", True)))))
            udecalculator.variables.items.Add(New udecalculator.classvariables.classvariable("temp", pol.temps(TEMPDEGC)))
            udecalculator.variables.items.Add(New udecalculator.classvariables.classvariable("brix", result.eqconsts(EQCONTS_SPARE0)))
            udecalculator.variables.items.Add(New udecalculator.classvariables.classvariable("purityconst",
                                                                                        globals.scales.items(globals.scales.findindex(globals.methods.selectedmethod.scale, True)).consts(EQCONTS_SCALER)))
            udecalculator.variables.items.Add(New udecalculator.classvariables.classvariable("density",
                                                                                brixtodensity(result.eqconsts(EQCONTS_SPARE0))))
        End If
    End Sub

    ''' <summary>
    ''' Cubic in the phase, p(0) + p(1)x + p(2)x² + p(3)x³, with coefficients chosen by wavelength;
    ''' unlisted wavelengths use the Else set. For example, the Else set at phase 34.6 gives about
    ''' -0.000474, which calcpol multiplies by (temperature - 20).
    ''' </summary>
    Private Function sutc(ByVal wavelength As Integer, ByVal phaseval As Double) As Double
        Dim p(4) As Double
        Dim a As Double, result As Double
        Select Case wavelength
            Case 325
                ' The literal replaces the five-slot array with a four-element one, so only p(0)
                ' to p(3) exist from here on.
                p = {-0.0003643362, -0.000001194322, 3.103522 * 10 ^ -9, -2.50993 * 10 ^ -12}
            Case 365
                p = {-0.0003643362, -0.000001578755, 5.423024 * 10 ^ -9, -5.797514 * 10 ^ -12}
            Case 405
                p = {-0.0003643362, -0.000002007448, 8.768004 * 10 ^ -9, -1.191875 * 10 ^ -11}
            Case 435
                p = {-0.0003643362, -0.000002371661, 1.223819 * 10 ^ -8, -1.965421 * 10 ^ -11}
            Case 546
                p = {-0.0003643362, -0.000003898672, 3.307087 * 10 ^ -8, -8.730676 * 10 ^ -11}
            Case 578
                p = {-0.0003643362, -0.000004408957, 4.229449 * 10 ^ -8, -1.262715 * 10 ^ -10}
            Case 633
                p = {-0.0003643362, -0.000005343493, 6.212446 * 10 ^ -8, -2.247881 * 10 ^ -10}
            Case 850
                p = {-0.0003645975, -0.00000984814, 0.0000002108978, -0.000000001444866}
            Case 880
                p = {-0.0003643362, -0.00001065038, 2.467986 * 10 ^ -7, -1.779891 * 10 ^ -9}
            Case 882
                p = {-0.0003643362, -0.00001070063, 2.491327 * 10 ^ -7, -0.000000001805201}
            Case 883
                p = {-0.0003643362, -0.00001071572, 2.498361 * 10 ^ -7, -0.000000001812852}
            Case Else
                p = {-0.0003643362, -0.000004591232, 4.586386 * 10 ^ -8, -1.425888 * 10 ^ -10}
        End Select
        a = phaseval * phaseval
        result = p(0) + p(1) * phaseval + p(2) * a
        a *= phaseval
        result += p(3) * a
        Return (result)
    End Function

    ''' <summary>
    ''' Constant coefficient for the quartz tc, independent of phase: 0.000139 at 850 and 0.000144
    ''' for every other wavelength.
    ''' </summary>
    Private Function quartztc(ByVal wavelength As Integer) As Double
        Select Case wavelength
            Case 850
                Return (0.000139)
            Case Else
                Return (0.000144)
        End Select
    End Function

    ''' <summary>
    ''' Same cubic form as sutc with its own coefficient sets; calcpol pairs it with a reference
    ''' temperature of 27.5 instead of 20.
    ''' </summary>
    Private Function tropicalsutc(ByVal wavelength As Integer, ByVal phaseval As Double) As Double
        Dim p(4) As Double
        Dim a As Double, result As Double
        Select Case wavelength
            Case 546
                p = {-0.0003653309, -0.000003917703, 3.316916 * 10 ^ -8, -8.737298 * 10 ^ -11}
            Case 850
                p = {-0.0003653309, -0.000009959199, 2.143484 * 10 ^ -7, -1.435344 * 10 ^ -9}
            Case Else
                p = {-0.0003653309, -0.000004613643, 4.600016 * 10 ^ -8, -1.426969 * 10 ^ -10}
        End Select
        a = phaseval * phaseval
        result = p(0) + p(1) * phaseval + p(2) * a
        a *= phaseval
        result += p(3) * a
        Return (result)
    End Function

    ''' <summary>
    ''' Polynomial in x = brix / 100: p(5) + p(0)x + p(1)x² + p(2)x³ + p(3)x⁴ + p(4)x⁵. Brix 0
    ''' returns 998.203 and brix 10 about 1038.095.
    ''' </summary>
    Public Function brixtodensity(ByVal brix As Double) As Double
        Dim x As Double, result As Double
        Dim rows As Integer
        Dim p() As Single

        p = {384.588F, 141.97F, 12.6678F, 51.7883F, -37.3002F, 998.203F}

        x = brix / 100
        rows = 0
        result = p(5) + (p(0) * x)
        ' Each pass raises x by one more power of brix / 100 and adds the next coefficient;
        ' stopping at rows = 4 uses p(1) to p(4).
        Do
            rows += 1
            x *= brix / 100
            result += (p(rows) * x)
        Loop Until rows = 4
        Return (result)
    End Function

End Module
