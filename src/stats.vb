Imports System.IO

''' <summary>
''' Usage statistics: how often each screen was used, each key pressed on it, and the readings
''' recorded. Counts are kept in appPath\stats.txt, one "name TAB number" line each, e.g.
''' "MenuData	shown	3", "MenuData	F4	12", "readings	count	40".
''' </summary>
Module stats
    Public Const statsfile As String = appPath & "stats.txt"

    Public Enum statskeyheld As Byte
        notheld = 0
        held = 1
    End Enum

    ''' <summary>
    ''' Adds each count to the one stored under its name; "min"/"max" names keep the lower/higher.
    ''' </summary>
    Public Sub addtofile(ByVal counts As Dictionary(Of String, Double))
        Dim stored As New Dictionary(Of String, Double)
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Try
            If File.Exists(statsfile) Then
                For Each line As String In File.ReadAllLines(statsfile)
                    Dim p As Integer = line.LastIndexOf(vbTab)
                    If p > 0 Then stored(line.Substring(0, p)) = Double.Parse(line.Substring(p + 1), inv)
                Next
            End If
            For Each kv As KeyValuePair(Of String, Double) In counts
                If Not stored.ContainsKey(kv.Key) Then
                    stored(kv.Key) = kv.Value
                ElseIf kv.Key.EndsWith(vbTab & "min") Then
                    stored(kv.Key) = Math.Min(stored(kv.Key), kv.Value)
                ElseIf kv.Key.EndsWith(vbTab & "max") Then
                    stored(kv.Key) = Math.Max(stored(kv.Key), kv.Value)
                Else
                    stored(kv.Key) += kv.Value
                End If
            Next
            Dim sw As New StreamWriter(statsfile, False)
            For Each kv As KeyValuePair(Of String, Double) In stored
                sw.WriteLine(kv.Key & vbTab & kv.Value.ToString(inv))
            Next
            sw.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Key counts of one screen, kept until save. The name is the form's ToString; the part
    ''' before ", Text:" and the namespace is kept.
    ''' </summary>
    Public Class classStatsForm
        Private formname As String
        Private counts As New Dictionary(Of String, Double)

        Public Sub New(ByVal name As String)
            formname = name.Split(","c)(0).Replace("PRILATEC.", "")
        End Sub

        Private Sub count(ByVal name As String)
            Dim k As String = formname & vbTab & name
            If counts.ContainsKey(k) Then counts(k) += 1 Else counts(k) = 1
        End Sub

        Public Sub recordkeypress(ByVal e As KeyPressEventArgs, ByVal held As statskeyheld)
            count("char " & AscW(e.KeyChar).ToString & If(held = statskeyheld.held, " held", ""))
        End Sub

        Public Sub recordkey(ByVal key As Keys, ByVal held As statskeyheld)
            count(key.ToString & If(held = statskeyheld.held, " held", ""))
        End Sub

        ''' <summary>
        ''' Counts one use of the screen and adds this use's key counts to the file.
        ''' </summary>
        Public Sub save()
            count("shown")
            addtofile(counts)
            counts.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Number, sum, lowest and highest of the readings printed or saved.
    ''' </summary>
    Public Class classStatsReadings
        Public Sub recordreading(ByVal value As Single)
            Dim counts As New Dictionary(Of String, Double)
            counts("readings" & vbTab & "count") = 1
            counts("readings" & vbTab & "sum") = value
            counts("readings" & vbTab & "min") = value
            counts("readings" & vbTab & "max") = value
            addtofile(counts)
        End Sub
    End Class

    Public statsreadings As New classStatsReadings
End Module
