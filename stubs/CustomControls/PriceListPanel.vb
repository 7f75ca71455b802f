' Stand-in for the control library's price panel: the price lists of PriceManager in a grid, and an
' import of entries from another price list file.
Namespace BririVel.ChemProject.CustomControls
    Public Class PriceListPanel
        Inherits UserControl

        Private ReadOnly mGrid As New EditGrid
        Private ReadOnly mLists As New ComboBox With {.Width = 150, .ItemsSource = {"Main", "Additional", "Draft"}}
        Private mManager As PriceInterface

        Public Event ImportError(sender As Object, errorMessage As String)

        Public Sub New()
            mGrid.AddColumn("Name", "Name")
            mGrid.AddColumn("CAS No.", "CASNo")
            mGrid.AddColumn("Density (g/mL)", "Density")
            mGrid.AddColumn("Price (/kg)", "Price")
            AddHandler mLists.SelectionChanged, Sub() mGrid.ItemsSource = Shown()?.Entries
            Dim bar = NewRow(mLists, NewButton("Import ...", AddressOf Import))
            DockPanel.SetDock(bar, Dock.Top)
            Dim panel As New DockPanel
            panel.Children.Add(bar)
            panel.Children.Add(mGrid)
            Content = panel
        End Sub

        Public Property PriceManager As PriceInterface
            Get
                Return mManager
            End Get
            Set(value As PriceInterface)
                mManager = value
                mGrid.ItemsSource = Nothing
                mLists.SelectedIndex = -1
                mLists.SelectedIndex = 0
            End Set
        End Property

        ''' <summary>The list chosen in the combo box.</summary>
        Private Function Shown() As PriceList
            If mManager Is Nothing Then Return Nothing
            Return {mManager.PrimaryPrices, mManager.SecondaryPrices, mManager.DraftPrices}.ElementAtOrDefault(mLists.SelectedIndex)
        End Function

        ''' <summary>The price list in the file, or Nothing when it can't be read.</summary>
        Public Function OpenPriceData(path As String, role As PriceList.PriceDBRole) As PriceList
            Try
                Return New PriceList(path, role)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Sub CommitTableEdits()
            mGrid.CommitEdit(DataGridEditingUnit.Row, True)
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return mGrid.HasErrors
            End Get
        End Property

        Public Function ValidateCurrentRow() As Boolean
            Return mGrid.CommitRow()
        End Function

        Public Sub ScrollToCurrentItem()
            If mGrid.CurrentItem IsNot Nothing Then mGrid.ScrollIntoView(mGrid.CurrentItem)
        End Sub

        ''' <summary>Adds the entries of a .prc file that the shown list lacks; raises ImportError when it can't be read.</summary>
        Private Sub Import()
            Dim target = Shown()
            If target Is Nothing Then Return
            Dim dlg As New Microsoft.Win32.OpenFileDialog With {.Filter = "Price Lists (*.prc)|*.prc"}
            If dlg.ShowDialog() <> True Then Return
            Try
                For Each e In New PriceList(dlg.FileName, PriceList.PriceDBRole.Draft).Entries
                    If target.FindEntry(e.Name, e.CASNo) Is Nothing Then target.Entries.Add(e)
                Next
            Catch ex As Exception
                RaiseEvent ImportError(Me, dlg.FileName & ": " & ex.Message)
            End Try
        End Sub
    End Class
End Namespace
