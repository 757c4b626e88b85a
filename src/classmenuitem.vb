''' <summary>
''' One row of a classmenu: its name, its value (shown right-aligned when flags bit 1 is set) and
''' its flags as drawmenu reads them: 1 value column, 2 left/right arrows, 4 greyed out.
''' </summary>
Public Structure structuremenuitem
    Dim name As String
    Dim value As String
    Dim flags As Integer

    Enum flagsenum
        scrollbar = 2
        grayed = 4
    End Enum

    Enum flagsdef
        cankeynumbadjust = 2
        disabled = 4
    End Enum

    Public Sub setup(ByVal _name As String, Optional ByVal _flags As Integer = 0, Optional ByVal _value As String = "")
        name = _name
        flags = _flags
        value = _value
    End Sub
End Structure

''' <summary>
''' The same item flag bits under the names MenuData uses.
''' </summary>
Public Class classmenuitem
    Enum itemflags
        left = 2
        dma = 4
    End Enum
End Class

''' <summary>
''' The item flag bits and the action result under the names the menu forms use.
''' </summary>
Partial Public Class classmenu
    Enum menuflags
        haslr = 2
        multi = 2
        disabled = 4
    End Enum

    Enum menuflag
        selectable = 1
        immediateproc = 2
        inactive = 4
    End Enum

    Enum itemflags
        adjustable = 2
        readonlyselectable = 4
    End Enum

    Enum actionresults
        menuexit = menuaction.quit
    End Enum
End Class
