Namespace Global.AmosExtensions

    ''' <summary>
    ''' The user-function editor: a code pane that starts with an empty class, an output pane, and a
    ''' button that compiles the code and writes the result through Trace.
    ''' </summary>
    Partial Public Class frmScript

        ''' <summary>
        ''' An empty title keeps the default caption. editable: whether the code pane can be edited;
        ''' showOutput: whether the output pane is shown.
        ''' </summary>
        Public Sub New(language As CustomCode.Languages, className As String, title As String, editable As Boolean, showOutput As Boolean)
            InitializeComponent()
            If title <> "" Then
                Text = title
            End If
            txtCode.Text = "Public Class " & className & vbCrLf & vbCrLf & "End Class" & vbCrLf
            txtCode.ReadOnly = Not editable
            txtOutput.Visible = showOutput
        End Sub

        Public Sub AppendToOutput(text As String)
            txtOutput.AppendText(text)
        End Sub

        ''' <summary>
        ''' Compiles the code pane's script into a library in memory, with the imports of a Visual
        ''' Basic project, and reports each error with its line, or that it compiled.
        ''' </summary>
        Private Sub btnCompile_Click(sender As Object, e As EventArgs) Handles btnCompile.Click
            Dim references = {GetType(Object), GetType(Uri), GetType(Enumerable), GetType(Constants)}.
                Select(Function(t) MetadataReference.CreateFromFile(t.Assembly.Location))
            Dim compilation = VisualBasicCompilation.Create("UserFunction",
                {VisualBasicSyntaxTree.ParseText(txtCode.Text)}, references,
                New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary,
                    globalImports:=GlobalImport.Parse("System", "Microsoft.VisualBasic")))
            Using stream As New MemoryStream()
                Dim result = compilation.Emit(stream)
                For Each diagnostic In result.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error)
                    Trace.WriteLine("Line " & (diagnostic.Location.GetLineSpan().StartLinePosition.Line + 1) & ": " &
                                    diagnostic.Id & " " & diagnostic.GetMessage())
                Next
                If result.Success Then
                    Trace.WriteLine("The script compiled.")
                End If
            End Using
        End Sub
    End Class

End Namespace
