''' <summary>The running application, as the remote command 18 reports it.</summary>
Public Class classsoftware
    Public appcode As String
    Public Sub New()
        With System.Reflection.Assembly.GetExecutingAssembly.GetName
            ' e.g. "PRILATEC-01A.0": name, major version, minor as a letter, revision.
            appcode = .Name & "-" & .Version.Major.ToString("00") & Chr(Asc("A") + .Version.Minor) & "." & .Version.Revision.ToString
        End With
    End Sub
End Class
