' Runs the main window of a WPF editor for a synthesis made of branches, steps, operations and
' materials, and hosts tabs for source editing, analysis charts, reports, comparison, a document
' store and price lists. The current synthesis lives in gSyn. Whenever it is replaced by a new,
' opened or imported synthesis, it is handed to the tree, the chart panel, the document store, the
' reports, the comparison panel and the price manager, and the tree is rebound. Startup runs in a
' fixed order. The constructor disables the editing UI, Loaded prepares settings and recent files,
' and ContentRendered restores editor options, opens the three price lists and may open a file
' from the command line. Closing asks about unsaved work, writes settings back and removes the
' synthesis temp folder. Most editing paths first call OKtoContinue and PromptSaveChanges, so a
' materials table with errors or a declined save prompt leaves the current synthesis untouched.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports BririVel.BririVelDraw
Imports BririVel.ChemProject.CustomControls
Imports BririVel.ChemProject.DocumentStorage
Imports BririVel.ChemProject.PriceLists
Imports BririVel.ChemProject.SynthesisElements
Imports AboutDialogs
Imports LicenseManager = App.Licensing.LicenseManager
Imports ChemProject.RunsPerStepWindows
Imports Dialogs.Density
Imports Dialogs.WasteGroup
Imports ImportDialogs
Imports OperationDialogs
Imports StepDialogs

Namespace ChemProjectUi
''' <summary>
''' Code-behind of the XAML window; the fields below are the state shared by all handlers, and gSyn
''' and mPrcManager are declared WithEvents so the Handles clauses further down can receive their
''' events.
''' </summary>
Class MainWindow

    'MainWindow holds main instance of synthesis and reciever for project-wide events
    Private WithEvents gSyn As Synthesis
    ''' <summary>
    ''' Created with the window but only filled with price lists in ContentRendered; its
    ''' RequestPriceListSel event is answered by SelectPriceList.
    ''' </summary>
    Private WithEvents mPrcManager As New PriceInterface
    ''' <summary>
    ''' Created in MainWindow_Loaded from the stored list and written back to the settings in
    ''' MainWindow_Closing.
    ''' </summary>
    Private mRecentFilesMgr As RecentFilesList
    ''' <summary>
    ''' Created in ContentRendered from the stored editor settings and passed into every step
    ''' dialog; several dialog paths replace it with the options the dialog returns.
    ''' </summary>
    Private mCbDrawProperties As EditorOptions

#Region " Window Loading "

    ''' <summary>
    ''' InitializeComponent must run first, because every named control used below exists only after
    ''' it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        ' Links the tree to the materials panel it works with.
        synthTree.MaterialsPanel = matPanel

        'disable display of certain panel's elements until synthesis is loaded
        matPanel.IsEnabled = False
        ' These stay disabled until EnableSourcePanels runs after a synthesis is created or
        ' opened.
        stpPanel.IsEnabled = False
        synthTree.IsEnabled = False

        'disable all UI elements which are useless while no synthesis file is loaded
        For i = 3 To tbrMain.Items.Count - 1
            ' Toolbar items at index 0 to 2 stay usable so a synthesis can be created or opened;
            ' EnableSourcePanels re-enables from the same index 3.
            tbrMain.Items(i).IsEnabled = False
        Next
        ' Switched back on after the loop, in case the help button sits at index 3 or higher.
        btnHelp.IsEnabled = True

        For i = 1 To sectionsTab.Items.Count - 1
            ' Only the first tab stays enabled; EnableSourcePanels re-enables the others from
            ' index 1.
            sectionsTab.Items(i).isenabled = False
        Next

        ' Re-enabled after the loop because price lists can be edited without any synthesis
        ' loaded.
        pricesTab.IsEnabled = True

        'hide buttons from being visible
        btnAddBranch.Visibility = Windows.Visibility.Collapsed
        ' Both add buttons only appear once EnableSourcePanels runs.
        btnAddStep.Visibility = Windows.Visibility.Collapsed

        'hide demo label
        lblDemo.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Runs before ContentRendered: it upgrades user settings on first start, seeds or loads the
    ''' recent-files list, builds the recent-files menu and starts an automatic update check.
    ''' </summary>
    Private Sub MainWindow_Loaded() Handles Me.Loaded
        Dim boolSetDefaultRecentFiles As Boolean = False

        '****** 1. Initialize main Settings
        With My.Settings
            ' SettingIsNew is true only in a fresh settings store; Upgrade copies values over from
            ' an earlier store, and the flag is cleared and saved so this block runs once.
            If .SettingIsNew = True Then
                ' Remembers the first run for the install report below.
                boolSetDefaultRecentFiles = True
                .Upgrade()
                .SettingIsNew = False
                .Save()
            End If
        End With

        'report installation if settings are new
        If boolSetDefaultRecentFiles = True Then
            ' After Upgrade, a missing RecentFiles value means nothing came across, so
            ' ReportInstall gets True; any carried-over list gives False.
            If IsNothing(My.Settings.RecentFiles) Then
                LicenseManager.ReportInstall(True)
            Else
                LicenseManager.ReportInstall(False)
            End If
        End If

        '****** 2. Initialize file related stuff
        Synthesis.CleanUpV4TempFolders()
        ' Nothing when no list has ever been saved, which happens on a first start with no
        ' upgraded settings.
        Dim storedRecentFiles As Collections.Specialized.StringCollection = My.Settings.RecentFiles
        ' Without a stored list, a new one is seeded with the demo sample and saved at once, so
        ' later starts take the Else branch.
        If IsNothing(storedRecentFiles) Then
            Dim newSampleStringList As New Collections.Specialized.StringCollection
            'check if demo data file exists
            Dim sampleFile As String = GetSampleDataFolder() & "\DemoSample.synt"
            ' The demo file is added only if it is present, so the seeded list can be empty.
            If IO.File.Exists(sampleFile) Then newSampleStringList.Add(sampleFile)

            mRecentFilesMgr = New RecentFilesList(newSampleStringList)
            My.Settings.RecentFiles = newSampleStringList
            My.Settings.Save()
        Else
            'create recent files utility
            mRecentFilesMgr = New RecentFilesList(storedRecentFiles)
        End If
        ' Caps the list at ten entries.
        mRecentFilesMgr.SetMaxNumOfEntries(10)
        ' Points the manager's last file path at the same demo sample location used for seeding.
        mRecentFilesMgr.SetLastFilePath(GetSampleDataFolder() & "\DemoSample.synt")
        ' Rebuilds the recent-files menu from the manager's current list.
        PopulateRecentFiles()

        Dim updateCheck As New UpdateChecker
        ' The automatic check passes False; the menu command in ManualUpdateChecked uses a
        ' different call.
        updateCheck.CheckForUpdates(False)
    End Sub

    ''' <summary>
    ''' Reverses the constructor's disabling once a synthesis is present; it is called after a new
    ''' synthesis is created and after a file is opened.
    ''' </summary>
    Private Sub EnableSourcePanels()

        'enable panels
        'source panels
        matPanel.IsEnabled = True
        matPanel.ActivateControls()
        stpPanel.IsEnabled = True
        stpPanel.ActivateControls()
        synthTree.IsEnabled = True

        'enable all UI elements for editing a loaded file
        For i = 1 To sectionsTab.Items.Count - 1
            sectionsTab.Items(i).isenabled = True
        Next
        ' Re-enables the same toolbar range the constructor disabled, starting at index 3.
        For i = 3 To tbrMain.Items.Count - 1
            tbrMain.Items(i).IsEnabled = True
        Next

        ' Must follow the loop above, which has just re-enabled every toolbar item; without
        ' activation the two save buttons are switched off again.
        If Not LicenseManager.GetActivationState() Then
            btnSave.IsEnabled = False
            btnSaveAs.IsEnabled = False
        End If

        'show now buttons
        btnAddBranch.Visibility = Windows.Visibility.Visible
        btnAddStep.Visibility = Windows.Visibility.Visible

    End Sub

    ''' <summary>
    ''' Runs after the first render. It restores the comparison panel, report and draw-editor
    ''' options, repairs stored paths, opens the three price lists into the price manager, shows the
    ''' demo notice, and finally opens a synthesis passed on the command line.
    ''' </summary>
    Private Sub MainWindow_ContentRendered() Handles Me.ContentRendered
        'load potential pricelist location
        Dim primaryList As PriceList = Nothing
        Dim secondaryList As PriceList = Nothing
        Dim draftList As PriceList = Nothing
        With pnlComparison
            .CompareSynthPathColl = My.Settings.ComparePaths
            .ComparisonProperties = My.Settings.CompareTypes
            ' An empty stored path falls back to the comparison samples folder inside the sample
            ' data folder.
            If My.Settings.LastComparePath = "" Then
                .LastCompareOpenDirPath = GetSampleDataFolder() & "\Comparison Samples"
            Else
                .LastCompareOpenDirPath = My.Settings.LastComparePath
            End If
        End With
        ctrlReports.ShowMissingDataWarnings = My.Settings.ShowReportDataWarnings

        'create drawing options instance
        mCbDrawProperties = New EditorOptions
        ' Restores the draw editor's window geometry and last used paths from the settings.
        With mCbDrawProperties
            .DialogPosition = My.Settings.cbDrawEditorPosition
            .DialogSize = My.Settings.cbDrawEditorSize
            .DialogIsMaximized = My.Settings.cbDrawEditorMaximized
            .LastOpenFilePath = My.Settings.cbDrawEditorLastOpenPath
            .LastSaveFilePath = My.Settings.cbDrawEditorLastSavePath
            .LastSequenceStructPaneHeight = My.Settings.cbDrawLastSeqPaneHeight
        End With
        ' Sketches in the draw editor are validated for both a reactant and a product.
        mCbDrawProperties.SketchValidation = EditorOptions.SketchConditions.ReactantAndProduct
        ' The step panel gets this same instance, and MainWindow_Closing reads the values back
        ' from the step panel's instance.
        stpPanel.CbDrawProperties = mCbDrawProperties

        'use sample data folder for initial data
        Dim sampleFolder As String = GetSampleDataFolder()
        With My.Settings
            ' Each stored location that no longer exists is replaced by a location in the sample
            ' data folder, and the changes are saved at once.
            If Not IO.File.Exists(.PrimaryPricePath) Then
                .PrimaryPricePath = sampleFolder & "\Demo_Prices.prc"
            End If
            If Not IO.Directory.Exists(.LastComparePath) Then
                .LastComparePath = sampleFolder & "\Comparison Samples"
            End If
            If Not IO.Directory.Exists(.LastOpenPath) Then
                .LastOpenPath = sampleFolder & "\DemoSample.synt"
            End If
            If Not IO.Directory.Exists(.LastSavePath) Then
                .LastSavePath = sampleFolder & "\DemoSample.synt"
            End If
            .Save()
        End With


        'see if there is a previous pricelist defined that should be opened
        'attempt open of primary pricelist file
        Dim pricelistFile As String

        '1. Primary
        pricelistFile = My.Settings.PrimaryPricePath
        ' The same pattern follows for each list. An empty path gives an empty PriceList silently,
        ' while a stored path whose file is missing or cannot be opened shows a message and also
        ' gives an empty list. This means none of the three lists reaches the manager as Nothing,
        ' which MainWindow_Closing relies on when it reads their FilePath.
        If pricelistFile <> "" Then
            If My.Computer.FileSystem.FileExists(pricelistFile) Then
                primaryList = pnlPrices.OpenPriceData(pricelistFile, PriceList.PriceDBRole.Primary)
            End If
            ' Nothing here covers both cases: the file was missing, so OpenPriceData never ran, or
            ' OpenPriceData returned Nothing.
            If IsNothing(primaryList) Then
                MsgBox("The previous main pricelist could not " & vbNewLine &
                       "be opened at its former location!", MsgBoxStyle.Exclamation, " ChemProject")
                primaryList = New PriceList()
            End If
        Else
            primaryList = New PriceList()
        End If

        '2. Secondary
        pricelistFile = My.Settings.SecondaryPricePath
        ' Same handling as the primary list, but with an information icon instead of an
        ' exclamation mark.
        If pricelistFile <> "" Then
            If My.Computer.FileSystem.FileExists(pricelistFile) Then
                secondaryList = pnlPrices.OpenPriceData(pricelistFile, PriceList.PriceDBRole.Secondary)
            End If
            If IsNothing(secondaryList) Then
                secondaryList = New PriceList
                MsgBox("The previous ADDITIONAL pricelist could " & vbNewLine &
                       "not be opened at its former location!", MsgBoxStyle.Information, " ChemProject")
            End If
        Else
            secondaryList = New PriceList
        End If

        '3. Draft
        pricelistFile = My.Settings.TempPricePath
        ' Same handling again, for the draft list.
        If pricelistFile <> "" Then
            If My.Computer.FileSystem.FileExists(pricelistFile) Then
                draftList = pnlPrices.OpenPriceData(pricelistFile, PriceList.PriceDBRole.Draft)
            End If
            If IsNothing(draftList) Then
                draftList = New PriceList
                MsgBox("The previous TEMPORARY pricelist could " & vbNewLine &
                       "not be opened at its former location!", MsgBoxStyle.Information, " ChemProject")
            End If
        Else
            draftList = New PriceList
        End If

        'set Price Management Instance
        With mPrcManager
            .PrimaryPrices = primaryList
            .SecondaryPrices = secondaryList
            .DraftPrices = draftList
            ' gSyn is normally still Nothing at this point; each later new, opened or imported
            ' synthesis reassigns CurrentProject.
            .CurrentProject = gSyn
            ' Without a stored price save path, the desktop is used.
            .LastSavePath = If(My.Settings.LastPriceSavePath = "",
                               My.Computer.FileSystem.SpecialDirectories.Desktop,
                               My.Settings.LastPriceSavePath)
        End With

        'Set PriceManager for MatSourcePanel
        MatSourcePanel.PricesMgr = mPrcManager

        'show demo notice if program is not activated
        If Not LicenseManager.GetActivationState() Then
            ' A modal notice is shown for unactivated copies, followed by the demo label; clicking
            ' the label opens activation through InvokeDemoActivation.
            Dim demoNoticeView As New DemoNoticeDialog() With {
                .Owner = Me
            }
            demoNoticeView.ShowDialog()
            lblDemo.Visibility = Windows.Visibility.Visible
        Else
            lblDemo.Visibility = Windows.Visibility.Collapsed
        End If

        'open synthesis given if app was launched via file association
        Dim filePath() As String
        ' Element 0 is the program path, so a file opened through a file association arrives as
        ' element 1.
        filePath = System.Environment.GetCommandLineArgs()
        ' A first argument equal to "PriceList" is not treated as a synthesis file.
        If filePath.Length > 1 AndAlso filePath(1) <> "PriceList" Then
            ' Uses the default promptSave True; with gSyn still Nothing, PromptSaveChanges returns
            ' True without asking.
            LoadNewSynMain(filePath(1))
        End If

    End Sub

#End Region

    'verify that current state can be closed
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' A False result, for a declined or failed save, cancels the close. Otherwise the price
        ' lists are checked, settings are stored and the temp folder is removed.
        If PromptSaveChanges() = False Then
            e.Cancel = True
        Else
            'verify changes in pricelist managers
            PriceListCheck()

            'Save Draw editor options to user settings
            With stpPanel.CbDrawProperties
                ' Draw-editor options are read from the step panel's instance, the one
                ' ContentRendered assigned to it.
                My.Settings.cbDrawEditorPosition = .DialogPosition
                My.Settings.cbDrawEditorSize = .DialogSize
                My.Settings.cbDrawEditorMaximized = .DialogIsMaximized
                My.Settings.cbDrawEditorLastOpenPath = .LastOpenFilePath
                My.Settings.cbDrawEditorLastSavePath = .LastSaveFilePath
                My.Settings.cbDrawLastSeqPaneHeight = .LastSequenceStructPaneHeight
            End With

            'save program settings
            With My.Settings
                ' Stores the recent-files list, comparison state, price list locations and report
                ' setting for the next start.
                .RecentFiles = mRecentFilesMgr.GetRecentFiles()
                .CompareTypes = pnlComparison.ComparisonProperties
                .ComparePaths = pnlComparison.CompareSynthPathColl
                .LastComparePath = pnlComparison.LastCompareOpenDirPath
                ' The three price lists are never Nothing here, because ContentRendered always
                ' assigns an instance to each.
                .PrimaryPricePath = mPrcManager.PrimaryPrices.FilePath
                .SecondaryPricePath = mPrcManager.SecondaryPrices.FilePath
                .TempPricePath = mPrcManager.DraftPrices.FilePath
                .LastPriceSavePath = mPrcManager.LastSavePath
                .ShowReportDataWarnings = ctrlReports.ShowMissingDataWarnings
                .Save()
            End With

            'remove instance temp folder
            If Not IsNothing(gSyn) Then gSyn.RemoveInstanceTempFolder()
        End If
    End Sub

    'update the binding source of a focused text box 
    ' which would otherwise only be updated on LostKeyboardFocus
    Private Sub UpdateFocusedBindingSource()
        ' A TextBox commits its text to its binding only when it loses focus, so a value typed
        ' just before a save or close would otherwise be missed.
        Dim updateControl As Control = Keyboard.FocusedElement
        ' Only text boxes are handled; any other focused control is left alone.
        If Not IsNothing(updateControl) AndAlso TypeOf updateControl Is TextBox Then
            Dim updateBinding As BindingExpression =
                updateControl.GetBindingExpression(TextBox.TextProperty)
            If Not IsNothing(updateBinding) Then
                ' Only TwoWay bindings are pushed to their source; OneWay bindings have no source
                ' to update.
                If updateBinding.ParentBinding.Mode = BindingMode.TwoWay Then
                    updateBinding.UpdateSource()
                End If
            End If
        End If
    End Sub

    'commit or block pending edits in the material and price tables
    Private Sub CheckPendingEdits(sender As Object, e As RoutedEventArgs) Handles Me.PreviewMouseDown,
                                                                                  Me.PreviewMouseRightButtonUp
        ' Handles the window's tunnelling mouse events, so it runs before the clicked control.
        ' Marking the event handled stops the click, which keeps focus inside a table that still
        ' holds an invalid edit. Items the materials panel reports as exempt from validation pass
        ' through untouched.
        If matPanel.IsMouseOverNoValdiationItem = False Then
            ' Acts only when focus is inside the materials panel and the event's source is not the
            ' panel itself.
            If matPanel.IsKeyboardFocusWithin AndAlso e.Source IsNot matPanel Then
                If matPanel.HasErrors = True Then
                    ' A panel that already has errors swallows the click at once, without
                    ' committing anything.
                    e.Handled = True
                    Exit Sub
                End If
                ' The pending cell edit is committed first; the click is then blocked if the
                ' current row fails validation or the commit produced errors.
                matPanel.CommitTablEdit()
                e.Handled = Not matPanel.ValidateCurrentRow() OrElse matPanel.HasErrors
                Exit Sub
            End If
            ' The price panel follows a similar rule: commit, then validate the current row if
            ' there are no errors, or scroll to the offending row if there are. The click passes
            ' only without errors.
            If pnlPrices.IsKeyboardFocusWithin AndAlso e.Source IsNot pnlPrices Then
                With pnlPrices
                    .CommitTableEdits()
                    If Not .HasErrors Then
                        .ValidateCurrentRow()
                    Else
                        .ScrollToCurrentItem()
                    End If
                    e.Handled = .HasErrors
                End With
            End If
        End If
    End Sub

#Region " New and Close "

    ''' <summary>
    ''' Returns True when the current synthesis may be replaced or closed. Callers stop on False,
    ''' which leaves the open synthesis unchanged.
    ''' </summary>
    Private Function PromptSaveChanges() As Boolean
        'update the binding source of a focused text box
        UpdateFocusedBindingSource()

        'prompt for saving of unsaved changes
        If IsNothing(gSyn) OrElse Not LicenseManager.GetActivationState() Then
            ' No prompt is shown without a synthesis or in an unactivated copy, where the save
            ' buttons are disabled.
            Return True
        ElseIf gSyn.HasChanges() = True Then
            Select Case MsgBox("Would you like to save changes to the current project?  ",
                                MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, " ChemProject")
                Case MsgBoxResult.No
                    Return True
                Case MsgBoxResult.Yes
                    ' Saving is attempted only when the materials panel has no errors. False, also
                    ' for a cancelled or failed save, keeps the current synthesis open.
                    If OKtoContinue() = True Then
                        SaveSyn_Click()
                        ' The result is judged by HasChanges after the save. A cancelled Save As
                        ' dialog or a failed save leaves changes pending and gives False.
                        Return Not gSyn.HasChanges
                    Else
                        Return False
                    End If
                Case MsgBoxResult.Cancel
                    Return False
            End Select
            ' Reached only if the message box returns a value other than the three handled.
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Asks separately for each of the three price lists that has unsaved changes. The questions
    ''' are Yes/No only, so the close cannot be cancelled here, and No discards that list's changes.
    ''' </summary>
    Private Sub PriceListCheck()
        With mPrcManager

            'is there unsaved data in a pricelist?  
            If .PrimaryPrices.HasChanges = True Then
                Select Case MsgBox("Would you like to save the changes applied " & vbNewLine &
                                   "to your MAIN price list?",
                                    MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                    Case MsgBoxResult.Yes
                        .PrimaryPrices.Save()
                End Select
            End If
            If .SecondaryPrices.HasChanges = True Then
                Select Case MsgBox("Would you like to save the changes applied " & vbNewLine &
                                   "to your ADDITIONAL price list?",
                                    MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                    Case MsgBoxResult.Yes
                        .SecondaryPrices.Save()
                End Select
            End If
            If .DraftPrices.HasChanges = True Then
                Select Case MsgBox("Would you like to save the changes applied " & vbNewLine &
                                   "to your DRAFT price list?",
                                    MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
                    Case MsgBoxResult.Yes
                        .DraftPrices.Save()
                End Select
            End If
        End With

    End Sub

#End Region

#Region " Open and Import "

    'updates the list of recently open files in MainWindow.RecentFiles menu
    Private Sub PopulateRecentFiles()
        'create item to open a file first
        Dim item As New MenuItem
        ' The first menu entry opens the file dialog; RecentFileSelected recognises it by its
        ' "OpenFile" tag.
        With item
            .Header = "Open File ..."
            .Tag = "OpenFile"
        End With

        'create recent files menu from recent file list
        Dim RecentFileNames As List(Of String) = mRecentFilesMgr.GetRecentFileNames()
        ' Display names and full paths are read as parallel lists; the loop indexes both with the
        ' same i, so they must line up entry for entry.
        Dim RecentFiles As System.Collections.Specialized.StringCollection = mRecentFilesMgr.GetRecentFiles()
        With mnuRecentFiles
            ' The menu is cleared and rebuilt on every call, so repeated calls do not duplicate
            ' entries.
            .Items.Clear()
            .Items.Add(item)
            Dim SepLine As New Separator
            With SepLine
                .Margin = New Thickness(0, 2, 0, 2)
                .Padding = New Thickness(0)
            End With
            .Items.Add(SepLine)
            For i = 0 To RecentFiles.Count - 1
                item = New MenuItem
                With item
                    .Header = RecentFileNames(i)
                    .Tag = RecentFiles(i)
                    ' FindResource throws if no "ContextMenuItem" resource can be found from this
                    ' window.
                    .Template = Me.FindResource("ContextMenuItem")
                    ' Only long paths get a tooltip; a 55-character path gets one, while a
                    ' 30-character path does not.
                    If RecentFiles(i).Length > 40 Then .ToolTip = RecentFiles(i)
                End With
                .Items.Add(item)
            Next

            'use last item to give bottom margin
            .Items(.Items.Count - 1).margin = New Thickness(0, 0, 0, 3)
        End With
    End Sub

    ''' <summary>
    ''' Hooked from XAML, with no Handles clause. The menu item's Tag carries either the "OpenFile"
    ''' marker or a full file path.
    ''' </summary>
    Private Sub RecentFileSelected(sender As Object, e As RoutedEventArgs)
        Dim ReqFilePath As String = CType(e.Source, MenuItem).Tag
        If ReqFilePath = "OpenFile" Then
            ' Goes through the regular open dialog, which does its own checks and save prompt.
            OpenSyn_Click()
        Else
            ' Only a file that is no longer there is removed; a cancelled save prompt or an
            ' unreadable file keeps its entry.
            If LoadNewSynMain(ReqFilePath) = False AndAlso IO.File.Exists(ReqFilePath) = False Then
                MsgBox("Could not find the requested file at its original " & vbNewLine &
                        "location anymore!" & vbNewLine & vbNewLine &
                        "It will be removed from the recent files list.",
                        MsgBoxStyle.Exclamation, " ChemProject")
                ' The list and the menu are both refreshed, so the stale entry disappears right
                ' away.
                mRecentFilesMgr.RemoveFile(ReqFilePath)
                PopulateRecentFiles()
            End If
        End If
    End Sub

    Private Sub LoadNewSyn_Click() Handles btnNew.Click
        LoadNewSyn()
    End Sub

    ''' <summary>
    ''' Builds a new synthesis, either from the values typed in NewStepDialog or from an imported
    ''' experiment file. The current synthesis is given up only after the edit check, the save
    ''' prompt and a confirmed dialog.
    ''' </summary>
    Private Sub LoadNewSyn()
        If OKtoContinue() = False Then Exit Sub

        If PromptSaveChanges() = False Then Exit Sub

        'open interface to enter new main synthesis
        Dim newSynView As New NewStepDialog
        ' Set up as a new branch with no current step; the branch name is prefilled for the main
        ' branch.
        With newSynView
            .Owner = Me
            .SetDialogProperties(mCbDrawProperties)
            .SetCurrentStep(Nothing)
            .SetFirstStep(False)
            .SetNewBranch(True)
            .Title = " New Synthesis - Add First Step"
            .txtBranchName.Text = "Main Branch"
        End With

        If newSynView.ShowDialog() = True Then
            'switch to source view
            sectionsTab.SelectedItem = sourceTab
            ' Waits for the dispatcher to reach ContextIdle, so the tab switch is processed before
            ' the synthesis is built.
            WPFHelper.WaitForPriority(DispatcherPriority.ContextIdle)
            ' An empty import path means the synthesis is built from the dialog fields.
            If newSynView.GetImportFilePath() = "" Then

                'create from scratch
                gSyn = New Synthesis(newSynView.txtBranchName.Text, newSynView.txtStepName.Text,
                                     newSynView.txtReactName.Text,
                                     newSynView.GetReactantMolWeight(), newSynView.txtProdName.Text,
                                     newSynView.GetProductMolWeight(),
                                     newSynView.GetYield(), 1)
            Else
                'initialized from another experiment file
                If LoadInitialSynthesis(newSynView.GetImportFilePath(),
                        ExperimentImport.AdditionType.NewSynthesis,
                        newSynView.txtBranchName.Text) = False Then Exit Sub
                ' The collection indexers in this window are used 1-based: Steps(1) is the first
                ' step, while AsObservableCollection is indexed from 0.
                gSyn.Branches.AsObservableCollection.Last.Steps(1).Operations(1).IsSelected = True
            End If
            ' The first step of the first branch is the step that gets the sketch and the initial
            ' display.
            Dim mainStp As SynStep = gSyn.Branches(1).Steps(1)
            ' Only a synthesis built from scratch takes the dialog's sketch; on import,
            ' LoadInitialSynthesis sets the sketch itself.
            If newSynView.GetImportFilePath() = "" Then mainStp.RxnSketchXML = newSynView.GetReactionXml()

            'select operation material list as display item
            Dim mainOp As Operation = mainStp.Operations.AsObservableCollection.First
            matPanel.DataContext = mainOp
            stpPanel.DataContext = mainStp
            mainOp.IsSelected = True

            'show tree
            synthTree.DataContext = Nothing
            ' Resetting to Nothing first makes the tree rebind, even when the new context could be
            ' the same reference.
            synthTree.DataContext = gSyn

            'link manager's project instance to current synthesis
            mPrcManager.CurrentProject = gSyn

            'pass instance of current project to panels
            chartPanel.CurrSynthesis = gSyn
            pnlDocStore.CurrSynthesis = gSyn
            ctrlReports.SourceSynthesis = gSyn
            ctrlReports.CreateDefaultReport()

            'update current synthesis in comparison view
            pnlComparison.UpdateCurrentSynthesis(gSyn)

            'set current draw editor options
            mCbDrawProperties = newSynView.GetDialogProperties()
            ' Only now are the source panels and the rest of the toolbar and tabs unlocked.
            EnableSourcePanels()          'enable source panels

            'switch to source view
            sourceTab.IsSelected = True   'switch to source view

            'allow editing of material list
            If newSynView.GetImportFilePath() = "" Then
                ' Only a synthesis built from scratch starts editing in the first material cell;
                ' an import already fills the list.
                matPanel.BeginFirstCellEdit()
            End If


            'set title
            Title = "ChemProject  -  untitled"
        End If

    End Sub

    ''' <summary>
    ''' Runs the edit check and save prompt itself, then calls LoadNewSynMain with promptSave False
    ''' so the user is not asked twice.
    ''' </summary>
    Private Sub OpenSyn_Click()
        If OKtoContinue() = False Then Exit Sub

        If PromptSaveChanges() = False Then Exit Sub

        Dim OpenSynDial As New Microsoft.Win32.OpenFileDialog

        'configure open file dialog box
        With OpenSynDial
            .Title = "Open Synthesis"
            .FileName = ""
            ' Starts in the folder of the last opened synthesis, which LoadNewSynMain updates
            ' after each successful load.
            .InitialDirectory = My.Settings.LastOpenPath
            .Filter = "ChemProject Files (*.synt)|*.synt"
            .FilterIndex = 1
            .RestoreDirectory = False
        End With

        ' Show open file dialog box
        If OpenSynDial.ShowDialog = True Then
            Dim FileToOpen As String = OpenSynDial.FileName

            LoadNewSynMain(FileToOpen, False)
        End If

    End Sub

    Private Function LoadNewSynMain(FilePath As String, Optional promptSave As Boolean = True) As Boolean
        ' Checks run in order: valid edits, the save prompt (unless the caller has asked it), file
        ' existence, path validity, demo restriction, then parsing. Each early return leaves the
        ' current synthesis in place.
        If Not OKtoContinue() Then Return False
        If promptSave AndAlso Not PromptSaveChanges() Then Return False
        Dim fInfo As IO.FileInfo
        If IO.File.Exists(FilePath) = False Then Return False
        Try
            ' Building the FileInfo serves as a path validity check; a path it rejects returns
            ' False.
            fInfo = New IO.FileInfo(FilePath)
        Catch
            Return False
        End Try
        ' An unactivated copy may open only the demo sample. Any other file shows a message and
        ' returns True, so RecentFileSelected keeps the entry even though nothing was loaded.
        If Not LicenseManager.GetActivationState() AndAlso Not LicenseManager.IsDemoSample(FilePath) Then
            MsgBox("Sorry, cannot open non-demo syntheses with more " & vbNewLine &
                   "than 3 steps per branch in the demo version!" & vbNewLine & vbNewLine &
                   "Obtain a license key for unlocking to the full version.",
                   MsgBoxStyle.Information, "Evaluation Version")
            Return True
        End If
        Try
            ' The constructor reads the file. On any exception gSyn is not reassigned, so the
            ' previous synthesis stays open.
            gSyn = New Synthesis(FilePath)
        Catch
            MsgBox("The specified file was invalid and could not be read!  ",
                   MsgBoxStyle.Information, " ChemProject")
            Return False
        End Try
        ' Stores the folder, not the file, as the next starting point for the open dialog.
        My.Settings.LastOpenPath = IO.Path.GetDirectoryName(FilePath)
        mRecentFilesMgr.AddFile(FilePath)             'add to recent files list
        PopulateRecentFiles()                         'add to recent files list
        Title = "ChemProject  -  " & IO.Path.GetFileName(FilePath)
        synthTree.DataContext = Nothing
        ' Resetting to Nothing first forces the tree to rebind to the new synthesis.
        synthTree.DataContext = gSyn
        chartPanel.CurrSynthesis = gSyn

        ' Charts are refreshed here only while the analysis tab is showing; otherwise
        ' SectionsTab_SelectionChanged refreshes them when that tab is chosen.
        If sectionsTab.SelectedItem Is analysisTab Then
            chartPanel.HasMissingVolDensities = (gSyn.MissingDensityVolumeMaterials.Count > 0)
            chartPanel.HasMissingOpTimes = (gSyn.MissingOpTimes.Count > 0)
            chartPanel.UpdateCharts()
        End If

        pnlDocStore.CurrSynthesis = gSyn
        mPrcManager.CurrentProject = gSyn
        ctrlReports.SourceSynthesis = gSyn
        ctrlReports.CreateDefaultReport()
        WPFHelper.WaitForPriority(DispatcherPriority.ContextIdle)
        ' The first operation of the first step of the first branch becomes the initial selection.
        Dim StepOpToSelect As Operation = gSyn.Branches(1).Steps(1).Operations(1)
        synthTree.SelectOperation(StepOpToSelect)
        ' If the source tab has focus, the tree takes focus; otherwise the materials and step
        ' panels are pointed straight at the operation.
        If sourceTab.IsFocused = True Then

            synthTree.FocusTree()

        Else

            UpdateMaterialList(StepOpToSelect)

        End If

        'set current synthesis in compare view
        pnlComparison.UpdateCurrentSynthesis(gSyn)

        'convert material source markers to arrow display
        For Each br As Branch In gSyn.Branches.AsObservableCollection
            ' Rewrites stored source markers into arrow text for display. A source starting with
            ' "->" becomes "➜ transferred vol" as a whole, while one starting with "=>" keeps its
            ' text with the marker swapped, so "=> Step 2" becomes "➜ Step 2".
            For Each stp As SynStep In br.Steps.AsObservableCollection
                For Each op As Operation In stp.Operations.AsObservableCollection
                    For Each mtl As Material In op.Materials.AsObservableCollection
                        If mtl.Source.StartsWith("->") Then
                            mtl.Source = "➜ transferred vol"
                        ElseIf mtl.Source.StartsWith("=>") Then
                            mtl.Source = mtl.Source.Replace("=>", "➜")
                        End If
                    Next
                Next
            Next
        Next

        'emerge from empty / help state
        EnableSourcePanels()          'enable source panels

        ' Focuses the tree at the end, after the panels have been enabled.
        synthTree.FocusTree()

        ' Cleared after all setup, so a freshly opened file starts without pending changes even
        ' though the loop above rewrote material sources.
        gSyn.HasChanges = False
        Return True
    End Function

    Private Sub Save_Click() Handles btnSave.Click
        SaveSyn_Click()
    End Sub

    Private Sub SaveAs_Click() Handles btnSaveAs.Click
        SaveSynAs_Click()
    End Sub

    ''' <summary>
    ''' Saves to the current file. A synthesis whose name is "untitled" is sent to Save As instead.
    ''' </summary>
    Private Sub SaveSyn_Click()
        ' Moving focus to the tab control first lets a focused editor lose focus and commit its
        ' value before the save.
        sectionsTab.Focus()
        Me.Cursor = Cursors.Wait
        'save synthesis 
        If gSyn.Name = "untitled" Then
            SaveSynAs_Click()
        Else
            ' Saving happens only when the materials panel has no errors; LastSavePath records the
            ' full file path after a successful save.
            If OKtoContinue() = True AndAlso gSyn.Save(gSyn.FilePath) = True Then
                My.Settings.LastSavePath = gSyn.FilePath
            End If
        End If

        ' The wait cursor is reset on every path through this method.
        Me.Cursor = Cursors.Arrow

    End Sub

    ''' <summary>
    ''' Asks for a new file name and saves there. False means the edit check or the archive check
    ''' failed, and no dialog was shown.
    ''' </summary>
    Private Function SaveSynAs_Click() As Boolean
        sectionsTab.Focus()
        'save synthesis files
        Dim zipArch As New Compression
        ' Besides a valid materials table, the archive helper must accept the synthesis temp
        ' folder before any dialog is shown.
        If OKtoContinue() = True AndAlso zipArch.CanSaveArchiveFiles(gSyn.TempFolderPath) = True Then
            'configure save file dialog box
            Dim SaveSynDial As New Microsoft.Win32.SaveFileDialog
            With SaveSynDial
                .Title = "Save Synthesis As ..."
                .FileName = ""
                .Filter = "ChemProject Files (*.synt)|*.synt"
                .FilterIndex = 1
                .InitialDirectory = My.Settings.LastSavePath
                .RestoreDirectory = False
            End With
            ' Show save file dialog box
            If SaveSynDial.ShowDialog = True Then
                'Save document
                If SaveSynDial.FileName <> gSyn.FilePath AndAlso
                        pnlComparison.CompareSynthPathColl.Contains(SaveSynDial.FileName) Then
                    ' A file name already loaded in the comparison view is refused unless it is
                    ' the current synthesis's own file.
                    MsgBox("Sorry, this filename would overwrite a project " & vbNewLine &
                           "currently present in your comparison view." & vbNewLine & vbNewLine &
                           "Please select another filename!", MsgBoxStyle.Exclamation, " ChemProject")
                    Return True
                End If

                Dim savePath As String = SaveSynDial.FileName

                ' On success the path becomes a recent file and the new starting folder, and the
                ' window title shows the file name.
                If gSyn.Save(savePath) = True Then

                    mRecentFilesMgr.AddFile(savePath)       'add to recent files list

                    Title = gSyn.Name  'update title

                    My.Settings.LastSavePath = savePath
                    PopulateRecentFiles()                   'add to recent files list

                    Title = "ChemProject  -  " & IO.Path.GetFileName(savePath)  'update title
                End If

            End If

        Else
            Return False
        End If

    End Function

    'File Modification Check
    Private Function OKtoContinue() As Boolean

        'update the binding source of a focused text box
        UpdateFocusedBindingSource()

        'is the Materials Panel still correctly populated?
        If Not IsNothing(gSyn) Then
            ' With a synthesis loaded, continuing is allowed only when the materials panel has no
            ' validation errors; without one it always is.
            Return Not matPanel.HasErrors
        Else
            'empty, and no error present
            Return True
        End If

    End Function

    ''' <summary>
    ''' Returns the sample data folder under the user's application data folder. If that folder is
    ''' missing it returns the desktop, so every sample path built from it then points at the
    ''' desktop.
    ''' </summary>
    Public Shared Function GetSampleDataFolder() As String
        Dim appDataFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim sampleFolderPath As String = appDataFolder & "\BririVel\ChemProject\SampleData"
        If IO.Directory.Exists(sampleFolderPath) = True Then
            Return sampleFolderPath
        Else
            Return My.Computer.FileSystem.SpecialDirectories.Desktop
        End If
    End Function

#End Region

#Region " Tab State Selection Changed "


    'update the content of the selected tab
    Private Sub SectionsTab_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles sectionsTab.SelectionChanged
        ' SelectionChanged also bubbles up from lists and combo boxes inside the tabs; only events
        ' raised by a TabControl are handled here.
        If TypeOf e.Source Is TabControl Then

            'make sure that the main toolbar is enabled
            tbrMain.IsEnabled = True

            ' The toolbar was just enabled above, so leaving the prices tab always restores it.
            If sectionsTab.SelectedItem IsNot sourceTab Then

                ' The wait cursor covers the synchronous report refresh.
                If sectionsTab.SelectedItem Is resultsTab Then

                    'show hourglass
                    Me.Cursor = Cursors.Wait

                    'refresh MVVM bindings
                    ctrlReports.UpdateCurrentReport()

                    'hide hourglass
                    Me.Cursor = Cursors.Arrow

                ElseIf sectionsTab.SelectedItem Is analysisTab Then

                    ' gSyn is not checked here; this tab is enabled only after a synthesis exists,
                    ' because the constructor disables every tab from index 1.
                    chartPanel.HasMissingVolDensities = (gSyn.MissingDensityVolumeMaterials.Count > 0)
                    chartPanel.HasMissingOpTimes = (gSyn.MissingOpTimes.Count > 0)
                    chartPanel.UpdateCharts()

                ElseIf sectionsTab.SelectedItem Is comparisonTab Then
                    ' Keeps the comparison view's copy of the current synthesis up to date.
                    pnlComparison.UpdateCurrentSynthesis(gSyn)
                ElseIf sectionsTab.SelectedItem Is docStoreTab Then
                Else

                    ' The price panel gets the shared manager each time the tab is shown, and the
                    ' main toolbar is locked while price lists are edited.
                    If sectionsTab.SelectedItem Is pricesTab Then
                        'update price manager data
                        pnlPrices.PriceManager = mPrcManager

                        'ensure disabled main toolbar
                        tbrMain.IsEnabled = False

                    End If
                End If
            End If
            ' Marked handled so the event does not bubble further up.
            e.Handled = True
        End If

    End Sub

#End Region

#Region " Treeview and s_panel "

    ''' <summary>
    ''' Reads the late-bound Header of the clicked tree item. A branch shows its first step's first
    ''' operation, a step shows its first operation, and an operation shows itself.
    ''' </summary>
    Private Sub ChangeItemSelection(sender As Object, item As Object) Handles synthTree.ItemSelected
        'check which item was clicked
        If TypeOf item.Header Is Branch Then

            'show first step of the branch
            UpdateMaterialList(CType(item.header, Branch).Steps(1).Operations(1))

        ElseIf TypeOf item.Header Is SynStep Then

            'show first operation
            UpdateMaterialList(CType(item.header, SynStep).Operations.AsObservableCollection.First)

        ElseIf TypeOf item.Header Is Operation Then

            'show requested operation
            UpdateMaterialList(CType(item.header, Operation))
        End If

    End Sub

    ''' <summary>
    ''' Switches both source panels to the requested operation. The shared IsUpdating flag is held
    ''' the whole time, so change handlers that check it ignore the DataContext swaps.
    ''' </summary>
    Private Sub UpdateMaterialList(ReqOperation As Operation)

        'set busy state to prevent firing of change handlers
        MatSourcePanel.IsUpdating = True

        'set focus to tree so that users cannot alter wrong content
        If synthTree.IsMouseOver = False Then
            ' The tree is focused only when the mouse is not already over it, so a click in
            ' progress inside the tree is not disturbed.
            synthTree.Focus()
        End If

        'remove empty rows from the previously displayed operation
        If Not IsNothing(matPanel.DataContext) AndAlso
                TypeOf matPanel.DataContext Is Operation Then
            ' Blank rows of the operation being left are dropped before the panel switches away
            ' from it.
            CType(matPanel.DataContext, Operation).RemoveEmptyRows()
        End If

        'update operation in step details panel
        matPanel.DataContext = ReqOperation
        'update step panel to operations step
        stpPanel.DataContext = ReqOperation.ParentStep

        ' Clears the flag on every operation of the step and then sets it on the requested one, so
        ' exactly one operation per step carries it.
        For Each eop In ReqOperation.ParentStep.Operations.AsObservableCollection
            eop.IsSelectedOrFirstDefault = False
        Next

        ReqOperation.IsSelectedOrFirstDefault = True

        'reset busy state
        MatSourcePanel.IsUpdating = False
    End Sub

    ''' <summary>
    ''' Uses the same dialog as a new synthesis, but adds the result as a further branch of the
    ''' existing gSyn, either from the typed values or from an imported file.
    ''' </summary>
    Private Sub AddNewBranch() Handles btnAddBranch.Click
        Dim newBranchView As New NewStepDialog
        With newBranchView
            .Owner = Me
            .SetDialogProperties(mCbDrawProperties)
            .SetCurrentStep(Nothing)
            .SetFirstStep(False)
            .SetNewBranch(True)
            .Title = " Add New Branch"
        End With

        If newBranchView.ShowDialog = True Then

            'create new branch
            If newBranchView.GetImportFilePath() = "" Then

                'create from scratch
                Dim StepAsBranchMainStep As SynStep =
                        gSyn.Branches.Add(newBranchView.txtBranchName.Text,
                                          newBranchView.txtStepName.Text,
                                          newBranchView.txtReactName.Text,
                                          newBranchView.GetReactantMolWeight(),
                                          newBranchView.txtProdName.Text,
                                          newBranchView.GetProductMolWeight(),
                                          newBranchView.GetYield(), 1). _
                        Steps(1)
                ' Branches.Add returns the new branch, and its first step takes the reaction
                ' sketch from the dialog.
                StepAsBranchMainStep.RxnSketchXML = newBranchView.GetReactionXml()

                'update operation in step details panel
                Dim mainOp As Operation = StepAsBranchMainStep.Operations.AsObservableCollection.First

                matPanel.DataContext = mainOp
                stpPanel.DataContext = StepAsBranchMainStep
                mainOp.IsSelected = True
                ' Editing starts in the first material cell of the new, empty operation.
                matPanel.BeginFirstCellEdit()

                'save current input data
                mCbDrawProperties = newBranchView.GetDialogProperties()

            ElseIf LoadInitialSynthesis(newBranchView.GetImportFilePath(),
                                        ExperimentImport.AdditionType.NewBranch,
                                        newBranchView.txtBranchName.Text) Then

                'select branches first step and first operation
                gSyn.Branches.AsObservableCollection.Last.Steps(1).Operations(1).IsSelected = True

            End If

            'force refresh of synthesis tree
            synthTree.DataContext = Nothing
            ' The tree is rebound whether the branch was built from the dialog or imported.
            synthTree.DataContext = gSyn
        End If
    End Sub

    ''' <summary>
    ''' Deletes the confirmed branch and then shows the first step of the branch found at the
    ''' deleted one's old position.
    ''' </summary>
    Private Sub DeleteBranchSyn(sender As Object, ReqBranch As Branch) Handles synthTree.RequestDeleteBranch
        'delete branch, but not main branch
        If MsgBox("Do you really want to delete the current branch?",
                  MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Delete") = MsgBoxResult.Cancel Then Exit Sub

        'remove branch
        Dim branchDelNum As Integer = gSyn.Branches.AsObservableCollection.IndexOf(ReqBranch)
        ReqBranch.Delete()

        'adjust treeview display
        synthTree.DataContext = Nothing
        synthTree.DataContext = gSyn

        ' Reset Data           
        Dim ReqStep As SynStep
        ReqStep = gSyn.Branches(branchDelNum).Steps(1)

        'Display only the first step in stepPanel
        Dim ReqOperation As Operation = ReqStep.Operations(1)
        ReqOperation.IsSelected = True

        matPanel.DataContext = ReqOperation
        stpPanel.DataContext = ReqStep

    End Sub

    ''' <summary>
    ''' Pastes a branch after the given one and selects the first operation of the pasted branch's
    ''' first step.
    ''' </summary>
    Private Sub PasteBranchAfter(sender As Object, Branch As Branch) Handles synthTree.RequestPasteBranchAfter
        'paste a branch after the given one on its level
        ' update selection afterwards
        Dim BranchID As Integer = gSyn.Branches.AsObservableCollection.IndexOf(Branch)

        ' The target is one past the given branch's 0-based index.
        Dim pasteBranch As Branch = gSyn.Branches.Paste(BranchID + 1, True)
        'adjust treeview display
        synthTree.DataContext = Nothing
        synthTree.DataContext = gSyn

        ' Reset Data           
        Dim ReqStep As SynStep
        ' AsObservableCollection is 0-based, so (0) is the first step and the first operation.
        ReqStep = pasteBranch.Steps.AsObservableCollection(0)

        'Display only the first step in stepPanel
        Dim ReqOperation As Operation = ReqStep.Operations.AsObservableCollection(0)
        ReqOperation.IsSelected = True

        matPanel.DataContext = ReqOperation
        stpPanel.DataContext = ReqStep
    End Sub

    Private Sub RenameStep(sender As Object, ReqStep As SynStep) Handles synthTree.RequestRenameStep
        ' Renaming is done in the step panel, which holds the current step.
        stpPanel.EditStepName()
    End Sub


    Private Sub RenameBranch(sender As Object, Branch As Branch) Handles synthTree.RequestRenameBranch
        stpPanel.EditBranchName()
    End Sub

    'save the given branch as main branch of a new synthesis file
    Private Sub SaveBranchAsSynthesis(sender As Object, ReqBranch As Branch) Handles synthTree.RequestBranchToSynth
        ' Writes the branch as the main branch of a new synthesis file. The target is refused if
        ' it appears in the comparison view and is not the current file.
        With New Microsoft.Win32.SaveFileDialog
            .Title = "Save Branch in New Synthesis ..."
            .FileName = ""
            .Filter = "ChemProject Files (*.synt)|*.synt"
            .FilterIndex = 1
            .InitialDirectory = My.Settings.LastSavePath
            .RestoreDirectory = False
            If .ShowDialog = True Then
                If .FileName <> gSyn.FilePath AndAlso
                        pnlComparison.CompareSynthPathColl.Contains(.FileName) Then
                    MsgBox("Sorry, this filename would overwrite a project" & vbNewLine &
                           "currently present in your comparison view." & vbNewLine & vbNewLine &
                           "Please select another filename!", MsgBoxStyle.Exclamation, " ChemProject")
                    Exit Sub
                End If
                ' The edit check runs only after a file name was chosen; if it fails, nothing is
                ' written and no message appears.
                If OKtoContinue() = True Then
                    ReqBranch.NewSynthFromBranch(.FileName)
                    My.Settings.LastSavePath = .FileName
                    MsgBox("The synthesis file containing the current branch  " & vbNewLine &
                           "as the main branch was successfully saved.", MsgBoxStyle.Information, "")
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' append a new step to the branch of the current material
    ''' </summary>
    Private Sub AddNewStep() Handles btnAddStep.Click
        ' Follows the current material up to its branch. Steps(Count) is the last step under the
        ' 1-based indexer, and False makes AddTreeStep append after it.
        Dim currBranch As Branch = MatSourcePanel.CurrentMaterial.ParentOperation.ParentStep.ParentBranch
        AddTreeStep(Me, currBranch.Steps(currBranch.Steps.Count), False)
    End Sub

    ''' <summary>
    ''' Parses an experiment file, checks it against the current synthesis, assigns known prices,
    ''' lets the user review the operations in a dialog and imports them. It returns True only when
    ''' a step was created.
    ''' </summary>
    Private Function LoadInitialSynthesis(ImportFile As String,
                                           AddMode As ExperimentImport.AdditionType,
                                           Optional BranchName As String = "") As Boolean
        'default instance of created step
        Dim MainStp As SynStep = Nothing

        'import as first step unless a step is appended
        Dim isMain As Boolean = Not (AddMode = ExperimentImport.AdditionType.AppendStep)

        'create data - step
        Dim newSynStep As ExperimentImport.StepInfo =
            ExperimentImport.ParseExperimentFile(ImportFile,
                                                 ExperimentImport.ImportFileType.CheMat)

        ' A missing parse result, no operations or an empty first operation returns False without
        ' any message.
        If IsNothing(newSynStep) = True OrElse newSynStep.Operations.Count = 0 OrElse
                newSynStep.Operations.First.Materials.Count = 0 Then Return False

        ' The parsed operations must pass the validity check for the chosen mode against gSyn.
        If Not ExperimentImport.CheckValidity(gSyn, AddMode, newSynStep.Operations) Then
            Return False
        End If

        Dim addDial As New ElnImportDialog
        addDial.Owner = Me

        'assign prices as far as possible
        With newSynStep
            ' Prices are assigned before the review dialog, so the user sees them and can change
            ' them.
            ExperimentImport.AssignUniquePrices(.Operations, mPrcManager, isMain)
        End With
        addDial.SetOperations(newSynStep.Operations)

        ' The operations are read back from the dialog, so any changes made there are what gets
        ' imported.
        If addDial.ShowDialog = True Then
            If isMain = True Then
                MainStp = ExperimentImport.ImportFirstStep(gSyn,
                        addDial.GetOperations(), AddMode, BranchName,
                        False, mPrcManager)
            Else
                MainStp = ExperimentImport.ImportNextStep(gSyn,
                        addDial.GetOperations(), AddMode,
                        mPrcManager)
            End If

            'reassign sketch in ui thread
            If Not IsNothing(MainStp) Then
                ' The sketch comes from the parsed file data, not from the review dialog.
                MainStp.RxnSketchXML = newSynStep.RxnSketch
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Adds a step to ReqStep's branch: after it when isInsert is False, before it when isInsert is
    ''' True, either from typed values or from an imported file. The new step's first operation is
    ''' then selected.
    ''' </summary>
    Private Sub AddTreeStep(sender As Object, ReqStep As SynStep, isInsert As Boolean) Handles synthTree.RequestAddStep

        'default instance of created step
        Dim ExpStep As SynStep = Nothing

        Dim CurrBranch As Branch = ReqStep.ParentBranch

        'limit number of steps for demo version
        If Not LicenseManager.GetActivationState() Then
            Const totalStepLimit As Integer = 3
            ' An unactivated copy stops at three steps per branch; a branch with 2 steps may still
            ' get a third, while one with 3 may not.
            If CurrBranch.StepCount >= totalStepLimit Then
                MsgBox("Evaluation version: Sorry, the maximum number of" & vbNewLine &
                       totalStepLimit.ToString & " steps per branch is reached!" & vbNewLine & vbNewLine &
                       "Obtain a license key for unlocking to the full version.",
                       MsgBoxStyle.Information, "Evaluation Version")
                Exit Sub
            End If
        End If

        With New NewStepDialog
            .Owner = Me
            .SetDialogProperties(mCbDrawProperties)
            .SetCurrentStep(ReqStep)
            .SetFirstStep(isInsert)
            .SetNewBranch(False)
            .Title = If(isInsert,
                        " Insert New Step (" & ReqStep.ParentBranch.Name & ")",
                        " Add New Step (" & ReqStep.ParentBranch.Name & ")")

            ' IsFirstStep decides the direction. False appends after ReqStep and needs a product;
            ' True inserts before ReqStep and needs a reactant.
            If .ShowDialog = True Then

                'create new step
                If .GetImportFilePath() = "" Then
                    'create from scratch
                    If .IsFirstStep() = False Then

                        'append step
                        ExpStep = ReqStep.AppendNew(.txtStepName.Text, .txtProdName.Text,
                                                    .GetProductMolWeight(), .GetYield())
                        ExpStep.RxnSketchXML = .GetReactionXml()

                    Else

                        'insert step
                        ExpStep = ReqStep.InsertNewBefore(.txtStepName.Text, .txtReactName.Text,
                                                          .GetReactantMolWeight(),
                                                          .GetYield())
                        ExpStep.RxnSketchXML = .GetReactionXml()

                    End If

                    'save current input data
                    mCbDrawProperties = .GetDialogProperties()

                Else

                    'add step from external file
                    Dim additionType As ExperimentImport.AdditionType
                    ' The direction maps onto the import mode; InsertStep then goes through the
                    ' first-step import in LoadInitialSynthesis.
                    If isInsert Then
                        additionType = ExperimentImport.AdditionType.InsertStep
                    Else
                        additionType = ExperimentImport.AdditionType.AppendStep
                    End If
                    If LoadInitialSynthesis(.GetImportFilePath(),
                            additionType, CurrBranch.Name) = False Then Exit Sub


                    'select new step
                    If isInsert Then
                        ' An imported inserted step is taken as the branch's first step, and an
                        ' appended one as its last step.
                        ExpStep = CurrBranch.Steps(1)
                    Else
                        ExpStep = CurrBranch.Steps(ReqStep.ParentBranch.Steps.Count)
                    End If


                End If

                'force refresh of synthesis tree 
                synthTree.DataContext = Nothing
                ' Rebinding the tree must happen before the panels are pointed at the new step.
                synthTree.DataContext = gSyn

                Dim FirstOp As Operation = ExpStep.Operations.AsObservableCollection.First

                'select material list in step details panel
                matPanel.DataContext = FirstOp
                stpPanel.DataContext = ExpStep
                FirstOp.IsSelected = True
                ' Only steps typed in from scratch start editing in the first material cell.
                If .GetImportFilePath() = "" Then
                    matPanel.BeginFirstCellEdit()
                End If

            End If

        End With

    End Sub

    ''' <summary>
    ''' Opens the step dialog on an existing step. SelIndex chooses which field gets focus, and on
    ''' OK the names, molecular weights, yield and sketch are written back to the step.
    ''' </summary>
    Private Sub EditTreeStep(sender As Object, ReqStep As SynStep, SelIndex As Integer) Handles stpPanel.RequestEditStep

        'change details of the current step

        With New NewStepDialog
            .Owner = Me
            .SetDialogProperties(mCbDrawProperties)
            .SetReactionXml(ReqStep.RxnSketchXML)
            .SetCurrentStep(ReqStep)
            .SetReactantStep(True)
            .SetNewBranch(False)
            .Title = " Edit Step (" & ReqStep.ParentBranch.Name & ")"

            .SetFocusTarget(SelIndex)

            If .ShowDialog = True Then
                'apply new structure information finally
                ReqStep.StartingMaterial.Name = .txtReactName.Text
                ReqStep.StartingMaterial.Molweight = .GetReactantMolWeight()


                ReqStep.Name = .txtStepName.Text
                ReqStep.Yield = .GetYield()
                ReqStep.Product.Name = .txtProdName.Text
                ReqStep.Product.Molweight = .GetProductMolWeight()
                ReqStep.RxnSketchXML = .GetReactionXml()

            End If
            'save current input data
            mCbDrawProperties = .GetDialogProperties()
        End With

    End Sub


    ''' <summary>
    ''' Deletes the first step of a branch, then shows the first operation of the step that followed
    ''' it.
    ''' </summary>
    Private Sub DeleteStepFromTreeFirst(sender As Object, ReqStep As SynStep) Handles synthTree.RequestDeleteFirstStep

        'delete step from synthesis
        If MsgBox("Do you really want to delete the first step of the branch?",
                  MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Delete Step") <>
                    MsgBoxResult.Ok Then Exit Sub

        'get next step
        Dim NextStep As SynStep = ReqStep.NextStep
        'remove step 
        ReqStep.Delete()

        'adjust treeview display
        synthTree.DataContext = Nothing
        synthTree.DataContext = gSyn

        ' Reset Data          
        'Display only the first operation of the next step in stepPanel
        NextStep.Operations(1).IsSelected = True

        'reset DataContexts
        matPanel.DataContext = NextStep.Operations(1)
        stpPanel.DataContext = NextStep

    End Sub

    ''' <summary>
    ''' Deletes the last step of a branch, then shows the first operation of the step before it.
    ''' </summary>
    Private Sub DeleteStepFromTreeLast(sender As Object, ReqStep As SynStep) Handles synthTree.RequestDeleteLastStep

        'delete step from synthesis
        If MsgBox("Do you really want to delete the last step of the branch?",
                  MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, "Delete Step") <>
                    MsgBoxResult.Ok Then Exit Sub

        'get previous step
        Dim PrevStep As SynStep = ReqStep.PreviousStep
        'remove step 
        ReqStep.Delete()

        'adjust treeview display
        synthTree.DataContext = Nothing
        synthTree.DataContext = gSyn

        ' Reset Data          
        'Display only the first operation of the PREVIOUS step in stepPanel
        PrevStep.Operations(1).IsSelected = True

        'reset DataContexts
        matPanel.DataContext = PrevStep.Operations(1)
        stpPanel.DataContext = PrevStep

    End Sub


    ''' <summary>
    ''' Selecting the operation and switching to the source tab lets the tree and panels show it.
    ''' </summary>
    Private Sub DrillToOperation(sender As Object, reqOperation As Operation, reqMaterial As Material) Handles chartPanel.RequestDrillToOperation
        'display material list of the requested operation
        reqOperation.IsSelected = True
        sourceTab.IsSelected = True
    End Sub
#End Region

#Region " Various imports and Exports "

    ''' <summary>
    ''' Shows the price panel's import error text in a scrollable dialog.
    ''' </summary>
    Private Sub ShowImportErrors(sender As Object, errorMessage As String) Handles pnlPrices.ImportError
        Dim errView As New ExcelErrorDialog
        errView.SetParentHeading("Excel Import Errors:")
        errView.SetScrollInfo(errorMessage)
        errView.Owner = Me
        errView.ShowDialog()
    End Sub


    ''' <summary>
    ''' adds a new operation of the selected type to the given step
    ''' </summary>
    ''' <param name="reqStep">Step to add the new operation to</param>
    ''' <param name="InsertToIndex">Position to insert the operation at, negative to append</param>
    Private Sub AddOperationToStep(sender As Object, reqStep As SynStep, InsertToIndex As Integer) Handles stpPanel.RequestAddOperation,
                                                                                                           synthTree.RequestAddOperation
        ' Shows the operation type dialog and adds or inserts an operation of the chosen type into
        ' reqStep. An operation that consumes materials starts editing in its first cell.
        Dim newOpView As New NewOperationDialog

        ' Nothing happens while the materials table has errors.
        If matPanel.HasErrors = True Then Exit Sub

        With newOpView
            .Owner = Me

            If .ShowDialog() AndAlso Not IsNothing(.GetSelectedOperation()) Then

                Dim newOp As Operation
                If InsertToIndex < 0 Then

                    'add operation to step
                    newOp = reqStep.Operations.Add(.GetSelectedOperation(), 0, 0)

                Else

                    'insert operation in step
                    newOp = reqStep.Operations.Insert(InsertToIndex, .GetSelectedOperation(), 0, 0)

                End If
                newOp.IsSelected = True

                ' Cell editing starts only for operation types that consume materials.
                If newOp.IsMaterialsConsuming = True Then matPanel.BeginFirstCellEdit()

            End If
        End With

        'update sequence
        stpPanel.UpdateOperationSequence()

    End Sub

    ''' <summary>
    ''' Lets the user pick a new type for reqOp. A materials-consuming operation can only become
    ''' another consuming type, and a non-consuming one another non-consuming type.
    ''' </summary>
    Private Sub ChangeOpType(sender As Object, reqOp As Operation) Handles stpPanel.RequestChangeOpType,
                                                                          synthTree.RequestChangeOpType
        Dim newOpView As New NewOperationDialog

        If matPanel.HasErrors = True Then Exit Sub

        With newOpView
            .Title = "Change Operation Type"
            .Owner = Me

            'offer only those types that can replace the current one
            If reqOp.IsMaterialsConsuming = True Then
                .SetOpOnlyListDisabled(True)
            Else
                .SetConsumingListDisabled(True)
            End If

            If .ShowDialog() AndAlso Not IsNothing(.GetSelectedOperation()) Then
                reqOp.Type = .GetSelectedOperation()
            End If
        End With

    End Sub

    ''' <summary>
    ''' Refreshes the operation sequence in the step panel after an operation is deleted from the
    ''' tree or the materials panel.
    ''' </summary>
    Private Sub RefreshOperationSequence(sender As Object, reqStep As SynStep) Handles synthTree.OperationDeleted,
                                                                          matPanel.OperationDeleted
        stpPanel.UpdateOperationSequence()
    End Sub

    ''' <summary>
    ''' Raised by the synthesis when a material lacks molar data. The dialog's single value is
    ''' written back either as molecular weight or as molarity, depending on the user's choice.
    ''' </summary>
    Private Sub RequestMolDataReceive(sender As Object, ByRef mtl As Material) Handles gSyn.MolDataRequired
        Dim molarityView As New MolarityDialog
        molarityView.Owner = Me
        molarityView.NewPromptMaterial(mtl.Name)
        ' determine whether the molecular weight can be entered
        If IsNothing(mtl.ImportedFromBranch) Then
            molarityView.IsMolecularWeightEditable(mtl.Molarity = 0)
            molarityView.cboMwMol.IsEnabled = True
        Else
            molarityView.IsMolecularWeightEditable(True)
            molarityView.cboMwMol.IsEnabled = False
        End If

        molarityView.ShowDialog()

        If molarityView.IsMolecularWeightSelected() = True Then
            ' Both values are stored as Single, converted from the dialog's Value.
            mtl.Molweight = CSng(molarityView.Value)
        Else
            mtl.Molarity = CSng(molarityView.Value)
        End If
    End Sub

    ''' <summary>
    ''' Raised by the synthesis when a density is needed; the dialog's value is stored as Single on
    ''' the material passed in.
    ''' </summary>
    Private Sub RequestDensityPriceReceive(sender As Object, ByRef mtl As Material) Handles gSyn.DensityPriceRequired
        Dim densView As New DensityDialog
        densView.SetMaterialName(mtl.Name)
        densView.Owner = Me
        densView.ShowDialog()

        mtl.Density = CSng(densView.Value)
    End Sub

    Private Sub RequestPriceReceive(sender As Object, mtl As Material) Handles matPanel.RequestAddToPriceList
        ' The density is asked for only when missing or invalid; 0 opens the dialog, while 0.8
        ' goes straight to the price list.
        If mtl.Density <= 0 Then
            Dim densView As New DensityDialog
            densView.runPurpose.Text = "is required for price list entry"
            densView.SetMaterialName(mtl.Name)
            densView.Owner = Me
            densView.ShowDialog()

            mtl.Density = CSng(densView.Value)
        End If

        mPrcManager.AddMaterialToPriceList(mtl)
    End Sub

    ''' <summary>
    ''' The density is returned through the ByRef argument to the materials panel that raised the
    ''' request.
    ''' </summary>
    Private Sub RequestDensityReceive(sender As Object, material As String, ByRef density As Single) Handles matPanel.RequestDensity
        Dim densView As New DensityDialog
        densView.SetMaterialName(material)
        densView.Owner = Me
        densView.ShowDialog()
        density = densView.Value
    End Sub

    Private Sub EquivOnlyStepCreated(isCreated As Boolean) Handles gSyn.EquivOnlyStepCreated
    End Sub

    ''' <summary>
    ''' ForceCursor makes the window's cursor override the cursors of child controls while the step
    ''' panel is busy.
    ''' </summary>
    Private Sub SetWaitCursor(sender As Object, isWaiting As Boolean) Handles stpPanel.SetWaitCursor
        If isWaiting = True Then
            Me.Cursor = Cursors.Wait
            Me.ForceCursor = True
        Else
            Me.Cursor = Cursors.Arrow
            Me.ForceCursor = False
        End If
    End Sub

    Private Sub ManualUpdateChecked() Handles mnuCheckUpdates.Click
        Dim updateCheck As New UpdateChecker
        ' The manual check passes True, unlike the automatic check at startup.
        updateCheck.ShowUpdateStatus(updateCheck.GetLatestVersion(), True)

    End Sub

    Private Sub InvokeRunsPerStep() Handles mnuRunsPerStep.Click
        ' Works on the current synthesis; the menu is part of the toolbar area that stays disabled
        ' until a synthesis is loaded.
        Dim runsPerStepView As New RunsPerStepDialog
        With runsPerStepView
            .LoadSynthesis(gSyn)
            .Owner = Me
            .ShowDialog()
        End With
    End Sub


#End Region

#Region " Price List Synchronization "

    Private Sub UpdatePricesFromWebData() Handles mnuSyncPrices.Click
        'create price sync dialog and show it
        Dim syncPricesView As New PriceSyncDialog

        With syncPricesView
            .Owner = Me
            ' The dialog is bound to the array of prices the manager finds out of sync; an empty
            ' array only shows a message.
            .DataContext = mPrcManager.GetSynchronizeList
            If .DataContext.Length > 0 Then
                ' The project is updated only if the dialog is confirmed and the manager reports
                ' success; the report bindings are then refreshed to show the new prices.
                If .ShowDialog = True AndAlso
                        mPrcManager.SynchronizeProject(CType(syncPricesView.DataContext, SyncPriceEntry())) Then

                    'update data in report panels
                    ctrlReports.RefreshReadonlyBindings()
                    MsgBox("All selected material prices were updated!",
                           MsgBoxStyle.Information, "Price Sync")
                End If
            Else
                MsgBox("All prices are up-to-date!",
                           MsgBoxStyle.Information, "Price Sync")
            End If
        End With
    End Sub

    Private Sub InvokeOpTimesCheck() Handles mnuSetOpTimes.Click
        'show operation times of the current synthesis
        Dim dlg As New dlgOpTimes With {
            .TitleInfoType = dlgOpTimes.InfoType.OperationTimes,
            .Owner = Me,
            .DataContext = gSyn
        }
        dlg.ShowDialog()

    End Sub

    Private Sub InvokeDensityRequests() Handles mnuSetDensities.Click
        'find and if necessary request density values
        Dim needWarn As List(Of Synthesis.MaterialResult) =
                gSyn.MissingDensityVolumeMaterials()

        If needWarn.Count > 0 Then

            ' The dialog is bound to the same list that AssignMatDensities receives after OK, so
            ' values entered in the dialog are what get applied.
            Dim densityWarnView As New dlgMissingDensity With {
                .Owner = Me,
                .DataContext = needWarn
            }
            If densityWarnView.ShowDialog = True Then
                gSyn.AssignMatDensities(needWarn)
            End If
        Else
            MsgBox("All required densities are present!",
                   MsgBoxStyle.Information, "Densities")
        End If

    End Sub

    ''' <summary>
    ''' Answers the price manager's request through the ByRef argument. It returns the primary or
    ''' secondary list, or Nothing if the dialog is cancelled.
    ''' </summary>
    Private Sub SelectPriceList(sender As Object, ByRef selList As PriceList) Handles mPrcManager.RequestPriceListSel
        With New ImportWindow
            .Owner = Me
            ' LastPriceListSel holds 0 for the primary list and 1 for the secondary list, and
            ' preselects the last choice.
            If My.Settings.LastPriceListSel = 0 Then
                .rdoPrimary.IsChecked = True
            Else
                .rdoSecondary.IsChecked = True
            End If

            If .ShowDialog = True Then
                selList = If(.rdoPrimary.IsChecked = True, mPrcManager.PrimaryPrices, mPrcManager.SecondaryPrices)
                My.Settings.LastPriceListSel = If(.rdoPrimary.IsChecked = True, 0, 1)
            Else
                selList = Nothing
            End If
        End With
    End Sub

#End Region

#Region " Help Links "

    Private Sub ShowHelpViewer() Handles mnuHelpAll.Click

        Dim helpfiletopic As String
        'specify selected help file topic

        helpfiletopic = "https://help.example/helpdocs/ChemProject/ChemProject Help.html"

        'view selected help file
        Try
            ' Any failure to start the help page shows a message instead of raising an error.
            Process.Start(helpfiletopic)
        Catch
            MsgBox("Help file topic not found ...",
                    MsgBoxStyle.Information)
        End Try

    End Sub

    Private Sub ActivateLicense() Handles mnuActivate.Click
        Dim activateView As New ActivationDialogs.ActivationDialog With {
            .Owner = Me
        }
        ' Opens the activation dialog modally.
        activateView.ShowDialog()
    End Sub

    Private Sub ShowInfo() Handles mnuInfo.Click
        Dim infoView As New InfoDialog With {
            .Owner = Me
        }
        infoView.ShowDialog()
    End Sub

    Private Sub InvokeDemoActivation() Handles lblDemo.PreviewMouseDown
        ' Clicking the demo label opens the same activation dialog as the menu.
        ActivateLicense()
    End Sub

#End Region

#Region " Material Requests "

    Private Sub LocateMaterialInCharts(sender As Object, material As Material) Handles matPanel.RequestLocateMaterial
        ' The locate request is issued before the tab switch, which then makes
        ' SectionsTab_SelectionChanged refresh the charts.
        chartPanel.LocateMaterial(material.Name, material.Source)

        sectionsTab.SelectedItem = analysisTab

    End Sub

    Private Sub RequestMaterialDisposal(sender As Object,
                                        mtl As Material, reqWasteCategory As Integer) Handles matPanel.RequestShowDisposalDlg
        ' Opens the waste group dialog for the given material.
        Dim wasteView As New WasteGroupDialog With {
            .Owner = Me
        }
        wasteView.SetPrimaryMaterial(mtl)
        ' reqWasteCategory preselects the waste category shown in the dialog.
        wasteView.SetSelectedWasteCategory(reqWasteCategory)
        wasteView.ShowDialog()

    End Sub


#End Region

#Region " Callback Handles "
    'callback after gSyn completed its totals
    Private Sub ChangesHappen() Handles gSyn.TotalsCompleted
    End Sub

    Private Sub CheckDropTarget(sender As Object, e As DragEventArgs) Handles matPanel.DragEnter

    End Sub
#End Region

End Class
End Namespace
