' Stand-in for the reaction drawing editor. No drawing: a small window asks for the reactant and
' product (name, molecular weight) and gives back the plain reaction XML described in SketchResults.
Namespace BririVel.BririVelDraw
    Public Class DrawingEditor

        Public Property DialogProperties As New EditorOptions

        ''' <summary>The key and second argument are not used by this stand-in.</summary>
        Public Sub New(licenseKey As String, s As String)
        End Sub

        ''' <summary>The sketch in rxnXml, or Nothing for an empty or invalid one.</summary>
        Public Shared Function GetSketchInfo(rxnXml As String) As SketchResults
            Return SketchResults.Parse(rxnXml)
        End Function

        ''' <summary>
        ''' Shows the reaction window prefilled from rxnXml, modal to owner (a Window) or to the active
        ''' window. Returns the entered sketch, or Nothing on cancel.
        ''' </summary>
        Public Function DisplayDialog(rxnXml As String, owner As Object) As SketchResults
            Dim seed = If(GetSketchInfo(rxnXml), New SketchResults(New SketchMolecule, New SketchMolecule))
            Dim panel As New StackPanel With {.Margin = New Thickness(8)}
            Dim reactName = AddRow(panel, "Reactant", seed.Reactants.First)
            Dim prodName = AddRow(panel, "Product", seed.Products.First)
            Dim reactMw As TextBox = reactName.Tag, prodMw As TextBox = prodName.Tag

            Dim win As New Window With {.Title = "Reaction", .Content = panel, .ShowInTaskbar = False,
                                        .Owner = If(TryCast(owner, Window), Application.Current?.Windows.OfType(Of Window).FirstOrDefault(Function(w) w.IsActive))}
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 70, .Margin = New Thickness(4)}
            Dim cancel As New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 70, .Margin = New Thickness(4)}
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(ok)
            buttons.Children.Add(cancel)
            panel.Children.Add(buttons)
            AddHandler ok.Click, Sub()
                                     If reactName.Text.Trim = "" OrElse prodName.Text.Trim = "" OrElse
                                        MolWeight(reactMw.Text) <= 0 OrElse MolWeight(prodMw.Text) <= 0 Then
                                         MessageBox.Show(win, "Please enter the reactant and the product, each with a molecular weight above 0.", "Reaction")
                                     Else
                                         win.DialogResult = True
                                     End If
                                 End Sub

            With DialogProperties
                If .DialogSize.IsEmpty Then
                    win.SizeToContent = SizeToContent.WidthAndHeight
                Else
                    win.Width = .DialogSize.Width
                    win.Height = .DialogSize.Height
                End If
                If .DialogPosition.IsEmpty Then
                    win.WindowStartupLocation = If(win.Owner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)
                Else
                    win.Left = .DialogPosition.X
                    win.Top = .DialogPosition.Y
                End If
                If .DialogIsMaximized Then win.WindowState = WindowState.Maximized
            End With
            ' Bounds are kept on closing; after it they are empty.
            AddHandler win.Closing, Sub()
                                        DialogProperties.DialogIsMaximized = (win.WindowState = WindowState.Maximized)
                                        Dim r = win.RestoreBounds
                                        DialogProperties.DialogPosition = New System.Drawing.Point(CInt(r.Left), CInt(r.Top))
                                        DialogProperties.DialogSize = New System.Drawing.Size(CInt(r.Width), CInt(r.Height))
                                    End Sub
            If win.ShowDialog() <> True Then Return Nothing
            Return New SketchResults(New SketchMolecule With {.Name = reactName.Text.Trim, .Molweight = MolWeight(reactMw.Text)},
                                     New SketchMolecule With {.Name = prodName.Text.Trim, .Molweight = MolWeight(prodMw.Text)})
        End Function

        ''' <summary>Adds "label, name box, MW box"; returns the name box, whose Tag is the MW box.</summary>
        Private Shared Function AddRow(panel As StackPanel, label As String, m As SketchMolecule) As TextBox
            Dim row As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(0, 0, 0, 6)}
            Dim name As New TextBox With {.Text = m.Name, .Width = 200, .Margin = New Thickness(0, 0, 6, 0)}
            Dim mw As New TextBox With {.Text = If(m.Molweight > 0, m.Molweight.ToString("0.00"), ""), .Width = 80}
            name.Tag = mw
            row.Children.Add(New TextBlock With {.Text = label, .Width = 70, .VerticalAlignment = VerticalAlignment.Center})
            row.Children.Add(name)
            row.Children.Add(New TextBlock With {.Text = "MW", .Margin = New Thickness(0, 0, 4, 0), .VerticalAlignment = VerticalAlignment.Center})
            row.Children.Add(mw)
            panel.Children.Add(row)
            Return name
        End Function

        ''' <summary>The typed molecular weight (current culture), or 0 when it is not a number.</summary>
        Private Shared Function MolWeight(text As String) As Single
            Dim v As Single
            Return If(Single.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, v), v, 0)
        End Function
    End Class
End Namespace
