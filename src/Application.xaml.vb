Imports System.Windows
Imports System.Windows.Threading

Namespace ChemProject
''' <summary>
''' The application. It starts MainWindow (StartupUri) and shows any unhandled error of the UI
''' thread in the error dialog instead of ending the program.
''' </summary>
Class App2

    Private Sub App2_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Dim errView As New ErrorDialogs.GlobalErrorDialog
        If MainWindow IsNot Nothing AndAlso MainWindow.IsVisible Then errView.Owner = MainWindow
        errView.ShowException(e.Exception)
        errView.ShowDialog()
        e.Handled = True
    End Sub

End Class
End Namespace
