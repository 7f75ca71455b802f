' Lets the user pick one operation from either of two lists and returns it to the caller. The
' caller may set either disable flag after construction and before the window loads, and the
' Loaded handler then turns that list off. Picking an item maps its list index to an
' OperationType, stores it, and ends the dialog with a true result. The caller then reads
' GetSelectedOperation once the dialog returns.
Imports BririVel.ChemProject.SynthesisElements.Synthesis
Namespace OperationDialogs
Partial Friend Class NewOperationDialog
    Private selectedOperation As OperationType
    Private opOnlyListDisabled As Boolean
    Private consumingListDisabled As Boolean

    Public Sub New()
        ' Both flags start cleared, so a list stays enabled unless its setter is called before
        ' Loaded fires.
        SetOpOnlyListDisabled(False)
        SetConsumingListDisabled(False)
        InitializeComponent()
    End Sub

    Public Sub UpdateListEnabledState() Handles Me.Loaded
        ' The op-only flag takes precedence: the consuming flag is checked only when the op-only
        ' flag is false.
        If IsOpOnlyListDisabled() Then
            lstOpOnly.IsEnabled = False
        ElseIf IsConsumingListDisabled() Then
            lstConsuming.IsEnabled = False
        End If
    End Sub

    Public Function GetSelectedOperation() As OperationType
        Return selectedOperation
    End Function

    Public Sub SetSelectedOperation(o As OperationType)
        selectedOperation = o
    End Sub

    Public Function IsOpOnlyListDisabled() As Boolean
        Return opOnlyListDisabled
    End Function

    Public Sub SetOpOnlyListDisabled(o As Boolean)
        opOnlyListDisabled = o
    End Sub

    Public Function IsConsumingListDisabled() As Boolean
        Return consumingListDisabled
    End Function

    Public Sub SetConsumingListDisabled(o As Boolean)
        consumingListDisabled = o
    End Sub

    Private Sub lstConsuming_SelectionChanged() Handles lstConsuming.SelectionChanged
        ' Each index is tied to a fixed OperationType, so reordering the list's items changes what
        ' is returned; for example, index 4 gives PrecursorTNHC. An index with no case, such as
        ' -1, keeps the stored operation.
        Select Case lstConsuming.SelectedIndex
            Case 0
                SetSelectedOperation(OperationType.ConsumingDHP)
            Case 1
                SetSelectedOperation(OperationType.ConsumingHT)
            Case 2
                SetSelectedOperation(OperationType.ConsumingID)
            Case 3
                SetSelectedOperation(OperationType.ConsumingIH)
            Case 4
                SetSelectedOperation(OperationType.PrecursorTNHC)
            Case 5
                SetSelectedOperation(OperationType.PrecursorHTNC)
            Case 6
                SetSelectedOperation(OperationType.NC_ND_Esterification_Free)
            Case 7
                SetSelectedOperation(OperationType.NC_ND_Esterification_AcidCl)
        End Select
        ' The dialog returns as soon as the selection changes, so one click chooses the operation.
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub lstOpOnly_SelectionChanged() Handles lstOpOnly.SelectionChanged
        ' Indices 0 to 4 map to the five op-only types, and any other index leaves the stored
        ' operation unchanged.
        Select Case lstOpOnly.SelectedIndex
            Case 0
                SetSelectedOperation(OperationType.OpOnly_Addition)
            Case 1
                SetSelectedOperation(OperationType.OpOnly_Reduction)
            Case 2
                SetSelectedOperation(OperationType.OpOnly_Isomerisation)
            Case 3
                SetSelectedOperation(OperationType.OpOnly_Epimerization)
            Case 4
                SetSelectedOperation(OperationType.OpOnly_Rearrangement)
        End Select
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class
End Namespace
