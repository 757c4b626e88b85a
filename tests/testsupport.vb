Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms

' The program keeps its state in modules and in the files under \SDMemory\PRILATEC, so the tests run
' one after another; tests/run.sh gives them an empty /SDMemory of their own.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>
Module testsupport
    ''' <summary>
    ''' Closes the program's database and removes the database files, so that the next open
    ''' creates them again from the scripts the program ships.
    ''' </summary>
    Sub freshdatabases()
        SQL.DB_Open(False, "", "")
        If IO.Directory.Exists("/SDMemory/PRILATEC/Databases") Then IO.Directory.Delete("/SDMemory/PRILATEC/Databases", True)
    End Sub

    ''' <summary>
    ''' What power-up loading reads, from fresh databases, without its screen; the program folder
    ''' (the test bin, where the stand-ins link the ports) is the working directory, as for the program.
    ''' </summary>
    Sub loadall()
        freshdatabases()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        config.service.load(False, True)
        lang.loadavailable(False)
        lang.loadlanguage("ENGLISH")
        instrument.load()
        tec.tempconsts.load()
        maintenance.load(0, False)
        maintenance.serviceinspection.load_recommendedfrequency()
        optics.calib.load()
        methods.loadfromdatabase()
        scales.loadfromdatabase()
        tcs.loadfromdatabase()
        config.loadfromdatabase()
        users.loadfromdatabase()
        methods.initselectedmethod()
        If bm7seglargeblueonwhite(0) Is Nothing Then init7segbitmaps()
        If bm_peltiericons(0, 0) Is Nothing Then createpeltiericons()
        ' The display's one-second timer runs from its designer on; it is not loaded in the tests.
        Global.PRILATEC.My.MyProject.Forms.frmMeasurementDisplay.timerBackgroundTasksOneSecond.Enabled = False
    End Sub

    ' Opens the sensor line COM3 as power-up loading does.
    Sub openpol()
        Directory.SetCurrentDirectory(AppDomain.CurrentDomain.BaseDirectory)
        If Not ComPol.IsOpen Then
            ComPol.NewLine = vbCrLf
            ComPol.ReadTimeout = 2000
            ComPol.Open()
        End If
    End Sub

    ' While body runs, answers every dialog of type T that shows with the soft key k.
    Sub answering(Of T As Form)(ByVal k As Keys, ByVal body As Action)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f As T In Application.OpenForms.OfType(Of T)().ToList()
                                       If f.Visible Then
                                           sendkey(f, &H100, k)
                                           sendkey(f, &H101, k)
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            body()
        Finally
            timer.Dispose()
        End Try
    End Sub

    ' A key message to the control that has the focus on f, as the keyboard sends it.
    Sub sendkey(ByVal f As Control, ByVal msg As Integer, ByVal wparam As Integer)
        Dim target As Control = If(TypeOf f Is Form AndAlso CType(f, Form).ActiveControl IsNot Nothing, CType(f, Form).ActiveControl, f)
        Dim args() As Object = {Message.Create(target.Handle, msg, New IntPtr(wparam), IntPtr.Zero)}
        GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, args)
    End Sub
End Module
