Imports System.IO
Imports PRILATEC

' The purity reading by the user-defined equation (optics.calcpol with udecalculator), the rules of
' the equation evaluator, and the TEC constants kept in instrument.sdf.

Public Class PurityTests
    Private Shared ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory

    Private Shared Sub loadpurity()
        testsupport.freshdatabases()
        Directory.SetCurrentDirectory(bin)
        config.service.load(False, True)
        instrument.load()
        optics.calib.load()
        methods.loadfromdatabase()
        scales.loadfromdatabase()
        tcs.loadfromdatabase()
        config.loadfromdatabase()
        methods.initselectedmethod()
    End Sub

    ' A purity reading of method 0 from the zeroed phase degrees (20 °C, no TC, 200 mm).
    Private Shared Function purityof(ByVal degrees As Double) As Double
        methods.selected = 0
        methods.items(0).scale = "purity"
        methods.items(0).tc = "none"
        methods.items(0).multi = 1
        methods.items(0).tubelength = 200
        pol.absod = 0.1
        pol.cvled = calib.current.vledsp
        pol.temps(0) = 20
        optics.phaseavgzerooff = 0
        workings.phase = degrees
        calcpol(True, False)
        Return result.reading
    End Function

    ' The equation as calcpol hands it to the evaluator.
    Private Shared Function calc(ByVal equation As String) As Double
        Return udecalculator.calcBracketEqu(udecalculator.EnumArgument(udecalculator.prepareforcalc(equation), Nothing), Nothing)
    End Function

    <Fact>
    Public Sub purity_method_shows_what_the_user_equation_gives()
        loadpurity()
        Dim purity As classscales.classscale = scales.items(scales.findindex("purity", True))
        Dim equation As String = config.read.purityudequation
        Dim scale As String = methods.items(0).scale
        Try
            result.eqconsts(EQCONTS_SPARE0) = 20
            ' Low nibble 1: the built-in Z / brix * 100 (10 °A = 28.88 °Z).
            purity.consts(3) = 1
            Assert.Equal(144.4, purityof(10), 2)
            ' Low nibble 3: the user equation, with every variable the program sets.
            purity.consts(3) = 3
            config.read.purityudequation = "DegreeZ / brix * 100 + purityconst / 26000 + (degreea - temp) * 0"
            Assert.Equal(145.4, purityof(10), 2)
            config.read.purityudequation = "density"
            Assert.Equal(1081.0, purityof(10), 0)
            ' A faulty equation gives the invalid marker; the sensor thread goes on.
            config.read.purityudequation = "degreea / (brix - 20)"
            Assert.Equal(9999999, purityof(10))
            ' The sucrose factor of a Brix given at a hundredth is that hundredth's row.
            Assert.Equal(0.24836F, sapurityfactorlookup(12.35F))
        Finally
            purity.consts(3) = 0
            config.read.purityudequation = equation
            result.eqconsts(EQCONTS_SPARE0) = 0
            methods.items(0).scale = scale
        End Try
    End Sub

    <Fact>
    Public Sub operators_keep_their_precedence_and_brackets_group()
        udecalculator.variables.items.Clear()
        Assert.Equal(14.0, calc("2+3*4"))
        Assert.Equal(20.0, calc("(2 + 3) * 4"))
        Assert.Equal(3.0, calc("10-4-3"))
        Assert.Equal(1.0, calc("8/4/2"))
        Assert.Equal(10.0, calc("((1+1)*(2+3))"))
        Assert.Equal(512.0, calc("2^3^2"))
        Assert.Equal(18.0, calc("2*3^2"))
        Assert.Equal(101.0, calc("1e2+1"))
        ' The comma is taken as the decimal mark.
        Assert.Equal(3.0, calc("1,5*2"))
    End Sub

    <Fact>
    Public Sub signs_bind_as_in_arithmetic()
        udecalculator.variables.items.Clear()
        Assert.Equal(-4.0, calc("-2^2"))
        Assert.Equal(4.0, calc("(-2)^2"))
        Assert.Equal(-6.0, calc("2*-3"))
        Assert.Equal(3.0, calc("--3"))
        Assert.Equal(0.5, calc("2^-1"))
        Assert.Equal(-1.0, calc("+2-3"))
    End Sub

    <Fact>
    Public Sub variables_are_put_in_by_whole_name_with_their_sign()
        Dim vars As udecalculator.classvariables = udecalculator.variables
        vars.items.Clear()
        vars.items.Add(New udecalculator.classvariables.classvariable("degreea", -1.5))
        vars.items.Add(New udecalculator.classvariables.classvariable("degreez", 2))
        vars.items.Add(New udecalculator.classvariables.classvariable("density", 0.000001))
        Try
            Assert.Equal(2.25, calc("degreea^2"))
            Assert.Equal(0.5, calc("DEGREEZ + degreea - -0"))
            Assert.Equal(-0.75, calc("degreea/degreez"))
            ' A small value (unrounded degrees in debug mode) is put in as 1E-06 and still read.
            Assert.Equal(1.0, calc("density*1000000"), 9)
        Finally
            vars.items.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub faulty_equations_give_the_invalid_marker()
        udecalculator.variables.items.Clear()
        udecalculator.variables.items.Add(New udecalculator.classvariables.classvariable("brix", 0))
        Try
            For Each equation As String In {"1/0", "2/brix", "(1+2", "1+2)", "()", "degreex*2", "2+", "", Nothing, "1.2.3", "*2"}
                Assert.Equal(9999999, calc(equation))
            Next
        Finally
            udecalculator.variables.items.Clear()
        End Try
    End Sub

    <Fact>
    Public Sub tempconsts_are_saved_to_and_loaded_from_instrument_sdf()
        testsupport.freshdatabases()
        Directory.SetCurrentDirectory(bin)
        Try
            tec.tempconsts.load()
            tec.tempconsts.scalefactor(3) = 21234
            tec.tecP = 3.5
            tec.setC_slopeqty = 7
            tec.tempconsts.save()
            tec.tempconsts.scalefactor(3) = 20000
            tec.tecP = 2.0
            tec.setC_slopeqty = 5
            tec.tempconsts.load()
            Assert.Equal(21234, tec.tempconsts.scalefactor(3))
            Assert.Equal(3.5, tec.tecP)
            Assert.Equal(7.0, tec.setC_slopeqty)
        Finally
            tec.tempconsts.scalefactor(3) = 20000
            tec.tecP = 2.0
            tec.setC_slopeqty = 5
            testsupport.freshdatabases()
        End Try
    End Sub
End Class
