''' <summary>
''' Runs the program's main on a background STA thread, waits for the editor to appear among the
''' open forms, and drives it only through Invoke, because its controls belong to that thread.
''' StartProgram keeps the thread in a field that CloseProgram joins, so each start must be followed
''' by a close before the next start. One test compiles a script with an undefined name and checks
''' that the error and its line reach the output pane, then compiles a valid script. The other
''' checks that zero or two arguments leave the default caption.
''' </summary>
Public Class UserFunctionEditorTests
    Private program As Thread

    ''' <summary>
    ''' Starts the program's main on its own STA thread, as Windows Forms needs, and waits for its
    ''' editor to open.
    ''' </summary>
    Private Function StartProgram(ParamArray args As String()) As Form
        program = New Thread(Sub() ModuleUserFunctionEditor.main(args))
        program.SetApartmentState(ApartmentState.STA)
        program.Start()
        ' Polls every 100 ms for up to 60 seconds; the form must also have a handle, because
        ' Invoke needs one.
        Dim deadline = DateTime.Now.AddSeconds(60)
        Do While DateTime.Now < deadline
            For Each form As Form In Application.OpenForms
                If form.Name = "frmScript" AndAlso form.IsHandleCreated AndAlso form.Visible Then
                    Return form
                End If
            Next
            Thread.Sleep(100)
        Loop
        Throw New TimeoutException("The editor did not open.")
    End Function

    Private Shared Function Pane(form As Form, name As String) As Control
        ' Searches nested controls too; throws if no control has that name, since index 0 of an
        ' empty array is out of range.
        Return form.Controls.Find(name, True)(0)
    End Function

    ''' <summary>
    ''' Closing the editor ends the program's main.
    ''' </summary>
    Private Sub CloseProgram(form As Form)
        form.Invoke(Sub() form.Close())
        ' Fails the test if main has not returned within 30 seconds.
        Assert.True(program.Join(30000))
    End Sub

    <Fact>
    Public Sub EditorCompilesTheScriptAndReportsErrorsWithTheirLines()
        Dim form = StartProgram("Estimand editor")
        Try
            Assert.Equal("Estimand editor", form.Invoke(Function() form.Text))
            Dim code = Pane(form, "txtCode")
            Dim output = Pane(form, "txtOutput")
            Assert.StartsWith("Public Class AnyUserDefinedEstimand", form.Invoke(Function() code.Text))

            ' PerformClick compiles synchronously on the form's thread, so the output can be read
            ' as soon as Invoke returns.
            form.Invoke(Sub()
                            code.Text = "Public Class AnyUserDefinedEstimand" & vbCrLf &
                                        "    Dim x As Integer = undefinedName" & vbCrLf &
                                        "End Class"
                            CType(Pane(form, "btnCompile"), Button).PerformClick()
                        End Sub)
            Dim text As String = form.Invoke(Function() output.Text)
            Assert.Contains("Line 2: BC30451", text)
            Assert.Contains("undefinedName", text)
            Assert.DoesNotContain("compiled", text)

            form.Invoke(Sub()
                            code.Text = "Public Class AnyUserDefinedEstimand" & vbCrLf &
                                        "    Function Value() As Double" & vbCrLf &
                                        "        Return Math.Sqrt(2)" & vbCrLf &
                                        "    End Function" & vbCrLf &
                                        "End Class"
                            CType(Pane(form, "btnCompile"), Button).PerformClick()
                        End Sub)
            Assert.Contains("The script compiled.", form.Invoke(Function() output.Text))
        Finally
            CloseProgram(form)
        End Try
    End Sub

    <Fact>
    Public Sub TitleIsTakenOnlyFromASingleArgument()
        For Each args In {New String() {}, New String() {"First", "Second"}}
            Dim form = StartProgram(args)
            Try
                Assert.Equal("User function", form.Invoke(Function() form.Text))
            Finally
                CloseProgram(form)
            End Try
        Next
    End Sub
End Class
