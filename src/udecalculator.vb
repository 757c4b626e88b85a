Imports System.Globalization

''' <summary>
''' The user-defined purity equation (config.read.purityudequation): prepareforcalc normalises the
''' text, EnumArgument puts in the values of the variables (degreea, degreez, temp, brix,
''' purityconst, density) and calcBracketEqu evaluates it: numbers, + - * / ^, brackets and signs.
''' It runs on the sensor thread, so a fault gives the invalid reading 9999999 instead of throwing.
''' </summary>
Module udecalculator
    ''' <summary>
    ''' calcBracketEqu returns this value for any fault: bad syntax, an unknown name, division by
    ''' zero, a non-finite result or unparsed trailing text.
    ''' </summary>
    Const INVALID As Double = 9999999
    ''' <summary>
    ''' These are the module's variables, used wherever vars is passed as Nothing.
    ''' </summary>
    Public variables As New classvariables

    Public Class classvariables
        Public items As New List(Of classvariable)
        Public Class classvariable
            Public name As String
            Public value As Double
            Public Sub New(ByVal name As String, ByVal value As Double)
                Me.name = name
                Me.value = value
            End Sub
        End Class
    End Class

    ''' <summary>Lower case, no blanks, "," taken as the decimal mark.</summary>
    Public Function prepareforcalc(ByVal equation As String) As String
        If equation Is Nothing Then Return ""
        ' Because "," becomes the decimal mark, "1,5" reads as 1.5 and commas cannot separate
        ' arguments.
        Return equation.Replace(" ", "").Replace(vbTab, "").Replace(",", ".").ToLower()
    End Function

    ''' <summary>
    ''' Replaces each whole name of a variable with its value in brackets; vars Nothing means the
    ''' module's variables. Other names stay, and make the equation invalid.
    ''' </summary>
    Public Function EnumArgument(ByVal equation As String, ByVal vars As classvariables) As String
        Dim result As New System.Text.StringBuilder
        Dim pos, start As Integer
        Dim word As String
        Dim found As classvariables.classvariable
        If vars Is Nothing Then vars = variables
        Do While pos < equation.Length
            start = pos
            ' A name starts with a letter, continues with letters, digits or "_", and is matched
            ' ignoring case. For example, "2*brix" with brix 12.5 becomes "2*(12.5)".
            If Char.IsLetter(equation(pos)) Then
                Do While pos < equation.Length AndAlso (Char.IsLetterOrDigit(equation(pos)) Or equation(pos) = "_")
                    pos += 1
                Loop
                word = equation.Substring(start, pos - start)
                found = vars.items.Find(Function(v) String.Compare(v.name, word, True) = 0)
                If found Is Nothing Then
                    result.Append(word)
                Else
                    ' The brackets keep a negative value whole, so temp −3 in "temp^2" gives
                    ' (−3)^2 = 9. "R" with invariant culture reparses to the same Double.
                    result.Append("(" & found.value.ToString("R", CultureInfo.InvariantCulture) & ")")
                End If
            ElseIf Char.IsDigit(equation(pos)) Or equation(pos) = "." Then
                ' Numbers are copied whole, so the "e" of 1e5 is not taken for the start of a
                ' name.
                pos = numberend(equation, pos)
                result.Append(equation.Substring(start, pos - start))
            Else
                result.Append(equation(pos))
                pos += 1
            End If
        Loop
        Return result.ToString()
    End Function

    ''' <summary>Evaluates the equation; names left in it are looked up in vars (Nothing = variables).</summary>
    Public Function calcBracketEqu(ByVal equation As String, ByVal vars As classvariables) As Double
        Dim pos As Integer
        Dim value As Double
        If vars Is Nothing Then vars = variables
        Try
            value = expression(equation, pos, vars)
            ' Text left over means the parse stopped early. For example, "2)3" stops at ")" and
            ' gives INVALID.
            If pos <> equation.Length Or Double.IsNaN(value) Or Double.IsInfinity(value) Then Return INVALID
            Return value
        Catch ex As Exception
            Return INVALID
        End Try
    End Function

    Private Function numberend(ByVal s As String, ByVal pos As Integer) As Integer
        Do While pos < s.Length AndAlso (Char.IsDigit(s(pos)) Or s(pos) = ".")
            pos += 1
        Loop
        ' An exponent is taken only when "e" is followed by a digit, or by a sign and a digit. In
        ' "2e" the e is left for a name.
        If pos + 1 < s.Length AndAlso Char.ToLower(s(pos)) = "e" AndAlso (Char.IsDigit(s(pos + 1)) Or ((s(pos + 1) = "-" Or s(pos + 1) = "+") And pos + 2 < s.Length AndAlso Char.IsDigit(s(pos + 2)))) Then
            pos += 2
            Do While pos < s.Length AndAlso Char.IsDigit(s(pos))
                pos += 1
            Loop
        End If
        Return pos
    End Function

    Private Function expression(ByVal s As String, ByRef pos As Integer, ByVal vars As classvariables) As Double
        Dim value As Double = term(s, pos, vars)
        ' + and − are left-associative, so "8-3-2" gives 3.
        Do While pos < s.Length AndAlso (s(pos) = "+" Or s(pos) = "-")
            pos += 1
            If s(pos - 1) = "+" Then value += term(s, pos, vars) Else value -= term(s, pos, vars)
        Loop
        Return value
    End Function

    Private Function term(ByVal s As String, ByRef pos As Integer, ByVal vars As classvariables) As Double
        Dim value As Double = signed(s, pos, vars)
        Dim divisor As Double
        ' * and / are also left-associative, so "8/4/2" gives 1. A zero divisor throws, and
        ' calcBracketEqu turns that into INVALID.
        Do While pos < s.Length AndAlso (s(pos) = "*" Or s(pos) = "/")
            pos += 1
            If s(pos - 1) = "*" Then
                value *= signed(s, pos, vars)
            Else
                divisor = signed(s, pos, vars)
                If divisor = 0 Then Throw New DivideByZeroException
                value /= divisor
            End If
        Loop
        Return value
    End Function

    Private Function signed(ByVal s As String, ByRef pos As Integer, ByVal vars As classvariables) As Double
        ' A leading sign applies after ^, so "-2^2" gives −4.
        If pos < s.Length AndAlso s(pos) = "-" Then
            pos += 1
            Return -signed(s, pos, vars)
        ElseIf pos < s.Length AndAlso s(pos) = "+" Then
            pos += 1
            Return signed(s, pos, vars)
        End If
        Dim value As Double = primary(s, pos, vars)
        If pos < s.Length AndAlso s(pos) = "^" Then
            pos += 1
            ' ^ is right-associative and its exponent may be signed: "2^3^2" gives 512 and "2^-1"
            ' gives 0.5.
            value = value ^ signed(s, pos, vars)
        End If
        Return value
    End Function

    Private Function primary(ByVal s As String, ByRef pos As Integer, ByVal vars As classvariables) As Double
        Dim start As Integer = pos
        Dim value As Double
        Dim word As String
        If pos >= s.Length Then Throw New FormatException
        If s(pos) = "(" Then
            pos += 1
            value = expression(s, pos, vars)
            If pos >= s.Length OrElse s(pos) <> ")" Then Throw New FormatException
            pos += 1
            Return value
        ElseIf Char.IsDigit(s(pos)) Or s(pos) = "." Then
            pos = numberend(s, pos)
            Return Double.Parse(s.Substring(start, pos - start), NumberStyles.Float, CultureInfo.InvariantCulture)
        ElseIf Char.IsLetter(s(pos)) Then
            Do While pos < s.Length AndAlso (Char.IsLetterOrDigit(s(pos)) Or s(pos) = "_")
                pos += 1
            Loop
            word = s.Substring(start, pos - start)
            ' A name not found in vars makes Find return Nothing, and reading its value throws,
            ' which gives INVALID.
            Return vars.items.Find(Function(v) String.Compare(v.name, word, True) = 0).value
        End If
        Throw New FormatException
    End Function
End Module
