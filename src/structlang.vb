'The words of every screen, read from the language database (table language: lang, arr, i, text).
Public Class structlang
    Public Const languagefile As String = dbPath & "language.sdf"

    Public names(999) As String
    Public dialogs(999) As String
    Public values(999) As String
    Public titles(999) As String
    Public keyrefs(999) As String
    Public menusetup(99, 21) As Integer

    Public loaded As String = ""
    Public code As String = ""
    Public version As String = ""
    Public revision As String = ""

    Private availableenglish() As String = {}
    Private availablenative() As String = {}

    Public Sub New()
        clear()
    End Sub

    Private Sub clear()
        For i As Integer = 0 To 999
            names(i) = "" : dialogs(i) = "" : values(i) = "" : titles(i) = "" : keyrefs(i) = ""
        Next
        Array.Clear(menusetup, 0, menusetup.Length)
    End Sub

    'Reads the languages held in the database: each language's English key and its own name for itself.
    'The list is read every time; the one caller passes False.
    Public Sub loadavailable(ByVal reload As Boolean)
        Dim result As String = ""
        Dim rows() As String
        Dim english As New List(Of String), native As New List(Of String)
        If DB_Open(True, languagefile, "") Then
            Get_Text_GenericMulti("lang,text", "language", "arr='info' and i=0", result)
            DB_Open(False, "", "")
        End If
        rows = result.Split(Chr(4))
        For r As Integer = 0 To rows.Length - 2
            english.Add(rows(r).Split(Chr(9))(0))
            native.Add(rows(r).Split(Chr(9))(1))
        Next
        availableenglish = english.ToArray
        availablenative = native.ToArray
    End Sub

    'inenglish True gives the English keys; False gives each language's own name, in the same order.
    Public Function selectablelanguages_string(ByVal inenglish As Boolean) As String()
        If inenglish Then Return availableenglish
        Return availablenative
    End Function

    Public Sub loadlanguage(ByVal name As String)
        Dim result As String = ""
        Dim rows(), fields(), cells() As String
        Dim i As Integer
        If Not DB_Open(True, languagefile, "") Then Exit Sub
        Get_Text_GenericMulti("lang,arr,i,text", "language", "", result)
        DB_Open(False, "", "")
        rows = result.Split(Chr(4))
        If Not Array.Exists(rows, Function(row) row.ToLower.StartsWith(name.ToLower & Chr(9))) Then Exit Sub
        clear()
        For r As Integer = 0 To rows.Length - 2
            fields = rows(r).Split(Chr(9))
            If fields(0).ToLower <> name.ToLower Then Continue For
            loaded = fields(0)
            i = CInt(fields(2))
            Select Case fields(1)
                Case "names" : names(i) = fields(3)
                Case "dialogs" : dialogs(i) = fields(3)
                Case "values" : values(i) = fields(3)
                Case "titles" : titles(i) = fields(3)
                Case "keyrefs" : keyrefs(i) = fields(3)
                Case "menusetup"
                    'One row per menu: "title,count,item names|item flags"; the flags start at column 12.
                    cells = fields(3).Replace("|", ",|,").Split(","c)
                    Dim c As Integer = 0
                    For Each cell As String In cells
                        If cell = "|" Then
                            c = MENUSETUP_FLAGS
                        ElseIf cell <> "" Then
                            menusetup(i, c) = CInt(cell)
                            c += 1
                        End If
                    Next
                Case "info"
                    Select Case i
                        Case 1 : code = fields(3)
                        Case 2 : version = fields(3)
                        Case 3 : revision = fields(3)
                    End Select
            End Select
        Next
    End Sub

    'Joins dialogs(start) to dialogs(start + more), the pieces of one long text.
    Public Function dialogsnext(ByVal start As Integer, ByVal more As Integer) As String
        Dim parts As New List(Of String)
        For i As Integer = start To start + more
            parts.Add(dialogs(i))
        Next
        Return String.Join(" ", parts.ToArray)
    End Function

    Public Function dialogsmulti(ByVal ParamArray indexes() As Integer) As String
        Dim parts As New List(Of String)
        For Each i As Integer In indexes
            parts.Add(dialogs(i))
        Next
        Return String.Join(" ", parts.ToArray)
    End Function

    'Four soft key captions for msgpopup, comma separated; index 0 (or a missing one) gives no key.
    Public Function keyrefsmuli(ByVal ParamArray indexes() As Integer) As String
        Dim captions(3) As String
        For k As Integer = 0 To 3
            captions(k) = ""
            If k < indexes.Length AndAlso indexes(k) <> 0 Then captions(k) = keyrefs(indexes(k))
        Next
        Return String.Join(",", captions)
    End Function
End Class
