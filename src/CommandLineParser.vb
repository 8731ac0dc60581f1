Namespace Global.Trimble.TPS.Tools
    ''' <summary>
    ''' Reads the process's own command line, the program's path left out: an argument written
    ''' /NAME=value is found by its name, ignoring case, and any other by its place among the others.
    ''' </summary>
    Public Class CommandLineParser
        Private ReadOnly Named As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly Placed As New List(Of String)

        Public Sub New()
            For Each arg As String In Environment.GetCommandLineArgs().Skip(1)
                ' A path such as /tmp/x.gdb is not a name, since a slash comes before any "=".
                Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(arg, "^/(\w+)=(.*)$", Text.RegularExpressions.RegexOptions.Singleline)
                If m.Success Then
                    Named(m.Groups(1).Value) = m.Groups(2).Value
                Else
                    Placed.Add(arg)
                End If
            Next
        End Sub

        ''' <summary>The value of /name=value, or "" when there is none.</summary>
        Public ReadOnly Property Item(ByVal name As String) As String
            Get
                Return If(Named.ContainsKey(name), Named(name), "")
            End Get
        End Property

        ''' <summary>The index-th argument, from 0, not written /NAME=value, or "" when there is none.</summary>
        Public ReadOnly Property Item(ByVal index As Integer) As String
            Get
                Return If(index < Placed.Count, Placed(index), "")
            End Get
        End Property
    End Class
End Namespace
