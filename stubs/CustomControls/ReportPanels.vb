' Stand-ins for the control library's result, analysis, comparison and document panels: plain
' lists of the synthesis' step totals and files, with the members the app calls.
Namespace BririVel.ChemProject.CustomControls

    ''' <summary>The step totals of SourceSynthesis in a grid.</summary>
    Public Class ResultReports
        Inherits UserControl

        Private ReadOnly mGrid As New EditGrid With {.IsReadOnly = True}
        Private ReadOnly mWarnings As New TextBlock With {.Margin = New Thickness(4)}

        Public Property ShowMissingDataWarnings As Boolean
        Public Property SourceSynthesis As Synthesis

        Public Sub New()
            mGrid.AddColumn("Branch", "ParentBranch.Name")
            mGrid.AddColumn("Step", "Name")
            mGrid.AddColumn("Mass (g)", "TotalMass")
            mGrid.AddColumn("Volume (mL)", "TotalVolume")
            mGrid.AddColumn("Cost", "TotalCost")
            DockPanel.SetDock(mWarnings, Dock.Top)
            Dim panel As New DockPanel
            panel.Children.Add(mWarnings)
            panel.Children.Add(mGrid)
            Content = panel
        End Sub

        Public Sub CreateDefaultReport()
            UpdateCurrentReport()
        End Sub

        ''' <summary>Computes the totals again and shows them.</summary>
        Public Sub UpdateCurrentReport()
            If SourceSynthesis Is Nothing Then Return
            SourceSynthesis.CalculateTotals()
            mGrid.ItemsSource = AllSteps(SourceSynthesis).ToList
            mWarnings.Text = If(ShowMissingDataWarnings, MissingDataText(SourceSynthesis), "")
        End Sub

        ''' <summary>Shows the values again, e.g. after prices changed.</summary>
        Public Sub RefreshReadonlyBindings()
            UpdateCurrentReport()
        End Sub

        Friend Shared Function MissingDataText(syn As Synthesis) As String
            Return String.Format("Materials lacking a density: {0}   Operations without a time: {1}",
                                 syn.MissingDensityVolumeMaterials.Count, syn.MissingOpTimes.Count)
        End Function
    End Class

    ''' <summary>The step totals as text, the missing-data flags, and where a material is used.</summary>
    Public Class ChartAnalysisPanel
        Inherits UserControl

        Private ReadOnly mText As New TextBlock With {.Margin = New Thickness(4)}
        Private ReadOnly mUses As New ListBox With {.MinHeight = 80}

        Public Property CurrSynthesis As Synthesis
        Public Property HasMissingVolDensities As Boolean
        Public Property HasMissingOpTimes As Boolean

        Public Event RequestDrillToOperation(sender As Object, reqOperation As Operation, reqMaterial As Material)

        Public Sub New()
            Dim panel As New StackPanel
            panel.Children.Add(mText)
            panel.Children.Add(New Label With {.Content = "Uses of the located material:"})
            panel.Children.Add(mUses)
            panel.Children.Add(NewRow(NewButton("Go to operation", AddressOf DrillToOperation)))
            Content = New ScrollViewer With {.Content = panel}
        End Sub

        Public Sub UpdateCharts()
            If CurrSynthesis Is Nothing Then Return
            CurrSynthesis.CalculateTotals()
            Dim lines = AllSteps(CurrSynthesis).Select(Function(s) String.Format("{0} / {1}: {2:0.##} g, {3:0.##} mL, cost {4:0.##}",
                                                                                     s.ParentBranch.Name, s.Name, s.TotalMass, s.TotalVolume, s.TotalCost)).ToList
            If HasMissingVolDensities Then lines.Add("Some volumes lack a density: totals are incomplete.")
            If HasMissingOpTimes Then lines.Add("Some operations have no time.")
            mText.Text = String.Join(vbNewLine, lines)
        End Sub

        ''' <summary>Lists the materials of that name and source in the synthesis.</summary>
        Public Sub LocateMaterial(name As String, source As String)
            mUses.Items.Clear()
            For Each stp In AllSteps(CurrSynthesis)
                For Each op In stp.Operations.AsObservableCollection
                    For Each mtl In op.Materials.AsObservableCollection.Where(Function(m) m.Name = name AndAlso m.Source = source)
                        mUses.Items.Add(New ListBoxItem With {.Content = stp.ParentBranch.Name & " / " & stp.Name & " / " & op.Name, .Tag = mtl})
                    Next
                Next
            Next
            If mUses.Items.Count > 0 Then mUses.SelectedIndex = 0
        End Sub

        Private Sub DrillToOperation()
            Dim mtl = TryCast(TryCast(mUses.SelectedItem, ListBoxItem)?.Tag, Material)
            If mtl IsNot Nothing Then RaiseEvent RequestDrillToOperation(Me, mtl.ParentOperation, mtl)
        End Sub
    End Class

    ''' <summary>The synthesis files compared with the current one.</summary>
    Public Class ComparisonPanel
        Inherits UserControl

        Private ReadOnly mFiles As New ListBox With {.MinHeight = 80}
        Private ReadOnly mCurrent As New TextBlock With {.Margin = New Thickness(4)}
        Private mPaths As New StringCollection
        Private mProperties As New StringCollection

        ''' <summary>Paths of the compared .synt files (never Nothing).</summary>
        Public Property CompareSynthPathColl As StringCollection
            Get
                Return mPaths
            End Get
            Set(value As StringCollection)
                mPaths = If(value, New StringCollection)
                ShowFiles()
            End Set
        End Property

        ''' <summary>Names of the compared properties (never Nothing).</summary>
        Public Property ComparisonProperties As StringCollection
            Get
                Return mProperties
            End Get
            Set(value As StringCollection)
                mProperties = If(value, New StringCollection)
            End Set
        End Property

        Public Property LastCompareOpenDirPath As String = ""

        Public Sub New()
            Dim panel As New StackPanel
            panel.Children.Add(mCurrent)
            panel.Children.Add(mFiles)
            panel.Children.Add(NewRow(NewButton("Add file ...", AddressOf AddFile),
                                      NewButton("Remove file", AddressOf RemoveFile)))
            Content = panel
        End Sub

        Public Sub UpdateCurrentSynthesis(syn As Synthesis)
            mCurrent.Text = "Current synthesis: " & If(syn Is Nothing, "", syn.Name)
        End Sub

        Private Sub ShowFiles()
            mFiles.ItemsSource = mPaths.Cast(Of String).ToList
        End Sub

        Private Sub RemoveFile()
            mPaths.Remove(CStr(mFiles.SelectedItem))
            ShowFiles()
        End Sub

        Private Sub AddFile()
            Dim dlg As New Microsoft.Win32.OpenFileDialog With {.Filter = "ChemProject Files (*.synt)|*.synt", .InitialDirectory = LastCompareOpenDirPath}
            If dlg.ShowDialog() <> True Then Return
            If Not mPaths.Contains(dlg.FileName) Then mPaths.Add(dlg.FileName)
            LastCompareOpenDirPath = IO.Path.GetDirectoryName(dlg.FileName)
            ShowFiles()
        End Sub
    End Class

    ''' <summary>The files in the synthesis' working folder.</summary>
    Public Class DocStorePanel
        Inherits UserControl

        Private ReadOnly mFiles As New ListBox
        Private mSyn As Synthesis

        Public Sub New()
            Content = mFiles
        End Sub

        Public Property CurrSynthesis As Synthesis
            Get
                Return mSyn
            End Get
            Set(value As Synthesis)
                mSyn = value
                mFiles.ItemsSource = If(mSyn Is Nothing OrElse Not IO.Directory.Exists(mSyn.TempFolderPath), Nothing,
                                        IO.Directory.GetFiles(mSyn.TempFolderPath).Select(Function(f) IO.Path.GetFileName(f)).ToList)
            End Set
        End Property
    End Class
End Namespace
