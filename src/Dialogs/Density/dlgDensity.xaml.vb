' Dialog that collects a density for a named material. The caller sets the name shown in the text
' run and may preset Value, which reads and writes the entry box directly with no copy kept. On
' load the window clears its title-bar menu and focuses the entry box, and OK closes the window
' only once the entry holds a positive density.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Namespace Dialogs.Density
    Partial Friend Class DensityDialog
#Region "Initialization"

#Region "Window Parameters"

        Private Sub DensityDialog_Loaded() Handles Me.Loaded
            'Remove minimize/maximize buttons
            Dim hwnd As IntPtr = New WindowInteropHelper(Me).Handle
            ' Reads the style at index -16 (GWL_STYLE) and clears bit &H80000 (WS_SYSMENU), which
            ' removes the system menu and its title-bar buttons.
            SetWindowLong(hwnd, -16, GetWindowLong(hwnd, -16) And Not &H80000)
            'Focus density entry box
            Me.txtDensity.Focus()
        End Sub


#Region "Remove Minimize/Maximize Buttons"
        <DllImport("user32.dll")>
        Friend Shared Function SetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer, dwNewLong As Integer) As Integer
        End Function
        <DllImport("user32.dll")>
        Friend Shared Function GetWindowLong(ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
        End Function
#End Region

#End Region

#End Region

#Region "Primary Material Name"
        Public Function GetMaterialName() As Object
            Return runMatName.Text
        End Function

        Public Sub SetMaterialName(value As Object)
            runMatName.Text = CStr(value)
        End Sub
#End Region

#Region "Density"
        ''' <summary>
        ''' Entered material density
        ''' </summary>
        Public Property Value As Double
            Get
                Return txtDensity.Value
            End Get
            Set(value As Double)
                txtDensity.Value = value
            End Set
        End Property

        ''' <summary>
        ''' A zero, negative or NaN entry keeps the dialog open and shows a warning instead.
        ''' </summary>
        Private Sub BtnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
            'Check to see if density is a valid number
            If txtDensity.Value > 0 AndAlso Not Single.IsNaN(txtDensity.Value) Then
                'Validate!
                Me.Close()
            Else
                MsgBox("Please enter a valid material density!", vbExclamation, " ChemProject")
                Exit Sub
            End If
        End Sub
#End Region

    End Class
End Namespace
