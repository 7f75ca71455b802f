Namespace ChemProjectUi
''' <summary>
''' Asks for the molecular weight or the molarity of a material whose mole-based amount needs one.
''' </summary>
Partial Friend Class MolarityDialog

    Private Sub MolarityDialog_Loaded() Handles Me.Loaded
        txtValue.Focus()
    End Sub

    Public Sub NewPromptMaterial(name As String)
        runMatName.Text = name
    End Sub

    ''' <summary>
    ''' Sets whether the molecular weight may be entered. If not, the molarity is selected.
    ''' </summary>
    Public Sub IsMolecularWeightEditable(editable As Boolean)
        itmMw.IsEnabled = editable
        cboMwMol.SelectedIndex = If(editable, 0, 1)
    End Sub

    Public Function IsMolecularWeightSelected() As Boolean
        Return cboMwMol.SelectedIndex = 0
    End Function

    ''' <summary>
    ''' The entered value; 0 when the entry is not a number.
    ''' </summary>
    Public ReadOnly Property Value As Single
        Get
            Dim v As Single
            If Single.TryParse(txtValue.Text, v) Then Return v
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Closes only for a value above zero.
    ''' </summary>
    Private Sub btnOK_Click() Handles btnOK.Click
        If Value > 0 Then
            Me.Close()
        Else
            MsgBox("Please enter a valid number above zero!", vbExclamation, " ChemProject")
        End If
    End Sub

End Class
End Namespace
