' Stand-in for the control library's material panel: a grid of the bound operation's materials
' (DataContext = Operation) and buttons for the app's material requests.
Namespace BririVel.ChemProject.CustomControls
    Public Class MatSourcePanel
        Inherits UserControl

        Private ReadOnly mGrid As New EditGrid
        Private ReadOnly mButtons As WrapPanel

        Public Shared Property PricesMgr As PriceInterface
        ''' <summary>Set by the app while it switches operations; change handlers do nothing then.</summary>
        Public Shared Property IsUpdating As Boolean
        ''' <summary>The selected material row, or the first material of the bound operation (else its step's starting material).</summary>
        Public Shared Property CurrentMaterial As Material

        Public Event OperationDeleted(sender As Object, reqStep As SynStep)
        Public Event RequestAddToPriceList(sender As Object, mtl As Material)
        ''' <summary>The handler writes the density (g/mL) the user gives for the named material.</summary>
        Public Event RequestDensity(sender As Object, material As String, ByRef density As Single)
        Public Event RequestLocateMaterial(sender As Object, mtl As Material)
        ''' <summary>reqOpId is the waste category to preselect; -1 = none.</summary>
        Public Event RequestShowDisposalDlg(sender As Object, mtl As Material, reqOpId As Integer)

        Public Sub New()
            mGrid.SetBinding(ItemsControl.ItemsSourceProperty, "Materials.AsObservableCollection")
            mGrid.AddColumn("Name", "Name")
            mGrid.AddColumn("Amount", "Amount")
            mGrid.AddColumn("Unit", "AmountUnit")
            mGrid.AddColumn("MW (g/mol)", "Molweight")
            mGrid.AddColumn("Molarity", "Molarity")
            mGrid.AddColumn("Density (g/mL)", "Density")
            mGrid.AddColumn("Price (/kg)", "Price")
            mGrid.AddColumn("CAS No.", "CASNo")
            mGrid.AddColumn("Source", "Source", True)
            AddHandler mGrid.SelectionChanged, Sub() If Not IsUpdating AndAlso TypeOf mGrid.SelectedItem Is Material Then CurrentMaterial = mGrid.SelectedItem
            AddHandler DataContextChanged, Sub() CurrentMaterial = If(Op?.Materials.AsObservableCollection.FirstOrDefault, Op?.ParentStep?.StartingMaterial)

            mButtons = NewRow(NewButton("Add material", Sub() Op?.Materials.Add("")),
                              NewButton("Density ...", AddressOf AskDensity),
                              NewButton("Add to price list", Sub() If Mtl() IsNot Nothing Then RaiseEvent RequestAddToPriceList(Me, Mtl)),
                              NewButton("Locate material", Sub() If Mtl() IsNot Nothing Then RaiseEvent RequestLocateMaterial(Me, Mtl)),
                              NewButton("Disposal ...", Sub() If Mtl() IsNot Nothing Then RaiseEvent RequestShowDisposalDlg(Me, Mtl, -1)),
                              NewButton("Delete operation", AddressOf DeleteOperation))
            mButtons.IsEnabled = False
            DockPanel.SetDock(mButtons, Dock.Top)
            Dim panel As New DockPanel
            panel.Children.Add(mButtons)
            panel.Children.Add(mGrid)
            Content = panel
        End Sub

        Private ReadOnly Property Op As Operation
            Get
                Return TryCast(DataContext, Operation)
            End Get
        End Property

        ''' <summary>CurrentMaterial when it belongs to the bound operation.</summary>
        Private Function Mtl() As Material
            Return If(CurrentMaterial IsNot Nothing AndAlso CurrentMaterial.ParentOperation Is Op, CurrentMaterial, Nothing)
        End Function

        Public Sub ActivateControls()
            mButtons.IsEnabled = True
        End Sub

        ''' <summary>True while the mouse is over the buttons, which need no committed row.</summary>
        Public ReadOnly Property IsMouseOverNoValdiationItem As Boolean
            Get
                Return mButtons.IsMouseOver
            End Get
        End Property

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return mGrid.HasErrors
            End Get
        End Property

        Public Sub CommitTablEdit()
            mGrid.CommitEdit(DataGridEditingUnit.Row, True)
        End Sub

        Public Function ValidateCurrentRow() As Boolean
            Return mGrid.CommitRow()
        End Function

        ''' <summary>Starts editing the first cell, adding an empty row when there is none.</summary>
        Public Sub BeginFirstCellEdit()
            If Op Is Nothing Then Return
            If Op.Materials.Count = 0 Then Op.Materials.Add("")
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(
                Sub()
                    If mGrid.Items.Count = 0 Then Return
                    WPFHelper.SelectCell(mGrid, 0, 0)
                    mGrid.BeginEdit()
                End Sub))
        End Sub

        Private Sub AskDensity()
            If Mtl() Is Nothing Then Return
            Dim density As Single
            RaiseEvent RequestDensity(Me, Mtl.Name, density)
            If density > 0 Then Mtl.Density = density
        End Sub

        Private Sub DeleteOperation()
            If Op Is Nothing OrElse Op.ParentStep.Operations.Count < 2 Then Return
            Dim stp = Op.ParentStep
            Op.Delete()
            RaiseEvent OperationDeleted(Me, stp)
            stp.Operations(1).IsSelected = True
        End Sub
    End Class
End Namespace
