' Opens a modal Visual Basic script editor and routes Trace output into that form's output pane
' through a listener that reads the shared module field.
Imports System.Diagnostics
Imports System.Diagnostics.Contracts
Imports System.Reflection
Imports System.Windows.Forms

Imports AmosExtensions
Imports ClassLibrary1

Module ModuleUserFunctionEditor
    Dim formScript As AmosExtensions.frmScript

    <STAThread()>
    Public Sub main(commandLine As String())
        Dim title As String
        Dim myListener As New MyListener()

        Trace.Listeners.Add(myListener)
        Trace.AutoFlush = True

        rr.Init("UserFunctionEditor")

        title = ""
        ' Exactly one argument becomes the window title; none or several leave it empty.
        If commandLine.Length = 1 Then
            title = commandLine(0)
        End If

        ' Failures while building or showing the form go to a system-modal message box instead of
        ' leaving main unhandled.
        Try
            formScript = New frmScript(AmosExtensions.CustomCode.Languages.VisualBasic, "AnyUserDefinedEstimand", title, True, True)
            formScript.ShowDialog()
        Catch exp As Exception
            MsgBox(exp.Message, MsgBoxStyle.SystemModal, "Amos")
        End Try


    End Sub

    Private Class MyListener
        Inherits TraceListener

        Public Sub New()

        End Sub

        Public Overrides Sub Write(Message As String)
            ' Messages traced before the field is assigned, including during the form's
            ' constructor, are dropped.
            If (formScript IsNot Nothing) Then
                formScript.AppendToOutput(Message)
            End If
        End Sub

        Public Overrides Sub WriteLine(Message As String)
            If (formScript IsNot Nothing) Then
                formScript.AppendToOutput(Message & vbCrLf)
            End If
        End Sub
    End Class
End Module
