Imports System.IO
Imports System.IO.Compression

Namespace BririVel.ChemProject.SynthesisElements

''' <summary>
''' A synthesis: branches of reaction steps. A .synt file is a zip archive holding synthesis.xml;
''' while open, the archive is unpacked in a temp folder of its own (TempFolderPath).
''' </summary>
Public Class Synthesis
    Inherits ElementBase

    Public Enum OperationType
        ConsumingDHP
        ConsumingHT
        ConsumingID
        ConsumingIH
        PrecursorTNHC
        PrecursorHTNC
        NC_ND_Esterification_Free
        NC_ND_Esterification_AcidCl
        OpOnly_Addition
        OpOnly_Reduction
        OpOnly_Isomerisation
        OpOnly_Epimerization
        OpOnly_Rearrangement
    End Enum

    ''' <summary>A material whose volume needs a density; Density is the value entered for it.</summary>
    Public Class MaterialResult
        Public ReadOnly Property Material As Material
        Public Property Density As Single
        Public ReadOnly Property Name As String
        Public ReadOnly Property Source As String
        Public ReadOnly Property StepName As String

        Friend Sub New(mtl As Material)
            Material = mtl
            Name = mtl.Name
            Source = mtl.Source
            StepName = mtl.ParentOperation.ParentStep.Name
        End Sub
    End Class

    Private Const DataFileName As String = "synthesis.xml"
    Private Shared ReadOnly TempRoot As String = Path.Combine(Path.GetTempPath(), "ChemProjectV4")
    Private Shared sNextId As Integer = 1
    Private mHasChanges As Boolean

    Public Event MolDataRequired(sender As Object, ByRef mtl As Material)
    Public Event DensityPriceRequired(sender As Object, ByRef mtl As Material)
    Public Event EquivOnlyStepCreated(isCreated As Boolean)
    Public Event TotalsCompleted()

    Public ReadOnly Property Branches As New BranchCollection(Me)
    Public Property Name As String = "untitled"
    Public Property FilePath As String = ""
    Public ReadOnly Property TempFolderPath As String
    ''' <summary>The operation selected last; imported steps are appended to its branch.</summary>
    Friend Property SelectedOperation As Operation

    Friend Sub New()
        TempFolderPath = Path.Combine(TempRoot, Process.GetCurrentProcess().Id & "_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(TempFolderPath)
    End Sub

    ''' <summary>A new synthesis whose main branch holds one step.</summary>
    Public Sub New(branchName As String, stepName As String, reactantName As String, reactantMW As Single,
                   productName As String, productMW As Single, yield As Single, n As Integer)
        Me.New()
        Branches.Add(branchName, stepName, reactantName, reactantMW, productName, productMW, yield, n)
        HasChanges = False
    End Sub

    ''' <summary>Opens a .synt file; throws when it can't be read.</summary>
    Public Sub New(filePath As String)
        Me.New()
        Try
            ZipFile.ExtractToDirectory(filePath, TempFolderPath)
            For Each xb In XDocument.Load(Path.Combine(TempFolderPath, DataFileName)).Root.Elements("Branch")
                Branches.AddItem(Branch.FromXml(xb))
            Next
            If Branches.Count = 0 Then Throw New InvalidDataException("The synthesis has no branch.")
        Catch
            RemoveInstanceTempFolder()
            Throw
        End Try
        Me.FilePath = filePath
        Name = Path.GetFileNameWithoutExtension(filePath)
        HasChanges = False
    End Sub

    Public Property HasChanges As Boolean
        Get
            Return mHasChanges
        End Get
        Set(value As Boolean)
            mHasChanges = value
            Notify(NameOf(HasChanges))
        End Set
    End Property

    Friend Shared Function NewId() As Integer
        sNextId += 1
        Return sNextId - 1
    End Function

    ''' <summary>Keeps IDs read from a file from being given out again.</summary>
    Friend Shared Sub ReserveId(id As Integer)
        sNextId = Math.Max(sNextId, id + 1)
    End Sub

    Friend Sub RaiseEquivOnlyStepCreated()
        RaiseEvent EquivOnlyStepCreated(True)
    End Sub

    Private Function AllOperations() As IEnumerable(Of Operation)
        Return From br In Branches.AsObservableCollection, stp In br.Steps.AsObservableCollection,
               op In stp.Operations.AsObservableCollection Select op
    End Function

    Friend Function AllMaterials() As IEnumerable(Of Material)
        Return AllOperations().SelectMany(Function(op) op.Materials.AsObservableCollection)
    End Function

    ''' <summary>Writes synthesis.xml to the temp folder and zips the folder to path.</summary>
    Public Function Save(path As String) As Boolean
        Try
            Dim doc As New XDocument(New XElement("Synthesis", From b In Branches.AsObservableCollection Select b.ToXml()))
            doc.Save(IO.Path.Combine(TempFolderPath, DataFileName))
            Dim tmpZip = path & ".tmp"
            If File.Exists(tmpZip) Then File.Delete(tmpZip)
            ZipFile.CreateFromDirectory(TempFolderPath, tmpZip)
            If File.Exists(path) Then File.Delete(path)
            File.Move(tmpZip, path)
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return False
        End Try
        FilePath = path
        Name = IO.Path.GetFileNameWithoutExtension(path)
        HasChanges = False
        Return True
    End Function

    Public Sub RemoveInstanceTempFolder()
        If Directory.Exists(TempFolderPath) Then Directory.Delete(TempFolderPath, True)
    End Sub

    ''' <summary>Deletes the temp folders left by runs of the program that have ended.</summary>
    Public Shared Sub CleanUpV4TempFolders()
        If Not Directory.Exists(TempRoot) Then Return
        For Each folder In Directory.GetDirectories(TempRoot)
            Dim pid As Integer
            If Integer.TryParse(IO.Path.GetFileName(folder).Split("_"c)(0), pid) AndAlso IsRunning(pid) Then Continue For
            Try
                Directory.Delete(folder, True)
            Catch ex As IOException
            End Try
        Next
    End Sub

    Private Shared Function IsRunning(pid As Integer) As Boolean
        Try
            Return Not Process.GetProcessById(pid).HasExited
        Catch ex As ArgumentException
            Return False
        Catch ex As Win32Exception
            Return True                 ' another user's or the system's process: access denied
        End Try
    End Function

    ''' <summary>Materials with an amount whose volume can't be found for want of a density.</summary>
    Public Function MissingDensityVolumeMaterials() As List(Of MaterialResult)
        Return (From m In AllMaterials() Where m.LacksVolumeDensity Select New MaterialResult(m)).ToList
    End Function

    Public Function MissingOpTimes() As List(Of Operation)
        Return AllOperations().Where(Function(op) op.Duration <= 0).ToList
    End Function

    ''' <summary>Applies the densities entered for the listed materials.</summary>
    Public Sub AssignMatDensities(items As List(Of MaterialResult))
        For Each item In items.Where(Function(i) i.Density > 0)
            item.Material.Density = item.Density
        Next
    End Sub

    ''' <summary>
    ''' Computes every step's totals. Materials that lack mole data or a density are first handed to
    ''' the handlers of MolDataRequired and DensityPriceRequired, which may fill them in.
    ''' </summary>
    Public Sub CalculateTotals()
        For Each mtl In AllMaterials().ToList
            If mtl.NeedsMolData Then RaiseEvent MolDataRequired(Me, mtl)
            If mtl.NeedsDensity Then RaiseEvent DensityPriceRequired(Me, mtl)
        Next
        For Each br In Branches.AsObservableCollection
            For Each stp In br.Steps.AsObservableCollection
                stp.CalculateTotals()
            Next
        Next
        RaiseEvent TotalsCompleted()
    End Sub
End Class

End Namespace
