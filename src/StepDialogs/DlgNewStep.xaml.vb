' Collects a reaction step's name, reactant and product names and molecular weights, yield, an
' optional branch name and a reaction sketch. The caller sets the current step and the mode flags
' before the window loads. PopulateFields then fills and locks fields from that step or its branch
' and prepares a starting sketch derived from a neighbouring step. Clicking the sketch area opens
' the drawing editor through getReactComponent, which checks the sketch against the current step
' before storing it and copying its molecular weights. OK stays disabled until every required
' field is filled. Enter, OK or a completed file import closes the dialog with DialogResult True.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports BririVel.BririVelDraw
Imports BririVel.ChemProject.SynthesisElements
Imports BririVel.ChemProject.CustomControls
Imports Microsoft.Win32

Namespace StepDialogs
Partial Friend Class NewStepDialog
    Inherits Window

#Region "Class/module wide declarations"
    'Reaction XML derived from the neighbouring step, offered as the starting sketch until a sketch has been accepted
    Private PrevReactionXml As String


    ''' <summary>
    ''' SetFirstStep and SetReactantStep only assign fields, so they can run before
    ''' InitializeComponent. m_NewBranch is assigned directly because SetNewBranch also touches
    ''' pnlNewBranch, which exists only after InitializeComponent.
    ''' </summary>
    Public Sub New()
        Me.m_ModifyingPrevious = False
        Me.m_NewBranch = False
        Me.SetFirstStep(False)
        Me.SetReactantStep(False)
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on Loaded, so SetCurrentStep, SetFirstStep, SetReactantStep, SetNewBranch and
    ''' SetFocusTarget must be called before the window is shown. The first-step case takes
    ''' precedence over the reactant-step case when both flags are set.
    ''' </summary>
    Public Sub PopulateFields() Handles Me.Loaded

        If Not IsNothing(Me.GetCurrentStep()) Then
            ' The current step's starting material becomes this new step's product and is locked.
            ' Weights are shown with two decimals, so 180.156 becomes "180.16".
            If Me.IsFirstStep() Then 'Adding is related to previous step, product structure is known and reactant structure is not known
                'Set the MW and Name of the product as starting material, but disable both as they should not be edited
                Me.txtMWProd.Text = Me.GetCurrentStep().StartingMaterial.Molweight.ToString("0.00")
                Me.txtProdName.Text = Me.GetCurrentStep().StartingMaterial.Name
                Me.txtMWProd.IsEnabled = False
                Me.txtProdName.IsEnabled = False
            ElseIf Me.IsReactantStep() Then 'Full step has already been defined
                ' Editing the step itself, so every field is filled from its own starting
                ' material, product, name and yield.
                Me.txtMWReact.Text = Me.GetCurrentStep().StartingMaterial.Molweight.ToString("0.00")
                Me.txtReactName.Text = Me.GetCurrentStep().StartingMaterial.Name
                Me.txtMWProd.Text = Me.GetCurrentStep().Product.Molweight.ToString("0.00")
                Me.txtProdName.Text = Me.GetCurrentStep().Product.Name
                Me.txtStepName.Text = Me.GetCurrentStep().Name
                Me.txtYield.Text = CStr(Me.GetCurrentStep().Yield)

                'Get sketch information. If no reaction XML is present, it is a manually defined step and the reaction MW can be edited
                If Me.GetCurrentStep().RxnSketchXML <> "" Then
                    ' A sketched step takes its weights from the sketch, so only manually defined
                    ' steps keep these fields editable.
                    Me.txtMWReact.IsEnabled = False
                    Me.txtMWProd.IsEnabled = False
                End If

            Else 'We are adding after an already completed step. In this case the step should execute smoothly and the product/SM values should be locked for computation
                ' The new step follows the branch's last step (index Count - 1), so that step's
                ' product is the reactant. This assumes the branch holds at least one step.
                With Me.GetCurrentStep().ParentBranch.Steps
                    'Put reactant and its MW, Name Fields disabled
                    Me.txtMWReact.Text = .AsObservableCollection(.Count - 1).Product.Molweight.ToString("0.00")
                    Me.txtReactName.Text = .AsObservableCollection(.Count - 1).Product.Name
                End With
                'disable fields
                Me.txtMWReact.IsEnabled = False
                Me.txtReactName.IsEnabled = False

            End If

            'Get sketch information if Modifying an existing step
            If Me.IsReactantStep() Then

                ' m_RxnSketch is Nothing until SetReactionXml is called, and in VB Nothing = "" is
                ' True. A starting sketch is therefore derived only when no sketch has been
                ' supplied.
                If Me.GetReactionXml() = "" Then

                    Dim iSteps As ObservableCollection(Of SynStep) = Me.GetCurrentStep().ParentBranch.Steps.AsObservableCollection

                    ' When the edited step is the branch's first, the starting sketch comes from
                    ' step 1, the step that follows it. Otherwise it comes from the step just
                    ' before it.
                    If Me.GetCurrentStep() Is iSteps.First() AndAlso iSteps.Count > 1 Then
                        'Set to previous product
                        Dim rxnInfo As SketchResults = BririVel.BririVelDraw.DrawingEditor.GetSketchInfo(iSteps(1).RxnSketchXML)
                        If Not IsNothing(rxnInfo) Then Me.PrevReactionXml = rxnInfo.CreatePreviousStepRxnXML()
                    Else
                        'Set to next reactant
                        Dim iIndex As Integer = iSteps.IndexOf(Me.GetCurrentStep())
                        ' An index of 0, or -1 when the step is not in the collection, leaves
                        ' PrevReactionXml empty, so the editor opens on the stored sketch instead.
                        If iIndex > 0 Then
                            Dim rxnInfo As SketchResults = BririVel.BririVelDraw.DrawingEditor.GetSketchInfo(iSteps(iIndex - 1).RxnSketchXML)
                            If Not IsNothing(rxnInfo) Then Me.PrevReactionXml = rxnInfo.CreateNextStepRxnXML()
                        End If
                    End If
                    iSteps = Nothing

                End If

            Else

                ' When adding a step, the starting sketch is derived from the current step's own
                ' sketch. A first-step addition uses the previous-step form and any other addition
                ' uses the next-step form.
                Dim rxnInfo As SketchResults = BririVel.BririVelDraw.DrawingEditor.GetSketchInfo(Me.GetCurrentStep().RxnSketchXML)
                If Not IsNothing(rxnInfo) Then
                    If Me.IsFirstStep() Then
                        'Adding after
                        Me.PrevReactionXml = rxnInfo.CreatePreviousStepRxnXML()
                    Else
                        Me.PrevReactionXml = rxnInfo.CreateNextStepRxnXML()
                    End If
                Else
                    Me.txtReactName.Focus()
                End If

            End If

            'Set focus
            Select Case Me.GetFocusTarget()
                ' Focus targets 0 to 5 map to step name, reactant name, reactant MW, product name,
                ' product MW and yield. Any other value falls back to the step name, and the field
                ' default is 0.
                Case 0
                    Me.txtStepName.Focus()
                    Me.txtStepName.SelectAll()
                Case 1
                    Me.txtReactName.Focus()
                    Me.txtReactName.SelectAll()
                Case 2
                    Me.txtMWReact.Focus()
                    Me.txtMWReact.SelectAll()
                Case 3
                    Me.txtProdName.Focus()
                    Me.txtProdName.SelectAll()
                Case 4
                    Me.txtMWProd.Focus()
                    Me.txtMWProd.SelectAll()
                Case 5
                    Me.txtYield.Focus()
                    Me.txtYield.SelectAll()
                Case Else
                    Me.txtStepName.Focus()
                    Me.txtStepName.SelectAll()
            End Select
        Else
            ' Without a current step there is nothing to prefill, so focus goes to the branch name
            ' while it is still empty.
            If Me.txtBranchName.Text = "" Then
                Me.txtBranchName.Focus()
            Else
                Me.txtReactName.Focus()
            End If
        End If


    End Sub

#Region "Property Declarations"
    Public Function GetFocusTarget() As Integer
        Return Me.m_FocusTarget
    End Function

    Public Sub SetFocusTarget(ByVal value As Integer)
        Me.m_FocusTarget = value
    End Sub
    Private m_FocusTarget As Integer

    Public Function GetDialogProperties() As EditorOptions
        Return Me.m_DialogProperties
    End Function

    Public Sub SetDialogProperties(ByVal value As EditorOptions)
        Me.m_DialogProperties = value
    End Sub
    Private m_DialogProperties As EditorOptions

    Public Function GetSketchResults() As SketchResults
        Return Me.m_Sketch
    End Function

    Public Sub SetSketchResults(ByVal value As SketchResults)
        Me.m_Sketch = value
    End Sub
    Private m_Sketch As SketchResults

    Public Function GetCurrentStep() As SynStep
        Return Me.m_CurrentStep
    End Function

    Public Sub SetCurrentStep(ByVal value As SynStep)
        Me.m_CurrentStep = value
    End Sub
    Private m_CurrentStep As SynStep

    'Determine whether we modify previous step product or next step reactant
    Public Function IsFirstStep() As Boolean
        Return Me.m_FirstStep
    End Function

    Public Sub SetFirstStep(ByVal value As Boolean)
        Me.m_FirstStep = value
    End Sub

    'Determine whether we are adding a new step or editing an existing one
    Public Function IsReactantStep() As Boolean
        Return Me.m_ReactantStep
    End Function

    Public Sub SetReactantStep(ByVal value As Boolean)
        Me.m_ReactantStep = value
    End Sub


    'Allows user to specify whether a new branch is introduced
    Public Function IsNewBranch() As Boolean
        Return Me.m_NewBranch
    End Function

    Public Sub SetNewBranch(ByVal value As Boolean)
        Me.m_NewBranch = value
        ' Shows or hides the branch-name panel along with the flag. Call it only after
        ' construction, once the panel exists.
        Me.pnlNewBranch.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
    End Sub

    'Get the values that have been entered for reactants/products 
    Public Function GetReactantMolWeight() As Single
        ' These getters convert each numeric control's Value to Single. The caller reads them
        ' after the dialog closes.
        Return CSng(Me.txtMWReact.Value)
    End Function

    Public Function GetProductMolWeight() As Single
        Return CSng(Me.txtMWProd.Value)
    End Function

    Public Function GetYield() As Single
        Return CSng(Me.txtYield.Value)
    End Function

    Public Function GetReactionXml() As String
        Return Me.m_RxnSketch
    End Function

    Public Sub SetReactionXml(ByVal value As String)
        Me.m_RxnSketch = value

        ' The clear link, the rendered sketch and the click hint are updated together. An empty
        ' value hides the link and shows the hint.
        Me.lnkClear.Visibility = If(value = "", Visibility.Collapsed, Visibility.Visible)

        Dim iSketchConverter As New SketchXAMLConverter
        ' The XAML converter is called directly, with no target type or culture, to render the
        ' reaction XML as content.
        Dim iXAMLValue As Object = iSketchConverter.Convert(value, Nothing, "", Nothing)
        Me.rxnSketchContent.Content = iXAMLValue

        Me.blkClickInfo.Visibility = If(value <> "", Visibility.Collapsed, Visibility.Visible)

    End Sub
    Private m_RxnSketch As String

#End Region

#Region "Gets something from the backend to set value on lab layer"
    Private Function getReactComponent(ByVal rxnInfo As String) As Boolean
        'Convert selected step to dialog
        Dim iEditorDlg As New BririVel.BririVelDraw.DrawingEditor("XXXXX-XXXXX-XXXXX-XXXXX-XXXXX", "")
        If Not IsNothing(Me.GetDialogProperties()) Then iEditorDlg.DialogProperties = Me.GetDialogProperties()

        Me.SetSketchResults(iEditorDlg.DisplayDialog(rxnInfo, Nothing))

        Me.SetDialogProperties(iEditorDlg.DialogProperties)

        'Reaction structure needs to be checked is valid with respect to the structure of previous/following reaction step
        If Not IsNothing(Me.GetSketchResults()) Then

            ' The neighbour check runs only when a current step exists, both sketches are
            ' non-empty and an existing step is not being edited in place.
            If Not IsNothing(Me.GetCurrentStep()) Then

                Dim thisrxnInfo As String = Me.GetSketchResults().NativeReactionXML
                Dim otherrxnInfo As String = Me.GetCurrentStep().RxnSketchXML
                'Modifying/Adding the step
                'Check the sketch result
                If otherrxnInfo <> "" AndAlso thisrxnInfo <> "" AndAlso Not Me.IsReactantStep() Then 'Adding from empty or modifying info

                    ' In the first-step case this sketch comes before the current step, so its
                    ' product must match the current step's reactant. Otherwise its reactant must
                    ' match the current step's product.
                    If Me.IsFirstStep() Then

                        If Not SketchResults.IsNextStepInSync(thisrxnInfo, otherrxnInfo) Then
                            MsgBox("Mismatching product structure!" & vbNewLine & vbNewLine & "For a valid reaction sequence, this step's product must be identical with the next step reactant. Please try again.", MsgBoxStyle.Exclamation, "Structure Warning")
                            Return False
                        End If

                    Else
                        If Not SketchResults.IsPreviousStepInSync(thisrxnInfo, otherrxnInfo) Then
                            MsgBox("Mismatching reactant structure!" & vbNewLine & vbNewLine & "For a valid reaction sequence, this step's reactant must be identical with the previous step product. Please try again.", MsgBoxStyle.Exclamation, "Structure Warning")
                            Return False
                        End If
                    End If
                End If
            End If

            ' The sketch is stored only after it passes the check. A rejected or Nothing result
            ' returns False and leaves PrevReactionXml in place for the next attempt.
            Me.SetReactionXml(Me.GetSketchResults().NativeReactionXML)

            'Set MW/Name parameters
            Me.txtMWReact.Text = Me.GetSketchResults().Reactants.First().Molweight.ToString("0.00")
            ' Only the first reactant and the first product of the sketch supply the weights.
            Me.txtMWProd.Text = Me.GetSketchResults().Products.First().Molweight.ToString("0.00")

            ' The weights are locked while a sketch drives them. clearreaction unlocks them again.
            Me.txtMWReact.IsEnabled = False
            Me.txtMWProd.IsEnabled = False

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The derived starting sketch is offered until a sketch is accepted. Clearing PrevReactionXml
    ''' afterwards makes later clicks reopen the stored sketch instead.
    ''' </summary>
    Private Sub rxnBorder_PreviewMouseDown() Handles rxnBorder.PreviewMouseDown

        Dim iImportXML As String

        If Me.PrevReactionXml <> "" Then
            iImportXML = Me.PrevReactionXml
        Else
            iImportXML = Me.GetReactionXml()
        End If

        ' A cancelled or rejected sketch returns False, so the starting sketch stays available for
        ' the next click.
        If Me.getReactComponent(iImportXML) Then
            Me.PrevReactionXml = ""
        End If

        Me.CheckEnableButtonOK()


    End Sub

    ''' <summary>
    ''' Re-evaluates the OK button whenever a field this handler is attached to changes its text.
    ''' </summary>
    Private Sub critDataChanged(sender As Object, e As TextChangedEventArgs)
        CheckEnableButtonOK()
    End Sub

    Private Sub CheckEnableButtonOK()

        ' All six step fields must be non-empty. The branch name is also required, but only in
        ' new-branch mode.
        If txtReactName.Text <> "" AndAlso txtMWReact.Text <> "" AndAlso txtStepName.Text <> "" AndAlso txtYield.Text <> "" AndAlso txtProdName.Text <> "" AndAlso txtMWProd.Text <> "" Then
            If (IsNewBranch() AndAlso txtBranchName.Text <> "") OrElse Not IsNewBranch() Then
                btnOK.IsEnabled = True
            Else
                btnOK.IsEnabled = False
            End If
        Else
            btnOK.IsEnabled = False
        End If


    End Sub

    ''' <summary>
    ''' Clearing removes the sketch and restores weight editing, except for fields locked on load,
    ''' whose names stay disabled.
    ''' </summary>
    Private Sub clearreaction() Handles lnkClear.MouseUp
        Me.SetReactionXml("")
        ' Each molecular weight stays locked where its name was locked on load.
        Me.txtMWReact.IsEnabled = Me.txtReactName.IsEnabled
        Me.txtMWProd.IsEnabled = Me.txtProdName.IsEnabled
    End Sub

#End Region

#Region "Key down listener for Enter/ESC key presses"

    Private Sub DlgKeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyDown
        If e.Key = Key.Return OrElse e.Key = Key.Enter Then

            ' Enter is swallowed on key-down so no control acts on it. Closing is left to the
            ' key-up handler.
            e.Handled = True

        End If
    End Sub

    Private Sub DlgKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        If e.Key = Key.Return OrElse e.Key = Key.Enter Then
            ' Enter closes the dialog only when OK would be allowed. Otherwise the key does
            ' nothing.
            If Me.btnOK.IsEnabled Then
                e.Handled = True
                Me.DialogResult = True
                Me.Close()
            End If
        End If
    End Sub


#End Region

    Private Sub finishedWithDialogue() Handles btnOK.Click
        ' Closing with DialogResult True tells the caller to read the entered values or the import
        ' path.
        Me.DialogResult = True

        Me.Close()
    End Sub


#Region "Imports from ELN export XML"

    Private m_ModifyingPrevious As Boolean 'Are we modifying previous step
    Private m_NewBranch As Boolean 'Are we changing branch too
    ''' <summary>
    ''' Set when the new step comes before the current step, so the current step's starting material
    ''' becomes the product.
    ''' </summary>
    Private m_FirstStep As Boolean
    ''' <summary>
    ''' Set when the current step itself is being edited rather than a step being added next to it.
    ''' </summary>
    Private m_ReactantStep As Boolean

    Public Function GetImportFilePath() As String
        Return Me.m_ImportFilePath
    End Function

    Public Sub SetImportFilePath(ByVal value As String)
        Me.m_ImportFilePath = value
    End Sub
    Private m_ImportFilePath As String

    ''' <summary>
    ''' The branch name is required before importing in new-branch mode. Choosing a file stores its
    ''' path and closes the dialog as OK. Cancelling the file dialog, where ShowDialog returns False
    ''' or Nothing, leaves this dialog open.
    ''' </summary>
    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnImport.PreviewMouseUp

        'Show filenav dialog
        If Me.IsNewBranch() AndAlso Me.txtBranchName.Text = "" Then
            MsgBox("Please specify a branch name!", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim iNavDialog As New OpenFileDialog
        iNavDialog.Title = "Open Espresso ELN Export file"
        iNavDialog.FileName = ""
        iNavDialog.InitialDirectory = My.Computer.FileSystem.SpecialDirectories.Desktop
        iNavDialog.Filter = "ELN Export File (*.xml)|*.xml"
        iNavDialog.FilterIndex = 1

        If iNavDialog.ShowDialog.GetValueOrDefault Then
            Me.SetImportFilePath(iNavDialog.FileName)

            Me.finishedWithDialogue()
        End If
        iNavDialog = Nothing

    End Sub

#End Region

End Class
End Namespace
