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
End Module
