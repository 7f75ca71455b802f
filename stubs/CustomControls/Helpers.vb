' Stand-ins for the small helpers of the control library "CustomControls": MinimalToolBar,
' NumericTextBox, WPFHelper, DecimalSeparatorConv, and EditGrid (the grid the panels share).
Namespace BririVel.ChemProject.CustomControls

    ''' <summary>A row of the buttons given in XAML; Items(i) is the i-th button.</summary>
    Public Class MinimalToolBar
        Inherits ItemsControl

        Public Sub New()
            Dim row As New FrameworkElementFactory(GetType(StackPanel))
            row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)
            ItemsPanel = New ItemsPanelTemplate(row)
        End Sub
    End Class

    ''' <summary>A TextBox for a number: Value parses Text in the current culture, NaN when it is no number.</summary>
    Public Class NumericTextBox
        Inherits TextBox

        Public Property Value As Double
            Get
                Dim v As Double
                Return If(Double.TryParse(Text, NumberStyles.Float, CultureInfo.CurrentCulture, v), v, Double.NaN)
            End Get
            Set(value As Double)
                Text = If(Double.IsNaN(value), "", value.ToString(CultureInfo.CurrentCulture))
            End Set
        End Property
    End Class

    Public NotInheritable Class WPFHelper
        ''' <summary>Returns once the dispatcher has run everything queued above the given priority.</summary>
        Public Shared Sub WaitForPriority(priority As DispatcherPriority)
            Dispatcher.CurrentDispatcher.Invoke(New Action(AddressOf Idle), priority)
        End Sub

        Private Shared Sub Idle()
        End Sub

        ''' <summary>Makes the cell (row, column) current, selected and focused.</summary>
        Public Shared Sub SelectCell(grid As DataGrid, row As Integer, column As Integer)
            Dim item = grid.Items(row)
            Dim col = grid.Columns(column)
            grid.ScrollIntoView(item, col)
            grid.UpdateLayout()
            grid.CurrentCell = New DataGridCellInfo(item, col)
            If grid.SelectionUnit = DataGridSelectionUnit.FullRow Then
                grid.SelectedItem = item
            Else
                grid.SelectedCells.Clear()
                grid.SelectedCells.Add(grid.CurrentCell)
            End If
            Dim cell = TryCast(col.GetCellContent(item)?.Parent, DataGridCell)
            If cell IsNot Nothing Then cell.Focus() Else grid.Focus()
        End Sub
    End Class

    ''' <summary>Shows a number as text and reads back a number typed with '.' or ',' as decimal separator.</summary>
    Public Class DecimalSeparatorConv
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return String.Format(CultureInfo.CurrentCulture, "{0}", value)
        End Function

        ''' <summary>A Single (the volume limits are Single); blank gives 0, no number gives UnsetValue.</summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Dim text = CStr(value)?.Trim.Replace(",", ".")
            If String.IsNullOrEmpty(text) Then Return 0.0F
            Dim v As Single
            If Single.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return DependencyProperty.UnsetValue
        End Function
    End Class

    ''' <summary>A DataGrid of text columns that counts its validation errors.</summary>
    Friend Class EditGrid
        Inherits DataGrid

        Private mErrors As Integer

        Public Sub New()
            AutoGenerateColumns = False
            CanUserAddRows = False
            [AddHandler](Validation.ErrorEvent, New EventHandler(Of ValidationErrorEventArgs)(
                Sub(s, e) mErrors = Math.Max(0, mErrors + If(e.Action = ValidationErrorEventAction.Added, 1, -1))))
        End Sub

        Protected Overrides Sub OnItemsSourceChanged(oldValue As IEnumerable, newValue As IEnumerable)
            MyBase.OnItemsSourceChanged(oldValue, newValue)
            mErrors = 0
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return mErrors > 0
            End Get
        End Property

        Public Sub AddColumn(header As String, path As String, Optional isReadOnly As Boolean = False)
            Columns.Add(New DataGridTextColumn With {.Header = header, .IsReadOnly = isReadOnly,
                        .Binding = New Binding(path) With {.ValidatesOnExceptions = True, .NotifyOnValidationError = True}})
        End Sub

        ''' <summary>Commits the edited row; False when it has errors.</summary>
        Public Function CommitRow() As Boolean
            Return CommitEdit(DataGridEditingUnit.Row, True) AndAlso Not HasErrors
        End Function
    End Class

    ''' <summary>Builders for the plain panels.</summary>
    Friend Module Ui
        Public Function NewButton(text As String, click As Action) As Button
            Dim b As New Button With {.Content = text, .Margin = New Thickness(2), .Padding = New Thickness(6, 1, 6, 1)}
            AddHandler b.Click, Sub() click()
            Return b
        End Function

        ''' <summary>Every step of the synthesis, branch by branch.</summary>
        Public Function AllSteps(syn As Synthesis) As IEnumerable(Of SynStep)
            If syn Is Nothing Then Return {}
            Return syn.Branches.AsObservableCollection.SelectMany(Function(b) b.Steps.AsObservableCollection)
        End Function

        Public Function NewRow(ParamArray items As UIElement()) As WrapPanel
            Dim p As New WrapPanel
            For Each i In items
                p.Children.Add(i)
            Next
            Return p
        End Function
    End Module
End Namespace
