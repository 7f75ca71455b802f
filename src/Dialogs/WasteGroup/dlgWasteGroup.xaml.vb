Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Imports BririVel.ChemProject.SynthesisElements

Namespace Dialogs.WasteGroup
Partial Friend Class WasteGroupDialog

#Region "Initialization"

#Region "Window Parameters"

    Private Sub dlgWasteGroup_Loaded() Handles Me.Loaded
        'Remove minimize/maximize buttons
        Dim hwnd As IntPtr = New WindowInteropHelper(Me).Handle
        SetWindowLong(hwnd, -16, GetWindowLong(hwnd, -16) And Not &H80000)

        'Save original waste group status of each material
        OriginalPrimary.Clear()
        OriginalWasteCategory.Clear()
        OriginalWasteParent.Clear()
        ' Snapshot before the primary is changed below, or Cancel would restore the changed
        ' values. Cancel restores by grid row index, so this relies on the grid listing the same
        ' collection in this order; sorting is disabled.
        For Each mat As Material In Me.GetPrimaryMaterial().ParentOperation.Materials.AsObservableCollection
            OriginalPrimary.Add(mat.IsPrimaryWaste)
            OriginalWasteCategory.Add(mat.WasteCategory)
            OriginalWasteParent.Add(mat.WasteParentID)
        Next

        'Set pane data context to the parent operation
        Dim primaryMat As Material = Me.GetPrimaryMaterial()
        ' Set before the combo index below. SelectionChanged does nothing while DataContext is
        ' Nothing; once it is set, selecting an index applies that category to the whole group.
        Me.DataContext = primaryMat.ParentOperation
        'Set the primary material to be the primary waste
        primaryMat.IsPrimaryWaste = True
        ' A negative preset means no category was chosen, so the primary keeps its own.
        If Me.GetSelectedWasteCategory() >= 0 Then
            primaryMat.WasteCategory = Me.GetSelectedWasteCategory()
        End If

        'Populate text box with name of primary waste material
        blkPrimaryName.Text = primaryMat.Name & " (" & primaryMat.Source & ")"
        primaryMat = Nothing
        'Populate with disposal type
        Me.cboDisposalType.SelectedIndex = Me.GetPrimaryMaterial().WasteCategory - 1

        'Set focus to this material for clarity
        matSelGrid.SelectedItem = GetPrimaryMaterial()
        matSelGrid.Focus()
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

#Region "Primary Waste"
    Private _primaryWaste As Material
    Private OriginalPrimary As New List(Of Boolean)
    Private OriginalWasteCategory As New List(Of Integer)
    Private OriginalWasteParent As New List(Of Integer)
    ''' <summary>
    ''' Shared by all instances. SetPrimaryMaterial overwrites it each time.
    ''' </summary>
    Private Shared _sharedMaterial As Material
    Private _selectedWasteCategory As Integer

    Public Function GetPrimaryMaterial() As Material
        Return _primaryWaste
    End Function

    Public Sub SetPrimaryMaterial(value As Material)
        _primaryWaste = value
        SetSharedMaterial(value)
    End Sub

    Friend Shared Function GetSharedMaterial() As Material
        Return _sharedMaterial
    End Function

    Friend Shared Sub SetSharedMaterial(value As Material)
        _sharedMaterial = value
    End Sub

    Public Function GetSelectedWasteCategory() As Integer
        Return _selectedWasteCategory
    End Function

    Public Sub SetSelectedWasteCategory(value As Integer)
        _selectedWasteCategory = value
    End Sub

    Private Sub MatSelGrid_Checked()
        If Not IsNothing(Me.matSelGrid.SelectedItem) Then
            Dim sel As Material = CType(Me.matSelGrid.SelectedItem, Material)
            ' A preset category wins; otherwise the member copies the primary's. Membership is
            ' recorded by pointing WasteParentID at the primary's ID.
            If GetSelectedWasteCategory() >= 0 Then
                sel.WasteCategory = Me.GetSelectedWasteCategory()
            Else
                sel.WasteCategory = Me.GetPrimaryMaterial().WasteCategory
            End If
            sel.WasteParentID = Me.GetPrimaryMaterial().ID

            'If the material is a solution or slurry, update applied transfer volumes
            If sel.IsTransferTypeVolume Then sel.UpdateDownstreamDisposalDefs(sel.WasteCategory, sel.WasteParentID)
            sel = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Resets to the same ungrouped state as Clear: category 0, parent -1, not primary.
    ''' </summary>
    Private Sub matSelGrid_Unchecked()
        Dim sel As Material = CType(Me.matSelGrid.SelectedItem, Material)
        'Set waste group category to 0 (unspecified)
        sel.WasteCategory = 0
        sel.WasteParentID = -1
        sel.IsPrimaryWaste = False
        'Reset the transferred volumes made from it as well
        sel.UpdateDownstreamDisposalDefs(sel.WasteCategory, sel.WasteParentID)
    End Sub
#End Region

#Region "Button Clicks"
    Private Sub cboDisposalType_SelectionChanged() Handles cboDisposalType.SelectionChanged
        'Get selected disposal type index and apply to all group materials
        If Not IsNothing(Me.DataContext) Then
            ' Index 0-2 becomes category 1-3 and Unspecified at index 3 category 0, as the items'
            ' Tags say. For example, Hazardous at index 1 becomes category 2.
            Dim category As Integer = (Me.cboDisposalType.SelectedIndex + 1) Mod 4
            If Me.cboDisposalType.SelectedIndex < 4 Then
                For Each mat As Material In GetGroupMaterials()
                    mat.WasteCategory = category
                    mat.UpdateDownstreamDisposalDefs(category, mat.WasteParentID)
                Next
                ' Remembered so materials checked later join with this category.
                Me.SetSelectedWasteCategory(category)
            End If
        End If
    End Sub
    Private Sub BtnClear_Click() Handles btnClear.Click
        'Ask user to confirm
        Dim clearValue As MsgBoxResult = MsgBox("Do you really want to clear the current disposal group?", MsgBoxStyle.Question + MsgBoxStyle.OkCancel)
        If clearValue = vbOK Then
            'User has clicked OK. Clear type and reset checkboxes
            For Each mat As Material In GetGroupMaterials()
                With mat
                    'Send updated disposal types to the upstream ingredient amounts
                    mat.UpdateDownstreamDisposalDefs(0, mat.WasteParentID)

                    .WasteCategory = 0
                    .IsPrimaryWaste = False
                    .WasteParentID = -1
                End With
            Next
            'Close the dialog
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' The group is the primary itself plus every material whose WasteParentID is the primary's ID.
    ''' Where is lazy, so each enumeration reads the current IDs.
    ''' </summary>
    Private Function GetGroupMaterials() As IEnumerable(Of Material)
        Return CType(Me.DataContext, Operation).Materials.AsObservableCollection.Where(Function(o) o.WasteParentID = Me.GetPrimaryMaterial().ID OrElse o Is Me.GetPrimaryMaterial())
    End Function

    Private Sub BtnOk_click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        'Close the dialog
        Me.Close()
    End Sub
    ''' <summary>
    ''' Items(ind) is typed Object, so these members bind late at run time. This handler does not
    ''' close the window; the button's IsCancel does that for a modal dialog.
    ''' </summary>
    Private Sub BtnCancel_click() Handles btnCancel.Click
        For ind% = 0 To Me.matSelGrid.Items.Count - 1
            'Restore original waste state of each material
            With Me.matSelGrid.Items(ind)
                ' Downstream definitions are reverted first, with the saved category and parent.
                .UpdateDownstreamDisposalDefs(Me.OriginalWasteCategory(ind), Me.OriginalWasteParent(ind))
                .WasteParentID = Me.OriginalWasteParent(ind)
                .WasteCategory = Me.OriginalWasteCategory(ind)
                .IsPrimaryWaste = Me.OriginalPrimary(ind)
            End With
        Next
    End Sub
#End Region

End Class
End Namespace
