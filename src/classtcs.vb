''' <summary>
''' The temperature compensations a method can use, from the CONFIG.SDF table tcs. "none", "sugar",
''' "quartz" and "tropical sugar" have their own formulas (optics.calcpol); any other uses consts(0)
''' as its coefficient per °C from 20 °C.
''' </summary>
Public Class classtcs
    Public items As New List(Of classtc)

    Public Class classtc
        Public name As String = ""
        Public id As String = ""
        Public consts(5) As Double
    End Class

    ''' <summary>byname matches the full name, otherwise the id; -1 when there is none.</summary>
    Public Function findindex(ByVal text As String, ByVal byname As Boolean) As Integer
        For i As Integer = 0 To items.Count - 1
            If (byname And items(i).name = text) Or (Not byname And items(i).id = text) Then Return i
        Next
        Return -1
    End Function
    Public Function returnid(ByVal name As String) As String
        Return items(findindex(name, True)).id
    End Function

    Public Function loadfromdatabase() As Boolean
        Dim data(7, 50) As String
        Dim columns, records As Integer
        Dim item As classtc
        SQL.DB_Open(True, classconfig.CONFIGDB, "CONFIG_DB_PASSWORD")
        loadfromdatabase = SQL.Get_Table("tcs", data, columns, records, "i", "name,id,const_0,const_1,const_2,const_3,const_4,const_5", "")
        SQL.DB_Open(False, "", "")
        If Not loadfromdatabase Then Return False
        items.Clear()
        For r As Integer = 0 To records - 1
            item = New classtc
            item.name = data(0, r)
            item.id = data(1, r)
            For c As Integer = 0 To 5
                item.consts(c) = CDbl(data(2 + c, r))
            Next
            items.Add(item)
        Next
    End Function
End Class
