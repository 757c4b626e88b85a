''' <summary>
''' The reading scales a method can use, from the CONFIG.SDF table scales. The reading is worked out
''' from the degrees by the scale's equation (optics.calcpol): 100 angular, 101 sugar, 102 specific
''' rotation, 103 concentration, 104 purity, 105 % invert sugar, 106 % change, 107 specific
''' rotation with moisture, 1 user scale.
''' </summary>
Public Class classscales
    Public items As New List(Of classscale)

    Public Class classscale
        Public name As String = ""
        Public id As String = "" 'short name; ' stands for °
        Public equation As Integer
        Public consts(5) As Double
        Public offset As Double
        Public dform As Integer 'bits 4-7 decimals, bit 3 no sign, bits 0-2 integer digits
    End Class

    ''' <summary>byname matches the full name, otherwise the id; -1 when there is none.</summary>
    Public Function findindex(ByVal text As String, ByVal byname As Boolean) As Integer
        For i As Integer = 0 To items.Count - 1
            If (byname And items(i).name = text) Or (Not byname And items(i).id = text) Then Return i
        Next
        Return -1
    End Function
    Public Function returnscale(ByVal name As String) As classscale
        Return items(findindex(name, True))
    End Function
    Public Function returnid(ByVal name As String) As String
        Return returnscale(name).id
    End Function

    ''' <summary>
    ''' The values entered for a scale (concentration, brix, ...) start from the selected method's
    ''' equation constants whenever a method is chosen.
    ''' </summary>
    Public Sub initialisescale()
        For i As Integer = 0 To 5
            optics.result.eqconsts(i) = methods.selectedmethod.eqconsts(i)
        Next
    End Sub

    Public Function loadfromdatabase() As Boolean
        Dim data(10, 50) As String
        Dim columns, records As Integer
        Dim item As classscale
        SQL.DB_Open(True, classconfig.CONFIGDB, "CONFIG_DB_PASSWORD")
        loadfromdatabase = SQL.Get_Table("scales", data, columns, records, "i", "name,id,equation,const_0,const_1,const_2,const_3,const_4,const_5,scaleoffset,dform", "")
        SQL.DB_Open(False, "", "")
        If Not loadfromdatabase Then Return False
        items.Clear()
        For r As Integer = 0 To records - 1
            item = New classscale
            item.name = data(0, r)
            item.id = data(1, r)
            item.equation = CInt(data(2, r))
            For c As Integer = 0 To 5
                item.consts(c) = CDbl(data(3 + c, r))
            Next
            item.offset = CDbl(data(9, r))
            item.dform = CInt(data(10, r))
            items.Add(item)
        Next
    End Function
End Class
