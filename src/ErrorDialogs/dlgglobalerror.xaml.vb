' A WPF window that shows an exception as text. ShowException appends the message, any inner
' exception's message and the stack trace, each under a dashed heading. Ok_Click closes the
' window.
Imports System.Windows

Namespace ErrorDialogs
Class GlobalErrorDialog

    Public Sub New()

        Try

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.

        Catch ex As Exception

        End Try
    End Sub

    Public Sub ShowException(ex As System.Exception)
        With Me.errBox

            ' Text is appended with &=, so calling ShowException twice on one dialog shows both
            ' reports.
            .Text &= "Error Message:" & vbCrLf
            .Text &= "--------------"
            .Text &= vbCrLf
            .Text &= ex.Message
            .Text &= vbCrLf & vbCrLf


            If Not IsNothing(ex.InnerException) Then

                .Text &= "Inner Exception:" & vbCrLf
                .Text &= "--------------"
                .Text &= vbCrLf
                ' Only one level of inner exception is shown. Deeper nested exceptions are not
                ' listed.
                .Text &= ex.InnerException.Message
                .Text &= vbCrLf & vbCrLf

            End If

            .Text &= "Stack Trace:" & vbCrLf
            .Text &= "--------------"
            .Text &= vbCrLf
            .Text &= ex.StackTrace

        End With
    End Sub

    Private Sub Ok_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
End Namespace
